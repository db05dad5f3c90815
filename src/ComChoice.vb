''' <summary>
''' A dialog form for choosing port settings: OK and Cancel set its DialogResult and close it,
''' picking "AUTO" in the port list disables the baud list, and a "+"/"-" button shows or hides an
''' extra block of group boxes and text boxes. The dialog starts collapsed. The toggle button's text
''' records which state it is in, and the constructor and the click handler move controls by the
''' same offset in opposite directions. The address box accepts up to three digits or spaces, plus
''' backspace.
''' </summary>
Public Class ComChoice

    ''' <summary>
    ''' Setting DialogResult before Close lets a caller that opened the form with ShowDialog read
    ''' which button ended it.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' The form opens collapsed so that it matches the "+" label, because MoreLessButton_Click
    ''' picks its direction from that text.
    ''' </summary>
    Public Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        Dim GbTextVOffset As Long

        ' The offset is the space the hidden block takes up; for example, heights of 40 and 20
        ' move the buttons up 60 pixels and shrink the form by 60.
        GbTextVOffset = GroupBox6.Height + PrefixCharBox.Height

        MoreLessButton.Text = "+"
        OK_Button.Top = OK_Button.Top - GbTextVOffset
        MoreLessButton.Top = MoreLessButton.Top - GbTextVOffset
        Cancel_Button.Top = Cancel_Button.Top - GbTextVOffset
        GroupBox5.Visible = False
        GroupBox6.Visible = False
        GroupBox7.Visible = False
        GroupBox8.Visible = False
        PrefixCharBox.Visible = False
        PreCmdBox.Visible = False
        PostCmdBox.Visible = False
        AddressBox.Visible = False
        Me.Height = Me.Height - GbTextVOffset

    End Sub

    Private Sub ComboPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboPort.SelectedIndexChanged
        ' Only the "AUTO" entry disables the baud list; choosing any other entry enables it again.
        If ComboPort.SelectedItem = "AUTO" Then
            ComboBaud.Enabled = False
        Else
            ComboBaud.Enabled = True
        End If
    End Sub

    Private Sub MoreLessButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoreLessButton.Click
        ' Verticalna udaljenost do GroupBox8
        Dim GbTextVOffset As Long
        ' This is the same formula the constructor uses, so expanding and then collapsing returns
        ' every control to its place, as long as those two heights have not changed.
        GbTextVOffset = GroupBox6.Height + PrefixCharBox.Height
        If MoreLessButton.Text = "+" Then
            ' Prosirenje forme
            MoreLessButton.Text = "-"
            OK_Button.Top = OK_Button.Top + GbTextVOffset
            MoreLessButton.Top = MoreLessButton.Top + GbTextVOffset
            Cancel_Button.Top = Cancel_Button.Top + GbTextVOffset
            GroupBox5.Visible = True
            GroupBox6.Visible = True
            GroupBox7.Visible = True
            GroupBox8.Visible = True
            PrefixCharBox.Visible = True
            PreCmdBox.Visible = True
            PostCmdBox.Visible = True
            AddressBox.Visible = True
            Me.Height = Me.Height + GbTextVOffset
        Else
            ' Sakrivanje onoga sto da se sakrije a to je sve poslije GroupBox 4
            MoreLessButton.Text = "+"
            OK_Button.Top = OK_Button.Top - GbTextVOffset
            MoreLessButton.Top = MoreLessButton.Top - GbTextVOffset
            Cancel_Button.Top = Cancel_Button.Top - GbTextVOffset
            GroupBox5.Visible = False
            GroupBox6.Visible = False
            GroupBox7.Visible = False
            GroupBox8.Visible = False
            PrefixCharBox.Visible = False
            PreCmdBox.Visible = False
            PostCmdBox.Visible = False
            AddressBox.Visible = False
            Me.Height = Me.Height - GbTextVOffset
        End If
    End Sub

    Private Sub AddressBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles AddressBox.KeyPress
        Dim KeyCode As Integer
        KeyCode = Asc(e.KeyChar)
        ' And binds tighter than Or, so this accepts digits 48 to 57 or a space 32. A key is
        ' rejected once the text already holds three characters: with "12" a third character is
        ' allowed, but with "123" it is not.
        If KeyCode >= 48 And KeyCode <= 57 Or KeyCode = 32 Then
            If Len(AddressBox.Text) > 2 Then e.Handled = True
        Else
            ' Backspace (8) still passes so the user can delete. Every other key is swallowed.
            If KeyCode <> &H8 Then
                e.Handled = True
            End If
        End If
    End Sub
End Class
