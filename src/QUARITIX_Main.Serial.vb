' Lets the user pick a serial port, sends AT commands to a modem, and exchanges commands with a
' device over SerialPort1, logging progress into RichTextBox1. SelectCom and ModemOptions copy
' shared fields such as DefPort, DefBaud, PreCmd and LastNum into a dialog and back, and save them
' under the application's key in HKEY_CURRENT_USER. The serial helpers run on the UI thread and
' pump the message loop while they wait, so other handlers can run in between. They write to
' SerialPort1 without opening it, so the port must be open first.
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class QUARITIX_Main
    Inherits System.Windows.Forms.Form

#Region "   Typedefs"
    Structure KnownProduct
        Dim name As String
        Dim ident As Integer
        Sub New(ByVal productName As String, ByVal productIdent As Integer)
            name = productName
            ident = productIdent
        End Sub
    End Structure
#End Region
#Region "   Constlist"
    ''' <summary>
    ''' Entries 0 to 24 have an ident equal to their index, so they can be reached by index. Later
    ''' entries have large idents and can only be found by comparing ident. "???" marks idents with
    ''' no name.
    ''' </summary>
    Private KProduct As KnownProduct() = { _
        New KnownProduct(My.Resources.QUARITIX_WUpStrings.sWeatherstation, 0), _
        New KnownProduct("QUARITIX 5", 1), _
        New KnownProduct("QUARITIX 9-5", 2), _
        New KnownProduct("QUARITIX 3", 3), _
        New KnownProduct("QUARITIX 4M", 4), _
        New KnownProduct("QUARITIX 5MP", 5), _
        New KnownProduct("???", 6), _
        New KnownProduct("???", 7), _
        New KnownProduct("QUARITIX 8M", 8), _
        New KnownProduct("???", 9), _
        New KnownProduct("QUARITIX 10", 10), _
        New KnownProduct("???", 11), _
        New KnownProduct("???", 12), _
        New KnownProduct("???", 13), _
        New KnownProduct("???", 14), _
        New KnownProduct("???", 15), _
        New KnownProduct("???", 16), _
        New KnownProduct("???", 17), _
        New KnownProduct("???", 18), _
        New KnownProduct("???", 19), _
        New KnownProduct("QUARITIX 55M", 20), _
        New KnownProduct("QUARITIX 55MV", 21), _
        New KnownProduct("QUARITIX 55MVH", 22), _
        New KnownProduct("???", 23), _
        New KnownProduct("???", 24), _
        New KnownProduct("WDS 2MV", 98329), _
        New KnownProduct("WDS 2MVH", 106521), _
        New KnownProduct("DFT 2MV", 98311), _
        New KnownProduct("DFT-RE 2MV", 98375), _
        New KnownProduct("DFT-RE 2MVH", 106567), _
        New KnownProduct("TEFE 2MV", 98309), _
        New KnownProduct("TE 2MV", 98305), _
        New KnownProduct("RMS 3M", 98368), _
        New KnownProduct("RMS 3MH", 106560), _
        New KnownProduct("GSS 2M", 98336), _
        New KnownProduct("HKS 2M", 98560), _
        New KnownProduct("UVS 2M", 98432), _
        New KnownProduct("WGWR 2M", 98328), _
        New KnownProduct("WGWR 2MH", 106520), _
        New KnownProduct("WGS 2M", 98312), _
        New KnownProduct("WRS 2M", 98320), _
        New KnownProduct("WDS 1MV", 32793), _
        New KnownProduct("WDS 1MVH", 40985), _
        New KnownProduct("DFT 1MV", 32775), _
        New KnownProduct("DFT-RE 1MV", 32839), _
        New KnownProduct("DFT-RE 1MVH", 41031), _
        New KnownProduct("TEFE 1MV", 32773), _
        New KnownProduct("TE 1MV", 32769), _
        New KnownProduct("RMS 1M", 32832), _
        New KnownProduct("RMS 1MH", 41024), _
        New KnownProduct("GSS 1M", 32800), _
        New KnownProduct("HKS 1M", 33024), _
        New KnownProduct("UVS 1M", 32896), _
        New KnownProduct("WGWR 1M", 32792), _
        New KnownProduct("WGWR 1MH", 40984), _
        New KnownProduct("WGS 1M", 32776), _
        New KnownProduct("WRS 1M", 32784)}
    ''' <summary>
    ''' Index 0 is the label prefix "EZ: " and the other entries are short codes, with "??" in
    ''' positions that have no code.
    ''' </summary>
    Private cProductEZ As String() = {"EZ: ", "TE", "DR", "FE", "WG", "WR", "SO", "RE", "UV", "LUX", "BF", "??", "??", "??", "H", "??", "??"}
    ''' <summary>
    ''' SelectCom points AutoBaudrates back at this array for AUTO. Otherwise it gives AutoBaudrates
    ''' a new one-element array with ReDim, so this list itself is never overwritten.
    ''' </summary>
    Private AUTOBAUDS As Integer() = {9600, 115200, 38400, 4800}
#End Region
#Region "   Globals"
    Private AvailablePorts As String() = System.IO.Ports.SerialPort.GetPortNames
    Private AutoBaudrates As Integer() = AUTOBAUDS
    ''' <summary>
    ''' The order matches the System.IO.Ports.Parity values 0 to 4, so the index stored in DefParity
    ''' lines up with that enumeration.
    ''' </summary>
    Private Parities As String() = {"None", "Odd", "Even", "Mark", "Space"}
    ''' <summary>
    ''' Upper bound 20 gives 21 slots, each Nothing until filled.
    ''' </summary>
    Private PortFound(20) As ComPort

    ''' <summary>
    ''' Command() returns the whole argument string, so the culture switches only when it is exactly
    ''' one of these four names. The switch comes before InitializeComponent so that localized form
    ''' resources load in that culture.
    ''' </summary>
    Public Sub New()
        Select Case Command()
            Case "de-DE"
                My.Application.ChangeUICulture("de-DE")
            Case "en-GB"
                My.Application.ChangeUICulture("en-GB")
            Case "en-US"
                My.Application.ChangeUICulture("en-US")
            Case "fr-FR"
                My.Application.ChangeUICulture("fr-FR")
        End Select
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Pumps events every 10 ms so the form stays responsive while the UI thread waits. The wait is
    ''' rounded up to a multiple of 10 ms and always makes at least one pass. Wait(25) counts 25,
    ''' 15, 5 and stops at -5 after about 30 ms, and Wait(0) still sleeps 10 ms.
    ''' </summary>
    Public Sub Wait(ByVal milliseconds As Integer)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            milliseconds -= 10
        Loop While (milliseconds > 0)
    End Sub

