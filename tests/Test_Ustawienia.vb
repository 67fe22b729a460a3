''' <summary>
''' Covers the options dialog, default values for parameters, and the autostart entry under Run in
''' the current user's registry.
''' </summary>
Public Class Test_Ustawienia

    ''' <summary>
    ''' Opens Opcje > Ustawienia as the user does; while the dialog is up, edits it and clicks the button.
    ''' </summary>
    Private Sub Ustawienia(ByVal _Form As JK_Eksport_WooCommerce.Form1, ByVal _Przycisk As String)
        ' TSMI_Ustawienia.PerformClick returns only once the dialog closes, so the edits run from
        ' a timer tick pumped by the dialog; the tick stops the timer first so it fires once.
        Dim pTimer As New Timer With {.Interval = 100}
        AddHandler pTimer.Tick, Sub()
                                    pTimer.Stop()
                                    Dim pOpcje As Form = _Form._Form_Opcje
                                    ' Controls carry the setting names; Find searches nested
                                    ' containers, and Single demands exactly one match.
                                    pOpcje.Controls.Find("Adres FTP", True).Single.Text = "ftp://127.0.0.1:2999"
                                    CType(pOpcje.Controls.Find("FTP active <Tak/Nie>", True).Single, ComboBox).SelectedItem = "Tak"
                                    CType(pOpcje.Controls.Find(_Przycisk, True).Single, Button).PerformClick()
                                End Sub
        pTimer.Start()
        _Form.TSMI_Ustawienia.PerformClick()
    End Sub

    <Fact>
    Public Sub Ustawienia_OK_zapisuje_Anuluj_porzuca()
        Przygotuj()
        Using pForm = Otworz_Form1()
            Dim pAdres As String = JK_Rejestry.Rejestr_Odczytaj("Adres FTP", False)
            ' Cancel must leave both edited settings as Przygotuj wrote them.
            Ustawienia(pForm, "Button_Anuluj")
            Assert.Equal(pAdres, JK_Rejestry.Rejestr_Odczytaj("Adres FTP", False))
            Assert.Equal("Nie", JK_Rejestry.Rejestr_Odczytaj("FTP active <Tak/Nie>", False))

            Ustawienia(pForm, "Button_OK")
            Assert.Equal("ftp://127.0.0.1:2999", JK_Rejestry.Rejestr_Odczytaj("Adres FTP", False))
            Assert.Equal("Tak", JK_Rejestry.Rejestr_Odczytaj("FTP active <Tak/Nie>", False))
            ' A setting left untouched in the dialog keeps its value after OK.
            Assert.Equal("Tak", JK_Rejestry.Rejestr_Odczytaj("Pomijaj towary z wagą = 0 <Tak/Nie>", False))
            ' Panel_Parametry must hold 17 editing controls, text boxes and combo boxes together.
            Assert.Equal(17, pForm._Form_Opcje.Controls.Find("Panel_Parametry", True).Single.Controls.OfType(Of TextBoxBase).Count +
                             pForm._Form_Opcje.Controls.Find("Panel_Parametry", True).Single.Controls.OfType(Of ComboBox).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddNew_zostawia_zapisana_wartosc_a_brakujacej_daje_domyslna()
        Przygotuj()
        ' The value is written before the form opens; starting the form must not replace it with a
        ' default.
        JK_Rejestry.Rejestr_Zapisz("Kod magazynu do wysyłki", "MAG2", False)
        Using pForm = Otworz_Form1()
            Assert.Equal("MAG2", JK_Rejestry.Rejestr_Odczytaj("Kod magazynu do wysyłki", False))
        End Using
        ' A fresh GUID name guarantees no stored value, so AddNew must write its default.
        Dim pNazwa As String = "Test " & Guid.NewGuid.ToString("N")
        JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, pNazwa, "domyślna")
        Assert.Equal("domyślna", JK_Rejestry.Rejestr_Odczytaj(pNazwa, False))
    End Sub

    ''' <summary>
    ''' The program's entry under Run, found by its value (the program's path).
    ''' </summary>
    Private Function Jest_W_Run() As Boolean
        ' CreateSubKey opens the key or creates it when absent; entries are matched by their
        ' quoted executable path, whatever their value name.
        Using pRun = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
            Return pRun.GetValueNames.Any(Function(n) pRun.GetValue(n) = Chr(34) & Application.ExecutablePath & Chr(34))
        End Using
    End Function

    <Fact>
    Public Sub Autostart_wlacza_i_wylacza()
        Przygotuj()
        Using pForm = Otworz_Form1()
            ' Clears any entry left from earlier runs so the test starts with autostart off.
            If pForm.TSMI_AutoStart.Checked Then pForm.TSMI_AutoStart.PerformClick()
            Assert.False(Jest_W_Run())
            pForm.TSMI_AutoStart.PerformClick()
            Assert.True(Jest_W_Run())
            Assert.True(pForm.TSMI_AutoStart.Checked)
            pForm.TSMI_AutoStart.PerformClick()
            Assert.False(Jest_W_Run())
            Assert.False(pForm.TSMI_AutoStart.Checked)
        End Using
    End Sub

End Class
