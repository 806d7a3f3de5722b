''' <summary>The automat: the user switches it on and sets the interval in minutes; each tick raises WykonajAkcje.</summary>
Public Class JK_Automat
    Inherits UserControl
    Public Event WykonajAkcje()
    Private WithEvents _Wlacz As New CheckBox With {.Text = "Automat włączony", .Location = New Point(8, 8), .AutoSize = True, .BackColor = Color.Transparent}
    Private ReadOnly _Interwal As New NumericUpDown With {.Minimum = 1, .Maximum = 1440, .Value = 5, .Location = New Point(120, 32), .Width = 60}
    Private ReadOnly _Opis As New Label With {.Text = "automat wyłączony", .Location = New Point(8, 60), .AutoSize = True, .BackColor = Color.Transparent}
    Private WithEvents _Timer As New Timer

    Public Sub New()
        Controls.AddRange({_Wlacz, New Label With {.Text = "co ile minut:", .Location = New Point(8, 34), .AutoSize = True, .BackColor = Color.Transparent}, _Interwal, _Opis})
    End Sub

    Private Sub _Wlacz_CheckedChanged(sender As Object, e As EventArgs) Handles _Wlacz.CheckedChanged
        If _Wlacz.Checked Then Timer_Start() Else Timer_Stop("automat wyłączony")
    End Sub

    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        RaiseEvent WykonajAkcje()
    End Sub

    ''' <summary>Stops the timer and shows the text.</summary>
    Public Sub Timer_Stop(Opis As String)
        _Timer.Stop()
        _Opis.Text = Opis
    End Sub

    ''' <summary>Goes on, if the user switched the automat on.</summary>
    Public Sub Timer_Start()
        If Not _Wlacz.Checked Then Return
        _Timer.Interval = CInt(_Interwal.Value) * 60000
        _Timer.Start()
        _Opis.Text = "następny import o " & Now.AddMinutes(_Interwal.Value).ToString("HH:mm")
    End Sub
End Class