#End Region
#Region "   Handlers"
    Private Sub LogSpeichernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogSpeichernToolStripMenuItem.Click
        SaveFileDialog1.FileName = "*.rtf"
        SaveFileDialog1.DefaultExt = "*.rtf"
        SaveFileDialog1.CheckPathExists = True
        SaveFileDialog1.AddExtension = True
        SaveFileDialog1.OverwritePrompt = True
        SaveFileDialog1.InitialDirectory = SavePath
        SaveFileDialog1.Filter = "txt files (*.rtf)|*.rtf|All files (*.*)|*.*"
        ' FilterIndex is 1-based, so 2 selects "All files".
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.RestoreDirectory = True
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                RichTextBox1.SaveFile(SaveFileDialog1.FileName)
            Catch
                MessageBox.Show(My.Resources.QUARITIX_WUpStrings.sErrFileSave, My.Resources.QUARITIX_WUpStrings.sErr, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            ' Keeps the folder part of the chosen file. For "C:\logs\a.rtf" the last separator is
            ' at index 7, so this gives "C:\logs". The path is kept even if saving failed.
            SavePath = Mid$(SaveFileDialog1.FileName, 1, SaveFileDialog1.FileName.LastIndexOf(IO.Path.DirectorySeparatorChar))
            ' OpenSubKey returns Nothing when the parent key is missing. The resulting exception
            ' is swallowed, so the folder is then kept only for this session.
            Try
                Dim sk2 As RegistryKey
                sk2 = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH", True)
                Dim sk1 As RegistryKey
                sk1 = sk2.CreateSubKey("GalneVia", RegistryKeyPermissionCheck.ReadWriteSubTree)
                sk1.SetValue("Save Path", SavePath, RegistryValueKind.String)
                sk1.Close()
                sk2.Close()
            Catch
            End Try
        End If
    End Sub

    Private Sub SchnittstelleManuellToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SchnittstelleManuellToolStripMenuItem.Click
        If SelectCom(System.IO.Ports.SerialPort.GetPortNames, True) = DialogResult.OK Then
            MyClickPressHandler()
        End If
    End Sub

    Private Sub VollständigeAutoerkennungToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VollständigeAutoerkennungToolStripMenuItem.Click
        ' The flag flips before saving, so it stays flipped for the session even if the registry
        ' write fails.
        RecognizeAll = Not RecognizeAll
        Try
            Dim sk2 As RegistryKey
            sk2 = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH", True)
            Dim sk1 As RegistryKey
            sk1 = sk2.CreateSubKey("GalneVia", RegistryKeyPermissionCheck.ReadWriteSubTree)
            sk1.SetValue("RecognizeAllCOMs", RecognizeAll, RegistryValueKind.DWord)
            sk1.Close()
            sk2.Close()
        Catch
        End Try
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' ProgressBar1.Tag holds the per-tick step. ModemPost sets it to 0, and a zero or unset
        ' Tag leaves the bar to be stepped by hand.
        elapsedTime += 1
        If ProgressBar1.Tag Then
            ProgressBar1.Increment(ProgressBar1.Tag)
        End If
    End Sub

#End Region
#Region "   Dialogs"
    ''' <summary>
    ''' With FullSettings True the full settings dialog is shown, with an AUTO port entry. With False
    ''' only a port is picked, baud is disabled and the first port is preselected.
    ''' </summary>
    Private Function SelectCom(ByVal SelectablePorts As String(), ByVal FullSettings As Boolean) As DialogResult
        Dim ComSel As New ComChoice
        ComSel.ComboPort.Items.AddRange(SelectablePorts)
        ' Sorted keeps all items in string order, including "AUTO" added later. SelectedIndex 0
        ' below therefore picks the first name alphabetically: of COM10 and COM2, COM10 comes
        ' first.
        ComSel.ComboPort.Sorted = True
        If FullSettings Then
            ComSel.ComboPort.Items.Add("AUTO")
            If IsNothing(DefPort) Then DefPort = "AUTO"
            If ComSel.ComboPort.Items.Contains(DefPort) Then ComSel.ComboPort.SelectedItem = DefPort
            Dim bauds As String()
            bauds = {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"}
            ComSel.ComboBaud.Items.AddRange(bauds)
            ' A DefBaud not in this list leaves nothing selected, which keeps the old rate on OK.
            ComSel.ComboBaud.SelectedItem = DefBaud.ToString
            ComSel.ComboParity.Items.AddRange(Parities)
            ' DefParity must be 0 to 4 and DefStopbit 0 to 3, or setting SelectedIndex throws. The
            ' stop list follows the StopBits order None, One, Two, OnePointFive.
            ComSel.ComboParity.SelectedIndex = DefParity
            Dim stops As String()
            stops = {"0", "1", "2", "1.5"}
            ComSel.ComboStop.Items.AddRange(stops)
            ComSel.ComboStop.SelectedIndex = DefStopbit
            ComSel.PrefixCharBox.Text = PrefixChars
            ComSel.AddressBox.Text = StaAddr
            ComSel.PreCmdBox.Text = PreCmd
            ComSel.PostCmdBox.Text = PostCmd
        Else
            ComSel.ComboBaud.Enabled = False
            ' Requires at least one port. In this mode AvailablePorts, AutoBaudrates and the
            ' registry are left unchanged.
            ComSel.ComboPort.SelectedIndex = 0
        End If
        If ComSel.ShowDialog(Me) = DialogResult.OK Then
            ' With nothing selected, DefPort becomes Nothing, which is treated like AUTO below.
            DefPort = ComSel.ComboPort.SelectedItem
            If FullSettings Then
                ' The selected string is converted implicitly to Integer. With none selected the
                ' saved baud stays.
                If Not IsNothing(ComSel.ComboBaud.SelectedItem) Then DefBaud = ComSel.ComboBaud.SelectedItem
                DefParity = ComSel.ComboParity.SelectedIndex
                DefStopbit = ComSel.ComboStop.SelectedIndex
                PrefixChars = ComSel.PrefixCharBox.Text
                StaAddr = ComSel.AddressBox.Text
                ' Lines are joined with CRLF so SendPrePostCommands can split them back into one
                ' command per line.
                PreCmd = String.Join(vbCrLf, ComSel.PreCmdBox.Lines)
                PostCmd = String.Join(vbCrLf, ComSel.PostCmdBox.Lines)
                ' AUTO keeps every offered port and all AUTOBAUDS rates. A named port narrows both
                ' lists to that port and DefBaud.
                If DefPort = "AUTO" Or IsNothing(DefPort) Then
                    AvailablePorts = SelectablePorts
                    AutoBaudrates = AUTOBAUDS
                Else
                    ReDim AvailablePorts(0)
                    AvailablePorts(0) = DefPort
                    ReDim AutoBaudrates(0)
                    AutoBaudrates(0) = DefBaud
                End If
            End If
            SelectCom = Windows.Forms.DialogResult.OK
            If FullSettings Then
                Try
                    Dim sk2 As RegistryKey
                    ' If this key does not exist yet, OpenSubKey returns Nothing and the exception
                    ' is swallowed. Nothing is saved, yet the result stays OK.
                    sk2 = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH\GalneVia", True)
                    sk2.SetValue("Default_COM", DefPort, RegistryValueKind.String)
                    sk2.SetValue("Default_Baud", DefBaud, RegistryValueKind.DWord)
                    sk2.SetValue("Default_Parity", CStr(DefParity), RegistryValueKind.String)
                    sk2.SetValue("Default_Stop", CStr(DefStopbit), RegistryValueKind.String)
                    sk2.SetValue("Prefix_Chars", PrefixChars, RegistryValueKind.String)
                    sk2.SetValue("Pre Commands", PreCmd, RegistryValueKind.String)
                    sk2.SetValue("Post Commands", PostCmd, RegistryValueKind.String)
                    sk2.SetValue("Sta_Address", StaAddr, RegistryValueKind.String)
                    sk2.Close()
                Catch
                End Try
            End If
        Else
            ' Cancel is reported as Abort, and the caller in this class tests only for OK.
            SelectCom = Windows.Forms.DialogResult.Abort
        End If

    End Function

    Private Function ModemOptions() As DialogResult
        Dim ModemOpt As New ModemDialog
        ModemOpt.Text = My.Resources.QUARITIX_WUpStrings.sDeclareModemOptions
        ModemOpt.TeleBox.Text = LastNum
        ModemOpt.PreText.Text = PreMDCmd
        ModemOpt.PostText.Text = PostMDCmd
        If ModemOpt.ShowDialog(Me) = DialogResult.OK Then
            ModemOptions = DialogResult.OK
            LastNum = ModemOpt.TeleBox.Text
            PreMDCmd = String.Join(vbCrLf, ModemOpt.PreText.Lines)
            PostMDCmd = String.Join(vbCrLf, ModemOpt.PostText.Lines)
            Try
                Dim sk2 As RegistryKey
                sk2 = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH\GalneVia", True)
                sk2.SetValue("Last Number", LastNum, RegistryValueKind.String)
                sk2.SetValue("Pre Modem Command", PreMDCmd, RegistryValueKind.String)
                sk2.SetValue("Post Modem Command", PostMDCmd, RegistryValueKind.String)
                sk2.Close()
            Catch
            End Try
        Else
            ModemOptions = DialogResult.Abort
        End If
    End Function

#End Region
#Region "   Functions"
    ''' <summary>
    ''' Writes the command with CRLF, then polls up to Repeat times, waiting Delay ms, or Delay plus
    ''' 300 ms for a "?" command. It resends up to three times in all. Only the first non-empty
    ''' chunk read is returned, so a reply arriving in pieces can be cut short, and an empty string
    ''' means no reply. SendModem("ATH", 1000, 3) can take up to 3 × 3 × 1000 = 9 s.
    ''' </summary>
    Private Function SendModem(ByVal ATCommand As String, ByVal Delay As Integer, ByVal Repeat As Integer) As String
        Dim reply As String = ""
        Dim rep As Integer
        Dim tries As Integer
        tries = 3
        Do
            rep = Repeat
            SerialPort1.Write(ATCommand + vbCrLf)
            Do
                If InStr(ATCommand, "?") Then
                    Wait(300 + Delay)
                Else
                    Wait(Delay)
                End If
                If SerialPort1.BytesToRead > 0 Then reply = SerialPort1.ReadExisting
                rep -= 1
            Loop While reply = "" And rep > 0
            tries -= 1
        Loop While reply = "" And tries > 0
        SendModem = reply
    End Function

    ''' <summary>
    ''' Sends each non-empty line, logged as a post command when PostFlag is non-zero and as a pre
    ''' command otherwise, then waits 500 ms per line.
    ''' </summary>
    Private Sub SendPrePostCommands(ByVal PrePostCmd As String, ByVal PostFlag As Integer)
        Dim Lines() As String
        Dim ModemStr As String
        Lines = Split(PrePostCmd, vbCrLf)
        For Each Line As String In Lines
            If Line.Length > 0 Then
                If PostFlag Then
                    ModemStr = My.Resources.QUARITIX_WUpStrings.sSendPostCommand + ": \cf1"
                Else
                    ModemStr = My.Resources.QUARITIX_WUpStrings.sSendPreCommand + ": \cf1"
                End If
                If Line.Length > 0 Then
                    Dim AsciiCodes() As String
                    Dim lc, i As Integer
                    Dim AsciiCode As String
                    Dim AsciiChr As String
                    ' A segment after a backslash is a decimal code from 0 to 255, sent as that
                    ' character. Trailing text is sent literally, so "\65xy" sends "Axy".
                    ' Non-numeric segments and codes of 256 and above are sent as typed. Code 0
                    ' needs a leading "0". An empty segment that is neither first nor last becomes
                    ' one backslash, so "a\\b" sends "a\b".
                    AsciiCodes = Split(Line, "\")
                    ' lc runs from Length - 1 for the first segment down to 0 for the last, which
                    ' tells an empty segment whether it sits at either end.
                    lc = AsciiCodes.Length
                    For Each AsciiCode In AsciiCodes
                        lc -= 1
                        If AsciiCode.Length > 0 Then
                            ' Val reads only the leading digits, so "65xy" gives 65 and "xy" gives
                            ' 0.
                            i = Val(AsciiCode)
                            If (i > 0 And i < 256) Or (i = 0 And AsciiCode.StartsWith("0")) Then
                                AsciiChr = Chr(i)
                                ModemStr = ModemStr + "<" + i.ToString + ">"
                                ' Appends everything from the first non-digit on, both to what is
                                ' sent and to the log, so "\65xy" is logged as "<65>xy".
                                For c As Integer = 0 To AsciiCode.Length - 1
                                    If Asc(AsciiCode(c)) < 48 Or Asc(AsciiCode(c)) > 57 Then
                                        AsciiChr = AsciiChr + AsciiCode.Substring(c)
                                        ModemStr = ModemStr + AsciiCode.Substring(c)
                                        Exit For
                                    End If
                                Next
                                AsciiCode = AsciiChr
                            Else
                                ModemStr = ModemStr + AsciiCode
                            End If
                        Else
                            If lc > 0 And lc < AsciiCodes.Length - 1 Then
                                AsciiCode = "\"
                                ModemStr = ModemStr + "\\"
                            End If
                        End If
                        If AsciiCode.Length > 0 Then
                            SerialPort1.Write(AsciiCode)
                        End If
                    Next
                    ' Cuts the RTF before its last \par and appends the logged line plus a closing
                    ' brace. \cf1 and \cf0 switch colours from the box's colour table.
                    RichTextBox1.Rtf = Mid$(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\par")) + " \tab\cf0 " + ModemStr + "\cf0 \line \par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()

                    Wait(500)
                    If SerialPort1.BytesToRead > 0 Then ModemStr = SerialPort1.ReadExisting
                End If
            End If
        Next
        If (Lines.Length > 0) Then
            RichTextBox1.Rtf = Mid$(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) + " \par \par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
        End If
    End Sub

    ''' <summary>
    ''' Sends "+++" with pauses around it, which puts a Hayes-style modem into command mode, then
    ''' sends ATH. Buffers are discarded so stale data is not taken for the ATH reply. It tries up
    ''' to 10 times until a reply contains OK and returns the last reply, which may be empty. Each
    ''' try takes about 2 s plus up to 9 s in SendModem, about 110 s at worst.
    ''' </summary>
    Private Function ModemHangUp() As String
        Dim resp As String
        Dim reset As Integer
        reset = 10
        Do
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            Wait(10)
            SerialPort1.Write("+")
            Wait(500)
            SerialPort1.Write("+")
            Wait(500)
            SerialPort1.Write("+")
            Wait(1000)
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            resp = SendModem("ATH", 1000, 3)
            reset -= 1
        Loop Until resp.Contains("OK") Or reset = 0
        ModemHangUp = resp
    End Function

    ''' <summary>
    ''' Sends only lines starting with AT in any letter case. Tag 0 stops Timer1 from stepping the
    ''' bar, which moves one step per non-empty line. The maximum also counts empty lines, so the
    ''' bar can stop short of full.
    ''' </summary>
    Private Function ModemPost(ByVal PCMD As String) As String
        Dim Lines() As String
        Dim ModemStr As String
        Lines = Split(PCMD, vbCrLf)
        ProgressBar1.Tag = 0
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = Lines.Length
        ProgressBar1.Value = 0
        ModemPost = ""
        For Each Line As String In Lines
            If Line.Length > 0 Then
                If Line.StartsWith("AT", True, Nothing) Then
                    RichTextBox1.Rtf = Mid$(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) + "\cf0 " + My.Resources.QUARITIX_WUpStrings.sSendModemCmd + ": \cf1 " + Line + "\cf0...  \cf1\par}"
                    ModemStr = SendModem(Line, 100, 3)
                    If ModemStr.Contains("OK") Then
                        ' Each status is spliced in by cutting the RTF at its last space and
                        ' appending new text with a closing brace. A reply holding both OK and
                        ' ERROR gets both.
                        RichTextBox1.Rtf = Mid$(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) + "\cf3 OK  \cf1\par}"
                    End If
                    If ModemStr.Contains("ERROR") Then
                        RichTextBox1.Rtf = Mid$(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) + "\cf2 ERROR  \cf1\par}"
                    End If
                    If Line.Contains("?") Then
                        ' Appending CRLF before splitting makes element 1 always exist. A reply
                        ' "X" CRLF "Y" CRLF "OK" yields "Y", and a reply with no line break yields
                        ' an empty string.
                        RichTextBox1.Rtf = Mid$(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) + "\line\cf0 " + My.Resources.QUARITIX_WUpStrings.sInfoModemGetRet + ": \cf1" + Split(ModemStr & vbCrLf, vbCrLf)(1) + "\par}"
                    End If
                End If

                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                ProgressBar1.Increment(1)

                Wait(100)
            End If
        Next
    End Function

    ''' <summary>
    ''' Listens only when QUARITIXCommand is Nothing. The reply accumulates across repeats, and each
    ''' repeat resends. It stops once TestStr appears and the length reaches MinTestLen, or after
    ''' about MaxWait × Repeat ms. Repeat ≤ 0 still runs once.
    ''' </summary>
    Private Function TalkQUARITIX(ByVal QUARITIXCommand As String, ByVal TestStr As String, ByVal MinTestLen As Integer, ByVal MaxWait As Integer, ByVal Repeat As Integer) As String
        ' Every chunk read is appended, so replies to resent commands collect in one string.
        TalkQUARITIX = ""
        Do
            If Not IsNothing(QUARITIXCommand) Then SerialPort1.Write(QUARITIXCommand)
            Dim w As Integer
            w = MaxWait
            ' Polls every 10 ms so the call returns as soon as the condition holds. With MaxWait
            ' 500 and Repeat 3, the command is written at most three times and the call ends
            ' within about 1.5 s.
            Do
                Application.DoEvents()
                Threading.Thread.Sleep(10)
                w -= 10
                ' Read only what waits: Mono's ReadExisting blocks on an empty port.
                If SerialPort1.BytesToRead > 0 Then TalkQUARITIX += SerialPort1.ReadExisting
            Loop Until (TalkQUARITIX.Contains(TestStr) And TalkQUARITIX.Length >= MinTestLen) Or w <= 0

            Repeat -= 1
        Loop Until (TalkQUARITIX.Contains(TestStr) And TalkQUARITIX.Length >= MinTestLen) Or Repeat <= 0
    End Function

#End Region
End Class
