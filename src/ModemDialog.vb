''' <summary>
''' Accepts a modem dialog only when a phone number was typed and every non-empty line in both
''' command boxes starts with AT; otherwise it shows a German error box and stays open, while Cancel
''' closes it with a Cancel result.
''' </summary>
Public Class ModemDialog

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim I As String

        ' Text omits prompt and literal characters, so an untyped mask has length zero. The dialog
        ' then stays open.
        If TeleBox.Text.Length = 0 Then
            MsgBox("Es muss eine korrekte Telefonnummer eingegeben werden", MsgBoxStyle.Exclamation, "Fehler")
            Exit Sub
        End If

        ' Blank lines are skipped, and the prefix test ignores case under the current culture, so
        ' "atz" passes but " ATZ" fails.
        For Each I In PreText.Lines
            If I.Length > 0 Then
                If Not I.StartsWith("AT", True, Nothing) Then
                    MsgBox(PreGroup.Text & " müssen mit AT beginnen", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
                End If
            End If
        Next
        ' The first bad line in either list stops checking, and the message names that list by its
        ' group caption.
        For Each I In PostText.Lines
            If I.Length > 0 Then
                If Not I.StartsWith("AT", True, Nothing) Then
                    MsgBox(PostGroup.Text & " müssen mit AT beginnen", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
                End If
            End If
        Next
        ' Only reached after all checks pass.
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub TeleGroup_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TeleGroup.Enter

    End Sub
End Class
