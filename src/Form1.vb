' Exports product and product-group data from a SQL Server database as XML files and uploads them
' by FTP, either on a button press or when a countdown timer runs out. The constructor registers
' the named settings, sets up the connection and creates three helper SQL objects if they are
' missing. Form1_Load then copies the interval, auto mode and filter flags from the registry into
' controls and fields. Eksport calls Przygotuj_Plik, which has SQL Server assemble the whole
' product XML in one batch; Eksport writes the result to the working folder, uploads every .xml
' there and moves each uploaded file to the sent folder. Eksportuj_Grupy does the same for the
' group tree, which it builds in VB from Grupy_Class. The _load flag stops settings being saved
' while Load fills the controls, and __czas holds the countdown that the timer, the interval
' control and both export methods share.
Imports JK_Bibliotekax_4

Public Class Form1
    ''' <summary>
    ''' Countdown shown as minutes in Label_kolejne. Timer1_Tick lowers it once per tick and runs
    ''' Eksport when it reaches 0. Both export methods and the interval control reset it to
    ''' NumericUpDown1.Value.
    ''' </summary>
    Public __czas As Long
    ''' <summary>
    ''' True from construction until the end of Form1_Load. While it is set, the tick, interval and
    ''' auto-mode handlers return before saving anything, because setting control values during Load
    ''' raises their change events.
    ''' </summary>
    Public _load As Boolean = True
    ''' <summary>
    ''' Loaded from the registry in Form1_Load. When True, Przygotuj_Plik adds the Twr_WagaKG
    ''' &lt;&gt; 0 filter to the product query.
    ''' </summary>
    Public Czy_Pomijac_Waga_0 As Boolean = True
    ''' <summary>
    ''' Loaded in Form1_Load. It picks which category-path query Przygotuj_Plik emits and is passed
    ''' on to Grupy_Class in both exports.
    ''' </summary>
    Public Czy_Wysylac_Z_Grupy_Top As Boolean = False
    ''' <summary>
    ''' Integer, so only a number can reach the shop filter that is concatenated into the SQL in
    ''' Przygotuj_Plik.
    ''' </summary>
    Public IDSklepu As Integer = 1

    ''' <summary>
    ''' A fresh Grupy_Class replaces this at the start of each group lookup, so nothing carries over
    ''' between exports.
    ''' </summary>
    Dim pGrupy As New JK_Bibliotekax_4.JK_Struktury.Grupy_Class

    ''' <summary>
    ''' Order matters: settings are registered first, then the connection is set up, and only then
    ''' are the SQL objects checked, because the checks themselves run queries through that
    ''' connection.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' To wywolanie jest wymagane przez projektanta.
        InitializeComponent()

        ' Dodaj jakikolwiek kod inicjujacy po wywolaniu metody InitializeComponent.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Adres FTP", "ftp://ftp.przyklad.example", "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Użytkownik FTP", "xxx", "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Hasło FTP", "xxx", "Ustawienia FTP")
        ' The last two arguments make this a drop-down limited to the listed choices. The exports
        ' treat only "Tak" (trimmed, any letter case) as active mode.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "FTP active <Tak/Nie>",
                                                               "Nie", "Ustawienia FTP",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista_Rozwijana,
                                                                 New String() {"Tak", "Nie"})
        ' Both exports read this as text and assign it to FtpWebRequest.Timeout, which converts it
        ' implicitly to Integer milliseconds. A non-numeric value makes that assignment throw
        ' inside the per-file Try.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "FTP Timeout (ms)",
                                                               "120000", "Ustawienia FTP")
        ' "1" keeps a fixed output name that each run overwrites. Any other value appends a
        ' timestamp, so files pile up in the folder until they are uploaded.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>",
                                                               "1", "",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista_Rozwijana,
                                                                New String() {"1", "2"})
        ' The working folder is used as given: the XML is written there and every .xml in it is
        ' uploaded, so it has to exist before an export.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Katalog na dysku",
                                                               "c:\JK_Eksport_XMLfile2FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Katalog wysłanych na dysku",
                                                               "c:\JK_Eksport_XMLfile2FTP\Wyslane")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Katalog LOG na dysku",
                                                              "c:\JK_Eksport_XMLfile2FTP\LOG")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Pomijaj towary z wagą = 0 <Tak/Nie>",
                                                               "Tak", "",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista_Rozwijana,
                                                                 New String() {"Tak", "Nie"})
        ' Read as text in Form1_Load and converted there to the Integer IDSklepu.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "ID sklepu do eksportu",
                                                              "1")
        ' Passed to Przygotuj_Plik as the group code (TwG_Kod). Its group number becomes @GrupaID
        ' in the SQL.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Kod rrupy do wysyłki",
                                                               "Grabie")
        ' Backslash-separated path of group names. Both exports hand it to Grupy_Class to choose
        ' the groups and products in scope.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Ścieżka startowa grupy do wysyłki (np. GRUPA GŁÓWNA\Rośliny\Kwiaty)",
                                                               "GRUPA GŁÓWNA\Rośliny\Kwiaty")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Czy wysyłać również z grupy startowej <Tak/Nie>",
                                                               "Nie", "",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista_Rozwijana,
                                                                 New String() {"Tak", "Nie"})
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Kod magazynu do wysyłki",
                                                              "Magazyn")
        ' The price numbers are converted to Integer when passed to Przygotuj_Plik and compared
        ' with TwC_TwCNumer. The netto number also drives the price > 0 filter.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Numer ceny brutto",
                                                              "5")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew(False, "Numer ceny netto",
                                                              "1")

        TSMI_AutoStart.Visible = True
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
        TSMI_AutoStart.Visible = True

        ' Library call whose outcome is read back through Me.Tag on the next line.
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, False, "KB;KP", True)

        ' End stops the whole process at once when Tag is False after the connection setup,
        ' without running Load or showing the form.
        If Me.Tag = False Then End

        ' Each of the three helper objects is created only when sys.objects has no row for its
        ' name. Editing a definition below therefore changes nothing in a database where the
        ' object already exists until it is dropped there.
        Dim pDT As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "sys.objects",
                                                                               "object_id = OBJECT_ID(N'[dbo].[JK_Dostepne_MagTwr]') ", "", False, 0)

        If pDT.Rows.Count = 0 Then
            Dim pStr As String = ""
            ' Inline table function. For one product and one warehouse it finds the latest
            ' TwrIlosci date not after @Data and returns that row's stock. Dostepne is Ilosc minus
            ' Rezerwacje, e.g. Ilosc 10 and Rezerwacje 3 on the latest row give 7; older rows are
            ' ignored.
            pStr = pStr & " CREATE FUNCTION [dbo].[JK_Dostepne_MagTwr](@Data varchar(50), @MAG_ID int, @TWR_ID int) " & vbNewLine
            pStr = pStr & " RETURNS TABLE with encryption" & vbNewLine
            pStr = pStr & " AS" & vbNewLine
            pStr = pStr & " RETURN " & vbNewLine
            pStr = pStr & " ("
            pStr = pStr & " SELECT  CDN.Towary.Twr_TwrId as TwrId, Magazyny.Mag_MagId as MagId, CDN.Towary.Twr_Kod as Kod, CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS "
            pStr = pStr & " Dostepne, CDN.TwrIlosci.TwI_Ilosc as Ilosc, CDN.TwrIlosci.TwI_Braki as Braki, CDN.TwrIlosci.TwI_Rezerwacje as Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia "
            pStr = pStr & " as Zamowienia, Magazyny.Mag_Symbol as MagSymbol"
            pStr = pStr & " FROM         CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA "
            pStr = pStr & " FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId WHERE (TwrIlosci_1.TwI_Data <= "
            ' @Data is parsed with CONVERT style 102. The inner GROUP BY picks MAX(TwI_Data) per
            ' product and warehouse, and the outer join keeps only the row carrying that date.
            pStr = pStr & " CONVERT(DATETIME, @Data, 102) and TwrIlosci_1.TwI_TwrId=@TWR_ID) GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU "
            pStr = pStr & " = CDN.TwrIlosci.TwI_TwrId AND OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Magazyny AS Magazyny "
            pStr = pStr & " ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId WHERE Mag_MagId=@MAG_ID"
            pStr = pStr & " )" & vbNewLine

            ' Runs the assembled CREATE text through the connection set up earlier.
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie(pStr, False, 0)
        End If

        pDT = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "sys.objects",
                                                                               "object_id = OBJECT_ID(N'[dbo].[JK_fnTwrGrupy_WooCommerce]') ", "", False, 0)

        If pDT.Rows.Count = 0 Then
            Dim pStr As String = ""
            ' Multi-statement function that flattens the group tree into a table with a text path
            ' for each group, one tree level per loop pass.
            pStr = pStr & "  create  FUNCTION [dbo].[JK_fnTwrGrupy_WooCommerce] ()  " & vbNewLine
            pStr = pStr & "  RETURNS @TwrGrupy TABLE (Id int IDENTITY, TwGID INT, Sciezka NVARCHAR(4000), Kod NVARCHAR(50), Nazwa NVARCHAR(255), Poziom INT, GIDNumer INT, GrONumer INT, PRIMARY KEY(Id, Poziom, GrONumer, GIDNumer))  " & vbNewLine
            pStr = pStr & "  with encryption  " & vbNewLine
            pStr = pStr & "  AS  " & vbNewLine
            pStr = pStr & "   BEGIN  " & vbNewLine
            pStr = pStr & "    DECLARE @GIDTyp SMALLINT  " & vbNewLine
            pStr = pStr & "    SET @GIDTyp = -16  " & vbNewLine

            pStr = pStr & "    INSERT INTO @TwrGrupy (TwGID, Sciezka, Kod, Nazwa,Poziom, GIDNumer, GrONumer)  " & vbNewLine
            ' Seeds level 0 with the row whose TwG_TwGID is 0, using its code as the starting
            ' path.
            pStr = pStr & "   SELECT TwG_TwGID, TwG_Kod, TwG_Kod, ISNULL(TwGJ_Nazwa,  TwG_Nazwa) as TwGNazwa, 0, TwG_GIDNumer, TwG_GrONumer FROM   CDN.TwrGrupy LEFT OUTER JOIN CDN.TwrGrupyJezykObcy ON CDN.TwrGrupy.TwG_TwGID = CDN.TwrGrupyJezykObcy.TwGJ_TwGID WHERE TwG_TwGID = 0  " & vbNewLine

            pStr = pStr & "    DECLARE @Poziom INT  " & vbNewLine
            pStr = pStr & "    SET @Poziom = 0  " & vbNewLine

            ' Each pass joins the rows of the current level to their children (TwG_GrONumer equal
            ' to the parent's GIDNumer) and inserts them at level + 1. When a pass inserts
            ' nothing, @@ROWCOUNT is 0 and the loop breaks, so the tree depth is not fixed.
            pStr = pStr & "    WHILE 1=1  " & vbNewLine
            pStr = pStr & "     BEGIN  " & vbNewLine
            pStr = pStr & "      INSERT INTO @TwrGrupy (TwGID,Sciezka, Kod, Nazwa,Poziom, GIDNumer, GrONumer)  " & vbNewLine
            ' A parent path equal to 'Grupa Główna' is replaced by a single space, so a
            ' first-level child gets '  \ Rośliny' (two leading spaces) and its child '  \ Rośliny
            ' \ Kwiaty'. Blank names become '...'. The category query in Przygotuj_Plik relies on
            ' this exact spacing.
            pStr = pStr & "      SELECT TwG_TwGID, CASE Sciezka  " & vbNewLine
            pStr = pStr & "   WHEN 'Grupa Główna' THEN ' ' ELSE Sciezka  " & vbNewLine
            pStr = pStr & "   END + ' \ ' + case when ltrim(rtrim( ISNULL(TwGJ_Nazwa,  TwG_Nazwa))) = '' then '...' else ltrim(rtrim(ISNULL(TwGJ_Nazwa,  TwG_Nazwa))) end , TwG_Kod, TwG_Nazwa, @Poziom + 1, TwG_GIDNumer, TwG_GrONumer  " & vbNewLine
            pStr = pStr & "      FROM @TwrGrupy JOIN CDN.TwrGrupy  " & vbNewLine
            pStr = pStr & "      ON TwG_GrOTyp = @GIDTyp AND TwG_GrONumer = GIDNumer AND Poziom = @Poziom AND TwG_GIDTyp = @GIDTyp " & vbNewLine
            pStr = pStr & " 	 LEFT OUTER JOIN CDN.TwrGrupyJezykObcy ON CDN.TwrGrupy.TwG_TwGID = CDN.TwrGrupyJezykObcy.TwGJ_TwGID " & vbNewLine
            pStr = pStr & " 	  WHERE TwG_TwGID <> 0  " & vbNewLine
            pStr = pStr & "      IF @@ROWCOUNT = 0 BREAK  " & vbNewLine
            pStr = pStr & "      SET @Poziom = @Poziom + 1  " & vbNewLine
            pStr = pStr & "     END  " & vbNewLine
            pStr = pStr & "   RETURN  " & vbNewLine
            pStr = pStr & "  END  " & vbNewLine

            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie(pStr, False, 0)
        End If

        ' The view is checked after the function because its definition selects from the function;
        ' creating it first would fail.
        pDT = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "sys.objects",
                                                              "object_id = OBJECT_ID(N'[dbo].[JK_TwrGrupyView_WooCommerce]') ", "", False, 0)

        If pDT.Rows.Count = 0 Then
            Dim pStr As String = ""
            ' Wraps the function in a view so the export query can JOIN the paths like a table.
            pStr = pStr & " CREATE VIEW [dbo].[JK_TwrGrupyView_WooCommerce] (TwGId, Sciezka, Kod, Nazwa,Poziom, GIDNumer, GrONumer) " & vbNewLine
            pStr = pStr & " AS " & vbNewLine
            pStr = pStr & " SELECT TwGId, Sciezka, Kod, Nazwa,Poziom, GIDNumer, GrONumer FROM dbo.JK_fnTwrGrupy_WooCommerce () " & vbNewLine

            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie(pStr, False, 0)
        End If

    End Sub

    ''' <summary>
    ''' Skipped while Load sets the stored value. After that, a new interval is saved and the
    ''' countdown restarts from it at once.
    ''' </summary>
    Private Sub NumericUpDown1_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown1.ValueChanged
        If _load = True Then Exit Sub

        ' NumericUpDown1.Value is Decimal and converts implicitly to Long here.
        Me.__czas = NumericUpDown1.Value

        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Interwal", NumericUpDown1.Value, False)

        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
        Label_kolejne.Visible = True

    End Sub

    ''' <summary>
    ''' Copies persisted settings into controls and fields. _load stays True until the last line, so
    ''' the change handlers these assignments trigger do not write the values back.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo

        TSL_Status.Visible = True
        TSL_Status.Text = "Oczekiwanie na eksport..."

        ' Writes a new "Parametry2" value on every start, produced by two nested JK_Kr calls on
        ' the current time text.
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        ' On the first run, creates the interval with a default of 60 before it is read back
        ' below.
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Czy_jest("Interwal", False) = False Then
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Interwal", 60, False)
        End If

        NumericUpDown1.Value = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Interwal", False)
        Me.__czas = NumericUpDown1.Value
        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."

        ' Setting Checked raises CheckedChanged, which enables GroupBox1 and Timer1 even while
        ' _load is True; only the save is skipped.
        CheckBox_Automat.Checked = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Automat", False) = 1, True, False)

        ' Only the text "Tak" in any letter case, after trimming, turns the flag on. Anything
        ' else, including an empty value, leaves it False.
        Czy_Pomijac_Waga_0 = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Pomijaj towary z wagą = 0 <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", True, False)
        Czy_Wysylac_Z_Grupy_Top = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Czy wysyłać również z grupy startowej <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", True, False)
        ' The stored text converts implicitly to Integer, so non-numeric text throws here during
        ' Load.
        IDSklepu = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("ID sklepu do eksportu", False).ToString.Trim

        _load = False
    End Sub

    ''' <summary>
    ''' Runs synchronously on the UI thread; Eksport keeps the window responsive only through its
    ''' DoEvents calls.
    ''' </summary>
    Private Sub Button_Eksportuj_Click(sender As Object, e As EventArgs) Handles Button_Eksportuj.Click
        Eksport()
    End Sub

    ''' <summary>
    ''' Product export. It builds the XML through Przygotuj_Plik, writes it to the working folder,
    ''' then uploads and moves every .xml found there. There is no Catch at this level, so an
    ''' exception from the query or from file writing leaves the method after Finally has restored
    ''' the timer and status bar.
    ''' </summary>
    Sub Eksport()
        ' PLIK LOG
        Dim wfile_Log As System.IO.TextWriter = New System.IO.StreamWriter(JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Katalog LOG na dysku", False).ToString.Trim, "\") & "LOG_" & Format(Now, "yyyyMMdd_HHmmss") & ".txt", True)
        Try

            Me.Refresh()
            TS_ProgressBar.Visible = True
            TSL_Status.Text = "Eksportuję ..."
            TSL_Status.Visible = True
            ' The timer is stopped first so that ticks handled during DoEvents cannot start a
            ' second export midway. Finally turns it back on according to the checkbox.
            Timer1.Enabled = False
            Label_kolejne.Visible = False

            ' In demo mode the product query itself is limited with top(10); here the notice is
            ' only shown and logged.
            If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then
                JK_Bibliotekax_4.Module_JK_Licencja.JK_Czy_Demo()

                TS_ProgressBar.Visible = False
                TSL_Status.Visible = False

                wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Wersja DEMO eksportuje 10 towarów!")
                wfile_Log.Flush()
            End If

            ' Lets the status bar changes above repaint before the long query blocks the UI
            ' thread.
            Application.DoEvents()

            ' JK_LastChar is given the separator for each folder and for the URL, and its results
            ' are concatenated directly with file names below.
            Dim KatalogDysk As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Katalog na dysku", False).ToString.Trim, "\")
            Dim pAdresFTP As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Adres FTP", False).ToString.Trim, "/")
            Dim pUserNameFTP As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Użytkownik FTP", False).ToString.Trim
            Dim pHasloFTP As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Hasło FTP", False).ToString.Trim
            ' "Tak" gives active mode; anything else gives passive.
            Dim pFTPPassive As Boolean = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("FTP active <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", False, True)
            Dim pKatalogWyslanePlikiDysk As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Katalog wysłanych na dysku", False).ToString.Trim, "\")

            wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Generowanie pliku XML...")
            wfile_Log.Flush()
            ' The two price numbers arrive as text and are converted to Przygotuj_Plik's Integer
            ' parameters. Non-numeric settings throw here, before any file is written.
            Dim pXML As String = Przygotuj_Plik(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod rrupy do wysyłki", False).ToString.Trim,
                                                JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod magazynu do wysyłki", False).ToString.Trim,
                                                JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Numer ceny brutto", False).ToString.Trim,
                                                JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Numer ceny netto", False).ToString.Trim)

            ' An empty result (NULL or no rows from Przygotuj_Plik) writes no file. The upload
            ' step still runs for any files left in the folder.
            If pXML.Trim <> "" Then
                ' UTF8Encoding(False) writes no byte order mark ahead of the XML declaration.
                Dim Enc As New System.Text.UTF8Encoding(False)
                ' Opened with append False, so an existing file with the same name is replaced.
                ' With setting "1" the name is Eksport_.xml; otherwise it is Eksport_ plus a
                ' yyyy-MM-dd_HH.mm.ss stamp.
                Dim pPlikXML As New System.IO.StreamWriter(KatalogDysk & "Eksport_" & IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", False).ToString.Trim = "1", "", Format(Now, "yyyy-MM-dd_HH.mm.ss")) & ".xml", False, Enc)
                pXML = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Konwertuj_Tekst_WIN_UTF8(pXML)
                pPlikXML.Write(pXML)
                pPlikXML.Flush()
                pPlikXML.Close()
            End If

            ' Wysyłka na FTP
            wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Wysyłka na FTP...")
            wfile_Log.Flush()

            ' Every .xml in the working folder is sent, including files whose upload failed before
            ' and Eksport_Grupy_ files from the group export. Only files that uploaded without an
            ' exception are moved away.
            Dim FileNames() As String = System.IO.Directory.GetFiles(KatalogDysk, "*.xml")
            If FileNames.Length > 0 Then
                For Each fname In FileNames
                    ' Keeps the part after the last backslash, e.g.
                    ' c:\JK_Eksport_XMLfile2FTP\Eksport_.xml becomes Eksport_.xml. That name is
                    ' appended to both the FTP URL and the folder paths.
                    fname = Mid(fname, InStrRev(fname, "\") + 1)

                    Dim pLogStr As String = "Eksport przebiegł pomyślnie."

                    ' Each file has its own Try, so a failed upload is logged and the loop moves
                    ' on to the next file.
                    Try
                        Dim request As System.Net.FtpWebRequest = DirectCast(System.Net.FtpWebRequest.Create(pAdresFTP & fname), System.Net.FtpWebRequest)
                        request.Credentials = New System.Net.NetworkCredential(pUserNameFTP, pHasloFTP)
                        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                        request.Timeout = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("FTP Timeout (ms)", False).ToString.Trim
                        ' No proxy is set on the request, so it connects to the server directly.
                        request.Proxy = Nothing
                        request.UsePassive = pFTPPassive

                        ' The whole file is read into memory and written to the request stream in
                        ' one call; closing the stream completes the upload.
                        Dim pFile = System.IO.File.ReadAllBytes(KatalogDysk & fname)
                        Dim pRequestStream As System.IO.Stream = request.GetRequestStream()
                        pRequestStream.Write(pFile, 0, pFile.Length)
                        pRequestStream.Flush()
                        pRequestStream.Close()
                        pRequestStream.Dispose()

                        ' przeniesienie plików do katalogu wyslane
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(KatalogDysk & fname, pKatalogWyslanePlikiDysk & fname, True)

                        pLogStr = pLogStr & " [" & fname & "]"

                        NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & pLogStr, ToolTipIcon.Info)

                        wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & pLogStr)
                        wfile_Log.Flush()

                    Catch Ex As Exception
                        ' The error balloon requests a much longer display time than the success
                        ' balloon.
                        pLogStr = "Eksport z błędami! [" & fname & "] " & vbNewLine & Ex.Message

                        NotifyIcon1.ShowBalloonTip(150000, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & pLogStr, ToolTipIcon.Info)

                        wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & pLogStr)
                        wfile_Log.Flush()
                    End Try

                    ' Pumps window messages between uploads so balloons and the status bar keep
                    ' updating.
                    Application.DoEvents()
                Next
            Else
                ' Reached when the folder holds no .xml at all, which also happens after an empty
                ' query result with no leftover files.
                NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & "Brak danych do eksportu.", ToolTipIcon.Info)

                wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & "Brak danych do eksportu.")
                wfile_Log.Flush()
            End If

        Finally
            ' The log is flushed and closed even when an exception leaves the Try block.
            wfile_Log.Flush()
            wfile_Log.Close()

            ' Restores automatic mode and restarts the countdown from the interval, whatever the
            ' outcome of the export.
            Timer1.Enabled = CheckBox_Automat.Checked
            If CheckBox_Automat.Checked Then
                Me.__czas = NumericUpDown1.Value
                Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
                Label_kolejne.Visible = True
            End If
            TS_ProgressBar.Visible = False
            TSL_Status.Visible = True
            TSL_Status.Text = "Oczekiwanie na eksport..."
        End Try
    End Sub

    ''' <summary>
    ''' Example: with __czas at 2 the label shows 2, then 1 on the next tick. On the tick where it
    ''' is 0, Eksport runs and its Finally resets __czas to the interval, say 60. The label then
    ''' shows 60 before the value drops to 59.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If _load = True Then Exit Sub
        ' Checked before the label update so that a freshly reset countdown is displayed right
        ' after an export.
        If Me.__czas = 0 Then
            Eksport()
        End If

        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
        Me.__czas = Me.__czas - 1
        Label_kolejne.Refresh()

    End Sub

    ''' <summary>
    ''' The group box and timer follow the checkbox immediately, including during Load. The state is
    ''' saved as 1 or 0 only after loading has finished.
    ''' </summary>
    Private Sub CheckBox_Automat_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Automat.CheckedChanged
        GroupBox1.Enabled = CheckBox_Automat.Checked
        Timer1.Enabled = CheckBox_Automat.Checked

        If _load = True Then Exit Sub

        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Automat", IIf(CheckBox_Automat.Checked, 1, 0), False)
    End Sub

    ''' <summary>
    ''' Minimising hides the taskbar button; the tray icon's double-click handler below restores the
    ''' window.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        If Me.WindowState = FormWindowState.Minimized Then
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
        End If
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.WindowState = FormWindowState.Normal
        Me.Activate()
    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBox1.Enter

    End Sub

    Private Function Przygotuj_Plik(ByVal _Grupa As String, ByVal _Symbol_Magazynu As String, ByVal _CenaBruttoLP As Integer, ByVal _CenaNettoLP As Integer) As String

        ' This log belongs to the library and is separate from the caller's wfile_Log. Flushing at
        ' once keeps the entry on disk if the query then fails.
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Start zapytania SQL...", "", "Ścieżka do plików LOG")
        JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

        pGrupy = New JK_Bibliotekax_4.JK_Struktury.Grupy_Class

        ' The ids come back as dictionary values. The start path, the top-group flag and
        ' name-based paths decide which products are in scope.
        Dim pListaGrup As Dictionary(Of Integer, String) = pGrupy.Oddaj_Liste_ID_Towarow_W_Grupach_OPT(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Ścieżka startowa grupy do wysyłki (np. GRUPA GŁÓWNA\Rośliny\Kwiaty)", False).ToString.Trim, JK_Bibliotekax_4.JK_Struktury.Grupy_Class.Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw, Czy_Wysylac_Z_Grupy_Top, True)
        Dim pLista As String = ""
        ' Joins the values with commas, then drops the last comma. Values 12 and 15 give "12,15,";
        ' LastIndexOf(",") is 5, so Mid(…,1,5) yields "12,15" for the IN list below.
        For Each Rek As KeyValuePair(Of Integer, String) In pListaGrup
            pLista = pLista & Rek.Value & ","
        Next

        If pLista.Trim <> "" Then
            pLista = Mid(pLista, 1, pLista.LastIndexOf(","))
        End If

        Dim pStr As String = ""

        ''---------------------------------------------------
        pStr = ""
        pStr = pStr & " declare @Grupa as nvarchar(max), @Symbol_Magazynu nvarchar(max), @CenaBruttoLP as int , @CenaNettoLP as int " & vbNewLine
        ' Single quotes are doubled so a code such as O'K stays inside the T-SQL string literal.
        pStr = pStr & " set @Grupa = '" & Replace(_Grupa, "'", "''") & "' " & vbNewLine
        pStr = pStr & " set @Symbol_Magazynu = '" & Replace(_Symbol_Magazynu, "'", "''") & "' " & vbNewLine
        ' The Integer parameters are written straight into the batch as numbers.
        pStr = pStr & " set @CenaBruttoLP = " & _CenaBruttoLP & " " & vbNewLine
        pStr = pStr & " set @CenaNettoLP = " & _CenaNettoLP & " " & vbNewLine
        pStr = pStr & " Declare @Twes_ESklepFlaga_Nowosc as int, @Twes_ESklepFlaga_Promocja as int, @Twes_ESklepFlaga_ProduktzGazetki as int, @Twes_ESklepFlaga_ProduktPolecany as int, "
        pStr = pStr & " @Twes_ESklepFlaga_Wyprzedaz as int, @Twes_ESklepFlaga_SuperJakosc as int, @Twes_ESklepFlaga_ZapytajOCene as int, @Twes_ESklepFlaga_BezRabatu as int, @Twes_ESklepFlaga_SuperCena as int, @Twes_ESklepFlaga_NajlepiejOceniany as int,"
        pStr = pStr & " @Twes_ESklepFlaga_RekomendacjaSprzedawcy as int, @Twes_ESklepFlaga_Nagroda as int"
        ' @Wiersze collects the entire document. Under the default CONCAT_NULL_YIELDS_NULL
        ' setting, appending a NULL with + turns the whole variable into NULL, e.g. for a product
        ' with a NULL EAN. The caller then receives DBNull and returns "".
        pStr = pStr & " declare @Wiersze nvarchar(max) = '<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>' + char(13) + char(10) + '<data>' " & vbNewLine
        pStr = pStr & " DECLARE @DstStatus as int, @Twr_Nazwa as NVARCHAR(255), @Cena_Netto as decimal(17,4), @Cena_Brutto as decimal(17,4), @Twr_EAN as VARCHAR(40), @Twr_NumerKat as VARCHAR(40), @Twr_Stawka as decimal(5,2), @Twr_TwrId as int, @Twr_Kod as nvarchar(20), @Ilosc as decimal(18,0), @Cena as decimal(18,2), @Mag_Symbol as nvarchar(200), @Mag_MagId as int , @Twr_Opis as nvarchar(max) " & vbNewLine
        pStr = pStr & " , @Twr_JMWysCm as int , @Twr_JMSzerCm as int , @Twr_JMDlugCm as int , @Twr_WagaKG as decimal(15,4) , @Twr_JM as nvarchar(20) , @Twr_Producent as nvarchar(250) " & vbNewLine

        pStr = pStr & " declare @GrupaID as int " & vbNewLine

        ' Resolves the configured group code to its group number; the category query below uses
        ' @GrupaID.
        pStr = pStr & " SELECT   @GrupaID =  TwG_GIDNumer FROM CDN.TwrGrupy WHERE (TwG_GIDTyp = - 16) AND (TwG_GrOTyp = - 16) AND (TwG_Kod = @Grupa) " & vbNewLine

        pStr = pStr & " DECLARE GenerujWiersz CURSOR FOR  " & vbNewLine
        ' DstStatus sums Twes_ESklepStatus * 10 + Twes_ESklepDostepnosc over the product's e-shop
        ' rows, e.g. status 1 with availability 2 gives 12. It is later cast to nvarchar(2).
        pStr = pStr & " SELECT  " & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " top(10) ", "") & " Twr_NumerKat, ((select sum(Twes_ESklepStatus *10 + Twes_ESklepDostepnosc) from cdn.TwrESklep where Twes_TwrId = Twr_TwrId)) as DstStatus, Twr_Nazwa, Twr_EAN, Twr_Stawka, Twr_TwrId, Twr_Kod, ISNULL " & vbNewLine

        ' - nowe liczenie ilosci
        pStr = pStr & " ((SELECT     Dostepne FROM         dbo.JK_Dostepne_MagTwr(GETDATE(), CDN.Magazyny.Mag_MagId, CDN.Towary.Twr_TwrId) AS JK_Dostepne_MagTwr_1), 0) AS Ilosc,  " & vbNewLine

        ' Average unit value over the transaction rows: values 100 and 50 over quantities 4 and 1
        ' give 150 / 5 = 30. A zero quantity sum returns the value sum undivided, and a NULL
        ' quantity sum divides by 1.
        pStr = pStr & " case when isnull( SUM(CDN.TraSElem.TrS_Ilosc),1) = 0 then SUM(CDN.TraSElem.TrS_Wartosc) else"
        pStr = pStr & " SUM(CDN.TraSElem.TrS_Wartosc) / isnull( SUM(CDN.TraSElem.TrS_Ilosc),1) end "
        pStr = pStr & " AS Cena, " & vbNewLine

        pStr = pStr & " CDN.Magazyny.Mag_Symbol, CDN.Magazyny.Mag_MagId, " & vbNewLine

        ' Prices are looked up by price number in CDN.TwrCeny. A product with no row for that
        ' number gets NULL.
        pStr = pStr & " (SELECT     TwC_Wartosc FROM          CDN.TwrCeny WHERE      (TwC_TwCNumer = @CenaBruttoLP) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) AS Cena_Brutto, " & vbNewLine
        pStr = pStr & " (SELECT     TwC_Wartosc FROM          CDN.TwrCeny AS TwrCeny_1 WHERE      (TwC_TwCNumer = @CenaNettoLP) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) AS Cena_Netto, Twr_Opis  " & vbNewLine
        pStr = pStr & " , Twr_JMWysCm , Twr_JMSzerCm , Twr_JMDlugCm , Twr_WagaKG , Twr_JM , isnull((select Prd_Nazwa from CDN.Producenci where Prd_PrdId = Twr_PrdID),'') " & vbNewLine

        ' The RIGHT OUTER JOIN keeps products that have no transaction rows, with NULL warehouse
        ' columns. GROUP BY gives one cursor row per product and warehouse, so a product with rows
        ' in two warehouses produces two post elements.
        pStr = pStr & " FROM CDN.Magazyny INNER JOIN CDN.TraSElem ON CDN.Magazyny.Mag_MagId = CDN.TraSElem.TrS_MagId RIGHT OUTER JOIN CDN.Towary ON CDN.TraSElem.TrS_TwrId = CDN.Towary.Twr_TwrId " & vbNewLine
        pStr = pStr & " WHERE  " & vbNewLine

        ' A row passes only if the product is active, has a netto price above 0 and a non-blank
        ' name, is shared to the configured shop and appears in the Grupy_Class ids.
        pStr = pStr & " Twr_NieAktywny = 0 " & vbNewLine

        ' Jesli sprzedaje poniżej zera, to usuwanie towarów z ceną < 0 i ... = 0
        pStr = pStr & "  and  (SELECT     TwC_Wartosc FROM          CDN.TwrCeny AS TwrCeny_1 WHERE      (TwC_TwCNumer = @CenaNettoLP) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) > 0  " & vbNewLine

        pStr = pStr & " and  rtrim(ltrim(Twr_Nazwa)) <> ''  " & vbNewLine

        If Czy_Pomijac_Waga_0 = True Then
            pStr = pStr & " and  Twr_WagaKG <> 0  " & vbNewLine
        End If

        ' IDSklepu is an Integer, so only digits go into this fragment.
        pStr = pStr & " and exists(SELECT CDN.TwrESklep.Twes_Udostepnij FROM CDN.TwrESklep INNER JOIN CDN.eSklepStanowiska ON CDN.TwrESklep.Twes_ESklepId = CDN.eSklepStanowiska.ESS_ESSId WHERE  (CDN.eSklepStanowiska.ESS_IdISklep = " & IDSklepu & ") AND (CDN.TwrESklep.Twes_TwrId = Twr_TwrId) AND (CDN.TwrESklep.Twes_Udostepnij = 1)) " & vbNewLine
        pStr = pStr & " and Twr_TwrId in ( " & pLista & " ) " & vbNewLine

        pStr = pStr & " GROUP BY Twr_NumerKat, Twr_Nazwa, CDN.Towary.Twr_TwrId, CDN.Towary.Twr_Kod, CDN.Magazyny.Mag_Symbol, CDN.Magazyny.Mag_MagId, CDN.Towary.Twr_EAN, CDN.Towary.Twr_Stawka, Twr_Opis " & vbNewLine
        pStr = pStr & " , Twr_JMWysCm , Twr_JMSzerCm , Twr_JMDlugCm , Twr_WagaKG , Twr_JM , Twr_PrdID " & vbNewLine

        ' Main cursor: each fetched row adds one post element. The FETCH at the end of the loop
        ' body must list the same variables in the same order as the SELECT columns.
        pStr = pStr & " OPEN GenerujWiersz " & vbNewLine
        pStr = pStr & " FETCH NEXT FROM GenerujWiersz " & vbNewLine
        pStr = pStr & " 	INTO  @Twr_NumerKat, @DstStatus, @Twr_Nazwa, @Twr_EAN, @Twr_Stawka, @Twr_TwrId, @Twr_Kod, @Ilosc, @Cena, @Mag_Symbol, @Mag_MagId, @Cena_Brutto, @Cena_Netto, @Twr_Opis , @Twr_JMWysCm , @Twr_JMSzerCm , @Twr_JMDlugCm , @Twr_WagaKG , @Twr_JM , @Twr_Producent " & vbNewLine
        pStr = pStr & " 		WHILE @@FETCH_STATUS = 0 " & vbNewLine
        pStr = pStr & " 			BEGIN " & vbNewLine

        pStr = pStr & " 	select @Wiersze = @Wiersze  " & vbNewLine

        pStr = pStr & " +'  <post>'  + char(13) + char(10) " & vbNewLine

        pStr = pStr & " +'    <Title><![CDATA[' + isnull((SELECT top(1) TwrJ_NazwaHTML FROM CDN.TwrJezykObcy WHERE (TwrJ_TwrID = @Twr_TwrId) AND (TwrJ_JezykID = 1) AND (TwrJ_eSklepID <> 0)),'') + ']]></Title>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Content><![CDATA[' + isnull((SELECT top(1) TwrJ_OpisHTML FROM CDN.TwrJezykObcy WHERE (TwrJ_TwrID = @Twr_TwrId) AND (TwrJ_JezykID = 1) AND (TwrJ_eSklepID <> 0)),'') + ']]></Content>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Excerpt><![CDATA[' + @Twr_Kod + ']]></Excerpt>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <EAN>' + @Twr_EAN + '</EAN>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Sku>' + @Twr_NumerKat + '</Sku>'  + char(13) + char(10) " & vbNewLine
        ' Price and SalePrice both carry the netto price, and RegularPrice carries the brutto
        ' price. Any comma in the text becomes a dot.
        pStr = pStr & " +'    <Price>' + REPLACE(cast(@Cena_Netto as nvarchar(max)),',', '.') + '</Price>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <RegularPrice>' + REPLACE(cast(@Cena_Brutto as nvarchar(max)),',', '.') + '</RegularPrice>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <SalePrice>' + REPLACE(cast(@Cena_Netto as nvarchar(max)),',', '.') + '</SalePrice>'  + char(13) + char(10) " & vbNewLine
        ' Compares the quantity as text with '0': '5' gives instock, while '0' or a negative value
        ' starting with '-' gives brak.
        pStr = pStr & " +'    <StockStatus>' + case when REPLACE(cast(@Ilosc as nvarchar(max)),',', '.') > '0' then 'instock' else 'brak' end + '</StockStatus>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Stock>' + REPLACE(cast(@Ilosc as nvarchar(max)),',', '.') + '</Stock>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " --+'    <Featured>http://sklep.przyklad.example/wp-content/uploads/2020/07/vds-paneel-zv-040_lr_0.jpg</Featured>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Tagi>visible</Tagi>'  + char(13) + char(10) " & vbNewLine

        ' For each product the category paths are joined with ' | '. @Palka records that the first
        ' path has already been added, so the separator goes only between paths.
        pStr = pStr & " declare @Grupy as nvarchar(4000)  " & vbNewLine
        pStr = pStr & " declare @Palka as int  " & vbNewLine
        pStr = pStr & " set @Palka = 0  " & vbNewLine
        ' The cursor is declared inside the loop and deallocated at the end of each product, which
        ' lets the same name be declared again for the next product.
        pStr = pStr & " DECLARE GenerujWiersz2 CURSOR FOR  " & vbNewLine

        If Czy_Wysylac_Z_Grupy_Top Then
            ' Paths begin with two spaces and ' \ ' (see JK_fnTwrGrupy_WooCommerce), so this keeps
            ' paths that start with the configured code, the start group itself included.
            pStr = pStr & " SELECT   LTRIM(Sciezka) as Sciezka FROM CDN.TwrGrupy JOIN dbo.JK_TwrGrupyView_WooCommerce on TwG_GRONumer = GIDNumer WHERE TwG_GIDNumer= @Twr_TwrId AND TwG_GIDTyp = 16 and Sciezka like '  \ ' + @Grupa + '%' " & vbNewLine
        Else
            ' Keeps only groups below the start group's path. The start group's name segment is
            ' removed from each path, and the trimmed text after the first remaining ' \ ' is
            ' returned.
            pStr = pStr & " SELECT   LTRIM(SUBSTRING( replace(Sciezka , '  \ ' + (select top(1) TwG_Nazwa FROM CDN.TwrGrupy where TwG_GIDNumer = @GrupaID) ,''), CHARINDEX(' \ ', replace(Sciezka , ' \ ' + (select top(1) TwG_Nazwa FROM CDN.TwrGrupy where TwG_GIDNumer = @GrupaID) ,'')) + 1, 4000)) as Sciezka FROM CDN.TwrGrupy JOIN dbo.JK_TwrGrupyView_WooCommerce on TwG_GRONumer = GIDNumer WHERE TwG_GIDNumer= @Twr_TwrId AND TwG_GIDTyp = 16 and Sciezka like (SELECT Sciezka FROM dbo.JK_TwrGrupyView_WooCommerce WHERE GIDNumer = @GrupaID) + ' \%' " & vbNewLine
        End If

        pStr = pStr & " OPEN GenerujWiersz2  " & vbNewLine
        pStr = pStr & " Declare @Grupa2 nvarchar(4000) = ''  " & vbNewLine
        ' The opening CDATA is appended before the loop, so every product gets a Kategorieproduktw
        ' element, which is empty when the product has no categories.
        pStr = pStr & " 				select @Wiersze = @Wiersze +'<Kategorieproduktw><![CDATA[' " & vbNewLine
        pStr = pStr & " FETCH NEXT FROM GenerujWiersz2 INTO  @Grupy  " & vbNewLine
        pStr = pStr & " 		WHILE @@FETCH_STATUS = 0 " & vbNewLine
        pStr = pStr & " 			BEGIN " & vbNewLine
        pStr = pStr & " 				if @Palka > 0 select @Grupa2 = @Grupa2 + ' | ' " & vbNewLine
        pStr = pStr & " 				if @Palka = 0 set @Palka = 1 " & vbNewLine
        pStr = pStr & " 				select @Grupa2 = @Grupa2 + isnull( @Grupy , '') " & vbNewLine
        pStr = pStr & " 				FETCH NEXT FROM GenerujWiersz2 INTO @Grupy " & vbNewLine
        pStr = pStr & " 			END  " & vbNewLine
        pStr = pStr & " 				select @Wiersze = @Wiersze + @Grupa2 " & vbNewLine
        pStr = pStr & " 				select @Wiersze = @Wiersze +']]></Kategorieproduktw>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " CLOSE GenerujWiersz2; DEALLOCATE GenerujWiersz2; " & vbNewLine

        ' Starts a new SELECT whose expression continues on the following + lines. Lines beginning
        ' with -- are T-SQL comments and are skipped inside that expression.
        pStr = pStr & " select @Wiersze = @Wiersze +''   " & vbNewLine

        pStr = pStr & " --+'    <Tagiproduktw></Tagiproduktw>'  + char(13) + char(10) " & vbNewLine

        ' ISNULL makes a missing weight or dimension print as 0.
        pStr = pStr & " +'    <Weight>' + REPLACE(cast(isnull(@Twr_WagaKG,0) as nvarchar(max)),',', '.') + '</Weight>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Length>' + REPLACE(cast(isnull(@Twr_JMDlugCm,0) as nvarchar(max)),',', '.') + '</Length>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Width>' + REPLACE(cast(isnull(@Twr_JMSzerCm,0) as nvarchar(max)),',', '.') + '</Width>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Height>' + REPLACE(cast(isnull(@Twr_JMWysCm,0) as nvarchar(max)),',', '.') + '</Height>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " --+'    <ProductImageGallery>164,165</ProductImageGallery>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " --+'    <DefaultAttributes></DefaultAttributes>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Status>' + cast(@DstStatus as nvarchar(2)) + '</Status>'  + char(13) + char(10) " & vbNewLine

        pStr = pStr & " --+'    <!-- przykład atrybutu -->'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <AttributeNamepa_JM><![CDATA[' + @Twr_JM + ']]></AttributeNamepa_JM>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <AttributeNamepa_Producent><![CDATA[' + @Twr_Producent + ']]></AttributeNamepa_Producent>'  + char(13) + char(10) " & vbNewLine

        ' Attributes enabled for the e-shop become elements named after the attribute id, e.g. id
        ' 7 gives AttributeNamepa_7. A value of '0' is written as empty.
        pStr = pStr & " declare @DeA_DeaID as nvarchar(50), @DeA_Kod as nvarchar(50),  @TwA_WartoscTxt as nvarchar(250) " & vbNewLine
        pStr = pStr & " DECLARE GenerujWiersz1 CURSOR FOR  " & vbNewLine
        pStr = pStr & " SELECT   CAST( DeA_DeaID as nvarchar(50)), DeA_Kod,  TwA_WartoscTxt FROM         CDN.TwrAtrybuty INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId WHERE     (TwA_TwrId = @Twr_TwrId) AND (TwA_ESklep <>0) " & vbNewLine
        pStr = pStr & " OPEN GenerujWiersz1  " & vbNewLine
        pStr = pStr & " FETCH NEXT FROM GenerujWiersz1 INTO  @DeA_DeaID , @DeA_Kod,  @TwA_WartoscTxt " & vbNewLine
        pStr = pStr & " 		WHILE @@FETCH_STATUS = 0 " & vbNewLine
        pStr = pStr & " 			BEGIN " & vbNewLine
        pStr = pStr & " 				select @Wiersze = @Wiersze +'    <AttributeNamepa_' + @DeA_DeaID + '><![CDATA[' + case when @TwA_WartoscTxt ='0' then '' else @TwA_WartoscTxt end + ']]></AttributeNamepa_' + @DeA_DeaID + '>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " 				FETCH NEXT FROM GenerujWiersz1 INTO @DeA_DeaID , @DeA_Kod,  @TwA_WartoscTxt " & vbNewLine
        pStr = pStr & " 			END  " & vbNewLine
        pStr = pStr & " CLOSE GenerujWiersz1; DEALLOCATE GenerujWiersz1; " & vbNewLine

        ' Reads the product's e-shop flags. Each flag is cast to one character and its '0' is
        ' removed, so 1 prints as 1 and 0 as an empty element.
        pStr = pStr & " select @Twes_ESklepFlaga_Nowosc=Twes_ESklepFlaga_Nowosc, @Twes_ESklepFlaga_Promocja=Twes_ESklepFlaga_Promocja, @Twes_ESklepFlaga_ProduktzGazetki=Twes_ESklepFlaga_ProduktzGazetki, @Twes_ESklepFlaga_ProduktPolecany=Twes_ESklepFlaga_ProduktPolecany, "
        pStr = pStr & " @Twes_ESklepFlaga_Wyprzedaz=Twes_ESklepFlaga_Wyprzedaz, @Twes_ESklepFlaga_SuperJakosc=Twes_ESklepFlaga_SuperJakosc, @Twes_ESklepFlaga_ZapytajOCene=Twes_ESklepZapytajOCene, @Twes_ESklepFlaga_BezRabatu=Twes_ESklepBezRabatu , @Twes_ESklepFlaga_SuperCena=Twes_ESklepFlaga_SuperCena, @Twes_ESklepFlaga_NajlepiejOceniany=Twes_ESklepFlaga_NajlepiejOceniany,"
        pStr = pStr & " @Twes_ESklepFlaga_RekomendacjaSprzedawcy=Twes_ESklepFlaga_RekomendacjaSprzedawcy, @Twes_ESklepFlaga_Nagroda=Twes_ESklepFlaga_Nagroda "
        pStr = pStr & " from cdn.twresklep where Twes_TwrID = @Twr_TwrID "

        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_Nowosc>' + replace(cast( @Twes_ESklepFlaga_Nowosc as nvarchar(1)),'0','') + '</AttributeNamepa_Nowosc>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_Promocja>' + replace(cast( @Twes_ESklepFlaga_Promocja as nvarchar(1)),'0','') + '</AttributeNamepa_Promocja>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_ProduktzGazetki>' + replace(cast( @Twes_ESklepFlaga_ProduktzGazetki as nvarchar(1)),'0','') + '</AttributeNamepa_ProduktzGazetki>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_ProduktPolecany>' + replace(cast( @Twes_ESklepFlaga_ProduktPolecany as nvarchar(1)),'0','') + '</AttributeNamepa_ProduktPolecany>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_Wyprzedaz>' + replace(cast( @Twes_ESklepFlaga_Wyprzedaz as nvarchar(1)),'0','') + '</AttributeNamepa_Wyprzedaz>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_SuperJakosc>' + replace(cast( @Twes_ESklepFlaga_SuperJakosc as nvarchar(1)),'0','') + '</AttributeNamepa_SuperJakosc>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_ZapytajOCene>' + replace(cast( @Twes_ESklepFlaga_ZapytajOCene as nvarchar(1)),'0','') + '</AttributeNamepa_ZapytajOCene>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_BezRabatu>' + replace(cast( @Twes_ESklepFlaga_BezRabatu as nvarchar(1)),'0','') + '</AttributeNamepa_BezRabatu>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_SuperCena>' + replace(cast( @Twes_ESklepFlaga_SuperCena as nvarchar(1)),'0','') + '</AttributeNamepa_SuperCena>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_NajlepiejOceniany>' + replace(cast( @Twes_ESklepFlaga_NajlepiejOceniany as nvarchar(1)),'0','') + '</AttributeNamepa_NajlepiejOceniany>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_RekomendacjaSprzedawcy>' + replace(cast( @Twes_ESklepFlaga_RekomendacjaSprzedawcy as nvarchar(1)),'0','') + '</AttributeNamepa_RekomendacjaSprzedawcy>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze +'    <AttributeNamepa_Nagroda>' + replace(cast( @Twes_ESklepFlaga_Nagroda as nvarchar(1)),'0','') + '</AttributeNamepa_Nagroda>'  + char(13) + char(10) " & vbNewLine


        pStr = pStr & " select @Wiersze = @Wiersze +'  </post>'  + char(13) + char(10) " & vbNewLine

        pStr = pStr & " --+ '   <towar>' " & vbNewLine
        pStr = pStr & " --+ '      <ean></ean>' " & vbNewLine
        pStr = pStr & " --+ '      <kod_dostawcy>'+ @Twr_Kod + '</kod_dostawcy>' " & vbNewLine
        pStr = pStr & " --+ '      <nazwa></nazwa>' " & vbNewLine
        pStr = pStr & " --+ '      <cena_netto_hurt></cena_netto_hurt>' " & vbNewLine
        pStr = pStr & " --+ '      <vat>' + REPLACE(@Twr_Stawka,'.', ',') + '</vat>' " & vbNewLine

        ' Advances the main cursor; the WHILE loop ends once @@FETCH_STATUS is no longer 0.
        pStr = pStr & " FETCH NEXT FROM GenerujWiersz " & vbNewLine
        pStr = pStr & " 	INTO @Twr_NumerKat, @DstStatus, @Twr_Nazwa, @Twr_EAN, @Twr_Stawka, @Twr_TwrId, @Twr_Kod, @Ilosc, @Cena, @Mag_Symbol, @Mag_MagId, @Cena_Brutto, @Cena_Netto, @Twr_Opis , @Twr_JMWysCm , @Twr_JMSzerCm , @Twr_JMDlugCm , @Twr_WagaKG , @Twr_JM , @Twr_Producent " & vbNewLine
        pStr = pStr & " 		END  " & vbNewLine
        pStr = pStr & " CLOSE GenerujWiersz; DEALLOCATE GenerujWiersz; " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze + '</data>' " & vbNewLine
        ' The batch returns one row with one column holding the full document.
        pStr = pStr & " select @Wiersze " & vbNewLine

        ''---------------------------------------------------
        Dim pDTa As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_ExecuteReader(pStr, False, 0)
        ''---------------------------------------------------

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Koniec zapytania SQL.", "", "Ścieżka do plików LOG")
        JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

        ' Only the first cell of the first row is used.
        If pDTa.Rows.Count > 0 Then
            ' NULL here means some appended value was NULL. It is logged and returned as "", so
            ' Eksport writes no file.
            If IsDBNull(pDTa.Rows(0)(0)) Then
                JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL zwrócił NULL!", "", "Ścieżka do plików LOG")
                JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

                Return ""
            Else
                JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Wynik zapytania SQL dane pobrane.", "", "Ścieżka do plików LOG")
                JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

                Return pDTa.Rows(0)(0)
            End If
        Else
            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL brak danych do wysyłki (Rows.Count = 0) !", "", "Ścieżka do plików LOG")
            JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

            Return ""
        End If
    End Function

    Private Sub Button_Generuj_Grupy_Click(sender As Object, e As EventArgs) Handles Button_Generuj_Grupy.Click
        Eksportuj_Grupy()
    End Sub

    ''' <summary>
    ''' Group export. It builds the XML in VB from Grupy_Class, writes an Eksport_Grupy_ file and
    ''' uploads only files matching that prefix. Timer, log and Finally handling match Eksport, and
    ''' exceptions outside the per-file Try leave the method after Finally.
    ''' </summary>
    Private Sub Eksportuj_Grupy()
        ' PLIK LOG
        Dim wfile_Log As System.IO.TextWriter = New System.IO.StreamWriter(JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Katalog LOG na dysku", False).ToString.Trim, "\") & "LOG_" & Format(Now, "yyyyMMdd_HHmmss") & ".txt", True)
        Try

            Me.Refresh()
            TS_ProgressBar.Visible = True
            TSL_Status.Text = "Eksportuję ..."
            TSL_Status.Visible = True
            Timer1.Enabled = False
            Label_kolejne.Visible = False

            If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then
                JK_Bibliotekax_4.Module_JK_Licencja.JK_Czy_Demo()

                TS_ProgressBar.Visible = False
                TSL_Status.Visible = False

                wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Wersja DEMO eksportuje 10 towarów!")
                wfile_Log.Flush()
            End If

            Application.DoEvents()

            Dim KatalogDysk As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Katalog na dysku", False).ToString.Trim, "\")
            Dim pAdresFTP As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Adres FTP", False).ToString.Trim, "/")
            Dim pUserNameFTP As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Użytkownik FTP", False).ToString.Trim
            Dim pHasloFTP As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Hasło FTP", False).ToString.Trim
            Dim pFTPPassive As Boolean = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("FTP active <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", False, True)
            Dim pKatalogWyslanePlikiDysk As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Katalog wysłanych na dysku", False).ToString.Trim, "\")

            wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Generowanie pliku XML...")
            wfile_Log.Flush()
            Dim pXML As String = ""

            ' ---------------------------------------
            ' GRUPY
            pGrupy = New JK_Bibliotekax_4.JK_Struktury.Grupy_Class

            pGrupy.Oddaj_Liste_ID_Towarow_W_Grupach_OPT(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Ścieżka startowa grupy do wysyłki (np. GRUPA GŁÓWNA\Rośliny\Kwiaty)", False).ToString.Trim, JK_Bibliotekax_4.JK_Struktury.Grupy_Class.Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw, True, True, JK_Bibliotekax_4.JK_Struktury.Grupy_Class._Separator_Kolumn_Enum.Tabulator)

            ' A new Grupy_Class is set up with a backslash separator, name-based paths and the
            ' top-group flag. It then loads CDN.TwrGrupy rows with TwG_GIDTyp = -16 and TwG_GrOTyp
            ' = -16, given as table, filter and column names.
            pGrupy = New JK_Bibliotekax_4.JK_Struktury.Grupy_Class
            pGrupy.Separator_Grup = "\"
            pGrupy.Co_Zawiera_Sciezka_Grup = JK_Bibliotekax_4.JK_Struktury.Grupy_Class.Co_Zawiera_Sciezka_Grup_Enum.Z_Nazw
            pGrupy.Czy_Wysylac_Z_Grupy_Top = Czy_Wysylac_Z_Grupy_Top
            pGrupy.Wczytaj_Grupy_Z_Tabeli("CDN.TwrGrupy", "TwG_GIDTyp = -16 and TwG_GrOTyp = -16", "TwG_TwGID", "TwG_GIDNumer", "TwG_GrONumer", "TwG_Kod", "TwG_Nazwa")

            ' Returns the groups under the configured start path; each becomes one Grupa element.
            Dim pGrupy_Table() As JK_Bibliotekax_4.JK_Struktury.Grupy_Class.Grupa = pGrupy.Oddaj_Grupy_By_Sciezka(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Ścieżka startowa grupy do wysyłki (np. GRUPA GŁÓWNA\Rośliny\Kwiaty)", False).ToString.Trim, True)

            ' Text fields go into CDATA sections, so characters such as & or < need no escaping.
            ' ID and ParentID are written as plain values.
            pXML = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>" & vbNewLine & "<data>" & vbNewLine
            For Each Grupa In pGrupy_Table
                pXML = pXML & "  <Grupa>" & vbNewLine
                pXML = pXML & "    <ID>" & Grupa.ID & "</ID>" & vbNewLine
                pXML = pXML & "    <ParentID>" & Grupa.ParentID & "</ParentID>" & vbNewLine
                pXML = pXML & "    <Sciezka><![CDATA[" & Grupa.Sciezka & "]]></Sciezka>" & vbNewLine
                pXML = pXML & "    <Kod><![CDATA[" & Grupa.Kod & "]]></Kod>" & vbNewLine
                pXML = pXML & "    <Nazwa><![CDATA[" & Grupa.Nazwa & "]]></Nazwa>" & vbNewLine
                pXML = pXML & "  </Grupa>" & vbNewLine
            Next

            pXML = pXML & "</data>" & vbNewLine

            ' -----------------------

            If pXML.Trim <> "" Then
                Dim Enc As New System.Text.UTF8Encoding(False)
                ' Same naming rule as the product file, but with the prefix Eksport_Grupy_.
                Dim pPlikXML As New System.IO.StreamWriter(KatalogDysk & "Eksport_Grupy_" & IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", False).ToString.Trim = "1", "", Format(Now, "yyyy-MM-dd_HH.mm.ss")) & ".xml", False, Enc)
                pXML = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Konwertuj_Tekst_WIN_UTF8(pXML)
                pPlikXML.Write(pXML)
                pPlikXML.Flush()
                pPlikXML.Close()
            End If

            ' Wysyłka na FTP
            wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Wysyłka na FTP...")
            wfile_Log.Flush()

            ' The narrower pattern keeps this export from sending product files.
            Dim FileNames() As String = System.IO.Directory.GetFiles(KatalogDysk, "Eksport_Grupy_*.xml")
            If FileNames.Length > 0 Then
                For Each fname In FileNames
                    fname = Mid(fname, InStrRev(fname, "\") + 1)

                    Dim pLogStr As String = "Eksport przebiegł pomyślnie."

                    Try
                        Dim request As System.Net.FtpWebRequest = DirectCast(System.Net.FtpWebRequest.Create(pAdresFTP & fname), System.Net.FtpWebRequest)
                        request.Credentials = New System.Net.NetworkCredential(pUserNameFTP, pHasloFTP)
                        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                        request.Timeout = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("FTP Timeout (ms)", False).ToString.Trim
                        request.Proxy = Nothing
                        request.UsePassive = pFTPPassive

                        Dim pFile = System.IO.File.ReadAllBytes(KatalogDysk & fname)
                        Dim pRequestStream As System.IO.Stream = request.GetRequestStream()
                        pRequestStream.Write(pFile, 0, pFile.Length)
                        pRequestStream.Flush()
                        pRequestStream.Close()
                        pRequestStream.Dispose()

                        ' przeniesienie plików do katalogu wyslane
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(KatalogDysk & fname, pKatalogWyslanePlikiDysk & fname, True)

                        pLogStr = pLogStr & " [" & fname & "]"

                        NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & pLogStr, ToolTipIcon.Info)

                        wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & pLogStr)
                        wfile_Log.Flush()

                    Catch Ex As Exception
                        pLogStr = "Eksport z błędami! [" & fname & "] " & vbNewLine & Ex.Message

                        NotifyIcon1.ShowBalloonTip(150000, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & pLogStr, ToolTipIcon.Info)

                        wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & pLogStr)
                        wfile_Log.Flush()
                    End Try

                    Application.DoEvents()
                Next
            Else
                NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & "Brak danych do eksportu.", ToolTipIcon.Info)

                wfile_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & "Brak danych do eksportu.")
                wfile_Log.Flush()
            End If

        Finally
            wfile_Log.Flush()
            wfile_Log.Close()

            Timer1.Enabled = CheckBox_Automat.Checked
            If CheckBox_Automat.Checked Then
                Me.__czas = NumericUpDown1.Value
                Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
                Label_kolejne.Visible = True
            End If

            TS_ProgressBar.Visible = False
            TSL_Status.Visible = True
            TSL_Status.Text = "Oczekiwanie na eksport..."

        End Try
    End Sub

    ''' <summary>
    ''' Has SQL Server build the group XML from CDN.fnTwrGrupy() in one batch. Like Przygotuj_Plik,
    ''' it returns "" on a NULL result or no rows.
    ''' </summary>
    Private Function Przygotuj_Plik_Grup(ByVal _Grupa As String) As String

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Start zapytania SQL (Grupy)...", "", "Ścieżka do plików LOG")
        JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

        Dim pStr As String = ""

        pStr = ""
        pStr = pStr & " declare @Grupa as nvarchar(max) " & vbNewLine
        pStr = pStr & " set @Grupa = '" & Replace(_Grupa, "'", "''") & "' " & vbNewLine
        pStr = pStr & " declare @Wiersze nvarchar(max) = '<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>' + char(13) + char(10) + '<data>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " declare @GrupaID as int , @ID as int, @ParentID as int, @Sciezka as nvarchar(max), @Kod as nvarchar(max), @Nazwa as nvarchar(max)" & vbNewLine
        ' Resolves the group code to its group number, which the cursor filter compares against.
        pStr = pStr & " SELECT   @GrupaID =  TwG_GIDNumer FROM CDN.TwrGrupy WHERE (TwG_GIDTyp = - 16) AND (TwG_GrOTyp = - 16) AND (TwG_Kod = @Grupa) " & vbNewLine
        pStr = pStr & " DECLARE GenerujWiersz CURSOR FOR  " & vbNewLine
        ' Rows are chosen by GrONumer > @GrupaID, a numeric comparison of group numbers. Demo mode
        ' limits the output to 10 rows, and an empty name falls back to the code.
        pStr = pStr & " SELECT  " & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo, " top(10) ", "") & " GIDNumer as ID, GrONumer as ParentID, replace(replace(Sciezka ,'\ ','#'),' #','') as Sciezka ,Kod,case when nazwa<>'' then nazwa else Kod end as nazwa from CDN.fnTwrGrupy() where GrONumer > @GrupaID  " & vbNewLine
        pStr = pStr & " OPEN GenerujWiersz " & vbNewLine
        pStr = pStr & " FETCH NEXT FROM GenerujWiersz " & vbNewLine
        pStr = pStr & " 	INTO  @ID, @ParentID, @Sciezka, @Kod, @Nazwa " & vbNewLine
        pStr = pStr & " 		WHILE @@FETCH_STATUS = 0 " & vbNewLine
        pStr = pStr & " 			BEGIN " & vbNewLine
        pStr = pStr & " 	select @Wiersze = @Wiersze  " & vbNewLine

        pStr = pStr & " +'  <Grupa>'  + char(13) + char(10) " & vbNewLine
        ' ID and ParentID are cast to nvarchar(10). A NULL in any concatenated value makes
        ' @Wiersze NULL, which is handled below as DBNull.
        pStr = pStr & " +'    <ID>' + cast(@ID as nvarchar(10)) +  '</ID>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <ParentID>' + cast(@ParentID as nvarchar(10)) +  '</ParentID>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Sciezka><![CDATA[' + @Sciezka + ']]></Sciezka>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Kod><![CDATA[' + @Kod + ']]></Kod>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'    <Nazwa><![CDATA[' + @Nazwa + ']]></Nazwa>'  + char(13) + char(10) " & vbNewLine
        pStr = pStr & " +'  </Grupa>'  + char(13) + char(10) " & vbNewLine

        pStr = pStr & " FETCH NEXT FROM GenerujWiersz " & vbNewLine
        pStr = pStr & " 	INTO @ID, @ParentID, @Sciezka, @Kod, @Nazwa " & vbNewLine
        pStr = pStr & " 		END  " & vbNewLine
        pStr = pStr & " CLOSE GenerujWiersz; DEALLOCATE GenerujWiersz; " & vbNewLine
        pStr = pStr & " select @Wiersze = @Wiersze + '</data>' " & vbNewLine
        pStr = pStr & " select @Wiersze " & vbNewLine

        ''---------------------------------------------------
        Dim pDTa As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_ExecuteReader(pStr, False, 0)
        ''---------------------------------------------------

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Koniec zapytania SQL.", "", "Ścieżka do plików LOG")
        JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

        ' Same result handling as Przygotuj_Plik: the first cell is returned, and NULL or no rows
        ' give "" with a log entry.
        If pDTa.Rows.Count > 0 Then
            If IsDBNull(pDTa.Rows(0)(0)) Then
                JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL (Grupy) zwrócił NULL!", "", "Ścieżka do plików LOG")
                JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

                Return ""
            Else
                JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Wynik zapytania SQL (Grupy) dane pobrane.", "", "Ścieżka do plików LOG")
                JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

                Return pDTa.Rows(0)(0)
            End If
        Else
            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL (Grupy) brak danych do wysyłki (Rows.Count = 0) !", "", "Ścieżka do plików LOG")
            JK_Bibliotekax_4.Module_LOG.writeFileLOG.Flush()

            Return ""
        End If
    End Function

End Class
