''' <summary>
''' Parametry programu w rejestrze, w kluczu Software\JK\[nazwa produktu]. Flaga _HKLM wybiera
''' HKEY_LOCAL_MACHINE (True) albo HKEY_CURRENT_USER (False).
''' </summary>
Public Module JK_Rejestry

    Private Function Klucz_Programu(ByVal _HKLM As Boolean) As RegistryKey
        Dim pGalaz As RegistryKey = IIf(_HKLM, Registry.LocalMachine, Registry.CurrentUser)
        Return pGalaz.CreateSubKey("Software\JK\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(ByVal _Nazwa As String, ByVal _Wartosc As Object, ByVal _HKLM As Boolean)
        Using pKlucz As RegistryKey = Klucz_Programu(_HKLM)
            pKlucz.SetValue(_Nazwa, _Wartosc)
        End Using
    End Sub

    ''' <summary>
    ''' Zwraca Nothing, gdy wartości o tej nazwie nie ma.
    ''' </summary>
    Public Function Rejestr_Odczytaj(ByVal _Nazwa As String, ByVal _HKLM As Boolean) As Object
        Using pKlucz As RegistryKey = Klucz_Programu(_HKLM)
            Return pKlucz.GetValue(_Nazwa)
        End Using
    End Function

    Public Function Rejestr_Czy_jest(ByVal _Nazwa As String, ByVal _HKLM As Boolean) As Boolean
        Return Rejestr_Odczytaj(_Nazwa, _HKLM) IsNot Nothing
    End Function

End Module
