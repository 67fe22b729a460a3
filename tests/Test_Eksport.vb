''' <summary>
''' Exercises the export button end to end. Each test resets folders, the server and the registry
''' through Przygotuj, then writes its own overrides and clicks Button_Eksportuj through Eksportuj.
''' It then inspects the files that reached the FTP folder, the local "na" and "wysłanych" folders,
''' and the LOG text. Overrides win because Eksportuj writes them after Przygotuj.
''' </summary>
Public Class Test_Eksport

    ''' <summary>
    ''' Returns the text of every file in the FTP folder, sorted by name and joined with LF, or an
    ''' empty string when nothing was uploaded; the assertions read it right after the click
    ''' returns.
    ''' </summary>
    Private Function Eksportuj(ByVal _Ustawienia(,) As String) As String
        For i As Integer = 0 To _Ustawienia.GetUpperBound(0)
            JK_Rejestry.Rejestr_Zapisz(_Ustawienia(i, 0), _Ustawienia(i, 1), False)
        Next
        Using pForm = Otworz_Form1()
            pForm.Button_Eksportuj.PerformClick()
        End Using
        Return Tekst_Plikow(Katalog_FTP)
    End Function

    <Fact>
    Public Sub Eksport_wysyla_towary_grupy_na_FTP_i_przenosi_plik()
        Przygotuj("GRUPA GŁÓWNA\Rośliny\Kwiaty")
        ' An empty array writes no overrides, so the Przygotuj settings stand.
        Dim pXml As String = Eksportuj(New String(,) {})

        ' With name mode "1" the uploaded file keeps the fixed name, with no timestamp.
        Assert.True(File.Exists(Path.Combine(Katalog_FTP, "Eksport_.xml")))
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", pXml)
        ' Róże and Tulipany below Kwiaty; Stokrotka (only in Kwiaty itself) is left out.
        Assert.Equal({"Róża czerwona", "Tulipan żółty"}, Text.RegularExpressions.Regex.Matches(pXml, "<Title><!\[CDATA\[(.*?)\]\]>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray)
        ' Prices carry four decimals with a dot, on consecutive CRLF lines with a four-space
        ' indent.
        Assert.Contains("<Price>10.0000</Price>" & vbCrLf & "    <RegularPrice>12.3000</RegularPrice>", pXml)
        ' Polecenia holds the SQL text the server received; Last throws if no command mentions
        ' GenerujWiersz.
        Assert.Contains("top(10)", Serwer.Polecenia.Last(Function(p) p.Contains("GenerujWiersz")))
        ' Folder names come from the second word of each setting name in Przygotuj: "Katalog
        ' wysłanych na dysku" gives "wysłanych" and "Katalog na dysku" gives "na", so a sent file
        ' moves from "na" to "wysłanych".
        Assert.Equal({"Eksport_.xml"}, Directory.GetFiles(Path.Combine(Katalog, "wysłanych")).Select(Function(p) Path.GetFileName(p)).ToArray)
        Assert.Empty(Directory.GetFiles(Path.Combine(Katalog, "na")))
        Assert.Contains("Zakończono eksport danych.Eksport przebiegł pomyślnie.", Tekst_Plikow(Path.Combine(Katalog, "LOG")))
    End Sub

    <Theory>
    <InlineData("Tak", "1")>
    <InlineData("Nie", "2")>
    Public Sub Waga_0_i_nazwa_pliku(ByVal _Pomijaj As String, ByVal _Nazwa As String)
        ' The start path is Róże itself, and the override below includes the start group, so
        ' Róże's own products are exported.
        Przygotuj("GRUPA GŁÓWNA\Rośliny\Kwiaty\Róże")
        Dim pXml As String = Eksportuj(New String(,) {{"Pomijaj towary z wagą = 0 <Tak/Nie>", _Pomijaj}, {"Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", _Nazwa},
                                                      {"Czy wysyłać również z grupy startowej <Tak/Nie>", "Tak"}})

        Assert.Equal(_Pomijaj = "Nie", pXml.Contains("Róża biała"))
        Assert.Contains("Róża czerwona", pXml)
        ' Single fails unless exactly one file was uploaded.
        Dim pPlik As String = Path.GetFileName(Directory.GetFiles(Katalog_FTP).Single)
        Assert.Matches(IIf(_Nazwa = "1", "^Eksport_\.xml$", "^Eksport_\d{4}-\d\d-\d\d_\d\d\.\d\d\.\d\d\.xml$"), pPlik)
    End Sub

    <Fact>
    Public Sub Nieznana_grupa_nie_daje_pliku_a_LOG_to_mowi()
        Przygotuj("GRUPA GŁÓWNA\Nie ma takiej")
        Assert.Equal("", Eksportuj(New String(,) {}))
        ' Flushed first so buffered log lines are on disk before the "do" folder ("Ścieżka do
        ' plików LOG") is read.
        Module_LOG.writeFileLOG.Flush()
        Assert.Contains("brak danych do wysyłki (Rows.Count = 0)", Tekst_Plikow(Path.Combine(Katalog, "do")))
        Assert.Contains("Brak danych do eksportu.", Tekst_Plikow(Path.Combine(Katalog, "LOG")))
    End Sub

    <Fact>
    Public Sub Blad_FTP_zostawia_plik_na_nastepny_raz()
        Przygotuj()
        Eksportuj(New String(,) {{"Hasło FTP", "zle"}})
        ' A rejected login leaves the file waiting in "na".
        Assert.True(File.Exists(Path.Combine(Katalog, "na", "Eksport_.xml")))
        Assert.Matches("Eksport z błędami! \[/?Eksport_\.xml\]", Tekst_Plikow(Path.Combine(Katalog, "LOG")))

        ' The second run uses name mode 2 yet expects the fixed name on FTP, so the file left
        ' behind by the failed run is sent this time.
        Eksportuj(New String(,) {{"Hasło FTP", "haslo"}, {"Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", "2"}})
        Assert.True(File.Exists(Path.Combine(Katalog_FTP, "Eksport_.xml")))
    End Sub

End Class
