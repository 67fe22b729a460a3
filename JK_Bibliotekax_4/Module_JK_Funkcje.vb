Public Module Module_JK_Funkcje

    ''' <summary>
    ''' Dopisuje znak na końcu tekstu, gdy tekst się nim nie kończy (np. "\" w ścieżce).
    ''' </summary>
    Public Function JK_LastChar(ByVal _Tekst As String, ByVal _Znak As String) As String
        If _Tekst.EndsWith(_Znak) Then Return _Tekst
        Return _Tekst & _Znak
    End Function

    ''' <summary>
    ''' Przenosi tekst ze strony kodowej Windows-1250 do UTF-8, tak że polskie litery zostają.
    ''' </summary>
    Public Function JK_Konwertuj_Tekst_WIN_UTF8(ByVal _Tekst As String) As String
        Dim pWin As System.Text.Encoding = System.Text.Encoding.GetEncoding(1250)
        Dim pBajty() As Byte = System.Text.Encoding.Convert(pWin, System.Text.Encoding.UTF8, pWin.GetBytes(_Tekst))
        Return System.Text.Encoding.UTF8.GetString(pBajty)
    End Function

    ''' <summary>
    ''' Ukrywa tekst (_Ukryj = True): AES z kluczem z SHA-256 klucza, wynik w Base64. Ta biblioteka
    ''' nie odczytuje ukrytych tekstów.
    ''' </summary>
    Public Function JK_Kr(ByVal _Tekst As String, ByVal _Ukryj As Boolean, ByVal _Klucz As String) As String
        If Not _Ukryj Then Throw New NotSupportedException("JK_Kr: odczyt ukrytego tekstu nie jest dostępny.")

        Using pAes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            Using pSha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                pAes.Key = pSha.ComputeHash(System.Text.Encoding.UTF8.GetBytes("JK_Bibliotekax_4" & _Klucz))
            End Using
            Dim pDane() As Byte = System.Text.Encoding.UTF8.GetBytes(_Tekst)
            Dim pWynik() As Byte = pAes.CreateEncryptor().TransformFinalBlock(pDane, 0, pDane.Length)
            Return Convert.ToBase64String(pAes.IV.Concat(pWynik).ToArray())
        End Using
    End Function

End Module
