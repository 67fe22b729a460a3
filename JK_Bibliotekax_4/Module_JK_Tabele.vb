''' <summary>
''' Połączenie z bazą SQL Server (Optima) i zapytania do niej. Dane połączenia są w rejestrze
''' (HKEY_CURRENT_USER) pod nazwami z Nazwy_Polaczenia.
''' </summary>
Public Module Module_JK_Tabele

    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = True

    Private _Polaczenie As SqlConnection

    ''' <summary>
    ''' Serwer, baza, użytkownik, hasło.
    ''' </summary>
    Public ReadOnly Nazwy_Polaczenia() As String = {"Serwer SQL", "Baza SQL", "Użytkownik SQL", "Hasło SQL"}

    ''' <summary>
    ''' Otwiera połączenie z danymi z rejestru. Gdy ich nie ma albo połączenie się nie udaje, okno
    ''' połączenia pyta o nie, aż połączenie się otworzy (dane zostają zapisane) albo użytkownik
    ''' anuluje. _Form.Tag: True po połączeniu, False po anulowaniu. _Moduly to moduły Optimy
    ''' (np. "KB;KP"), do logowania w samej Optimie, której tu nie ma; program wywołuje tę metodę
    ''' tylko z _Czy_Komunikaty = False i _Czy_Pytac = True.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal _Form As Form, ByVal _Czy_Komunikaty As Boolean, ByVal _Moduly As String, ByVal _Czy_Pytac As Boolean)
        Dim pDane(3) As String
        For i As Integer = 0 To 3
            pDane(i) = "" & JK_Rejestry.Rejestr_Odczytaj(Nazwy_Polaczenia(i), False)
        Next

        Dim pBlad As String = Otworz_Polaczenie(pDane)
        Do While pBlad <> ""
            LOG_Zapisz_do_LOGu("Błąd połączenia z bazą: " & pBlad, "SQL", "Ścieżka do plików LOG")
            Using pOkno As New Form_Polaczenie
                pOkno.Ustaw_Dane(pDane, pBlad)
                If pOkno.ShowDialog() <> DialogResult.OK Then
                    _Form.Tag = False
                    Exit Sub
                End If
                pDane = pOkno.Oddaj_Dane()
            End Using
            pBlad = Otworz_Polaczenie(pDane)
        Loop

        For i As Integer = 0 To 3
            JK_Rejestry.Rejestr_Zapisz(Nazwy_Polaczenia(i), pDane(i), False)
        Next
        _Form.Tag = True
    End Sub

    ''' <summary>
    ''' Zwraca "" po otwarciu połączenia albo treść błędu.
    ''' </summary>
    Private Function Otworz_Polaczenie(ByVal _Dane() As String) As String
        If _Dane(0).Trim = "" Then Return "Brak danych połączenia."
        Dim pBuilder As New SqlConnectionStringBuilder With {.DataSource = _Dane(0), .InitialCatalog = _Dane(1), .UserID = _Dane(2),
                                                             .Password = _Dane(3), .ApplicationName = Application.ProductName}
        Try
            If _Polaczenie IsNot Nothing Then _Polaczenie.Close()
            _Polaczenie = New SqlConnection(pBuilder.ConnectionString)
            _Polaczenie.Open()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function Tabela_Select(ByVal _Kolumny As String, ByVal _Tabela As String, ByVal _Warunek As String, ByVal _Sortowanie As String,
                                  ByVal _Czy_Komunikaty As Boolean, ByVal _Timeout As Integer) As DataTable
        Dim pStr As String = "SELECT " & _Kolumny & " FROM " & _Tabela
        If _Warunek.Trim <> "" Then pStr = pStr & " WHERE " & _Warunek
        If _Sortowanie.Trim <> "" Then pStr = pStr & " ORDER BY " & _Sortowanie
        Return Tabela_WykonajPolecenie_ExecuteReader(pStr, _Czy_Komunikaty, _Timeout)
    End Function

    Public Sub Tabela_WykonajPolecenie(ByVal _Polecenie As String, ByVal _Czy_Komunikaty As Boolean, ByVal _Timeout As Integer)
        Try
            Using pCmd As New SqlCommand(_Polecenie, _Polaczenie) With {.CommandTimeout = _Timeout}
                pCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Blad_SQL(ex, _Polecenie, _Czy_Komunikaty)
        End Try
    End Sub

    ''' <summary>
    ''' Zwraca wynik zapytania; po błędzie SQL pustą tabelę.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_ExecuteReader(ByVal _Polecenie As String, ByVal _Czy_Komunikaty As Boolean, ByVal _Timeout As Integer) As DataTable
        Dim pDT As New DataTable
        Try
            Using pCmd As New SqlCommand(_Polecenie, _Polaczenie) With {.CommandTimeout = _Timeout}
                Using pReader As SqlDataReader = pCmd.ExecuteReader()
                    pDT.Load(pReader)
                End Using
            End Using
        Catch ex As Exception
            Blad_SQL(ex, _Polecenie, _Czy_Komunikaty)
            Return New DataTable
        End Try
        Return pDT
    End Function

    Private Sub Blad_SQL(ByVal _Ex As Exception, ByVal _Polecenie As String, ByVal _Czy_Komunikaty As Boolean)
        LOG_Zapisz_do_LOGu("Błąd SQL: " & _Ex.Message & vbNewLine & _Polecenie, "SQL", "Ścieżka do plików LOG")
        writeFileLOG.Flush()
        If _Czy_Komunikaty Then MsgBox(_Ex.Message, MsgBoxStyle.Critical, "Błąd SQL")
    End Sub

End Module
