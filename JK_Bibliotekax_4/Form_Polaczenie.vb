''' <summary>
''' Okno połączenia z bazą: serwer, baza, użytkownik, hasło.
''' </summary>
Public Class Form_Polaczenie

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' _Dane needs at least four items, in the order server, database, user, password. Oddaj_Dane
    ''' returns them in that order, trimmed except the password.
    ''' </summary>
    Public Sub Ustaw_Dane(ByVal _Dane() As String, ByVal _Blad As String)
        TB_Serwer.Text = _Dane(0)
        TB_Baza.Text = _Dane(1)
        TB_Uzytkownik.Text = _Dane(2)
        TB_Haslo.Text = _Dane(3)
        Label_Blad.Text = _Blad
    End Sub

    Public Function Oddaj_Dane() As String()
        Return New String() {TB_Serwer.Text.Trim, TB_Baza.Text.Trim, TB_Uzytkownik.Text.Trim, TB_Haslo.Text}
    End Function

End Class
