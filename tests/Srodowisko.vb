<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the SQL Server stand-in in-process, a real pyftpdlib FTP server, folders
''' of this machine, and the program's registry settings pointing at them.
''' </summary>
Public Module Srodowisko

    Public Serwer As SqlServer.Serwer_TDS
    Public Katalog_FTP As String
    Public Port_FTP As Integer
    Private pFTP As Process
    Private pWM As Process
    Public Katalog As String

    Public Function Wolny_Port() As Integer
        Dim pL As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        pL.Start()
        Wolny_Port = CType(pL.LocalEndpoint, Net.IPEndPoint).Port
        pL.Stop()
    End Function

    ''' <summary>
    ''' A new stand-in (no objects created yet) and the connection to it kept in the registry.
    ''' </summary>
    Public Sub Nowy_Serwer()
        If Serwer IsNot Nothing Then Serwer.Zatrzymaj()
        Serwer = New SqlServer.Serwer_TDS(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dane.txt"))
        Serwer.Start(0)
        Dim pDane() As String = {"127.0.0.1," & Serwer.Port, "Optima", "jk", "jk"}
        For i As Integer = 0 To 3
            JK_Rejestry.Rejestr_Zapisz(Module_JK_Tabele.Nazwy_Polaczenia(i), pDane(i), False)
        Next
    End Sub

    ''' <summary>
    ''' A window manager (openbox) on the tests' display, for minimizing and restoring windows.
    ''' </summary>
    Public Sub Uruchom_Menedzer_Okien()
        If pWM IsNot Nothing Then Exit Sub
        pWM = Process.Start(New ProcessStartInfo("openbox") With {.UseShellExecute = False})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not pWM.HasExited Then pWM.Kill()
        Threading.Thread.Sleep(2000)
    End Sub

    Public Sub Uruchom_FTP()
        If pFTP IsNot Nothing AndAlso Not pFTP.HasExited Then Exit Sub
        Katalog_FTP = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jk_ftp_" & Guid.NewGuid.ToString("N"))).FullName
        Port_FTP = Wolny_Port()
        pFTP = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port_FTP & " -w -d " & Katalog_FTP & " -u jk -P haslo") With {.UseShellExecute = False})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not pFTP.HasExited Then pFTP.Kill()
        For i As Integer = 1 To 100
            Try
                Using pK As New Net.Sockets.TcpClient("127.0.0.1", Port_FTP)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fresh folders, the stand-in and the FTP server, and every setting pointing at them.
    ''' </summary>
    Public Sub Przygotuj(Optional ByVal _Sciezka_Grupy As String = "GRUPA GŁÓWNA\Rośliny\Kwiaty")
        If Serwer Is Nothing Then Nowy_Serwer()
        Uruchom_FTP()
        For Each pPlik As String In Directory.GetFiles(Katalog_FTP)
            File.Delete(pPlik)
        Next
        Katalog = Path.Combine(Path.GetTempPath(), "jk_" & Guid.NewGuid.ToString("N"))
        For Each pNazwa As String In {"Katalog na dysku", "Katalog wysłanych na dysku", "Katalog LOG na dysku", "Ścieżka do plików LOG"}
            JK_Rejestry.Rejestr_Zapisz(pNazwa, Directory.CreateDirectory(Path.Combine(Katalog, pNazwa.Split(" "c)(1))).FullName, False)
        Next
        Dim pPar(,) As Object = {{"Adres FTP", "ftp://127.0.0.1:" & Port_FTP}, {"Użytkownik FTP", "jk"}, {"Hasło FTP", "haslo"}, {"FTP active <Tak/Nie>", "Nie"},
                                      {"FTP Timeout (ms)", "20000"}, {"Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", "1"},
                                      {"Pomijaj towary z wagą = 0 <Tak/Nie>", "Tak"}, {"Czy wysyłać również z grupy startowej <Tak/Nie>", "Nie"},
                                      {"ID sklepu do eksportu", "1"}, {"Numer ceny brutto", "5"}, {"Numer ceny netto", "1"},
                                      {"Ścieżka startowa grupy do wysyłki (np. GRUPA GŁÓWNA\Rośliny\Kwiaty)", _Sciezka_Grupy}, {"Interwal", "60"}, {"Automat", 0}}
        For i As Integer = 0 To pPar.GetUpperBound(0)
            JK_Rejestry.Rejestr_Zapisz(pPar(i, 0), pPar(i, 1), False)
        Next
    End Sub

    ''' <summary>
    ''' Form1 as the program starts it: constructed, then shown (Load).
    ''' </summary>
    Public Function Otworz_Form1() As JK_Eksport_WooCommerce.Form1
        Dim pForm As New JK_Eksport_WooCommerce.Form1
        pForm.Show()
        Application.DoEvents()
        Return pForm
    End Function

    Public Function Tekst_Plikow(ByVal _Katalog As String) As String
        Return String.Join(vbLf, Directory.GetFiles(_Katalog).OrderBy(Function(p) p).Select(Function(p) File.ReadAllText(p)))
    End Function

End Module
