''' <summary>
''' Plik LOG biblioteki: JK_LOG_[data].txt w katalogu zapisanym w rejestrze pod podaną nazwą, albo
''' w katalogu programu, gdy tej wartości nie ma.
''' </summary>
Public Module Module_LOG

    Public writeFileLOG As System.IO.TextWriter

    Private pPlikLOG As String = ""

    Public Sub LOG_Zapisz_do_LOGu(ByVal _Tekst As String, ByVal _Modul As String, ByVal _Nazwa_Katalogu_W_Rejestrze As String)
        Dim pKatalog As Object = JK_Rejestry.Rejestr_Odczytaj(_Nazwa_Katalogu_W_Rejestrze, False)
        If pKatalog Is Nothing OrElse pKatalog.ToString.Trim = "" Then pKatalog = Application.StartupPath
        Dim pPlik As String = System.IO.Path.Combine(pKatalog.ToString.Trim, "JK_LOG_" & Format(Now, "yyyyMMdd") & ".txt")

        If writeFileLOG Is Nothing OrElse pPlik <> pPlikLOG Then
            If writeFileLOG IsNot Nothing Then writeFileLOG.Close()
            writeFileLOG = New System.IO.StreamWriter(pPlik, True)
            pPlikLOG = pPlik
        End If

        writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & IIf(_Modul = "", "", _Modul & " ; ") & _Tekst)
    End Sub

End Module
