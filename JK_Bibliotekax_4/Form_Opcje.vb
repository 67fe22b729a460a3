''' <summary>
''' Okno ustawień: wiersz na każdy parametr z JK_Module1.MyApp_Par_Dodatkowe, w kolejności
''' dodania, pod nazwą jego grupy. OK zapisuje wartości w rejestrze, Anuluj je porzuca.
''' </summary>
Public Class Form_Opcje
    Inherits Form

    Private WithEvents Panel_Parametry As New Panel With {.Name = "Panel_Parametry", .Dock = DockStyle.Fill, .AutoScroll = True}
    ''' <summary>
    ''' OK has no DialogResult of its own; Button_OK_Click sets it only after saving, while the
    ''' Cancel on Anuluj closes the dialog without touching the registry.
    ''' </summary>
    Private WithEvents Button_OK As New Button With {.Name = "Button_OK", .Text = "OK", .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
    Private WithEvents Button_Anuluj As New Button With {.Name = "Button_Anuluj", .Text = "Anuluj", .DialogResult = DialogResult.Cancel,
                                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New()
        Text = "Ustawienia"
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(640, 420)
        Dim pDol As New Panel With {.Dock = DockStyle.Bottom, .Size = New Size(640, 36)}
        Button_OK.Location = New Point(472, 7)
        Button_Anuluj.Location = New Point(553, 7)
        pDol.Controls.AddRange(New Control() {Button_OK, Button_Anuluj})
        ' Panel_Parametry is added before pDol, so it lies in front in z-order. Docking is laid
        ' out from back to front, so the 36-pixel bottom strip takes its place first and the
        ' filling panel gets what remains.
        Controls.Add(Panel_Parametry)
        Controls.Add(pDol)
        AcceptButton = Button_OK
        CancelButton = Button_Anuluj
    End Sub

    ''' <summary>
    ''' Przy każdym pokazaniu okna wiersze są budowane od nowa z wartości w rejestrze.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        ' Because the rows are rebuilt from the registry, values typed before Anuluj are gone at
        ' the next showing. The hide after the dialog closes does not rebuild.
        If Visible Then Wypelnij()
        MyBase.OnVisibleChanged(e)
    End Sub

    Private Sub Wypelnij()
        Panel_Parametry.Controls.Clear()
        Dim pY As Integer = 8
        Dim pGrupa As String = ""
        For Each pPar As JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy In JK_Module1.MyApp_Par_Dodatkowe.Lista
            ' A header appears whenever the group differs from the previous row's. Groups A, A,
            ' "", A give header A and two rows, then one row without a header, then header A
            ' again, since pGrupa became "".
            If pPar.Grupa <> "" AndAlso pPar.Grupa <> pGrupa Then
                Panel_Parametry.Controls.Add(New Label With {.Text = pPar.Grupa, .Location = New Point(8, pY), .AutoSize = True,
                                                             .Font = New Font(Font, FontStyle.Bold)})
                pY += 22
            End If
            pGrupa = pPar.Grupa

            Panel_Parametry.Controls.Add(New Label With {.Text = pPar.Nazwa, .Location = New Point(8, pY + 3), .Size = New Size(340, 16)})
            Dim pPole As Control
            If pPar.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Lista_Rozwijana Then
                Dim pLista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                pLista.Items.AddRange(pPar.Wartosci)
                pPole = pLista
            Else
                pPole = New TextBox
            End If
            pPole.Name = pPar.Nazwa
            ' Button_OK_Click uses the parameter in Tag to tell fields from labels, which have no
            ' Tag and are skipped.
            pPole.Tag = pPar
            pPole.Location = New Point(352, pY)
            pPole.Size = New Size(250, 20)
            Panel_Parametry.Controls.Add(pPole)
            ' A missing value comes back as Nothing and shows as an empty field.
            pPole.Text = "" & JK_Rejestry.Rejestr_Odczytaj(pPar.Nazwa, pPar.Rejestr_HKLM)
            pY += 26
        Next
    End Sub

    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        For Each pPole As Control In Panel_Parametry.Controls
            Dim pPar As JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy = TryCast(pPole.Tag, JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy)
            If pPar IsNot Nothing Then JK_Rejestry.Rejestr_Zapisz(pPar.Nazwa, pPole.Text, pPar.Rejestr_HKLM)
        Next
        DialogResult = DialogResult.OK
    End Sub

End Class
