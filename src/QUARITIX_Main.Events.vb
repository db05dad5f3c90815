' Handles the main form's lifetime and input. On load it reads settings and window geometry from a
' per-user registry key, creating the key with defaults when it is missing, and it writes the
' geometry back on close unless InProgress is set. Left clicks, the space key and the context-menu
' entries all adjust the step counter schritt and then call MyClickPressHandler. Abort only sets
' CancelProgress for the running work to see. Two helpers work on hex text lines with a
' nine-character header: DecryptLine swaps digits after the header, and ChecksumLine rebuilds the
' line with a fresh two's-complement checksum byte.
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class QUARITIX_Main
    Inherits System.Windows.Forms.Form

    ' current state
    ' Settings for logging etc.

    Private Sub QUARITIX_Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' While work is running, closing is refused by cancelling the event, so settings are never
        ' saved halfway through a step.
        If InProgress = True Then
            e.Cancel = True
            Exit Sub
        End If

        ' OpenSubKey returns Nothing when the key does not exist, so the first SetValue then
        ' throws and the empty Catch skips the save.
        Dim OurReg As RegistryKey

        Try
            ' save Geometry
            OurReg = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH\GalneVia", True)
            ' Save the geometry even if the window is minimized/maximized
            ' (So we store it the way it'd be if it were restored)
            If (Me.WindowState = FormWindowState.Normal) Then
                ' Position and size are written only in the Normal state, because Left, Top, Width
                ' and Height report the minimized or maximized bounds otherwise. The last normal
                ' geometry stays in the registry.
                OurReg.SetValue("Window Main X", Me.Left, RegistryValueKind.DWord)
                OurReg.SetValue("Window Main Y", Me.Top, RegistryValueKind.DWord)
                OurReg.SetValue("Window Main W", Me.Width, RegistryValueKind.DWord)
                OurReg.SetValue("Window Main H", Me.Height, RegistryValueKind.DWord)
            End If
            ' WindowState is always written, so a window closed while maximized reopens maximized
            ' over the stored normal bounds.
            OurReg.SetValue("Window Main S", Me.WindowState, RegistryValueKind.DWord)
            OurReg.Close()

        Catch
            ' Cannot save geometry (nothing to do anyway)
        End Try


    End Sub

    ''' <summary>
    ''' Passing False removes the Close entry from the window's system menu, which also disables the
    ''' title-bar close button. Passing True calls GetSystemMenu with bRevert set, which restores
    ''' the default system menu and its Close entry.
    ''' </summary>
    Public Sub ShowCloseButton(ByVal hWnd As IntPtr, ByVal bShowButton As Boolean)
        Dim hSysMenu As IntPtr

        If bShowButton = False Then
            hSysMenu = GetSystemMenu(hWnd, False)
            If hSysMenu <> IntPtr.Zero Then
                DeleteMenu(hSysMenu, SC_CLOSE, MF_BYCOMMAND)
            End If
        Else
            GetSystemMenu(hWnd, True)
        End If

        ' DrawMenuBar forces the caption area to repaint, so the button state changes at once.
        DrawMenuBar(hWnd)
    End Sub

    ''' <summary>
    ''' These defaults are used for every missing value and are what the two create branches below
    ''' write.
    ''' </summary>
    Private Sub QUARITIX_Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Initialization
        DefPort = "AUTO"
        DefBaud = 9600
        DefParity = Parity.None
        DefStopbit = StopBits.Two

        PrefixChars = ""
        RecognizeAll = True

        LoadPath = "C:\"
        SavePath = "C:\"
        LastNum = ""
        Dim OurReg As RegistryKey
        Dim CompanyKey As RegistryKey
        Dim MainKey As RegistryKey
        Dim AutoDetectItem As ToolStripMenuItem
        ' Check for existence of specific key and create it if required
        Try
            ' Windows Software
            OurReg = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH", True)
            ' There are three cases. If the parent key is missing, both keys are created with
            ' defaults. If only the program subkey is missing, it alone is created. Otherwise the
            ' stored values are read into the form's fields. Only the read case changes the window
            ' bounds.
            If IsNothing(OurReg) Then
                ' Create our key, set default values
                CompanyKey = Registry.CurrentUser.CreateSubKey("Software\Ralralia GmbH", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                MainKey = Registry.CurrentUser.CreateSubKey("Software\Ralralia GmbH\GalneVia", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                MainKey.SetValue("Default_COM", DefPort, RegistryValueKind.String)        ' Setting
                MainKey.SetValue("Default_Baud", DefBaud, RegistryValueKind.DWord)         ' Setting
                ' CStr on an enum gives its numeric text, for example "0" for Parity.None and "2"
                ' for StopBits.Two. The read branch turns this back into a number with CInt.
                MainKey.SetValue("Default_Parity", CStr(DefParity), RegistryValueKind.String)        ' Setting
                MainKey.SetValue("Default_Stop", CStr(DefStopbit), RegistryValueKind.String)        ' Setting
                MainKey.SetValue("Prefix_Chars", PrefixChars, RegistryValueKind.String)   ' Setting
                ' CBool(True) is stored as DWord 1. The read side treats any value above zero as
                ' enabled.
                MainKey.SetValue("RecognizeAllCOMs", CBool(True), RegistryValueKind.DWord)    ' Setting

                MainKey.SetValue("Load Path", LoadPath, RegistryValueKind.String)
                MainKey.SetValue("Save Path", SavePath, RegistryValueKind.String)
                MainKey.SetValue("Window Main X", 175, RegistryValueKind.DWord)
                MainKey.SetValue("Window Main Y", 175, RegistryValueKind.DWord)
                MainKey.SetValue("Window Main W", 600, RegistryValueKind.DWord)
                MainKey.SetValue("Window Main H", 300, RegistryValueKind.DWord)
                MainKey.SetValue("Window Main S", FormWindowState.Normal, RegistryValueKind.DWord)
                MainKey.SetValue("Last Number", LastNum, RegistryValueKind.String)
                MainKey.SetValue("Pre Modem Command", "", RegistryValueKind.String)
                MainKey.SetValue("Post Modem Command", "", RegistryValueKind.String)
                MainKey.SetValue("Sta_Address", "", RegistryValueKind.String)
                MainKey.Close()
                CompanyKey.Close()

            Else
                ' Read values
                Dim RegeditKey As RegistryKey = OurReg.OpenSubKey("GalneVia", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                ' This branch also writes Pre Commands, Post Commands and the modem values from
                ' the current fields. The parent-missing branch above does not write the first
                ' two.
                If IsNothing(RegeditKey) Then
                    MainKey = OurReg.CreateSubKey("GalneVia", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    MainKey.SetValue("Default_COM", DefPort, RegistryValueKind.String)        ' Setting
                    MainKey.SetValue("Default_Baud", DefBaud, RegistryValueKind.DWord)         ' Setting
                    MainKey.SetValue("Default_Parity", CStr(DefParity), RegistryValueKind.String)        ' Setting
                    MainKey.SetValue("Default_Stop", CStr(DefStopbit), RegistryValueKind.String)        ' Setting
                    MainKey.SetValue("Prefix_Chars", PrefixChars, RegistryValueKind.String)        ' Setting
                    MainKey.SetValue("Pre Commands", PreCmd, RegistryValueKind.String)
                    MainKey.SetValue("Post Commands", PostCmd, RegistryValueKind.String)
                    MainKey.SetValue("RecognizeAllCOMs", 1, RegistryValueKind.DWord)   ' Setting

                    MainKey.SetValue("Load Path", LoadPath, RegistryValueKind.String)
                    MainKey.SetValue("Save Path", SavePath, RegistryValueKind.String)
                    MainKey.SetValue("Window Main X", 175, RegistryValueKind.DWord)
                    MainKey.SetValue("Window Main Y", 175, RegistryValueKind.DWord)
                    MainKey.SetValue("Window Main W", 600, RegistryValueKind.DWord)
                    MainKey.SetValue("Window Main H", 300, RegistryValueKind.DWord)
                    MainKey.SetValue("Window Main S", FormWindowState.Normal, RegistryValueKind.DWord)
                    MainKey.SetValue("Last Number", LastNum, RegistryValueKind.String)
                    ' Modem related for Autodialler
                    MainKey.SetValue("Pre Modem Command", PreMDCmd, RegistryValueKind.String)
                    MainKey.SetValue("Post Modem Command", PostMDCmd, RegistryValueKind.String)
                    MainKey.SetValue("Sta_Address", StaAddr, RegistryValueKind.String)
                    MainKey.Close()
                Else
                    ' Read existing Regedit content
                    DefPort = CStr(RegeditKey.GetValue("Default_COM", "COM1"))        ' Setting
                    ' Each GetValue default covers a single missing value in an otherwise existing
                    ' key. Default_COM falls back to "COM1" here, while the create branches write
                    ' "AUTO".
                    DefBaud = CInt(RegeditKey.GetValue("Default_Baud", 9600))          ' Setting
                    DefParity = CInt(RegeditKey.GetValue("Default_Parity", Parity.None))         ' Setting
                    DefStopbit = CInt(RegeditKey.GetValue("Default_Stop", StopBits.Two))         ' Setting
                    PrefixChars = CStr(RegeditKey.GetValue("Prefix_Chars", ""))   ' Setting
                    PreCmd = CStr(RegeditKey.GetValue("Pre Commands", ""))
                    PostCmd = CStr(RegeditKey.GetValue("Post Commands", ""))
                    RecognizeAll = (RegeditKey.GetValue("RecognizeAllCOMs", 1) > 0)       ' Setting

                    LoadPath = CStr(RegeditKey.GetValue("Load Path", "C:\"))
                    SavePath = CStr(RegeditKey.GetValue("Save Path", "C:\"))
                    ' Bounds are set before WindowState, so a stored maximized state is applied on
                    ' top of the restored normal bounds. Those bounds are what the form returns to
                    ' when the user restores it.
                    Me.Left = CInt(RegeditKey.GetValue("Window Main X", 175))
                    Me.Top = CInt(RegeditKey.GetValue("Window Main Y", 175))
                    Me.Width = CInt(RegeditKey.GetValue("Window Main W", 600))
                    Me.Height = CInt(RegeditKey.GetValue("Window Main H", 300))
                    WindowState = CInt(RegeditKey.GetValue("Window Main S", FormWindowState.Normal))
                    LastNum = CStr(RegeditKey.GetValue("Last Number", ""))

                    ' Modem related for Autodialler
                    PreMDCmd = CStr(RegeditKey.GetValue("Pre Modem Command", ""))
                    PostMDCmd = CStr(RegeditKey.GetValue("Post Modem Command", ""))
                    StaAddr = CStr(RegeditKey.GetValue("Sta_Address", ""))
                    RegeditKey.Close()
                End If
            End If
        Catch
            ' Cannot access the registry keys (nothing to do anyway)
        Finally
            ' The parent key is closed here in every branch, including after an exception.
            If Not IsNothing(OurReg) Then OurReg.Close()
        End Try

        ' The wizard starts at step 1, the direct configuration. Step 0 is reached only through
        ' the remote-configuration menu entry.
        schritt = 1
        InProgress = False
        CancelProgress = False
        ProgressBar1.Tag = 0
        ' Message &H410 (PBM_SETSTATE) shows the progress bar green.
        SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)
        transmission = -1
        RichTextBox1.Clear()
        RichTextBox1.ReadOnly = True
        ' The welcome text is built as RTF. Entries \cf1 to \cf3 select the three colours in the
        ' colour table and \cf0 the default. The text of context-menu item 1 is inserted so the
        ' instructions quote the menu entry by name.
        RichTextBox1.Rtf = "{\rtf1\ansi\ansicpg1252\deff0\deflang1031{\fonttbl{\f0\fnil\fcharset0 Arial Black;}{\f1\fnil\fcharset0 Courier New;}}" _
                           & "{\colortbl ;\red0\green77\blue187;\red160\green0\blue0;\red0\green160\blue32;}" _
                           & "\viewkind4\uc1\pard\sa200\sl276\slmult1\tx4544\tx6248\qc\lang7\ul\b\f0\fs24 " & My.Resources.QUARITIX_WUpStrings.sWelcome _
                           & "\ulnone  \super\b0\fs16 (V." & Me.ProductVersion & " " & My.Application.UICulture.Name & ")\nosupersub\fs22\par\par" _
                           & "\pard\sa200\sl276\slmult1\b\f1 " & My.Resources.QUARITIX_WUpStrings.sStep1 & ": \cf1\lang1031\b0\fs20 " _
                           & My.Resources.QUARITIX_WUpStrings.sStep1Txt & "\cf2.\cf3. \cf1\line\cf0 " _
                           & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & ContextMenuStrip1.Items(1).Text & "' \cf0 " _
                           & My.Resources.QUARITIX_WUpStrings.sInContextMenu & " (" & My.Resources.QUARITIX_WUpStrings.sMouseKeySecondary _
                           & ")" & My.Resources.QUARITIX_WUpStrings.sToChooseIntfManual & "\par\par}"
        RichTextBox1.ZoomFactor = 1.0
        Me.RichTextBox1.Cursor = Cursors.Hand

        ' Item 2 is assumed to be a ToolStripMenuItem. Its check mark mirrors RecognizeAll as
        ' loaded from the registry.
        AutoDetectItem = ContextMenuStrip1.Items(2)
        AutoDetectItem.Checked = RecognizeAll

        ' Initial step 1
        ContextMenuStrip1.Items(0).Enabled = True
        ContextMenuStrip1.Items(0).Image = ImageList1.Images(3)
        ' Item 0 shows the remote-configuration text. The shared menu handler matches it by this
        ' text and sets schritt to 0.
        ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote
        ' contextMenueStrip1 Eintrag 1 = "Schnittstelle manuell konfigurieren.
        ContextMenuStrip1.Items(1).Enabled = True
        PFindex = -1

    End Sub

    ''' <summary>
    ''' Control sizes follow the form's outer size with fixed margins. For example, an 600 x 300
    ''' form gives a text box of 560 x 220 and puts the progress bar's top at 240.
    ''' </summary>
    Private Sub QUARITIX_Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Dim w As Integer, h As Integer, l As Integer

        w = Me.Width
        h = Me.Height
        l = Me.Left

        RichTextBox1.Width = w - 40
        RichTextBox1.Height = h - 80

        ProgressBar1.Width = w - 10
        ProgressBar1.Top = h - 60
    End Sub

    Private Sub RichTextBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RichTextBox1.Click
        ' Mono raises Click for the right button as well; that click only opens the context menu.
        If TypeOf e Is MouseEventArgs AndAlso DirectCast(e, MouseEventArgs).Button <> MouseButtons.Left Then Exit Sub
        MyClickPressHandler()
    End Sub

    ''' <summary>
    ''' The space key acts like a left click on the text box.
    ''' </summary>
    Private Sub RichTextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles RichTextBox1.KeyPress

        Select Case e.KeyChar

            Case " "c
                MyClickPressHandler()
                ' Setting KeyChar to Chr(0) consumes the key, so the box does nothing further with
                ' the space.
                e.KeyChar = Chr(0)

        End Select
    End Sub

    ''' <summary>
    ''' A single handler serves several menu items. It tells them apart by comparing the sender's
    ''' current text with resource strings, through late binding. Item 0 changes its text, so the
    ''' same entry can mean remote configuration or abort.
    ''' </summary>
    Private Sub SchrittÜberspringenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SchrittÜberspringenToolStripMenuItem.Click, AbbrechenToolStripMenuItem.Click

        If sender.text = My.Resources.QUARITIX_WUpStrings.sStepNext Then
            ' Step values of 0 or less are raised to 1 before the increment, so Next from step 0
            ' lands on step 2.
            If schritt <= 0 Then
                schritt = 1
            End If

            schritt = schritt + 1

            MyClickPressHandler()
        ElseIf sender.text = My.Resources.QUARITIX_WUpStrings.sStepPrev Then
            ' Previous never goes below step 0, and nothing is called when the step is already 0.
            If schritt > 0 Then
                schritt = schritt - 1
                MyClickPressHandler()
            End If
        ElseIf sender.text = My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote Then
            ' contextMenueStrip1 Eintrag 2
            schritt = 0
            MyClickPressHandler()
        ElseIf sender.text = My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect Then
            ' contextMenueStrip1 Eintrag 2
            schritt = 1
            MyClickPressHandler()
        ElseIf sender.text = My.Resources.QUARITIX_WUpStrings.sAbort Then
            ' contextMenueStrip1 Eintrag 0 during a scan, or Eintrag 6
            CancelProgress = True
            ' Disabling the text box stops clicks and key presses from calling MyClickPressHandler
            ' again while the cancel takes effect.
            RichTextBox1.Enabled = False
        End If

    End Sub


    ''' <summary>
    ''' Only the text after the nine-character header is changed. A key character from "1" to "9"
    ''' sets the shift, and "0" or any non-digit returns s unchanged. The text must be at least nine
    ''' characters long.
    ''' </summary>
    Private Function DecryptLine(ByVal s As String, ByRef cCrypt As Char) As String
        Dim d As Integer
        DecryptLine = s

        ' remove prefix (first 9 characters)
        d = Asc(cCrypt) - 48
        If d < 0 Or d > 9 Then
            d = 0
        End If
        If s.Length > 0 AndAlso d > 0 Then
            ' remove chars from length
            DecryptLine = s.Substring(9)

            ' decrypt
            DecryptLine = DecryptLine.Replace("9", "Q")
            DecryptLine = DecryptLine.Replace("8", "R")
            DecryptLine = DecryptLine.Replace("7", "S")
            DecryptLine = DecryptLine.Replace("6", "T")
            DecryptLine = DecryptLine.Replace("5", "U")
            DecryptLine = DecryptLine.Replace("4", "V")
            DecryptLine = DecryptLine.Replace("3", "W")
            DecryptLine = DecryptLine.Replace("2", "X")
            DecryptLine = DecryptLine.Replace("1", "Y")
            ' The start value is 2d-1. Each following letter gets one less, wrapping from 0 back
            ' to 9. For example, with key "1", Y becomes 1, X becomes 9 and so on down to Q
            ' becoming 2. The digits 1 through 9 therefore map to 1, 9, 8, 7, 6, 5, 4, 3, 2.
            d = d + (d - 1)
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("Y", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("X", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("W", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("V", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("U", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("T", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("S", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("R", Chr(48 + d))
            d = d - 1
            If (d < 1) Then d = 9
            DecryptLine = DecryptLine.Replace("Q", Chr(48 + d))

            ' add first 9 characters
            DecryptLine = s.Substring(0, 9) & DecryptLine
        End If

    End Function

    ''' <summary>
    ''' The first nine characters hold a mark, a hex byte count, a four-digit hex address and a hex
    ''' type byte. Lines of nine characters or fewer give an empty string. The count decides how
    ''' many data bytes are copied, and any old checksum after them is dropped.
    ''' </summary>
    Private Function ChecksumLine(ByVal s As String) As String
        Dim chk As Integer, d As Integer, i As Integer
        ChecksumLine = ""
        chk = 0
        If s.Length > 9 Then
            ' remove existing checksum and get length
            d = System.Convert.ToInt32(s.Chars(1) & s.Chars(2), 16)
            chk = d + System.Convert.ToByte(s.Chars(3) & s.Chars(4), 16)
            chk = chk + System.Convert.ToByte(s.Chars(5) & s.Chars(6), 16)
            chk = chk + System.Convert.ToByte(s.Chars(7) & s.Chars(8), 16)
            ChecksumLine = s.Substring(0, 9)
            i = 9
            While d <> 0
                chk = chk + System.Convert.ToByte(s.Chars(i) & s.Chars(i + 1), 16)
                ChecksumLine = ChecksumLine & (s.Substring(i, 2))
                i = i + 2
                d = d - 1
            End While
            ' The checksum is the two's complement of the low byte of the sum of the count,
            ' address, type and data bytes. For example, ":0100000041" sums to 0x42 = 66, and 255
            ' - 66 + 1 = 190 gives "BE", so the result is ":0100000041BE".
            chk = chk And 255
            chk = 255 - chk
            chk = chk + 1
            chk = chk And 255
            ChecksumLine = ChecksumLine & chk.ToString("X2")
        End If

    End Function

End Class
