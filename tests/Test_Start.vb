''' <summary>
''' Checks that the first start creates the three database objects and shows the window, tray icon
''' and status, and that a second start creates nothing again.
''' </summary>
Public Class Test_Start

    <Fact>
    Public Sub Start_tworzy_obiekty_bazy_raz_i_otwiera_okno()
        ' A fresh server makes Obiekty start empty.
        Nowy_Serwer()
        Przygotuj()
        Using pForm = Otworz_Form1()
            Assert.Equal({"JK_Dostepne_MagTwr", "JK_fnTwrGrupy_WooCommerce", "JK_TwrGrupyView_WooCommerce"}, Serwer.Obiekty.ToArray)
            Assert.True(pForm.Visible)
            Assert.True(pForm.NotifyIcon1.Visible)
            Assert.Equal("Oczekiwanie na eksport...", pForm.TSL_Status.Text)
        End Using
        ' Skip limits the check to commands sent during the second opening.
        Dim pPolecen As Integer = Serwer.Polecenia.Count
        Using pForm = Otworz_Form1()
            Assert.Equal(3, Serwer.Obiekty.Count)
            Assert.DoesNotContain(Serwer.Polecenia.Skip(pPolecen), Function(p) p.TrimStart.StartsWith("CREATE", StringComparison.OrdinalIgnoreCase))
        End Using
    End Sub

End Class
