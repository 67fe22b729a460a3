Public Module JK_Module1

    ''' <summary>
    ''' Parametry dodatkowe programu, pokazywane w oknie Ustawienia (Form_Opcje).
    ''' </summary>
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class

End Module
