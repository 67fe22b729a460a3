<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class Form_Polaczenie
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Label1 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label3 = New System.Windows.Forms.Label()
        Label4 = New System.Windows.Forms.Label()
        TB_Serwer = New System.Windows.Forms.TextBox()
        TB_Baza = New System.Windows.Forms.TextBox()
        TB_Uzytkownik = New System.Windows.Forms.TextBox()
        TB_Haslo = New System.Windows.Forms.TextBox()
        Label_Blad = New System.Windows.Forms.Label()
        Button_OK = New System.Windows.Forms.Button()
        Button_Anuluj = New System.Windows.Forms.Button()
        SuspendLayout()
        ' 
        ' Label1 .. Label4
        ' 
        Label1.Location = New System.Drawing.Point(12, 15)
        Label1.AutoSize = True
        Label1.Text = "Serwer SQL"
        Label2.Location = New System.Drawing.Point(12, 41)
        Label2.AutoSize = True
        Label2.Text = "Baza danych"
        Label3.Location = New System.Drawing.Point(12, 67)
        Label3.AutoSize = True
        Label3.Text = "Użytkownik"
        Label4.Location = New System.Drawing.Point(12, 93)
        Label4.AutoSize = True
        Label4.Text = "Hasło"
        ' 
        ' TB_Serwer, TB_Baza, TB_Uzytkownik, TB_Haslo
        ' 
        TB_Serwer.Location = New System.Drawing.Point(128, 12)
        TB_Serwer.Name = "TB_Serwer"
        TB_Serwer.Size = New System.Drawing.Size(220, 20)
        TB_Baza.Location = New System.Drawing.Point(128, 38)
        TB_Baza.Name = "TB_Baza"
        TB_Baza.Size = New System.Drawing.Size(220, 20)
        TB_Uzytkownik.Location = New System.Drawing.Point(128, 64)
        TB_Uzytkownik.Name = "TB_Uzytkownik"
        TB_Uzytkownik.Size = New System.Drawing.Size(220, 20)
        TB_Haslo.Location = New System.Drawing.Point(128, 90)
        TB_Haslo.Name = "TB_Haslo"
        TB_Haslo.PasswordChar = "*"c
        TB_Haslo.Size = New System.Drawing.Size(220, 20)
        ' 
        ' Label_Blad
        ' 
        Label_Blad.ForeColor = System.Drawing.Color.DarkRed
        Label_Blad.Location = New System.Drawing.Point(12, 118)
        Label_Blad.Name = "Label_Blad"
        Label_Blad.Size = New System.Drawing.Size(336, 40)
        ' 
        ' Button_OK, Button_Anuluj
        ' 
        Button_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Button_OK.Location = New System.Drawing.Point(192, 164)
        Button_OK.Name = "Button_OK"
        Button_OK.Size = New System.Drawing.Size(75, 23)
        Button_OK.Text = "Połącz"
        Button_Anuluj.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Button_Anuluj.Location = New System.Drawing.Point(273, 164)
        Button_Anuluj.Name = "Button_Anuluj"
        Button_Anuluj.Size = New System.Drawing.Size(75, 23)
        Button_Anuluj.Text = "Anuluj"
        ' 
        ' Form_Polaczenie
        ' 
        AcceptButton = Button_OK
        CancelButton = Button_Anuluj
        ClientSize = New System.Drawing.Size(360, 199)
        Controls.AddRange(New System.Windows.Forms.Control() {Label1, Label2, Label3, Label4, TB_Serwer, TB_Baza, TB_Uzytkownik, TB_Haslo, Label_Blad, Button_OK, Button_Anuluj})
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "Form_Polaczenie"
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "Połączenie z bazą danych"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TB_Serwer As System.Windows.Forms.TextBox
    Friend WithEvents TB_Baza As System.Windows.Forms.TextBox
    Friend WithEvents TB_Uzytkownik As System.Windows.Forms.TextBox
    Friend WithEvents TB_Haslo As System.Windows.Forms.TextBox
    Friend WithEvents Label_Blad As System.Windows.Forms.Label
    Friend WithEvents Button_OK As System.Windows.Forms.Button
    Friend WithEvents Button_Anuluj As System.Windows.Forms.Button
End Class
