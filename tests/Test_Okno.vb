''' <summary>
''' Checks Form1's timing and window behaviour. The tests cover the export interval surviving a
''' restart, and CheckBox_Automat switching Timer1, GroupBox1 and the "Automat" registry value. They
''' also cover the countdown starting an export, and minimizing to the tray with restore by
''' double-click. Czekaj pumps messages on the test thread, so timer ticks and window events can
''' fire while a test waits.
''' </summary>
Public Class Test_Okno

    <Fact>
    Public Sub Interwal_zapisany_wraca_przy_nastepnym_starcie()
        Przygotuj()
        Using pForm = Otworz_Form1()
            pForm.NumericUpDown1.Value = 15
            Assert.Equal(15L, pForm.__czas)
            Assert.Equal("Kojejny eksport za 15 min.", pForm.Label_kolejne.Text)
        End Using
        ' A second form reads back 15, so the value changed in the first was saved.
        Using pForm = Otworz_Form1()
            Assert.Equal(15D, pForm.NumericUpDown1.Value)
        End Using
    End Sub

    <Fact>
    Public Sub Automat_wlacza_i_wylacza_timer_i_wraca_po_starcie()
        Przygotuj()
        Using pForm = Otworz_Form1()
            pForm.CheckBox_Automat.Checked = True
            ' The setting is stored as the number 1 or 0, not as text.
            Assert.Equal(1, JK_Rejestry.Rejestr_Odczytaj("Automat", False))
            Assert.True(pForm.Timer1.Enabled And pForm.GroupBox1.Enabled)
        End Using
        Using pForm = Otworz_Form1()
            Assert.True(pForm.CheckBox_Automat.Checked And pForm.Timer1.Enabled)
            pForm.CheckBox_Automat.Checked = False
            Assert.Equal(0, JK_Rejestry.Rejestr_Odczytaj("Automat", False))
            Assert.False(pForm.Timer1.Enabled Or pForm.GroupBox1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Odliczanie_do_zera_uruchamia_eksport_i_zaczyna_od_nowa()
        Przygotuj()
        JK_Rejestry.Rejestr_Zapisz("Automat", 1, False)
        Using pForm = Otworz_Form1()
            ' A counter of 2 with 50 ms ticks runs out quickly; after the export the range 50 to
            ' 59 shows it restarted near the Interwal value of 60.
            pForm.__czas = 2
            pForm.Timer1.Interval = 50
            Czekaj(Function() File.Exists(Path.Combine(Katalog_FTP, "Eksport_.xml")), 30)
            pForm.Timer1.Enabled = False
            Assert.True(File.Exists(Path.Combine(Katalog_FTP, "Eksport_.xml")))
            Assert.InRange(pForm.__czas, 50L, 59L)
        End Using
    End Sub

    ''' <summary>
    ''' Polls every 10 ms while pumping messages, and ends silently on timeout, leaving the
    ''' following Assert to report failure; with a condition that is always False it simply pumps
    ''' for the given seconds.
    ''' </summary>
    Private Sub Czekaj(ByVal _Warunek As Func(Of Boolean), Optional ByVal _Sekundy As Integer = 10)
        Dim pKoniec As Date = Now.AddSeconds(_Sekundy)
        Do Until _Warunek() OrElse Now > pKoniec
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub Minimalizacja_chowa_przycisk_a_dwuklik_ikony_przywraca()
        Przygotuj()
        ' Minimize and restore need openbox running on the display.
        Uruchom_Menedzer_Okien()
        Using pForm = Otworz_Form1()
            pForm.WindowState = FormWindowState.Minimized
            Czekaj(Function() Not pForm.ShowInTaskbar)
            Assert.False(pForm.ShowInTaskbar)
            Czekaj(Function() False, 1)

            ' OnMouseDoubleClick is non-public, so reflection raises the tray icon's double-click
            ' as a user would.
            GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(pForm.NotifyIcon1, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
            Czekaj(Function() Form.ActiveForm Is pForm)
            Assert.Equal(FormWindowState.Normal, pForm.WindowState)
            Assert.Same(pForm, Form.ActiveForm)
        End Using
    End Sub

End Class
