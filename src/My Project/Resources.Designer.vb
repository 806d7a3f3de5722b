Namespace My.Resources

    ''' <summary>The program's images (blank placeholders), from Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JK_Import_RO_Woocommerce.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Uwaga_24x24() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Uwaga_24x24", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Uwaga_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Uwaga_16x16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property STOPY_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("STOPY_16x16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property META_ZIELONA_32x32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("META_ZIELONA_32x32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property META_CZERWONA_32x32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("META_CZERWONA_32x32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property META_CZERWONA_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("META_CZERWONA_16x16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property META_Pomaranczowa_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("META_Pomaranczowa_16x16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ICO_Info_16x16x32bit() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ICO_Info_16x16x32bit", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZAPISZ_OK() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZAPISZ_OK", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Zapisz_do_Optimy_24x24() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Zapisz_do_Optimy_24x24", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Dodaj_Knt_24x24() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Dodaj_Knt_24x24", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
