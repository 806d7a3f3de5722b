Imports JK_Bibliotekax_4
Imports JK_Import_RO_Woocommerce

Public Class Test_Start

    <Fact>
    Public Sub Start_rejestruje_ustawienia_loguje_i_wybiera_obsluge_automatu_wg_zrodla()
        Na_Watku_UI(Sub()
                        ' After start the title is set, login has set Tag to True and the settings
                        ' are registered. With the default source the automat calls
                        ' Importuj_z_FTP, and manual reading is on.
                        Dim Forma = Nowy_Form1()
                        Assert.Equal("SOLLAZO Import RO6", Forma.Text)
                        Assert.Equal(True, Forma.Tag)
                        Assert.NotNull(MyApp_Par_Dodatkowe.Znajdz("Import danych z:"))
                        Assert.NotNull(MyApp_Par_Dodatkowe.Znajdz("Nazwa kolumny Nr zamówienia"))
                        Assert.Equal("Importuj_z_FTP", Akcje_Automatu(Forma).Method.Name)
                        Assert.True(Forma.Button_Wczytaj.Enabled)

                        ' Nowy_Form1 drops the old form, so My.Forms builds a new one that reads
                        ' the changed source: the URL handler is joined and both buttons stay off.
                        Forma = Nowy_Form1(New Dictionary(Of String, String) From {{"Import danych z:", "linku URL"}})
                        Assert.Equal("Importuj_z_URL", Akcje_Automatu(Forma).Method.Name)
                        Assert.False(Forma.Button_Wczytaj.Enabled)
                        Assert.False(Forma.Button_Zapisz.Enabled)
                    End Sub)
    End Sub

    ''' <summary>Under Mono a tray icon left to the finalizer at exit keeps the process from ending.</summary>
    <Fact>
    Public Sub Zamkniecie_okna_zwalnia_ikone_w_zasobniku()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        Dim Zwolniona = False
                        AddHandler Forma.NotifyIcon1.Disposed, Sub() Zwolniona = True
                        ' Disposed must fire during Close itself, before the body returns, not
                        ' later from a finalizer.
                        Forma.Close()
                        Assert.True(Zwolniona)
                    End Sub)
    End Sub

End Class
