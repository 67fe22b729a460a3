''' <summary>
''' Keeps two kinds of program data: extra parameters, each given a registry default once, and a
''' tree of product groups flattened into path strings. For the groups,
''' Oddaj_Liste_ID_Towarow_W_Grupach_OPT first stores the path mode and the top flag in the shared
''' fields. It then reloads Lista_Grup through Wczytaj_Grupy_Z_Tabeli, which walks down from the
''' root with Dodaj_Grupe, takes the groups under the path from Oddaj_Grupy_By_Sciezka and keeps the
''' products linked to them. Paths are built with Co_Zawiera_Sciezka_Grup and Separator_Grup as they
''' stand at load time, so changing either needs a reload before path lookups match.
''' </summary>
Public Class JK_Struktury

    ''' <summary>
    ''' Parametry dodatkowe programu: lista w kolejności dodania i wartości w rejestrze.
    ''' </summary>
    Public Class MyApp_Par_Dodatkowe_Class

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                Pole_Tekstowe
                Lista_Rozwijana
            End Enum

            Public Rejestr_HKLM As Boolean
            Public Nazwa As String
            Public Grupa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Wartosci() As String
        End Class

        ''' <summary>
        ''' Order comes from the first AddNew of each name, and a later AddNew of the same name
        ''' replaces the entry in place. For example, A, then B, then A again leaves A, B with the
        ''' newer A.
        ''' </summary>
        Public Lista As New List(Of Par_Dodatkowy)

        ''' <summary>
        ''' Dodaje parametr (ten sam parametr dodany ponownie zastępuje poprzedni) i zapisuje wartość
        ''' domyślną w rejestrze, gdy parametr nie ma jeszcze wartości; zapisana wartość zostaje.
        ''' </summary>
        Public Sub AddNew(ByVal _HKLM As Boolean, ByVal _Nazwa As String, ByVal _Wartosc_Domyslna As String, Optional ByVal _Grupa As String = "",
                          Optional ByVal _Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Pole_Tekstowe,
                          Optional ByVal _Wartosci() As String = Nothing)
            ' A Nothing list becomes an empty array, so Form_Opcje can always pass Wartosci to
            ' Items.AddRange.
            Dim pPar As New Par_Dodatkowy With {.Rejestr_HKLM = _HKLM, .Nazwa = _Nazwa, .Grupa = _Grupa,
                                                .Typ = _Typ, .Wartosci = IIf(_Wartosci Is Nothing, New String() {}, _Wartosci)}
            Dim pIndeks As Integer = Lista.FindIndex(Function(p) p.Nazwa = _Nazwa)
            If pIndeks >= 0 Then Lista(pIndeks) = pPar Else Lista.Add(pPar)

            ' The check uses the hive of this call, so re-adding a name with another _HKLM writes
            ' the default there if it is missing.
            If Not JK_Rejestry.Rejestr_Czy_jest(_Nazwa, _HKLM) Then JK_Rejestry.Rejestr_Zapisz(_Nazwa, _Wartosc_Domyslna, _HKLM)
        End Sub

    End Class

    ''' <summary>
    ''' Drzewo grup towarowych. Ścieżka grupy to nazwy (albo kody) od korzenia do grupy, złączone
    ''' separatorem, np. "Grupa Główna\Rośliny\Kwiaty".
    ''' </summary>
    Public Class Grupy_Class

        Public Enum Co_Zawiera_Sciezka_Grup_Enum
            Z_Nazw
            Z_Kodow
        End Enum

        ''' <summary>
        ''' Separator kolumn listy z Oddaj_Liste_ID_Towarow_W_Grupach_OPT; lista ma jedną kolumnę (ID).
        ''' </summary>
        Public Enum _Separator_Kolumn_Enum
            Brak
            Tabulator
        End Enum

        Public Class Grupa
            ''' <summary>
            ''' Wczytaj_Grupy_Z_Tabeli fills ID from _Kolumna_Numer, not _Kolumna_ID, so parents and
            ''' children are matched by number. The ID column only picks out the root.
            ''' </summary>
            Public ID As Integer
            Public ParentID As Integer
            Public Sciezka As String
            Public Kod As String
            Public Nazwa As String
        End Class

        Public Separator_Grup As String = "\"
        Public Co_Zawiera_Sciezka_Grup As Co_Zawiera_Sciezka_Grup_Enum = Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw
        Public Czy_Wysylac_Z_Grupy_Top As Boolean = False

        Public Lista_Grup As New List(Of Grupa)

        ''' <summary>
        ''' Wczytuje drzewo od korzenia (wiersz z _Kolumna_ID = 0); rodzicem grupy jest grupa, której
        ''' numer (_Kolumna_Numer) jest numerem rodzica grupy (_Kolumna_Numer_Rodzica).
        ''' </summary>
        Public Sub Wczytaj_Grupy_Z_Tabeli(ByVal _Tabela As String, ByVal _Warunek As String, ByVal _Kolumna_ID As String, ByVal _Kolumna_Numer As String,
                                          ByVal _Kolumna_Numer_Rodzica As String, ByVal _Kolumna_Kod As String, ByVal _Kolumna_Nazwa As String)
            Lista_Grup.Clear()
            Dim pDT As DataTable = Module_JK_Tabele.Tabela_Select(_Kolumna_ID & ", " & _Kolumna_Numer & ", " & _Kolumna_Numer_Rodzica & ", " & _Kolumna_Kod & ", " & _Kolumna_Nazwa,
                                                                  _Tabela, _Warunek, "", False, 0)
            Dim pGrupy As New List(Of Grupa)
            Dim pKorzen As Grupa = Nothing
            For Each pRow As DataRow In pDT.Rows
                Dim pGrupa As New Grupa With {.ID = pRow(1), .ParentID = pRow(2), .Kod = ("" & pRow(3)).Trim, .Nazwa = ("" & pRow(4)).Trim}
                ' With several ID-0 rows, the last one is the root and the others are dropped. The
                ' root is kept out of pGrupy, so a root naming itself as parent is not visited
                ' twice.
                If CInt(pRow(0)) = 0 Then pKorzen = pGrupa Else pGrupy.Add(pGrupa)
            Next
            ' Without a root, Lista_Grup stays empty, and groups not reachable from the root never
            ' enter it.
            If pKorzen IsNot Nothing Then Dodaj_Grupe(pKorzen, "", pGrupy)
        End Sub

        Private Sub Dodaj_Grupe(ByVal _Grupa As Grupa, ByVal _Sciezka_Rodzica As String, ByVal _Grupy As List(Of Grupa))
            Dim pCzlon As String = IIf(Co_Zawiera_Sciezka_Grup = Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw, _Grupa.Nazwa, _Grupa.Kod)
            _Grupa.Sciezka = IIf(_Sciezka_Rodzica = "", pCzlon, _Sciezka_Rodzica & Separator_Grup & pCzlon)
            Lista_Grup.Add(_Grupa)
            ' The walk is depth first, so in Lista_Grup each group comes before its subgroups.
            For Each pDziecko As Grupa In _Grupy.Where(Function(g) g.ParentID = _Grupa.ID)
                Dodaj_Grupe(pDziecko, _Grupa.Sciezka, _Grupy)
            Next
        End Sub

        ''' <summary>
        ''' Grupy pod grupą o tej ścieżce (wielkość liter bez znaczenia): wszystkie poziomy albo tylko
        ''' pierwszy, z samą grupą startową, gdy Czy_Wysylac_Z_Grupy_Top.
        ''' </summary>
        Public Function Oddaj_Grupy_By_Sciezka(ByVal _Sciezka As String, ByVal _Wszystkie_Poziomy As Boolean) As Grupa()
            ' Paths are compared after trimming the argument. When siblings share a name, and so a
            ' path, the first one in Lista_Grup wins.
            Dim pStart As Grupa = Lista_Grup.FirstOrDefault(Function(g) String.Equals(g.Sciezka, _Sciezka.Trim, StringComparison.CurrentCultureIgnoreCase))
            Dim pWynik As New List(Of Grupa)
            If pStart Is Nothing Then Return pWynik.ToArray
            If Czy_Wysylac_Z_Grupy_Top Then pWynik.Add(pStart)
            Dodaj_Podgrupy(pStart, _Wszystkie_Poziomy, pWynik)
            Return pWynik.ToArray
        End Function

        Private Sub Dodaj_Podgrupy(ByVal _Grupa As Grupa, ByVal _Wszystkie_Poziomy As Boolean, ByVal _Wynik As List(Of Grupa))
            ' The IsNot test stops a group listed as its own parent from adding itself and
            ' recursing, such as a root whose parent number equals its number.
            For Each pGrupa As Grupa In Lista_Grup.Where(Function(g) g.ParentID = _Grupa.ID AndAlso g IsNot _Grupa)
                _Wynik.Add(pGrupa)
                ' For A with child B and grandchild C, all levels give B, C and the first level
                ' gives B. With Czy_Wysylac_Z_Grupy_Top, A comes first.
                If _Wszystkie_Poziomy Then Dodaj_Podgrupy(pGrupa, True, _Wynik)
            Next
        End Sub

        ''' <summary>
        ''' ID towarów z grup pod ścieżką (z drzewa grup Optimy, CDN.TwrGrupy). Klucz: ID towaru;
        ''' wartość: ID jako tekst.
        ''' </summary>
        Public Function Oddaj_Liste_ID_Towarow_W_Grupach_OPT(ByVal _Sciezka As String, ByVal _Co_Zawiera As Co_Zawiera_Sciezka_Grup_Enum,
                                                             ByVal _Czy_Z_Grupy_Top As Boolean, ByVal _Wszystkie_Poziomy As Boolean,
                                                             Optional ByVal _Separator As _Separator_Kolumn_Enum = _Separator_Kolumn_Enum.Brak) As Dictionary(Of Integer, String)
            Co_Zawiera_Sciezka_Grup = _Co_Zawiera
            Czy_Wysylac_Z_Grupy_Top = _Czy_Z_Grupy_Top
            Wczytaj_Grupy_Z_Tabeli("CDN.TwrGrupy", "TwG_GIDTyp = -16 and TwG_GrOTyp = -16", "TwG_TwGID", "TwG_GIDNumer", "TwG_GrONumer", "TwG_Kod", "TwG_Nazwa")
            Dim pGrupy As New HashSet(Of Integer)(Oddaj_Grupy_By_Sciezka(_Sciezka, _Wszystkie_Poziomy).Select(Function(g) g.ID))

            Dim pWynik As New Dictionary(Of Integer, String)
            ' Each row links a product number in the first column to a group number, which is what
            ' Grupa.ID holds.
            Dim pDT As DataTable = Module_JK_Tabele.Tabela_Select("TwG_GIDNumer, TwG_GrONumer", "CDN.TwrGrupy", "TwG_GIDTyp = 16", "TwG_GIDNumer", False, 0)
            For Each pRow As DataRow In pDT.Rows
                Dim pID As Integer = pRow(0)
                ' A product in two matching groups is added once: product 7 in groups 3 and 5
                ' gives one entry, 7 with "7".
                If pGrupy.Contains(pRow(1)) AndAlso Not pWynik.ContainsKey(pID) Then
                    pWynik.Add(pID, pID.ToString)
                End If
            Next
            Return pWynik
        End Function

    End Class

End Class
