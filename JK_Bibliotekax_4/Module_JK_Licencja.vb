Public Module Module_JK_Licencja

    ''' <summary>
    ''' Wersja demonstracyjna: eksport ograniczony do 10 towarów.
    ''' </summary>
    Public _Czy_Wersja_Demo As Boolean = True

    Private pForm_Demo As Form

    ''' <summary>
    ''' Informuje użytkownika, że to wersja demonstracyjna. Okno nie jest modalne, więc eksport
    ''' idzie dalej.
    ''' </summary>
    Public Sub JK_Czy_Demo()
        If pForm_Demo Is Nothing OrElse pForm_Demo.IsDisposed Then
            pForm_Demo = New Form With {.Text = "Wersja DEMO", .Size = New Size(360, 120), .FormBorderStyle = FormBorderStyle.FixedToolWindow,
                                        .StartPosition = FormStartPosition.CenterScreen, .TopMost = True, .ShowInTaskbar = False}
            pForm_Demo.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                                    .Text = "To jest wersja demonstracyjna programu." & vbNewLine & "Wersja DEMO eksportuje 10 towarów!"})
        End If
        pForm_Demo.Show()
    End Sub

End Module
