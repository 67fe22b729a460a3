''' <summary>
''' Okno bazowe programów: menu Opcje (Ustawienia, autostart) u góry i pasek stanu na dole.
''' Paski, status, pasek postępu i autostart są ukryte; okno pochodne pokazuje to, czego używa.
''' </summary>
Public Class Form_Pusta

    Private Const Klucz_Run As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    ''' <summary>
    ''' Okno ustawień (parametry z JK_Module1.MyApp_Par_Dodatkowe).
    ''' </summary>
    Public _Form_Opcje As New Form_Opcje

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form_Pusta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Using pKlucz As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz_Run)
            TSMI_AutoStart.Checked = pKlucz.GetValue(Application.ProductName) IsNot Nothing
        End Using
    End Sub

    Private Sub TSMI_Ustawienia_Click(sender As Object, e As EventArgs) Handles TSMI_Ustawienia.Click
        _Form_Opcje.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Wpisuje program do uruchamianych z systemem albo go z nich usuwa.
    ''' </summary>
    Private Sub TSMI_AutoStart_Click(sender As Object, e As EventArgs) Handles TSMI_AutoStart.Click
        Using pKlucz As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz_Run)
            If pKlucz.GetValue(Application.ProductName) Is Nothing Then
                pKlucz.SetValue(Application.ProductName, Chr(34) & Application.ExecutablePath & Chr(34))
            Else
                pKlucz.DeleteValue(Application.ProductName)
            End If
            TSMI_AutoStart.Checked = pKlucz.GetValue(Application.ProductName) IsNot Nothing
        End Using
    End Sub

End Class
