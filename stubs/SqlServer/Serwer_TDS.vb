' Stand-in for SQL Server (the Optima database), not SQL Server itself: it speaks enough TDS 7.4
' to SqlClient (PRELOGIN without encryption, LOGIN7 accepting any user, SQL batches over several
' packets) and answers only what JK Eksport WooCommerce sends, from the sample tables in Dane.txt:
' the sys.objects check, CREATE FUNCTION|VIEW, a one-table SELECT on CDN.*, and the product
' export batch of Przygotuj_Plik. Anything else gets an error.
Public Class Serwer_TDS

    Public ReadOnly Tabele As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Functions and views created by CREATE FUNCTION|VIEW.</summary>
    Public ReadOnly Obiekty As New List(Of String)
    ''' <summary>Every SQL batch received, in order.</summary>
    Public ReadOnly Polecenia As New List(Of String)
    Public Port As Integer

    Private pListener As TcpListener
    Private Shared ReadOnly pInv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ''' <summary>
    ''' Dane.txt: "# CDN.Table", a header of Name:Type columns, then rows; fields split by "|".
    ''' </summary>
    Public Sub New(ByVal _Plik_Danych As String)
        Dim pTabela As DataTable = Nothing
        For Each pLinia As String In IO.File.ReadAllLines(_Plik_Danych)
            If pLinia.Trim = "" Then
                pTabela = Nothing
            ElseIf pLinia.StartsWith("#") Then
                pTabela = New DataTable(pLinia.Substring(1).Trim)
                Tabele(pTabela.TableName) = pTabela
            ElseIf pTabela.Columns.Count = 0 Then
                For Each pKolumna As String In pLinia.Split("|"c)
                    pTabela.Columns.Add(pKolumna.Split(":"c)(0), Type.GetType("System." & pKolumna.Split(":"c)(1)))
                Next
            Else
                pTabela.Rows.Add(pLinia.Split("|"c).Select(Function(p, i) Convert.ChangeType(p, pTabela.Columns(i).DataType, pInv)).ToArray)
            End If
        Next
    End Sub

    Public Sub Start(ByVal _Port As Integer)
        pListener = New TcpListener(IPAddress.Loopback, _Port)
        pListener.Start()
        Port = CType(pListener.LocalEndpoint, IPEndPoint).Port
        Dim pWatek As New Threading.Thread(AddressOf Przyjmuj) With {.IsBackground = True}
        pWatek.Start()
    End Sub

    Public Sub Zatrzymaj()
        pListener.Stop()
    End Sub

    Private Sub Przyjmuj()
        Try
            Do
                Dim pKlient As TcpClient = pListener.AcceptTcpClient()
                Dim pWatek As New Threading.Thread(Sub() Obsluz(pKlient)) With {.IsBackground = True}
                pWatek.Start()
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Private Sub Obsluz(ByVal _Klient As TcpClient)
        Using _Klient
            Dim pStrumien As NetworkStream = _Klient.GetStream()
            Try
                Do
                    Dim pTyp As Byte
                    Dim pDane() As Byte = Czytaj_Wiadomosc(pStrumien, pTyp)
                    If pDane Is Nothing Then Exit Do
                    Select Case pTyp
                        Case &H12 : Wyslij(pStrumien, Prelogin())
                        ' Any LOGIN7 is accepted without looking at user or password, whereas SQL
                        ' Server rejects bad credentials with error 18456.
                        Case &H10 : Wyslij(pStrumien, Login())
                        Case &H1
                            ' ALL_HEADERS (its total length first) precede the UCS-2 text.
                            Dim pNaglowki As Integer = BitConverter.ToInt32(pDane, 0)
                            Wyslij(pStrumien, Zapytanie(Encoding.Unicode.GetString(pDane, pNaglowki, pDane.Length - pNaglowki)))
                        ' RPC requests, as sent for parameterized commands, and attention (cancel)
                        ' packets end the connection here. SQL Server runs the first and
                        ' acknowledges the second.
                        Case Else : Exit Do
                    End Select
                Loop
            Catch ex As IO.IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' One message: packets (8-byte header, big-endian length) up to the one with status EOM.
    ''' </summary>
    Private Function Czytaj_Wiadomosc(ByVal _Strumien As NetworkStream, ByRef _Typ As Byte) As Byte()
        Dim pWynik As New IO.MemoryStream
        Do
            Dim pNaglowek() As Byte = Czytaj(_Strumien, 8)
            If pNaglowek Is Nothing Then Return Nothing
            _Typ = pNaglowek(0)
            Dim pTresc() As Byte = Czytaj(_Strumien, (pNaglowek(2) * 256 + pNaglowek(3)) - 8)
            If pTresc Is Nothing Then Return Nothing
            pWynik.Write(pTresc, 0, pTresc.Length)
            If (pNaglowek(1) And 1) = 1 Then Return pWynik.ToArray
        Loop
    End Function

    Private Function Czytaj(ByVal _Strumien As NetworkStream, ByVal _Ile As Integer) As Byte()
        Dim pBufor(_Ile - 1) As Byte
        Dim pJest As Integer = 0
        Do While pJest < _Ile
            Dim pN As Integer = _Strumien.Read(pBufor, pJest, _Ile - pJest)
            If pN = 0 Then Return Nothing
            pJest += pN
        Loop
        Return pBufor
    End Function

    ''' <summary>
    ''' A tabular-result message in packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Wyslij(ByVal _Strumien As NetworkStream, ByVal _Dane() As Byte)
        Dim pOd As Integer = 0
        Dim pNumer As Byte = 1
        Do
            Dim pIle As Integer = Math.Min(4096 - 8, _Dane.Length - pOd)
            Dim pOstatni As Boolean = pOd + pIle = _Dane.Length
            Dim pPakiet As New List(Of Byte) From {&H4, IIf(pOstatni, 1, 0), (pIle + 8) \ 256, (pIle + 8) Mod 256, 0, 0, pNumer, 0}
            pPakiet.AddRange(_Dane.Skip(pOd).Take(pIle))
            _Strumien.Write(pPakiet.ToArray, 0, pPakiet.Count)
            pOd += pIle
            pNumer = (pNumer + 1) Mod 256
            If pOstatni Then Exit Do
        Loop
    End Sub

    Private Function Prelogin() As Byte()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS; offsets after the 26-byte list.
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                           15, 0, 7, 208, 0, 0, 2, 0, 0}
    End Function

    Private Function Login() As Byte()
        Dim w As New IO.BinaryWriter(New IO.MemoryStream)
        ' The database is reported as Optima whatever catalog the login asked for. SQL Server
        ' switches to the requested database, or refuses the login when that database does not
        ' exist.
        Env_Change(w, 1, "Optima", "master")
        Env_Change(w, 4, "4096", "4096")
        Dim pNazwa As String = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + pNazwa.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        B_VarChar(w, pNazwa)
        w.Write(New Byte() {15, 0, 7, 208})
        w.Write(Done(0, 0, 0))
        Return CType(w.BaseStream, IO.MemoryStream).ToArray
    End Function

    Private Sub Env_Change(ByVal w As IO.BinaryWriter, ByVal _Typ As Byte, ByVal _Nowa As String, ByVal _Stara As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + (_Nowa.Length + _Stara.Length) * 2))
        w.Write(_Typ)
        B_VarChar(w, _Nowa)
        B_VarChar(w, _Stara)
    End Sub

    Private Sub B_VarChar(ByVal w As IO.BinaryWriter, ByVal _Tekst As String)
        w.Write(CByte(_Tekst.Length))
        w.Write(Encoding.Unicode.GetBytes(_Tekst))
    End Sub

    Private Function Done(ByVal _Status As UShort, ByVal _Polecenie As UShort, ByVal _Wiersze As Long) As Byte()
        Return New Byte() {&HFD}.Concat(BitConverter.GetBytes(_Status)).Concat(BitConverter.GetBytes(_Polecenie)).Concat(BitConverter.GetBytes(_Wiersze)).ToArray
    End Function

    ''' <summary>
    ''' ERROR token (class 16, SQL Server's number and text) and DONE with the error bit.
    ''' </summary>
    Private Function Blad(ByVal _Numer As Integer, ByVal _Tekst As String) As Byte()
        Dim w As New IO.BinaryWriter(New IO.MemoryStream)
        Dim pSerwer As String = "127.0.0.1"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + _Tekst.Length * 2 + 1 + pSerwer.Length * 2 + 1 + 4))
        w.Write(_Numer)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(_Tekst.Length))
        w.Write(Encoding.Unicode.GetBytes(_Tekst))
        B_VarChar(w, pSerwer)
        B_VarChar(w, "")
        w.Write(1)
        w.Write(Done(2, 0, 0))
        Return CType(w.BaseStream, IO.MemoryStream).ToArray
    End Function

    Private Function Zapytanie(ByVal _Sql As String) As Byte()
        SyncLock Polecenia
            Polecenia.Add(_Sql)
            Dim m As Match = Regex.Match(_Sql, "^\s*CREATE\s+(FUNCTION|VIEW)\s+\[dbo\]\.\[(\w+)\]", RegexOptions.IgnoreCase)
            If m.Success Then
                ' Only the name is kept, in memory. The body is not checked, a repeated CREATE of
                ' the same name succeeds where SQL Server reports that the object exists, and the
                ' list is empty after a restart.
                Obiekty.Add(m.Groups(2).Value)
                Return Done(0, &HB6, 0)
            End If

            m = Regex.Match(_Sql, "FROM\s+sys\.objects\s+WHERE\s+object_id\s*=\s*OBJECT_ID\(N'\[dbo\]\.\[(\w+)\]'\)\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim pDT As New DataTable
                pDT.Columns.Add("name", GetType(String))
                ' Only objects created since this process started are found here. Tables from
                ' Dane.txt are not listed, as they would be in sys.objects.
                If Obiekty.Contains(m.Groups(1).Value) Then pDT.Rows.Add(m.Groups(1).Value)
                Return Wynik(pDT)
            End If

            If _Sql.Contains("DECLARE GenerujWiersz CURSOR") Then Return Eksport_Towarow(_Sql)

            m = Regex.Match(_Sql, "^\s*SELECT\s+(.+?)\s+FROM\s+(CDN\.\w+)(?:\s+WHERE\s+(.+?))?(?:\s+ORDER\s+BY\s+(.+?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success AndAlso Tabele.ContainsKey(m.Groups(2).Value) Then
                Try
                    Dim pTabela As DataTable = Tabele(m.Groups(2).Value)
                    Dim pKolumny() As String = IIf(m.Groups(1).Value.Trim = "*", pTabela.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray,
                                                   m.Groups(1).Value.Split(","c).Select(Function(c) c.Trim).ToArray)
                    Dim pDT As DataTable = pTabela.Clone
                    ' WHERE and ORDER BY are evaluated as DataTable expressions, not T-SQL. Any
                    ' failure comes back as error 207, which SQL Server uses for an invalid column
                    ' name.
                    For Each pWiersz As DataRow In pTabela.Select(m.Groups(3).Value, m.Groups(4).Value)
                        pDT.ImportRow(pWiersz)
                    Next
                    Return Wynik(pDT.DefaultView.ToTable(False, pKolumny))
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is EvaluateException OrElse TypeOf ex Is SyntaxErrorException
                    Return Blad(207, ex.Message)
                End Try
            End If
            Return Blad(102, "The SQL Server stand-in does not answer this statement.")
        End SyncLock
    End Function

    ''' <summary>
    ''' COLMETADATA, ROW tokens and DONE: Int32 columns as INTN, the rest as NVARCHAR(MAX).
    ''' </summary>
    Private Function Wynik(ByVal _DT As DataTable) As Byte()
        Dim w As New IO.BinaryWriter(New IO.MemoryStream)
        w.Write(CByte(&H81))
        w.Write(CUShort(_DT.Columns.Count))
        For Each pKolumna As DataColumn In _DT.Columns
            w.Write(0)
            w.Write(CUShort(1))
            ' A Decimal or DateTime column therefore reaches SqlClient as a string, where SQL
            ' Server would send its own type.
            If pKolumna.DataType Is GetType(Integer) Then
                w.Write(New Byte() {&H26, 4})
            Else
                w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End If
            B_VarChar(w, pKolumna.ColumnName)
        Next
        For Each pWiersz As DataRow In _DT.Rows
            w.Write(CByte(&HD1))
            For Each pKolumna As DataColumn In _DT.Columns
                If pKolumna.DataType Is GetType(Integer) Then
                    If IsDBNull(pWiersz(pKolumna)) Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(pWiersz(pKolumna)))
                ElseIf IsDBNull(pWiersz(pKolumna)) Then
                    w.Write(ULong.MaxValue)
                Else
                    ' PLP: total length, one chunk, terminator.
                    Dim pBajty() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(pWiersz(pKolumna), pInv))
                    w.Write(CULng(pBajty.Length))
                    If pBajty.Length > 0 Then w.Write(pBajty.Length) : w.Write(pBajty)
                    w.Write(0)
                End If
            Next
        Next
        w.Write(Done(&H10, &HC1, _DT.Rows.Count))
        Return CType(w.BaseStream, IO.MemoryStream).ToArray
    End Function

    ''' <summary>
    ''' The export batch of Przygotuj_Plik, for the products listed in its Twr_TwrId in ( ... ) that
    ''' are active, have a name and a net price above 0; weight-0 products out when the batch holds
    ''' Twr_WagaKG &lt;&gt; 0, the first 10 under top(10). A missing gross price makes the whole
    ''' result NULL, as one NULL in the batch's + chain does.
    ''' </summary>
    Private Function Eksport_Towarow(ByVal _Sql As String) As Byte()
        Dim pLista As String = Regex.Match(_Sql, "Twr_TwrId in \(([^)]*)\)").Groups(1).Value
        If pLista.Trim = "" Then Return Blad(102, "Incorrect syntax near ')'.")
        Dim pID As List(Of Integer) = pLista.Split(","c).Select(Function(p) CInt(p.Trim)).ToList
        Dim pNetto As Integer = Regex.Match(_Sql, "set @CenaNettoLP = (-?\d+)").Groups(1).Value
        Dim pBrutto As Integer = Regex.Match(_Sql, "set @CenaBruttoLP = (-?\d+)").Groups(1).Value
        Dim pCeny As DataTable = Tabele("CDN.TwrCeny")
        Dim Cena = Function(_Twr As Integer, _Numer As Integer) pCeny.Select("TwC_TwrID = " & _Twr & " and TwC_TwCNumer = " & _Numer).Select(Function(r) CDec(r("TwC_Wartosc"))).FirstOrDefault

        Dim pTowary As IEnumerable(Of DataRow) = Tabele("CDN.Towary").Rows.Cast(Of DataRow).Where(
            Function(r) pID.Contains(r("Twr_TwrId")) AndAlso r("Twr_NieAktywny") = 0 AndAlso r("Twr_Nazwa").ToString.Trim <> "" AndAlso Cena(r("Twr_TwrId"), pNetto) > 0 AndAlso
                        (Not _Sql.Contains("Twr_WagaKG <> 0") OrElse r("Twr_WagaKG") <> 0))
        If Regex.IsMatch(_Sql, "SELECT\s+top\(10\)", RegexOptions.IgnoreCase) Then pTowary = pTowary.Take(10)

        Dim pWiersze As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<data>"
        For Each r As DataRow In pTowary
            If Not pCeny.Select("TwC_TwrID = " & r("Twr_TwrId") & " and TwC_TwCNumer = " & pBrutto).Any Then pWiersze = Nothing : Exit For
            pWiersze &= "  <post>" & vbCrLf &
                "    <Title><![CDATA[" & r("Twr_Nazwa") & "]]></Title>" & vbCrLf &
                "    <Excerpt><![CDATA[" & r("Twr_Kod") & "]]></Excerpt>" & vbCrLf &
                "    <EAN>" & r("Twr_EAN") & "</EAN>" & vbCrLf &
                "    <Sku>" & r("Twr_NumerKat") & "</Sku>" & vbCrLf &
                "    <Price>" & Cena(r("Twr_TwrId"), pNetto).ToString("0.0000", pInv) & "</Price>" & vbCrLf &
                "    <RegularPrice>" & Cena(r("Twr_TwrId"), pBrutto).ToString("0.0000", pInv) & "</RegularPrice>" & vbCrLf &
                "    <SalePrice>" & Cena(r("Twr_TwrId"), pNetto).ToString("0.0000", pInv) & "</SalePrice>" & vbCrLf &
                "    <Weight>" & CDec(r("Twr_WagaKG")).ToString("0.0000", pInv) & "</Weight>" & vbCrLf &
                "  </post>" & vbCrLf
        Next
        Dim pDT As New DataTable
        pDT.Columns.Add("", GetType(String))
        pDT.Rows.Add(IIf(pWiersze Is Nothing, DBNull.Value, pWiersze & "</data>"))
        Return Wynik(pDT)
    End Function

End Class
