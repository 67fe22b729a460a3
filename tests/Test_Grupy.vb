''' <summary>
''' Checks group handling two ways: through the form's group-file button, and by calling Grupy_Class
''' directly on the CDN.TwrGrupy rows served by Serwer. Together the tests show that path matching
''' ignores letter case. They also cover how the recursion flag and Czy_Wysylac_Z_Grupy_Top widen
''' the result, how paths built from codes differ from those built from names, and which product IDs
''' each choice returns.
''' </summary>
Public Class Test_Grupy

    <Fact>
    Public Sub Plik_grup_z_grupami_pod_sciezka_trafia_na_FTP()
        Przygotuj("GRUPA GŁÓWNA\Rośliny")
        Using pForm = Otworz_Form1()
            pForm.Button_Generuj_Grupy.PerformClick()
        End Using

        Dim pXml As String = File.ReadAllText(Path.Combine(Katalog_FTP, "Eksport_Grupy_.xml"))
        ' Every group under Rośliny appears, in ascending ID order, and the start group Rośliny
        ' itself is not among them.
        Assert.Equal({"2", "3", "4", "5"}, Text.RegularExpressions.Regex.Matches(pXml, "<ID>(\d+)</ID>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray)
        ' The path is written in the stored spelling "Grupa Główna" although the setting is upper
        ' case, and each element sits on its own line with a two-space step of indent.
        Assert.Contains("  <Grupa>" & vbNewLine & "    <ID>3</ID>" & vbNewLine & "    <ParentID>2</ParentID>" & vbNewLine &
                        "    <Sciezka><![CDATA[Grupa Główna\Rośliny\Kwiaty\Róże]]></Sciezka>" & vbNewLine &
                        "    <Kod><![CDATA[ROZE]]></Kod>" & vbNewLine & "    <Nazwa><![CDATA[Róże]]></Nazwa>" & vbNewLine & "  </Grupa>", pXml)
        Assert.True(File.Exists(Path.Combine(Katalog, "wysłanych", "Eksport_Grupy_.xml")))
        Assert.Empty(Directory.GetFiles(Path.Combine(Katalog, "na")))
    End Sub

    ''' <summary>
    ''' Sorted so the asserts do not depend on the order in which groups are returned.
    ''' </summary>
    Private Function ID(ByVal _Grupy As IEnumerable(Of JK_Struktury.Grupy_Class.Grupa)) As Integer()
        Return _Grupy.Select(Function(g) g.ID).OrderBy(Function(i) i).ToArray
    End Function

    <Fact>
    Public Sub Sciezki_grup_wielkosc_liter_grupa_startowa_poziomy()
        Przygotuj()
        ' The connection is set before groups are read from the server's tables.
        Module_JK_Tabele.Ustal_Connection(New Form, False, "KB;KP", False)
        Dim pGrupy As New JK_Struktury.Grupy_Class
        pGrupy.Wczytaj_Grupy_Z_Tabeli("CDN.TwrGrupy", "TwG_GIDTyp = -16 and TwG_GrOTyp = -16", "TwG_TwGID", "TwG_GIDNumer", "TwG_GrONumer", "TwG_Kod", "TwG_Nazwa")

        ' Mixed-case path still matches; with True, every level below Kwiaty (2) is returned: 3
        ' and 4.
        Assert.Equal({3, 4}, ID(pGrupy.Oddaj_Grupy_By_Sciezka("grupa GŁÓWNA\ROŚLINY\kwiaty", True)))
        Assert.Equal({2, 5}, ID(pGrupy.Oddaj_Grupy_By_Sciezka("Grupa Główna\Rośliny", False)))
        Assert.Equal({2, 3, 4, 5}, ID(pGrupy.Oddaj_Grupy_By_Sciezka("Grupa Główna\Rośliny", True)))
        Assert.Empty(pGrupy.Oddaj_Grupy_By_Sciezka("Grupa Główna\Grzyby", True))
        pGrupy.Czy_Wysylac_Z_Grupy_Top = True
        ' The flag adds Kwiaty (2) itself to its descendants.
        Assert.Equal({2, 3, 4}, ID(pGrupy.Oddaj_Grupy_By_Sciezka("Grupa Główna\Rośliny\Kwiaty", True)))

        pGrupy.Co_Zawiera_Sciezka_Grup = JK_Struktury.Grupy_Class.Co_Zawiera_Sciezka_Grup_Enum.Z_Kodow
        ' Reloaded after the switch, so Sciezka is rebuilt from group codes, e.g. ROZE for group
        ' 3.
        pGrupy.Wczytaj_Grupy_Z_Tabeli("CDN.TwrGrupy", "TwG_GIDTyp = -16 and TwG_GrOTyp = -16", "TwG_TwGID", "TwG_GIDNumer", "TwG_GrONumer", "TwG_Kod", "TwG_Nazwa")
        Assert.Equal("GŁÓWNA\ROSLINY\KWIATY\ROZE", pGrupy.Lista_Grup.Single(Function(g) g.ID = 3).Sciezka)

        ' Products: the start group's own (Stokrotka 4, Tulipan 3 also there) only when asked.
        Dim pTowary = pGrupy.Oddaj_Liste_ID_Towarow_W_Grupach_OPT("GRUPA GŁÓWNA\Rośliny\Kwiaty", JK_Struktury.Grupy_Class.Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw, False, True)
        ' Without the start group, product 4 (only in Kwiaty) is missing, while 3 still appears
        ' through another group.
        Assert.Equal({1, 2, 3, 5, 8, 9}, pTowary.Keys.OrderBy(Function(i) i).ToArray)
        Assert.Equal("1", pTowary(1))
        pTowary = pGrupy.Oddaj_Liste_ID_Towarow_W_Grupach_OPT("GRUPA GŁÓWNA\Rośliny\Kwiaty", JK_Struktury.Grupy_Class.Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw, True, False)
        ' With the third argument True and the fourth False, product 4 joins the list.
        Assert.Equal({1, 2, 3, 4, 5, 8, 9}, pTowary.Keys.OrderBy(Function(i) i).ToArray)
    End Sub

End Class
