' Runs one step of a firmware update per call. The field schritt picks the step, and most branches
' set it for the next call. Step 0 finds a modem and dials a station, 1 scans ports for a wired
' station, 2 loads a hex file and plans what to program, 3 puts the station into update mode, 4
' streams the file with DLE handshakes, 5 reads the version back, and 9 disposes everything and
' closes the form. PortFound, PFindex, ProgrammingFlags and SerialPort1 carry state between steps,
' and each log message is spliced into RichTextBox1.Rtf.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class QUARITIX_Main
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Most long steps set InProgress, hide the close button with ShowCloseButton and show the wait
  ''' cursor, then put all three back before leaving. A step ends in one of two ways. It can change
  ''' schritt, so the next call runs another step, or leave it as it is, so the same step is
  ''' retried. Steps 0, 1, 3 and 4 can send schritt back to 0 or 1 after a failure, which restarts
  ''' the sequence at dialling or at scanning.
  ''' </summary>
  Private Sub MyClickPressHandler()
    ' Several locals change role between steps. e is the reopen and retry counter in step 0, the
    ' count of stations found in step 1, the parse state in step 2 and the ACK count in step 4. j,
    ' k, h and i are likewise reused as indexes, flags and scratch values. c holds the per-record
    ' retry budget and the end-of-transfer code in step 4, and s is a caret offset for in-place
    ' status updates.
    Dim i, j, e, c, h As Int64
    Dim k As Int32
    Dim s As Integer
    Dim d As Double
    Dim ts As TimeSpan
    Dim v, a, u As String
    Dim w() As String
    Dim lastElapsed, lineCount As Integer
    Dim mSchl, mSchl1 As RegistryKey

    ' Returns at once while a step runs, so a call made during a long step cannot start a second
    ' exchange on SerialPort1.
    If InProgress Then Exit Sub

    ' schritt takes the values 0 to 5 and 9; any other value falls through the Select and does
    ' nothing.
    Select Case schritt

      Case 0
        'Sucht nach Comports
        If AvailablePorts.Length = 0 Then
          ' With no serial ports the error is shown and schritt stays 0, so the next call scans
          ' again. Like most log writes here, this keeps the RTF up to its last backslash, which
          ' drops the closing control word and brace. It then appends a picture group, the text
          ' and its own \par...} ending, so the document is closed again after each write.
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrNoCom & "\b0\line " & My.Resources.QUARITIX_WUpStrings.sErrNoComTxt & "\cf1\par\par}"
          ' Putting the caret at the end and scrolling to it keeps the newest message visible;
          ' this pair follows most log writes below.
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()
          Exit Sub
        Else
          ' The list is built anew from AUTOBAUDS, so repeated runs keep the same rates. The extra
          ' last slot holds 115200. Example: 4 entries in AUTOBAUDS give 5 slots.
          AutoBaudrates = AUTOBAUDS.Clone()
          ReDim Preserve AutoBaudrates(AUTOBAUDS.Length)
          AutoBaudrates(AUTOBAUDS.Length) = 115200
          ' Sorting then reversing leaves the rates in descending order, so the fastest is probed
          ' first. AUTOBAUDS {9600, 19200, 38400, 57600} becomes {115200, 57600, 38400, 19200,
          ' 9600}. If AUTOBAUDS already holds 115200, that rate appears twice and is probed twice
          ' on every port.
          Array.Sort(AutoBaudrates)
          Array.Reverse(AutoBaudrates)

          ProgressBar1.Tag = 0
          ProgressBar1.Minimum = 0
          ' One increment per probe: 3 ports and 5 rates give a maximum of 15.
          ProgressBar1.Maximum = AvailablePorts.Length * AutoBaudrates.Length
          ProgressBar1.Value = 0
          RichTextBox1.Enabled = False
          InProgress = True

          ' With InProgress set and the close button hidden, no other step starts while the ports
          ' are probed. Each later exit from this step shows the button again and clears
          ' InProgress.
          ShowCloseButton(Me.Handle, False)
          Me.Cursor = Cursors.WaitCursor

          ' e stays 0 unless some port answers OK; the check after the port loop uses e = 0 to
          ' show the no-modem message.
          e = 0
          ' Sorted by name, so the probe order is the same from run to run.
          Array.Sort(AvailablePorts)

          For Each port In AvailablePorts
            'Reset Device
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sIdentModem & " " & port & ": \cf1\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

            Try
              ' PortName can only be changed while the port is closed, so the port is closed
              ' first. Close on a port that is already closed does nothing.
              SerialPort1.Close()
              SerialPort1.PortName = port
              SerialPort1.Close()
              Thread.Sleep(10)

            Catch
              ' A failure here replaces the text after the last colon with sErrCom. The rate loop
              ' still runs for this port, and a failing Open then ends it.
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(":") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErrCom & ": \cf1\par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()

            End Try

            For Each baud In AutoBaudrates
              v = ""
              ' Each probe uses 8 data bits, no parity and one stop bit at the rate under test,
              ' with RTS and DTR raised. These values stay on SerialPort1, and step 4 reads the
              ' rate, data bits, stop bits and parity back when it patches the UART record of the
              ' defs.
              SerialPort1.BaudRate = baud
              SerialPort1.RtsEnable = True
              SerialPort1.DtrEnable = True
              SerialPort1.WriteTimeout = 5000
              SerialPort1.ReadTimeout = 5000
              SerialPort1.StopBits = System.IO.Ports.StopBits.One
              SerialPort1.DataBits = 8
              SerialPort1.Parity = System.IO.Ports.Parity.None
              Wait(250)
              ProgressBar1.Increment(1)

              Try
                SerialPort1.Open()

                If SerialPort1.IsOpen Then
                  SerialPort1.DiscardInBuffer()
                  SerialPort1.DiscardOutBuffer()
                  Wait(10)
                  ' The first AT gets one short try and its answer is overwritten. Only the reply
                  ' to the second, with a longer wait and three tries, decides whether a modem is
                  ' on this port.
                  v = SendModem("AT", 100, 1)
                  v = SendModem("AT", 500, 3)
                Else
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()

                End If

              Catch
                ' An exception from Open is shown as sErrNoAccess. The bar jumps by the whole rate
                ' count, e.g. 5, and Exit For leaves the rate loop, so the next port is probed.
                ProgressBar1.Increment(AutoBaudrates.Length)
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErrNoAccess & " \cf1\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                Exit For

              End Try

              Try
                ' The port is closed after every probe; it is reopened below only when the reply
                ' contained OK.
                SerialPort1.Close()
                Thread.Sleep(10)

              Catch

              End Try

              ' OK means a modem answered at this rate. The rate replaces the text after the last
              ' space on the port's line, and the port is reopened at that rate.
              If v.Contains("OK") Then
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 " & baud.ToString & " \cf1\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()

                ' Makes up to 10 attempts, 50 ms apart, to reopen the port at the rate that
                ' answered. On success Exit Do leaves e above 0; after ten failures e is 0.
                e = 10
                Do
                  Try
                    SerialPort1.Open()

                    If SerialPort1.IsOpen Then Exit Do
                    e -= 1
                    Wait(50)

                  Catch
                    e -= 1
                    Wait(50)

                  End Try

                Loop Until e = 0

                ' e above 0 means the port is open again. If all ten opens failed, this port's
                ' rate loop ends at the Exit For below, and e = 0 later shows the no-modem message
                ' unless a later port changes e.
                If e > 0 Then
                  'Talk_Down - Kommuniaktion unter Win7 sonst nicht möglich
                  e = 3
                  Do
                    ' ATE0 is the standard command that turns command echo off. It is sent up to
                    ' three times until a reply holds OK, leaving e at 2, 1 or 0.
                    v = SendModem("ATE0", 100, 3)
                    e -= 1
                  Loop Until v.Contains("OK") Or e = 0

                  SerialPort1.DiscardInBuffer()
                  SerialPort1.DiscardOutBuffer()
                  Wait(10)

                  ' Continues only when the options dialog returns OK and LastNum holds a number
                  ' afterwards. Any other result takes the cancel branch, which closes the port
                  ' and offers direct configuration instead.
                  If ModemOptions() = Windows.Forms.DialogResult.OK And LastNum.Length > 0 Then
                    ' PreMDCmd holds one command per line. Empty lines are skipped, and only lines
                    ' starting with AT, in any letter case, are sent, though every non-empty line
                    ' advances the bar.
                    w = Split(PreMDCmd, vbCrLf)

                    ProgressBar1.Tag = 0
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Maximum = w.Length
                    ProgressBar1.Value = 0

                    For Each a In w
                      If a.Length > 0 Then
                        If a.StartsWith("AT", True, Nothing) Then
                          ' The line ends with '...  ' so that the OK or ERROR written next can
                          ' cut at its last space and replace the trailing blank.
                          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoModemSendCmd & ": \cf1 " & a & "\cf0...  \cf1\par}"
                          v = SendModem(a, 100, 3)

                          If v.Contains("OK") Then RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
                          If v.Contains("ERROR") Then RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf2 ERROR  \cf1\par}"
                          ' For a query command the reply's second line is shown. Appending vbCrLf
                          ' before splitting keeps index 1 valid. A reply 'OK' splits to {'OK',
                          ' ''} and shows nothing, while a reply that starts with a line break
                          ' shows its first text line.
                          If a.Contains("?") Then RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\line\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoModemGetRet & ": \cf1" & Split(v & vbCrLf, vbCrLf)(1) & "}"
                        End If

                        RichTextBox1.SelectionStart = RichTextBox1.TextLength
                        RichTextBox1.ScrollToCaret()
                        ProgressBar1.Increment(1)
                        Wait(100)
                      End If
                    Next

                    'Wählen
                    ProgressBar1.Maximum = 60
                    ' For dialling the bar is set full at 60, Tag is set to -1 and Timer1 runs at
                    ' 1000 ms. The same interval and maximum are then passed to SendModem for the
                    ' dial command.
                    ProgressBar1.Value = ProgressBar1.Maximum
                    ProgressBar1.Tag = -1

                    elapsedTime = 0
                    Timer1.Interval = 1000
                    Timer1.Enabled = True

                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoModemDial & " \cf1 " & LastNum & "\cf0...  \cf1\par\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                    ' vbCrLf is appended so that Split(v, vbCrLf)(1) below always has an element
                    ' 1, even for a one-line reply.
                    v = SendModem("ATD" & LastNum, Timer1.Interval, ProgressBar1.Maximum) & vbCrLf

                    ' 'CONNECT ' with its trailing space matches only a connect message followed
                    ' by more text, such as 'CONNECT 9600'. A reply without it is handled as a
                    ' timeout.
                    If v.Contains("CONNECT ") Then
                      RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3" & Split(v, vbCrLf)(1) & "\par\par}"

                      Wait(1000)
                      ' After a one-second pause the station is asked for LEVEL through the modem
                      ' link; only a reply holding VOLTAGE counts as a station found.
                      v = TalkQUARITIX(PrefixChars & "*" & StaAddr & "LEVEL" & CR, sDLE_ACK, 2, 2000, 3)

                      If v.Contains("VOLTAGE") Then
                        ' The modem path stores its station in slot 0 and sets PFindex to 0,
                        ' replacing whatever slot 0 held.
                        PortFound(0) = New ComPort
                        PortFound(0).port = port
                        PortFound(0).baud = baud
                        PortFound(0).modem = True
                        ' -1: not reported, so the transfer keeps the file's settings.
                        PortFound(0).DeviceAddress = -1
                        PortFound(0).ProtocolSelect = -1
                        PortFound(0).InputFlags = -1

                        ' The level is the number after the first '>': a reply ending in
                        ' 'VOLTAGE>12.5' gives 12.5. Without '>', IndexOf is -1, Substring(0)
                        ' keeps the whole reply, and Val of text that starts with letters gives 0.
                        v = v.Substring(v.IndexOf(">") + 1)
                        PortFound(0).LevelState = Val(v)
                        PFindex = 0

                        RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf3\b " & My.Resources.QUARITIX_WUpStrings.sInfoModem1 & " " & PortFound(PFindex).port & " " & My.Resources.QUARITIX_WUpStrings.sInfoModem2 & "\b0\cf1\par\par}"
                        RichTextBox1.SelectionStart = RichTextBox1.TextLength
                        RichTextBox1.ScrollToCaret()

                        'Anzeige der Meldung einen Modemstation zu aktivieren
                        If PortFound(PFindex).LevelState > 9.9 Or PortFound(PFindex).LevelState < 0 Then
                          ' This branch runs for a level above 9.9 or a negative one, meaning not
                          ' reported. The step 2 instruction is shown. Levels from 0 to 9.9 take
                          ' the warning branch instead.
                          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep2 & ":\cf1  \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sStep2Txt & "\b0\cf0\lang7\par\par}"
                          RichTextBox1.SelectionStart = RichTextBox1.TextLength
                          RichTextBox1.ScrollToCaret()
                          ' Going straight to 2 skips the direct scan of step 1, since the station
                          ' was found over the modem; the next call loads the hex file.
                          schritt = 2
                        Else
                          ' On the warning path schritt stays 0. The message asks the user to pick
                          ' the relabelled first menu item to go on with step 2.
                          ContextMenuStrip1.Items(0).Enabled = True
                          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sWarnLevel & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " " & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & My.Resources.QUARITIX_WUpStrings.sStepNext & "' \cf2 " & My.Resources.QUARITIX_WUpStrings.sInContextMenu & My.Resources.QUARITIX_WUpStrings.sToProceedWith & " \line\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep2 & "\cf2  \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sAndChooseFirmware & "\b0\cf0\lang7\par\par}"
                          RichTextBox1.SelectionStart = RichTextBox1.TextLength
                          RichTextBox1.ScrollToCaret()
                          ContextMenuStrip1.Items(0).Enabled = True
                          ContextMenuStrip1.Items(0).Image = ImageList1.Images(0)
                          ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sStepNext
                        End If

                        ' The port is left open on success, so the following steps keep talking to
                        ' the station over the established modem connection.
                        elapsedTime = 0
                        Timer1.Enabled = False
                        ProgressBar1.Tag = 0
                        ProgressBar1.Value = 0
                        InProgress = False
                        RichTextBox1.Enabled = True
                        ShowCloseButton(Me.Handle, True)
                        Me.Cursor = Cursors.Default

                        Exit Sub

                      Else
                        ' A reply without VOLTAGE shows its second line in red. The code then
                        ' falls through to the hang-up below, and this port's rate loop ends.
                        RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf2" & Split(v, vbCrLf)(1) & "\par}"

                      End If

                    Else
                      ' There was no CONNECT within the dial wait. The error is shown, ATH hangs
                      ' up, the UI is restored and the port is closed, with schritt left at 0 for
                      ' a retry.
                      RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf2 Timeout \par\b " & My.Resources.QUARITIX_WUpStrings.sErrTimeout & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sErrTimeoutTxt & " \cf1\par\par}"
                      RichTextBox1.SelectionStart = RichTextBox1.TextLength
                      RichTextBox1.ScrollToCaret()

                      SerialPort1.DiscardInBuffer()
                      SerialPort1.DiscardOutBuffer()
                      v = SendModem("ATH", 1000, 3)

                      'auto-dialing deaktivieren
                      elapsedTime = 0
                      Timer1.Enabled = False
                      ProgressBar1.Tag = 0
                      ProgressBar1.Value = 0
                      InProgress = False
                      RichTextBox1.Enabled = True
                      ShowCloseButton(Me.Handle, True)
                      Me.Cursor = Cursors.Default

                      Try
                        SerialPort1.Close()
                        Thread.Sleep(10)

                      Catch

                      End Try

                      Exit Sub

                    End If
                    ' After a failed LEVEL exchange the modem is hung up; PostMDCmd runs only when
                    ' the hang-up answered OK.
                    Wait(1000)
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()

                    'auflegen
                    If ModemHangUp().Contains("OK") Then
                      RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
                      ModemPost(PostMDCmd)
                    End If

                  Else
                    ' The options dialog was cancelled or gave no number. The port is closed, and
                    ' the first menu item is switched to direct configuration.
                    Try
                      SerialPort1.Close()
                      Thread.Sleep(10)

                    Catch

                    End Try

                    ' Cuts after the last colon, so the abort text follows the port's line.
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(":") + 1) & " \cf2 " & My.Resources.QUARITIX_WUpStrings.sAbortUser & " \par\line\cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect & "' \cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionSkipRemoteContext & "\cf1\par\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                    ContextMenuStrip1.Items(0).Enabled = True
                    ContextMenuStrip1.Items(0).Image = ImageList1.Images(4)
                    ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect
                    InProgress = False
                    ProgressBar1.Value = 0
                    RichTextBox1.Enabled = True
                    ShowCloseButton(Me.Handle, True)
                    Me.Cursor = Cursors.Default

                    Exit Sub

                  End If

                End If

                ' Exit For ends this port's rate loop after a modem was handled. The outer loop
                ' goes on with the next port, so a later port can still be dialled through.
                Try
                  SerialPort1.Close()
                  Thread.Sleep(10)

                Catch

                End Try

                Exit For

              End If

            Next

          Next

        End If

        ' e ends at 0 when no port answered OK, and also when the reopen or ATE0 counter last
        ' stored in e ran down to 0. Either way, the no-modem message and the direct-configuration
        ' menu item appear.
        If e = 0 Then
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrNoModem & "\b0\line " & My.Resources.QUARITIX_WUpStrings.sErrNoModemTxt & " \line\cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect & "' \cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionSkipRemoteContext & "\cf1\par\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()
          ContextMenuStrip1.Items(0).Enabled = True
          ContextMenuStrip1.Items(0).Image = ImageList1.Images(4)
          ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect
        End If
        ' Restores the UI for the paths that reach this point. schritt is unchanged, so the next
        ' call runs step 0 again.
        InProgress = False
        ProgressBar1.Value = 0
        RichTextBox1.Enabled = True
        ShowCloseButton(Me.Handle, True)
        Me.Cursor = Cursors.Default

      Case 1
        'Find All QUARITIX-Device(s) on COM Port(s)
        sVerQUARITIX = "???"
        ' The version fields are cleared first, so a scan that finds nothing leaves no version
        ' from an earlier station.
        VerQUARITIX = 0

        If AvailablePorts.Length = 0 Then
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrNoCom & "\b0\line " & My.Resources.QUARITIX_WUpStrings.sErrNoComTxt & "\cf1\par\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()
          Exit Sub
        Else
          ' During the scan the first menu item becomes sAbort and the second is disabled. The
          ' loop checks CancelProgress before each rate.
          ContextMenuStrip1.Items(0).Enabled = True
          ContextMenuStrip1.Items(0).Image = ImageList1.Images(1)
          ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sAbort
          ContextMenuStrip1.Items(1).Enabled = False

          ProgressBar1.Minimum = 0
          ' Uses AutoBaudrates as already built, for example by step 0; the bar gets one step per
          ' port and rate.
          ProgressBar1.Maximum = AvailablePorts.Length * AutoBaudrates.Length
          ProgressBar1.Value = 0
          ' Unlike in step 0, the text box stays enabled while this scan runs.
          RichTextBox1.Enabled = True
          InProgress = True

          ShowCloseButton(Me.Handle, False)
          Me.Cursor = Cursors.WaitCursor

          ' e counts stations found and is also the index of the next free PortFound slot.
          e = 0
          Array.Sort(AvailablePorts)

          For Each port In AvailablePorts
            ' The '~' at the end marks where this port's result goes: later writes cut at the last
            ' '~' and replace it.
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sIdentQUARITIX & " " & port & ": ~\cf1\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

            Try
              ' The port is closed first, with a 100 ms pause, because PortName cannot change on
              ' an open port.
              If SerialPort1.IsOpen Then
                SerialPort1.Close()
                Wait(100)
              End If
              SerialPort1.PortName = port
              SerialPort1.Close()
              Wait(10)

            Catch
              ' The error text keeps ': ~' at its end, so the rate results written below still
              ' find the marker.
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(": ~")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErrCom & ": ~\cf1\par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()

            End Try

            For Each baud In AutoBaudrates
              v = ""
              ' Only the rate changes per try. Data bits, parity, stop bits and timeouts stay as
              ' SerialPort1 already has them, e.g. from step 0.
              SerialPort1.BaudRate = baud
              Wait(20)
              ProgressBar1.Increment(1)

              ' An abort ends only this port's rate loop. The port loop goes on, and each
              ' remaining port meets the flag at its first rate and logs its own abort line.
              ' CancelProgress is cleared when the scan finishes.
              If CancelProgress Then
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("~")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sAbort & " \cf1\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                Exit For
              Else

                Try
                  SerialPort1.Open()

                  If SerialPort1.IsOpen Then
                    SerialPort1.DiscardOutBuffer()
                    SerialPort1.DiscardInBuffer()

                    ' PreCmd is sent only when exactly one port exists, and PostCmd after the
                    ' query follows the same rule.
                    If AvailablePorts.Length = 1 Then SendPrePostCommands(PreCmd, 0)

                    ' Two blank lines are sent 100 ms apart, and whatever they provoke is
                    ' discarded, so the query below starts with empty buffers.
                    SerialPort1.Write(CRLF)
                    Wait(100)
                    SerialPort1.Write(CRLF)
                    Wait(100)
                    SerialPort1.DiscardInBuffer()
                    SerialPort1.DiscardOutBuffer()
                    ' This is the identity query. 'IF: ', the last tag parsed below, is passed as
                    ' the expected text.
                    v = TalkQUARITIX(PrefixChars & "!" & StaAddr & "?0" & CR, "IF: ", 200, 2000, 3)

                  Else
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("~")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()

                  End If

                Catch
                  ProgressBar1.Increment(AutoBaudrates.Length)
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("~")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErrNoAccess & " \cf1\par\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()
                  Exit For

                End Try

                ' Only a reply with this banner creates a PortFound entry. Any other reply leaves
                ' the slot Nothing, and the check after the port is closed moves on to the next
                ' rate.
                If v.Contains("*+ QUARITIX/EZ V") Then
                  Wait(1000)

                  ' Step 4 patches DeviceVersion, DeviceCaps, OperationDays and Abgleichnummer
                  ' only when they are above 0. It patches DeviceAddress, InputFlags and
                  ' ProtocolSelect from 0 up, so a reported 0 is written only for those three.
                  PortFound(e) = New ComPort
                  PortFound(e).port = port
                  PortFound(e).baud = baud
                  PortFound(e).modem = False
                  PortFound(e).backup = False
                  PortFound(e).MicroVersion = -1
                  PortFound(e).BootBuildnum = -1
                  PortFound(e).DeviceAddress = -1
                  PortFound(e).DeviceIdent = -1
                  PortFound(e).DeviceSerial = ""
                  PortFound(e).DeviceVersion = -1
                  PortFound(e).MemoryEnabled = -1
                  PortFound(e).MemoryUnused = -1
                  PortFound(e).MemoryIntervall = -1
                  PortFound(e).OperationDays = -1
                  PortFound(e).Abgleichnummer = -1
                  PortFound(e).ProtocolSelect = -1
                  PortFound(e).InputFlags = -1

                  ' The number follows the 13-character "QUARITIX/EZ V". Example: "QUARITIX/EZ V3.0221" gives
                  ' 3.0221.
                  If v.Contains("QUARITIX/EZ V") Then PortFound(e).MicroVersion = Val(v.Substring(v.IndexOf("QUARITIX/EZ V") + 13))
                  ' Each tag's value is read with Val, which takes the leading number and stops at
                  ' the first other character: text '12 DC: 5' after 'DA: ' gives 12. A missing
                  ' tag leaves the field as it was.
                  If v.Contains("DA: ") Then PortFound(e).DeviceAddress = Val(v.Substring(v.IndexOf("DA: ") + 4))
                  If v.Contains("DC: ") Then PortFound(e).DeviceCaps = Val(v.Substring(v.IndexOf("DC: ") + 4))
                  If v.Contains("DI: ") Then PortFound(e).DeviceIdent = Val(v.Substring(v.IndexOf("DI: ") + 4))
                  ' DS is copied as exactly 12 characters, not parsed, so the reply must carry at
                  ' least 12 characters after the tag.
                  If v.Contains("DS: ") Then PortFound(e).DeviceSerial = v.Substring(v.IndexOf("DS: ") + 4, 12)
                  If v.Contains("DV: ") Then PortFound(e).DeviceVersion = Val(v.Substring(v.IndexOf("DV: ") + 4))
                  If v.Contains("ME: ") Then PortFound(e).MemoryEnabled = Val(v.Substring(v.IndexOf("ME: ") + 4))
                  If v.Contains("MU: ") Then PortFound(e).MemoryUnused = Val(v.Substring(v.IndexOf("MU: ") + 4))
                  If v.Contains("MI: ") Then PortFound(e).MemoryIntervall = Val(v.Substring(v.IndexOf("MI: ") + 4))
                  If v.Contains("OD: ") Then PortFound(e).OperationDays = Val(v.Substring(v.IndexOf("OD: ") + 4))
                  If v.Contains("A#: ") Then PortFound(e).Abgleichnummer = Val(v.Substring(v.IndexOf("A#: ") + 4))
                  If v.Contains("FL: ") Then PortFound(e).Flags = Val(v.Substring(v.IndexOf("FL: ") + 4))
                  If v.Contains("PS: ") Then PortFound(e).ProtocolSelect = Val(v.Substring(v.IndexOf("PS: ") + 4))
                  If v.Contains("IF: ") Then PortFound(e).InputFlags = Val(v.Substring(v.IndexOf("IF: ") + 4))

                  SerialPort1.DiscardInBuffer()
                  SerialPort1.DiscardOutBuffer()

                  ' A second query reads the level. Its reply is parsed like the modem path,
                  ' taking the number after '>'.
                  v = TalkQUARITIX(PrefixChars & "*" & StaAddr & "LEVEL" & CR, "VOLTAGE", 20, 2000, 5)

                  If v.Contains("VOLTAGE") Then
                    v = v.Substring(v.IndexOf(">") + 1)
                    PortFound(e).LevelState = Val(v)

                  ElseIf v.Contains(sDLE_NAK) Then
                    ' A NAK answer sets -1. The level checks here and in step 4 treat -1 as not
                    ' reported and let it pass.
                    PortFound(e).LevelState = -1

                  End If

                  ' Only from version 3.0221 is the boot build number read from station memory;
                  ' older versions get 0 further down.
                  If PortFound(e).MicroVersion >= 3.0221 Then
                    ' The reply parsed below carries 8 bytes from address 3F30. This matches the
                    ' file record at 3F30 that step 2 parses into FileBootBuildnum the same way,
                    ' so the two build numbers can be compared.
                    v = TalkQUARITIX(PrefixChars & "?" & StaAddr & "XR00003F30,8" & CR, "  " & CRLF, 33, 2000, 5)
                    ' The echo of the address marks where the data starts; text before it is
                    ' dropped.
                    i = v.IndexOf("00003F30:")

                    If i >= 0 Then
                      v = v.Substring(i)

                      ' Index 32 is the last character read, so at least 33 are needed.
                      If v.Length >= 33 Then
                        'Buildnummer der Applikation über Std. & QUARITIX/PL Firmware
                        i = Convert.ToInt32(v(19) & v(20) & v(16) & v(17) & v(13) & v(14) & v(10) & v(11), 16)
                        PortFound(e).BootBuildnum = Convert.ToInt32(v(31) & v(32) & v(28) & v(29) & v(25) & v(26) & v(22) & v(23), 16)

                        'Falls keine oder falsche Ident oder die Boot-Buildnummer ungültig ist, keine Warnung für ein Update anzeigen
                        If i <> 0 Or PortFound(e).BootBuildnum > 9999 Then PortFound(e).BootBuildnum = 0

                      Else
                        'Falls es sich um ein veraltetes Device ohne Buildnummer handelt, neuste Version schon aufspielen
                        PortFound(e).BootBuildnum = 9999

                      End If

                    Else
                      'Falls es sich um ein veraltetes Device ohne Buildnummer handelt, neuste Version schon aufspielen
                      PortFound(e).BootBuildnum = 9999

                    End If

                  Else
                    'Falls es sich um ein alteres Device unter Vers. 3.0221 handelt, keine Warnung für ein Boot-Update anzeigen
                    PortFound(e).BootBuildnum = 0

                  End If

                End If

                Try
                  Wait(10)
                  ' PostCmd is sent before closing, whatever the reply was, when only one port
                  ' exists.
                  If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)
                  Wait(10)
                  SerialPort1.Close()
                  Wait(10)

                  ' A filled slot at index e means this rate produced a station. Its rate is
                  ' logged, e moves to the next slot and the remaining rates for this port are
                  ' skipped. This needs the slots from e upward to be Nothing before the scan, as
                  ' the reset paths of steps 3 to 5 leave them.
                  If Not IsNothing(PortFound(e)) Then
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("~")) & "\cf3 " & baud.ToString & " \cf1\par\par}"
                    e += 1

                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                    Exit For

                  End If

                Catch

                End Try

              End If

            Next

            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

            ' Without RecognizeAll the scan stops at the first port with a station; with it every
            ' port is probed.
            If e > 0 AndAlso RecognizeAll = False Then Exit For

          Next

          ' PFindex points at the last station found, or is -1 when none was found.
          PFindex = e - 1

          ' No station was found. The menu offers the modem path instead and re-enables the second
          ' item, and schritt stays 1.
          If IsNothing(PortFound(0)) Or PFindex < 0 Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrNoStation & "\b0\line " & My.Resources.QUARITIX_WUpStrings.sErrNoStationTxt & " \line\cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote & "' \cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionSkipDirectContext & "\cf1\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            ContextMenuStrip1.Items(0).Enabled = True
            ContextMenuStrip1.Items(0).Image = ImageList1.Images(3)
            ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote
            ContextMenuStrip1.Items(1).Enabled = True

          ElseIf PortFound(PFindex).MicroVersion < 3 Then
            'Anzeige der Meldung, dass es sich um eine alte Firmware handelt
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrOldStation & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sUnsupportedUpdate & " \line\cf0 " & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & My.Resources.QUARITIX_WUpStrings.sStepNext & "' \cf2 " & My.Resources.QUARITIX_WUpStrings.sInContextMenu & My.Resources.QUARITIX_WUpStrings.sToProceedWith & " \line\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep2 & "\cf2  \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sAndChooseFirmware & "\b0\cf0\lang7\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

            ' The chosen station's port is reopened at its rate, retrying every 500 ms until Open
            ' succeeds. It is left open for the later steps.
            Do
              Try
                SerialPort1.PortName = PortFound(PFindex).port
                SerialPort1.BaudRate = PortFound(PFindex).baud
                SerialPort1.Open()
                Wait(500)

              Catch

              End Try
            Loop Until SerialPort1.IsOpen

            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            ContextMenuStrip1.Items(0).Enabled = True
            ContextMenuStrip1.Items(0).Image = ImageList1.Images(0)
            ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sStepNext
            ContextMenuStrip1.Items(1).Enabled = True
            ' With a version below 3, VerQUARITIX and sVerQUARITIX stay unset and schritt stays 1;
            ' the message points the user to the relabelled menu item.
            VerQUARITIX = 0
            sVerQUARITIX = "???"

          Else
            ' With more than one station, SelectCom is shown a list with one entry per station:
            ' the port, the first three letters of the product name and the Abgleichnummer, e.g.
            ' 'COM3 #042'.
            If e > 1 Then
              v = ""
              ReDim w(e - 1)

              For j = 0 To e - 1
                w(j) = PortFound(j).port

                If PortFound(j).DeviceIdent > 0 Then
                  For i = 0 To KProduct.Length - 1
                    If PortFound(j).DeviceIdent = KProduct(i).ident Then v = KProduct(i).name.Substring(0, 3)
                  Next

                  w(j) &= " " & v
                End If

                ' ToString('D3') pads to three digits: Abgleichnummer 42 gives ' #042'. Values of
                ' 0 or less add nothing.
                If PortFound(j).Abgleichnummer > 0 Then w(j) &= " #" & PortFound(j).Abgleichnummer.ToString("D3")
              Next

              ' After OK, the station whose port name occurs in DefPort becomes PFindex; with
              ' several matches the last one wins. Cancel falls back to the first station.
              If SelectCom(w, False) = Windows.Forms.DialogResult.OK Then
                For i = 0 To e - 1
                  If DefPort.Contains(PortFound(i).port) Then PFindex = i
                Next

              Else
                PFindex = 0

              End If

            Else
              PFindex = e - 1

            End If

            'Find QUARITIX-Typ by ID-Number
            v = KProduct(0).name

            'if Station has sufficient firmware (V.3.01+), find ProdukIDent und substitute
            If PortFound(PFindex).DeviceIdent >= 0 Then
              ' DeviceIdent is -1 when not reported, so the default name from KProduct(0) stays.
              ' Otherwise the last entry with a matching ident gives the name.
              For i = 0 To KProduct.Length - 1
                If PortFound(PFindex).DeviceIdent = KProduct(i).ident Then v = KProduct(i).name
              Next
            End If

            ' Idents below 100, including -1, add sInfoQUARITIX2 to the text.
            If PortFound(PFindex).DeviceIdent < 100 Then
              v = "\cf3 " & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX1 & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX2 & " \cf0\b " & v
            Else
              v = "\cf3 " & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX1 & " \cf0\b " & v
            End If

            ' MicroVersion is printed with four decimals in the invariant culture, e.g. 3.0221, so
            ' the decimal point does not depend on the system language.
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & sPic_SayOK & v & " \cf3\b0 " & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX3 & " \cf0\b " & PortFound(PFindex).port & " \cf3\b0 " & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX4 & ".\line " & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX_AbglNr & ": \cf0 " & PortFound(PFindex).Abgleichnummer.ToString("D") & "\cf3 , " & My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX_MCVer & ": \cf0 " & PortFound(PFindex).MicroVersion.ToString("F4", System.Globalization.CultureInfo.InvariantCulture) & "\cf2\line "
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

            ' The port is reopened as in the old-firmware branch; the following steps send over
            ' this open port.
            Do
              Try
                SerialPort1.PortName = PortFound(PFindex).port
                SerialPort1.BaudRate = PortFound(PFindex).baud
                SerialPort1.Open()
                Wait(500)

              Catch

              End Try
            Loop Until SerialPort1.IsOpen

            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            'Find Level
            If PortFound(PFindex).LevelState > 9.9 Or PortFound(PFindex).LevelState < 0 Then
              ' A level above 9.9, or -1 for not reported, advances to step 2, and the first menu
              ' item then offers sStepPrev.
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep2 & ":\cf1  \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sStep2Txt & "\b0\cf0\lang7\par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()
              schritt += 1
              ContextMenuStrip1.Items(0).Enabled = True
              ContextMenuStrip1.Items(0).Image = ImageList1.Images(2)
              ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sStepPrev

            Else
              ' A level from 0 to 9.9 warns and keeps schritt at 1. The next call would scan
              ' again, so the message points the user to the relabelled menu item to continue.
              ContextMenuStrip1.Items(0).Enabled = True
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sWarnLevel & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " " & My.Resources.QUARITIX_WUpStrings.sOptionChoose & " \cf1 '" & My.Resources.QUARITIX_WUpStrings.sStepNext & "' \cf2 " & My.Resources.QUARITIX_WUpStrings.sInContextMenu & My.Resources.QUARITIX_WUpStrings.sToProceedWith & " \line\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep2 & "\cf2  \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sAndChooseFirmware & "\b0\cf0\lang7\par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()
              ContextMenuStrip1.Items(0).Enabled = True
              ContextMenuStrip1.Items(0).Image = ImageList1.Images(0)
              ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sStepNext

            End If

          End If

          InProgress = False
          ' CancelProgress is cleared here, so an abort requested during this scan does not affect
          ' the next one.
          CancelProgress = False
          ProgressBar1.Value = 0
          RichTextBox1.Enabled = True
          ShowCloseButton(Me.Handle, True)
          Me.Cursor = Cursors.Default

        End If

      Case 2
        'Lade QUARITIX-Hex File
        sVerFile = "???"
        ' Clears the file version, cFileCrypt and the plan before the dialog, so a cancelled or
        ' invalid load leaves nothing from an earlier file.
        VerFile = 0
        cFileCrypt = "0"c
        ProgrammingFlags = 0
        RichTextBox1.Enabled = False
        ContextMenuStrip1.Items(0).Enabled = False
        ContextMenuStrip1.Items(1).Enabled = False

        ' The file name pattern pre-fills the dialog, and the dialog starts in LoadPath, the
        ' folder stored after the previous load.
        OpenFileDialog1.FileName = "QUARITIX_UpV*.hex"
        OpenFileDialog1.DefaultExt = "*.hex"
        OpenFileDialog1.Filter = "Hex files (*.hex)|*.hex|All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.InitialDirectory = LoadPath

        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
          ' Backslashes become slashes because this path is written into the RTF log. There a
          ' backslash would start a control word and would also be found by the cuts at the last
          ' backslash.
          LoadPath = OpenFileDialog1.FileName.Replace("\", "/")

          If OpenFileDialog1.CheckFileExists Then
            Dim FS As StreamReader = New StreamReader(OpenFileDialog1.FileName)

            ' i counts non-empty lines and becomes -1 on a rejected line. e is the parse state: 0
            ' before the 3F30 record, 2 inside the segment set by the extended address record, and
            ' 9 once one of the records it guards has been read.
            i = 0
            e = 0
            k = 0

            LenBoot = 0
            LenProg = 0
            LenDefs = 0
            LenApdx = 0
            VerMinBoot = 0
            VerMinProg = 0
            VerMinDefs = 0
            VerMinApdx = 0
            FileBootBuildnum = 0
            FileFlashBuildnum = 0

            Do
              v = FS.ReadLine

              ' ReadLine gives Nothing at the end of the file, which ends the loop; empty lines
              ' are skipped without counting.
              If IsNothing(v) = False AndAlso v.Length > 0 Then
                i += 1

                ' The first character marks the record kind, and each kind is counted into its own
                ' length: '.' LenBoot, ':' LenProg, ''' LenDefs, '{' LenApdx. Step 4 uses these
                ' counts for its bar maximum and to decide which lines to send.
                If v(0) = "." Then LenBoot += 1
                If v(0) = ":" Then LenProg += 1
                If v(0) = "'" Then LenDefs += 1
                If v(0) = "{" Then
                  LenApdx += 1
                  ' An appendix line carries a six-character version at positions 1-6, and the
                  ' highest one seen becomes VerMinApdx: '{3.0300...' gives 3.03.
                  d = Val(v.Substring(1, 6))
                  If d > VerMinApdx Then VerMinApdx = d
                End If

                If v(0) = ";" Then
                  ' Header lines starting with ';' carry tags like 'BV3.0221'. The six characters
                  ' from the '3' give 3.0221 for VerMinBoot, and PV3. and DV3. fill the program
                  ' and defs minimums the same way.
                  k = v.IndexOf("BV3.")
                  If k >= 0 Then VerMinBoot = Val(v.Substring(k + 2, 6))

                  k = v.IndexOf("PV3.")
                  If k >= 0 Then VerMinProg = Val(v.Substring(k + 2, 6))

                  k = v.IndexOf("DV3.")
                  If k >= 0 Then VerMinDefs = Val(v.Substring(k + 2, 6))

                  k = v.IndexOf("XV0.")
                  ' The one character after 'XV0.' becomes cFileCrypt, which DecryptLine uses for
                  ' this and every later line. Lines read earlier are decrypted with the value set
                  ' before the loop.
                  If k >= 0 Then cFileCrypt = v.Substring(k + 4, 1)(0)
                End If

                ' Decryption comes before the record checks, so the address tests below and the
                ' first-character check look at decrypted text.
                v = DecryptLine(v, cFileCrypt)

                ' The data record at address 3F30 holds, little-endian, an ident in bytes 0-3 and
                ' the boot build number in bytes 4-7, the same layout the station reports in step
                ' 1. It is read only while e is 0, so it must come before the extended address
                ' record that sets e to 2.
                If e = 0 And Mid(v, 4, 6) = "3F3000" Then
                  e = Convert.ToInt32(v(15) & v(16) & v(13) & v(14) & v(11) & v(12) & v(9) & v(10), 16)
                  FileBootBuildnum = Convert.ToInt32(v(23) & v(24) & v(21) & v(22) & v(19) & v(20) & v(17) & v(18), 16)

                  'Falls keine oder falsche Ident oder die Boot-Buildnummer ungültig ist
                  If e <> 0 Or FileBootBuildnum > 9999 Then FileBootBuildnum = 0
                  e = 9
                End If

                ' This Intel HEX extended segment address record sets the base to 7000 hex times
                ' 16, which is 70000. Setting e = 2 enables the two records read below, and step 4
                ' adds the same 70000 to record addresses.
                If Mid(v, 1, 15) = ":0200000270008C" Then e = 2

                ' The record at offset 7F00 in that segment holds start, end and CRC as
                ' little-endian 32-bit values in bytes 0-11. Bytes 12-13 hold a 16-bit value that
                ' becomes the integer part of sVerFile.
                If e = 2 And Mid(v, 4, 6) = "7F0000" Then
                  FilePrgStart = Convert.ToInt32(v(15) & v(16) & v(13) & v(14) & v(11) & v(12) & v(9) & v(10), 16)
                  FilePrgEnd = Convert.ToInt32(v(23) & v(24) & v(21) & v(22) & v(19) & v(20) & v(17) & v(18), 16)
                  FileCRC = Convert.ToInt32(v(31) & v(32) & v(29) & v(30) & v(27) & v(28) & v(25) & v(26), 16)
                  ' sVerFile is a string, so the Integer converts implicitly under Option Strict
                  ' Off: 3 becomes '3'.
                  sVerFile = Convert.ToInt32(v(35) & v(36) & v(33) & v(34), 16)
                End If

                ' The record at 7F10 supplies the build number that forms the fraction of the
                ' version. The value 3 and build 221 give sVerFile '3.0221' and VerFile 3.0221.
                ' Setting e = 9 stops further parsing of these records.
                If e = 2 And Mid(v, 4, 6) = "7F1000" Then
                  FileFlashBuildnum = Convert.ToInt32(v(15) & v(16) & v(13) & v(14) & v(11) & v(12) & v(9) & v(10), 16)
                  sVerFile &= "." & FileFlashBuildnum.ToString("D4")
                  VerFile = Val(sVerFile)
                  e = 9
                End If

                ' A decrypted line whose first character is not in sFirstAllowedChars rejects the
                ' whole file. i = -1 and v = Nothing end the loop, and the check below shows the
                ' invalid-file message.
                If InStr(sFirstAllowedChars, v(0)) = 0 Then
                  i = -1
                  v = Nothing
                End If

              End If

            Loop Until v Is Nothing

            FS.Close()

            ' i > 0 needs at least one counted line and no rejected one. LenFile starts as the
            ' count of all non-empty lines.
            If i > 0 Then
              LenFile = i

              v = "\cf3 (Boot = "
              ' BootBuildnum 9999 marks a station without a readable build number, so the boot
              ' part is judged by MicroVersion against VerMinBoot. Otherwise it is needed when the
              ' station's build is lower than the file's, e.g. 1066 < 1070.
              If PortFound(PFindex).BootBuildnum = 9999 Then
                If PortFound(PFindex).MicroVersion < VerMinBoot Then
                  v &= My.Resources.QUARITIX_WUpStrings.sYES
                  ProgrammingFlags = ProgrammingFlags Or PGM_FLG_BOOT
                Else
                  v &= My.Resources.QUARITIX_WUpStrings.sNO
                End If

              Else
                If PortFound(PFindex).BootBuildnum < FileBootBuildnum Then
                  v &= My.Resources.QUARITIX_WUpStrings.sYES
                  ProgrammingFlags = ProgrammingFlags Or PGM_FLG_BOOT
                Else
                  v &= My.Resources.QUARITIX_WUpStrings.sNO
                End If

              End If

              v &= ", Program = "
              ' A file version above 10 or below 1 is not used, so the program part is judged by
              ' VerMinProg instead. VerFile 3.0221 against station 3.0200 flags it, while VerFile
              ' 0 falls back to the header minimum.
              If VerFile > 10 Or VerFile < 1 Then
                If PortFound(PFindex).MicroVersion < VerMinProg Then
                  v &= My.Resources.QUARITIX_WUpStrings.sYES
                  ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PROG
                Else
                  v &= My.Resources.QUARITIX_WUpStrings.sNO
                End If
              ElseIf PortFound(PFindex).MicroVersion < VerFile Then
                v &= My.Resources.QUARITIX_WUpStrings.sYES
                ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PROG
              Else
                v &= My.Resources.QUARITIX_WUpStrings.sNO
              End If

              v &= ", Defs = "
              ' Defs and appendix are needed only when the station version is below the minimum
              ' from the file. A file without a DV3. tag or '{' lines leaves that minimum at 0, so
              ' nothing is flagged.
              If PortFound(PFindex).MicroVersion < VerMinDefs Then
                v &= My.Resources.QUARITIX_WUpStrings.sYES
                ProgrammingFlags = ProgrammingFlags Or PGM_FLG_DEFS
              Else
                v &= My.Resources.QUARITIX_WUpStrings.sNO
              End If

              v &= ", Appendix = "
              If PortFound(PFindex).MicroVersion < VerMinApdx Then
                v &= My.Resources.QUARITIX_WUpStrings.sYES
                ProgrammingFlags = ProgrammingFlags Or PGM_FLG_APDX
              Else
                v &= My.Resources.QUARITIX_WUpStrings.sNO
              End If

              v &= ")\cf1\par"
              ' Logs the file name, start, end and CRC in hex, the version string and the yes/no
              ' plan built in v.
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf3 " & My.Resources.QUARITIX_WUpStrings.sFile & " \cf0 " & LoadPath & "\cf3  " & My.Resources.QUARITIX_WUpStrings.sFileLoaded & " \cf1\par\cf3 (Start = " & Hex(FilePrgStart) & ", " & My.Resources.QUARITIX_WUpStrings.sEnd & " = " & Hex(FilePrgEnd) & ", CRC = " & Hex(FileCRC) & ", Ver.: " & sVerFile & ")\cf1\par" & v & " \cf0\par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()
              Wait(10)

              ' Flashing defs replaces the station's settings, so the user is asked first.
              If (ProgrammingFlags And PGM_FLG_DEFS) Then
                ' Yes saves a backup, Cancel aborts, and No continues without a backup.
                i = MsgBox(My.Resources.QUARITIX_WUpStrings.sOverwriteSettings1 & vbCrLf & My.Resources.QUARITIX_WUpStrings.sOverwriteSettings2, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, My.Resources.QUARITIX_WUpStrings.sAttention)

                If i = vbYes Then
                  Me.Cursor = Cursors.WaitCursor
                  ' Asks the station to save its configuration. An ACK marks the backup, which
                  ' step 4 offers to load back after the transfer.
                  v = TalkQUARITIX(PrefixChars & "*" & StaAddr & "ADMIN SAVE CONFIG" & CR, sDLE_ACK, 2, 3000, 3)

                  If v.Contains(sDLE_ACK) Then
                    PortFound(PFindex).backup = True
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf3\b " & My.Resources.QUARITIX_WUpStrings.sBackupWritten & " \b0\cf1\par\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()

                  Else
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sBackupWriteErr & " \b0\cf1\par\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                  End If
                  Me.Cursor = Cursors.Default
                  Wait(10)

                ElseIf i = vbCancel Then
                  ' Cancel sets schritt to 0. This skips the second question below and makes the
                  ' final schritt += 1 land on 1, the scan step.
                  schritt = 0

                Else
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c600ff00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111134431111111102222111110111111111444411111111102222111211111111114444111111111102221123111111111134431111111111302221211111111111111111111111111022223111111111111441111111111113022211111111111114411111111111110222111111111111344311111111111102221111111111112442111111111111022211111111111144441111111111110222111111111111444411111111111102123111111111114444111111111113021121111111111144441111111111102111231111111111444411111111113011111211111111114444111111111101111111211111111114411111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sBackupNo & " \b0\cf1\par\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()

                End If
                Wait(10)

                ' Skipped after Cancel (schritt is 0). Settings are only carried over when the
                ' defs version equals MAX_QUARITIX_DEF_Ver, so a newer file needs a second
                ' confirmation.
                If schritt > 0 And VerMinDefs > MAX_QUARITIX_DEF_Ver Then
                  i = MsgBox(My.Resources.QUARITIX_WUpStrings.sOverwriteSettings3, MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, My.Resources.QUARITIX_WUpStrings.sAttention)
                  If i = vbCancel Then schritt = 0

                End If

              End If

              ' The step bits are cleared, and the program pass is chosen as the first pass; the
              ' branches below may switch to a defs-only or boot-only pass.
              ProgrammingFlags = ProgrammingFlags And Not PGM_FLG_STEPMASK
              ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PRGPROG

              ' LenFile, the bar maximum and the base of the percentage in step 4, drops the defs
              ' lines when they are not flagged. Lines read but not sent still add to lineCount,
              ' which is why the percentage is capped at 100.
              If ProgrammingFlags And PGM_FLG_PROG Then
                If (ProgrammingFlags And PGM_FLG_DEFS) = 0 Then
                  LenFile -= LenDefs
                End If
              Else
                ' The program part is up to date. No drops the program pass and programs only the
                ' defs, or else only the boot part, with LenFile set to that kind's count; with
                ' neither flagged, schritt = 0 ends the update. Yes programs the program part
                ' anyway.
                i = MsgBox(My.Resources.QUARITIX_WUpStrings.sUpdateProgNotNecassary, MsgBoxStyle.YesNo Or MsgBoxStyle.Information, My.Resources.QUARITIX_WUpStrings.sInfoQUARITIX_MCVer)

                If i = vbNo Then
                  ProgrammingFlags = ProgrammingFlags And Not PGM_FLG_PRGPROG
                  If ProgrammingFlags And PGM_FLG_DEFS Then
                    LenFile = LenDefs
                    ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PRGDEFS

                  ElseIf ProgrammingFlags And PGM_FLG_BOOT Then
                    LenFile = LenBoot
                    ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PRGBOOT

                  Else
                    schritt = 0

                  End If

                ElseIf (ProgrammingFlags And PGM_FLG_DEFS) = 0 Then
                  LenFile -= LenDefs

                End If
                Wait(10)

              End If

              ' schritt > 0 means nothing was cancelled, so step 3's instruction is shown;
              ' otherwise the abort message is shown.
              If schritt > 0 Then
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep3 & ": \cf1 \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sStep3Txt & " \cf0\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()

              Else
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sAbortUser & " \cf0\b0\line " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " \b0\cf0\lang7\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
              End If

              ' Moves 2 to 3 after a successful load, or 0 to 1 after a cancel, which returns to
              ' the scan.
              schritt += 1

            Else
              ' An invalid file leaves schritt at 2, so the next call opens the file dialog again.
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sFile & " \cf0 " & LoadPath & " \cf2 " & My.Resources.QUARITIX_WUpStrings.sFileInvalid & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sFileAnother & "\cf1\par\par}"
            End If

            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

          Else
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sFile & " \cf0 " & LoadPath & " \cf2 " & My.Resources.QUARITIX_WUpStrings.sFileUnloaded & " \b0\cf1\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
          End If

          ' Keeps only the directory, with the platform's separator, for the next dialog.
          LoadPath = Mid(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.LastIndexOf(Path.DirectorySeparatorChar))

          Try
            ' Saves the folder under a fixed subkey of HKEY_CURRENT_USER\Software. If that key
            ' does not exist, OpenSubKey returns Nothing and the next call throws. The empty Catch
            ' then leaves the path unsaved without a message.
            mSchl = Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH", True)
            mSchl1 = mSchl.CreateSubKey("GalneVia", RegistryKeyPermissionCheck.ReadWriteSubTree)
            mSchl1.SetValue("Load Path", LoadPath, RegistryValueKind.String)
            mSchl1.Close()
            mSchl.Close()
          Catch

          End Try

        End If

        ' The text box is enabled again whether the dialog was confirmed or cancelled; a cancel
        ' leaves schritt at 2.
        RichTextBox1.Enabled = True

      Case 3
        Try
          Wait(10)
          ' With a single port PreCmd is sent again, then a blank line; any exception from the
          ' port is ignored here.
          If AvailablePorts.Length = 1 Then SendPrePostCommands(PreCmd, 0)
          SerialPort1.Write(CRLF)
          Wait(100)

        Catch

        End Try

        ' Guards the index set by steps 0 to 2. An invalid PFindex sends the sequence back to step
        ' 1, hangs up a modem station and clears every PortFound slot.
        If PFindex < 0 Or PFindex >= PortFound.Length Then
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00393c3900f7fbff007b797b00dedbde00f7ffd600e7e7e700848684009c9e9c00a5a2a50084828400181818006b6d6b00b5b6b50000000000111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111110001111111111110011111111111110023a0011111111104200111111111102623b400011110008a2520111111111023279b25a0000d23982e2011111111102623552558235a23562220111111111022263523332636262224201111111110232222c222c22222242b2011111111100323ab2598235b2389230111111111110003332333233323330011111111111111100000000000000001111111111111111111111111111111111111111111111111000111111000011111111111111111008b200110008b000111111111111110855aab200ba55a8b011111111111110053355ab00553379a001111111111110533003a84033006788011111111111105370035ab0360036740111111111111003333379003333736001111111111111053637680053733650111111111111111033334011033335401111111111111110000001111000000011111111111111121111111111111100111111111111111120111111111110211111111111111111110001111120001111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrIdx & "\b0\line " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & "\cf1\par\par}"
          schritt = 1

          Try
            Wait(100)
            If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)

          Catch

          End Try

          If PortFound.Length = 0 Then Exit Sub

          ' Only slot 0 is checked for the modem flag, matching the modem path, which stores its
          ' station in slot 0.
          If PortFound(0).modem AndAlso ModemHangUp().Contains("OK") Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
            ModemPost(PostMDCmd)
          End If

          Try
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            SerialPort1.Close()

          Catch

          End Try

          For e = 0 To PortFound.Length - 1
            PortFound(e) = Nothing
          Next
          PFindex = -1
          InProgress = False
          ProgressBar1.Value = 0
          RichTextBox1.Enabled = True

          ShowCloseButton(Me.Handle, True)
          Me.Cursor = Cursors.Default

          Exit Sub

        End If

        ContextMenuStrip1.Items(0).Enabled = False
        ContextMenuStrip1.Items(1).Enabled = False
        Timer1.Interval = 500
        Timer1.Enabled = True
        ProgressBar1.Minimum = 0
        ' 30 * 500 / 500 = 30 bar steps with the 500 ms timer.
        ProgressBar1.Maximum = 30 * Timer1.Interval / 500
        ProgressBar1.Value = 0
        ProgressBar1.Tag = 1

        RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sTranUpdateBegin & "... \par\par}"
        RichTextBox1.SelectionStart = RichTextBox1.TextLength
        RichTextBox1.ScrollToCaret()

        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()
        ' Starts from the scanned version, which is kept when the station's UPDATE reply carries
        ' no readable version.
        VerQUARITIX = PortFound(PFindex).MicroVersion
        ' UPDATE switches the station into update mode; its reply is expected to hold 'VERSION '
        ' followed by the version number.
        v = TalkQUARITIX(PrefixChars & "*" & StaAddr & "UPDATE" & CR, "VERSION ", 11, 5000, 3)

        If v.Contains("VERSION ") Then
          v = v.Substring(v.IndexOf("VERSION "))

          ' 'VERSION ' is 8 characters long, so fewer than 11 from its start means the number was
          ' cut off; one more read up to CR tops it up.
          If v.Length < 11 Then
            v &= TalkQUARITIX(PrefixChars, CR, 1, 5000, 1)
          End If

          ' A 25-step countdown starts on a 1000 ms timer, with elapsedTime reset to 0. 25 is also
          ' the limit step 4 checks on elapsedTime before it sends anything.
          elapsedTime = 0
          Timer1.Interval = 1000
          Timer1.Enabled = True
          ProgressBar1.Minimum = 0
          ProgressBar1.Maximum = 25
          ProgressBar1.Value = 25
          ProgressBar1.Tag = -1

          If v.Length >= 11 Then
            VerQUARITIX = Val(v.Substring(v.IndexOf("VERSION ") + 8))

            ' Compares the versions divided by ten after CInt rounding, so only a large jump
            ' counts as a mismatch. 3.0221 and 3.05 both give 0, while 3.0221 and 15.0 give 0 and
            ' 2 and raise the question. Yes keeps the scanned version.
            If CInt(PortFound(PFindex).MicroVersion / 10) <> CInt(VerQUARITIX / 10) Then
              i = MsgBox(My.Resources.QUARITIX_WUpStrings.sVerDiffTxt1 & vbCrLf & My.Resources.QUARITIX_WUpStrings.sVerDiffTxt2 & vbCrLf & "Init   -> " & PortFound(PFindex).MicroVersion.ToString("F4", System.Globalization.CultureInfo.InvariantCulture) & vbCrLf & "Update -> " & VerQUARITIX.ToString("F4", System.Globalization.CultureInfo.InvariantCulture), CType(MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, MsgBoxStyle), My.Resources.QUARITIX_WUpStrings.sVerDiff)

              If i = vbYes Then
                VerQUARITIX = PortFound(PFindex).MicroVersion
              End If
            End If
          End If

          ' Four decimals in the invariant culture, e.g. '3.0221', whatever the system's decimal
          ' separator.
          sVerQUARITIX = VerQUARITIX.ToString("F4", System.Globalization.CultureInfo.InvariantCulture)
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf3 " & My.Resources.QUARITIX_WUpStrings.sTranUpdateAck & " \par  }"

          ' One of two icons is shown. The first appears when the station is already at or above
          ' the file version, or the file version is out of range; the second appears when the
          ' file is newer.
          If VerQUARITIX >= VerFile Or VerFile > 10 Or VerFile < 1 Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000} }"

          Else
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00ff00000080000000c0c0c00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111000111111111111111111111111111103330111111111111111111111111110322230111111111111111111111111102222301111111111111111111111111022223011111111111111111111111110222230111111111111111111111111102422301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110242230111111111111111111111111102242301111111111111111111111111102230111111111111111111111111111100011111111111111111111111111111111111111111111111111111111111110001111111111111111111111111111033301111111111111111111111111103222301111111111111111111111111024223011111111111111111111111110214230111111111111111111111111110223011111111111111111111111111110001111111111111040000002701ffff030000000000} }"

          End If

          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoFirmVersQUARITIX & " \cf2 " & sVerQUARITIX & " \line {\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal72 0100090000038e00000000006500000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040065000000410b2000cc00200020000000000020002000000000002800000020000000200000000100010000000000000000000000000000000000000000000000000000000000ffffff00ffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffff040000002701ffff030000000000}\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoFirmVersFile & " \cf2 " & sVerFile & " \par \cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep4 & ": \cf1 \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sStep4Txt & " \line\cf2\b " & My.Resources.QUARITIX_WUpStrings.sAttention & " \cf1 " & My.Resources.QUARITIX_WUpStrings.sWarnPower & "\b0\cf0\par\par}"
          Wait(10)
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          'go to Bootloader
          schritt += 1

        ElseIf v.Contains(sDLE_NAK) Then
          ' A NAK to UPDATE is shown as the station already being in update mode. The scanned
          ' version is shown, and the sequence still moves to step 4 with the same 25-step
          ' countdown.
          sVerQUARITIX = VerQUARITIX.ToString("F4", System.Globalization.CultureInfo.InvariantCulture)
          ' Mono's RichTextBox takes one picture per assignment, so the three parts come one by one.
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c600ff00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111134431111111102222111110111111111444411111111102222111211111111114444111111111102221123111111111134431111111111302221211111111111111111111111111022223111111111111441111111111113022211111111111114411111111111110222111111111111344311111111111102221111111111112442111111111111022211111111111144441111111111110222111111111111444411111111111102123111111111114444111111111113021121111111111144441111111111102111231111111111444411111111113011111211111111114444111111111101111111211111111114411111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2 " & My.Resources.QUARITIX_WUpStrings.sAlreadyUpdateMode & " \line\par}"
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal72 0100090000038e00000000006500000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040065000000410b2000cc00200020000000000020002000000000002800000020000000200000000100010000000000000000000000000000000000000000000000000000000000ffffff00ffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffff040000002701ffff030000000000}\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoFirmVersQUARITIX & " \cf2 " & sVerQUARITIX & " \line \par}"
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal72 0100090000038e00000000006500000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040065000000410b2000cc00200020000000000020002000000000002800000020000000200000000100010000000000000000000000000000000000000000000000000000000000ffffff00ffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffff040000002701ffff030000000000}\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoFirmVersFile & " \cf2 " & sVerFile & " \par \cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep4 & ": \cf1 \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sStep4Txt & " \line\cf2\b " & My.Resources.QUARITIX_WUpStrings.sAttention & " \cf1 " & My.Resources.QUARITIX_WUpStrings.sWarnPower & "\b0\cf0\par\par}"
          Wait(10)
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          'go to Bootloader
          elapsedTime = 0
          Timer1.Interval = 1000
          Timer1.Enabled = True
          ProgressBar1.Minimum = 0
          ProgressBar1.Maximum = 25
          ProgressBar1.Value = 25
          ProgressBar1.Tag = -1

          schritt += 1

        Else
          ' Neither a version nor a NAK came back, so schritt stays 3 and the next call sends
          ' UPDATE again.
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sWarnMode & " \b0\line\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetry & " \cf0\par\par}"
          Wait(10)
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()
        End If

      Case 4
        ' The countdown from step 3 has run out, or no station is selected, so the timeout message
        ' is shown.
        If elapsedTime > 25 Or PFindex < 0 Then
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sUpdateModeTimeOut & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sBetween & " \cf1 " & My.Resources.QUARITIX_WUpStrings.sStep3 & " \cf2 " & My.Resources.QUARITIX_WUpStrings.sAnd & " \cf1 " & My.Resources.QUARITIX_WUpStrings.sStep4 & " \cf2 " & My.Resources.QUARITIX_WUpStrings.sUpdateModeTimeOutInfo & " \line \par}"

          'Auflegen falls Modem
          If PortFound(PFindex).modem Then
            ' A modem station needs a new call. The line is hung up and schritt = 0 restarts at
            ' dialling, and the reset below then leaves step 4 through the schritt = 0 exit.
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep1 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote2 & " \par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            'auflegen
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

            If ModemHangUp().Contains("OK") Then
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()
              ModemPost(PostMDCmd)
            End If

            schritt = 0

          Else

            ' A wired station only needs UPDATE again, so schritt goes back to 3 and the step
            ' ends.
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryStep1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep3 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryStep2 & " \par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            elapsedTime = 0
            Timer1.Enabled = False
            ProgressBar1.Tag = 0
            ProgressBar1.Value = 0

            schritt -= 1
            Exit Sub

          End If

        End If

        elapsedTime = 0
        Timer1.Enabled = False
        ProgressBar1.Tag = 0
        ProgressBar1.Value = 0
        ' The modem station that timed out has been hung up and is dialled again.
        If schritt = 0 Then Exit Sub

        ' A level above 0 and below 4.5 stops the update before any data is sent. schritt returns
        ' to 1, the port is closed and all PortFound slots are cleared. Values of 0 and -1,
        ' meaning not reported, pass.
        If PortFound(PFindex).LevelState > 0 And PortFound(PFindex).LevelState < 4.5 Then
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sWarnLevel & ". \b0\line " & My.Resources.QUARITIX_WUpStrings.sWarnLevelPow & " " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " \par\par}"
          schritt = 1
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          Try
            Wait(100)
            If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            SerialPort1.Close()

          Catch

          End Try

          PFindex = -1

          For e = 0 To PortFound.Length - 1
            PortFound(e) = Nothing
          Next

          InProgress = False
          RichTextBox1.Enabled = True
          ShowCloseButton(Me.Handle, True)
          Me.Cursor = Cursors.Default

          Exit Sub

        End If

        ' Each pass through this loop streams the file once for the phase in ProgrammingFlags. A
        ' pending boot pass keeps the flags non-zero and repeats the loop, and clearing the flags
        ' ends the transfer.
        Do 'auf Update umschalten - Number Key 3
          If (ProgrammingFlags And PGM_FLG_PRGBOOT) Then
            LenFile = LenBoot
          End If

          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sTranBegin & "... \cf1\par\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          SerialPort1.DiscardInBuffer()
          SerialPort1.DiscardOutBuffer()
          ' DLE SOH opens the transfer; the station must answer with DLE ACK before any record is
          ' sent.
          v = TalkQUARITIX(PrefixChars & sDLE_SOH, sDLE_ACK, 2, 1000, 5)

          If v.Contains(sDLE_ACK) Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

          Else
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par}"
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sTranBeginErr & " \b0\line " & My.Resources.QUARITIX_WUpStrings.sTranBeginErrTxt & "\line}"

            If PortFound(PFindex).modem Then
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep1 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote2 & " \par\par}"

              ' On failure a modem station restarts at dialling, and a wired one returns to step 3
              ' for a new UPDATE.
              schritt = 0

            Else
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryStep1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep3 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryStep2 & " \par\par}"

              schritt -= 1
            End If

            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            Exit Sub
          End If

          ' The countdown from step 3 stops once the transfer has been acknowledged.
          elapsedTime = 0
          Timer1.Enabled = False

          ContextMenuStrip1.Items(0).Enabled = False
          ContextMenuStrip1.Items(1).Enabled = False

          ' The status line has fixed runs of spaces that are overwritten in place with the
          ' percentage, the remaining time and the elapsed time.
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf1 " & My.Resources.QUARITIX_WUpStrings.sTranRunning & "...          " & My.Resources.QUARITIX_WUpStrings.sTranETA & ":           " & My.Resources.QUARITIX_WUpStrings.sTranElapsed & ":          \cf1\par\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()
          d = 0
          ' s is 66 characters before the end of the text, and the fields are written at s, s + 27
          ' and s + 56. These offsets therefore depend on the lengths of sTranETA and
          ' sTranElapsed.
          s = RichTextBox1.SelectionStart - 66
          ProgressBar1.Minimum = 0
          ' LenFile lines fill the bar; it was set in step 2 or for the boot pass.
          ProgressBar1.Maximum = LenFile
          RichTextBox1.Enabled = False
          InProgress = True

          ShowCloseButton(Me.Handle, False)
          Me.Cursor = Cursors.WaitCursor

          elapsedTime = 0
          ' The timer now ticks every 100 ms, and elapsedTime is divided by 10 below to give
          ' seconds.
          Timer1.Interval = 100
          Timer1.Enabled = True
          lastElapsed = 0
          lineCount = 0
          k = 0

          ' A new reader is opened for each pass, so every pass reads the file from its first
          ' line.
          Dim FS As StreamReader = New StreamReader(OpenFileDialog1.FileName)

          'Update
          Do
            ' The share of lines read so far. Below 0.0001, which includes the first line, no
            ' percentage is written. It is capped at 1 because lineCount also counts lines left
            ' out of LenFile.
            d = lineCount / LenFile

            If d > 9.99E-05 Then
              If d > 1 Then d = 1
              ' Formats as a percentage with two decimals, written over the first field: 1234 of
              ' 5000 lines gives about '24.68 %'.
              v = d.ToString("P2")
              RichTextBox1.SelectionStart = s
              RichTextBox1.SelectionLength = v.Length
              RichTextBox1.SelectedText = v

              ' The time fields are rewritten only when elapsedTime / 10 rounds to a new whole
              ' number, so about once per second.
              If CLng(elapsedTime / 10) <> CLng(lastElapsed / 10) Then
                lastElapsed = elapsedTime

                If d > 3.00E-02 Then
                  ' The remaining time is the elapsed time scaled to all lines, minus the elapsed
                  ' time. 600 tenths elapsed after 500 of 5000 lines gives (600 * 10 - 600) / 10 =
                  ' 540 s, shown as 00:09:00. It is shown only past 3 %.
                  ts = TimeSpan.FromSeconds(CLng(((elapsedTime * LenFile / lineCount) - elapsedTime) / 10))
                  If ts.TotalSeconds < 0 Then ts = TimeSpan.FromSeconds(0)
                  v = ts.Hours.ToString("#00:") & ts.Minutes.ToString("00:") & ts.Seconds.ToString("00")

                  RichTextBox1.SelectionStart = s + 27
                  RichTextBox1.SelectionLength = v.Length
                  RichTextBox1.SelectedText = v
                End If

                ts = TimeSpan.FromSeconds(elapsedTime / 10)
                v = ts.Hours.ToString("#00:") & ts.Minutes.ToString("00:") & ts.Seconds.ToString("00")

                RichTextBox1.SelectionStart = s + 56
                RichTextBox1.SelectionLength = v.Length
                RichTextBox1.SelectedText = v

              End If

            End If

            ' Each file line starts with an empty send buffer u, and i becomes 1 after the
            ' increment below.
            i = 0
            u = ""
            v = FS.ReadLine()

            If IsNothing(v) = False Then
              ' A "*" line is sent as DLE SOH. Message 0x410 is PBM_SETSTATE (WM_USER + 16); its
              ' states normal, error and paused show the bar green, red and yellow, for program,
              ' boot and defs records.
              If v.StartsWith("*") Then
                u &= sDLE_SOH
                SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)

              Else
                If v.StartsWith(":") Then
                  ' During the defs or boot phase, program records are replaced by "-". A line
                  ' not starting with ":" is never sent but still counts toward the progress.
                  If ProgrammingFlags And (PGM_FLG_PRGDEFS Or PGM_FLG_PRGBOOT) Then
                    'Defs-Flag nehmen, da immer in einem Durchlauf geladen wird
                    'Apdx-Flag nehmen, da immer mit Defs geladen wird
                    v = "-"
                  End If
                End If

                ' Boot records start with '.'. In the boot pass they are turned into ':' records,
                ' so they take the send path below.
                If v.StartsWith(".") Then
                  If ProgrammingFlags And PGM_FLG_PRGBOOT Then
                    v = ":" & v.Substring(1)

                    ' The first boot record turns the bar red, and PGM_FLG_ACCBOOT keeps this from
                    ' happening again.
                    If (ProgrammingFlags And PGM_FLG_ACCBOOT) = 0 Then
                      SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_RED, 0)
                      ProgrammingFlags = ProgrammingFlags Or PGM_FLG_ACCBOOT
                      Wait(100)
                    End If

                  End If
                End If

                ' Defs records start with '''; they become ':' records only when defs are flagged.
                If v.StartsWith("'") Then
                  If ProgrammingFlags And PGM_FLG_DEFS Then
                    v = ":" & v.Substring(1)
                  End If

                  ' The first defs record switches the pass to the defs phase even when defs are
                  ' not flagged, so from then on program records are replaced by '-'. The bar
                  ' turns yellow, its value is put back after the flag changes, and a 2 s pause
                  ' follows.
                  If (ProgrammingFlags And PGM_FLG_ACCDEFS) = 0 Then
                    SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_YELLOW, 0)
                    h = ProgressBar1.Value
                    ProgrammingFlags = ProgrammingFlags And Not PGM_FLG_STEPMASK
                    ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PRGDEFS
                    ProgrammingFlags = ProgrammingFlags Or PGM_FLG_ACCDEFS
                    ProgressBar1.Value = h
                    Wait(2000)
                  End If
                End If

                ' Records starting with '|' are sent in every pass.
                If v.StartsWith("|") Then
                  v = ":" & v.Substring(1)
                End If

                If v.StartsWith(":") Then
                  ' Only ':' records reach this point, and they get the same decryption as in step
                  ' 2.
                  v = DecryptLine(v, cFileCrypt)

                  'Hex-Adresse extrahieren
                  If ProgrammingFlags And PGM_FLG_PRGDEFS Then
                    ' Characters 3-6 hold the record's 16-bit address, and adding 70000 hex gives
                    ' the full address: ':10C33000...' has address C330 and e = 7C330.
                    e = Convert.ToInt32(v.Substring(3, 4), 16) + &H70000

                    ' The fixed offsets below only hold for the settings layout of
                    ' MAX_QUARITIX_DEF_Ver. With any other defs version the file records are sent
                    ' unchanged, and step 2 warns when the file is newer.
                    If VerMinDefs = MAX_QUARITIX_DEF_Ver Then
                      ' The UART record is patched at fixed data offsets. The first data byte,
                      ' characters 9-10, gets the protocol, bytes 4-7 get the rate and bytes 8-11
                      ' get the framing.
                      If e >= QUARITIX_DEFS_0200__UART_Cfg And e < (QUARITIX_DEFS_0200__UART_Cfg + 8) Then
                        'Protokoll / BaudRate
                        h = PortFound(PFindex).ProtocolSelect

                        ' Only the low two bits of ProtocolSelect are used: 1 stays 1, 2 becomes 5
                        ' and 3 becomes 0. A negative value, not reported, leaves the byte from
                        ' the file.
                        If h >= 0 Then
                          h = h And 3
                          If h = 3 Then h = 0
                          If (h = 2 And (PortFound(PFindex).ProtocolSelect And 3) <> 0) Then h = 5
                          v = v.Substring(0, 9) & h.ToString("X2") & v.Substring(11)
                        End If

                        'BaudRate
                        h = SerialPort1.BaudRate
                        ' The 32-bit rate is written little-endian by reordering its eight hex
                        ' digits: 115200 is '0001C200' and is written as '00C20100'. Every patched
                        ' field below uses the same reordering.
                        v = v.Substring(0, 17) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(25)

                        'Parity
                        h = SerialPort1.DataBits - 5

                        ' The framing value holds data bits minus 5 in the low bits, plus 4 for
                        ' more than one stop bit, plus parity codes 24, 8, 40 and 56 for even,
                        ' odd, mark and space. 8 data bits, one stop bit and no parity give 3,
                        ' written as '03000000'.
                        If SerialPort1.StopBits > 1 Then h = h Or 4

                        Select Case SerialPort1.Parity
                          Case System.IO.Ports.Parity.Even
                            h = h Or 24
                          Case System.IO.Ports.Parity.Odd
                            h = h Or 8
                          Case System.IO.Ports.Parity.Mark
                            h = h Or 40
                          Case System.IO.Ports.Parity.Space
                            h = h Or 56
                        End Select

                        v = v.Substring(0, 25) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(33)

                        'BuildChecksum and add
                        v = ChecksumLine(v)
                      End If

                      'Address
                      If e > &H7C32C And e < (&H7C32C + 20) Then
                        ' j is the field's byte offset within the record, turned into a character
                        ' index of 9 plus two per byte. If QUARITIX_DEFS_0200__iDevAddr lay 4
                        ' bytes past e, j would be 9 + 8 = 17, and characters 17-24 would be
                        ' replaced.
                        j = QUARITIX_DEFS_0200__iDevAddr - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).DeviceAddress

                        ' Any address from 0 up is written, unlike the version, caps, days and
                        ' Abgleichnummer below, which need a positive value.
                        If h >= 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                      'Device Version
                      If e > &H7C334 And e < (&H7C334 + 20) Then
                        j = QUARITIX_DEFS_0200__iDevVersion - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).DeviceVersion

                        If h > 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                      'Capabilities
                      If e > &H7C338 And e < (&H7C338 + 20) Then
                        j = QUARITIX_DEFS_0200__iDevCaps - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).DeviceCaps

                        If h > 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                      'Operation Days
                      If e > &H7C33C And e < (&H7C33C + 20) Then
                        j = QUARITIX_DEFS_0200__iOpDays - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).OperationDays

                        If h > 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                      'Abgleichnummer
                      If e > &H7C340 And e < (&H7C340 + 20) Then
                        j = QUARITIX_DEFS_0200__iAbglNum - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).Abgleichnummer

                        If h > 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                      'Input-Flags - Nicht auf Standard setzen sonst bekommt man Eingangsfehler wenn abgeschaltet !?!
                      If e > &H7C350 And e < (&H7C350 + 20) Then
                        j = QUARITIX_DEFS_0200__ADMIN_Flags - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).InputFlags

                        ' InputFlags is written from 0 up, so the station's own flags, 0 included,
                        ' replace the file's defaults.
                        If h >= 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                      'retain ProtocolSelect
                      If e > &H7C358 And e < (&H7C358 + 20) Then
                        j = QUARITIX_DEFS_0200__ADMIN_ProtSel - e
                        j = 9 + (j * 2)

                        h = PortFound(PFindex).ProtocolSelect

                        If h >= 0 Then
                          v = v.Substring(0, j) & h.ToString("X8").Chars(6) & h.ToString("X8").Chars(7) & h.ToString("X8").Chars(4) & h.ToString("X8").Chars(5) & h.ToString("X8").Chars(2) & h.ToString("X8").Chars(3) & h.ToString("X8").Chars(0) & h.ToString("X8").Chars(1) & v.Substring(j + 8)

                          'BuildChecksum and add
                          v = ChecksumLine(v)
                        End If
                      End If

                    End If 'Max Def Version

                  End If

                  ' Each sent record is terminated with CR.
                  u &= v & CR

                End If

              End If
            Else
              ' ':00000001FF' is the Intel HEX end-of-file record. It is sent each time ReadLine
              ' returns Nothing, until the station answers with EOT, which sets u to Nothing and
              ' ends the loop.
              u = ":00000001FF" & CR
            End If

            ' i is 1 here for every line, the number of ACKs expected, while lineCount keeps
            ' growing for the percentage.
            i += 1
            lineCount += 1
            ProgressBar1.Increment(1)

            ' Each record gets up to 12 tries. Each failed try lowers c, and reaching 0 ends the
            ' transfer with the error below.
            c = 12

            ' An empty u skips the send loop entirely, so c stays 12 and such a line cannot cause
            ' an error.
            If u.Length > 0 Then
              Do
                e = 0 'number of DLE-ACKs expected / received
                j = 0 'length of answer string
                k = 0 'number of unexpected DLE-XONs received
                ' Both buffers are cleared before each try, so a late answer from an earlier try
                ' is not counted.
                SerialPort1.DiscardInBuffer()
                SerialPort1.DiscardOutBuffer()
                ' i is reset for every file line, so each pass sends exactly one line and asks for
                ' i × 2 = 2 characters, one DLE answer. All sDLE_* strings are matched on their
                ' first two characters, DLE plus a code.
                v = TalkQUARITIX(PrefixChars & u, sDLE, i * 2, 10000, 1)

                ' Everything before the first DLE is dropped, then the DLE codes are examined two
                ' characters at a time.
                If v.Contains(sDLE) Then
                  j = v.IndexOf(sDLE)
                  v = v.Substring(j)

                  Do While v.Contains(sDLE) And v.Length >= 2
                    If String.Compare(v, 0, sDLE_XOFF, 0, 2) = 0 Then       'Repeat Request
                      ' On XOFF more input is read, waiting up to 5 s for DLE ACK, and appended
                      ' for examination.
                      v &= TalkQUARITIX(PrefixChars, sDLE_ACK, 1, 5000, 1)

                    ElseIf String.Compare(v, 0, sDLE_XON, 0, 2) = 0 Then       'Done
                      'ignorieren

                    ElseIf String.Compare(v, 0, sDLE_EOT, 0, 2) = 0 Then    'Time-Out
                      ' EOT from the station ends the transfer. u = Nothing leaves the file loop
                      ' and triggers the CRC query, and c = -98 becomes -99 below when no ACK came
                      ' with it.
                      c = -98
                      u = Nothing

                    ElseIf String.Compare(v, 0, sDLE_NAK, 0, 2) = 0 Then    'Illegal Character
                      'ignorieren

                    ElseIf String.Compare(v, 0, sDLE_ACK, 0, 2) = 0 Then    'QUARITIX-ACK wieder empfangen
                      ' Each DLE ACK is counted, and exactly one per record is expected.
                      e += 1

                    Else                                        'DLE ignorieren
                      ' An unknown DLE code is not removed while k is 1 to 5, so the same pair is
                      ' met again after each extra read. It costs five reads of up to 1 s each and
                      ' is removed at k = 6. From then on k stays above 5, and later unknown codes
                      ' are removed at once.
                      k += 1

                      If k < 6 Then
                        v &= TalkQUARITIX(PrefixChars, "", 1, 1000, 1)

                      End If

                    End If

                    'DLE nur aus Puffer löschen wenn es nicht Bestandteil DLE-ACKs ist
                    If k = 0 Or k > 5 Then
                      ' Removes the first DLE pair. A DLE as the very last character cannot form a
                      ' pair, so the rest is cleared.
                      If v.IndexOf(sDLE) < v.Length - 1 Then
                        v = v.Remove(v.IndexOf(sDLE), 2)

                      Else
                        v = ""

                      End If
                    End If

                  Loop

                  ' Exactly one ACK finishes the record with c = -1. No ACK, or more than one,
                  ' costs a try. After EOT without an ACK, -98 becomes -99.
                  If e <> i Then
                    c -= 1
                  Else
                    c = -1
                  End If

                Else
                  ' With no DLE at all, one try is used and another read is appended. 'NO CARRIER'
                  ' from a modem sets c = 0 and ends with the error.
                  c -= 1
                  v &= TalkQUARITIX(PrefixChars, sDLE, 1, 1000, 1)
                  If v.Contains("NO CARRIER") Then c = 0

                End If

              Loop Until c < 1

            End If

            If u Is Nothing Then 'Checksum - Number Key 8 and CR

              ' After EOT the station is asked for its CRC result. DLE SYN means it matched, and
              ' DLE CAN sets c = 0 and leads to the error path.
              v = TalkQUARITIX(PrefixChars & "!" & StaAddr & "CRC" & CR, sDLE_SYN, 1, 5000, 3)

              If v.Contains(sDLE) And v.Length >= 2 Then
                j = v.IndexOf(sDLE)

                If String.Compare(v, j, sDLE_SYN, 0, 2) = 0 Then       'QUARITIX-CRC-OK
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00ff00000080000000c0c0c00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111000111111111111111111111111111103330111111111111111111111111110322230111111111111111111111111102222301111111111111111111111111022223011111111111111111111111110222230111111111111111111111111102422301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110242230111111111111111111111111102242301111111111111111111111111102230111111111111111111111111111100011111111111111111111111111111111111111111111111111111111111110001111111111111111111111111111033301111111111111111111111111103222301111111111111111111111111024223011111111111111111111111110214230111111111111111111111111110223011111111111111111111111111110001111111111111040000002701ffff030000000000}\cf3\b " & My.Resources.QUARITIX_WUpStrings.sCRCok & ". \b0\cf1\par\line\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()

                ElseIf String.Compare(v, j, sDLE_CAN, 0, 2) = 0 Then       'QUARITIX-CRC-Error
                  c = 0
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c600ff00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111134431111111102222111110111111111444411111111102222111211111111114444111111111102221123111111111134431111111111302221211111111111111111111111111022223111111111111441111111111113022211111111111114411111111111110222111111111111344311111111111102221111111111112442111111111111022211111111111144441111111111110222111111111111444411111111111102123111111111114444111111111113021121111111111144441111111111102111231111111111444411111111113011111211111111114444111111111101111111211111111114411111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sCRCerror & "! \b0\cf1\par\line\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()
                End If
              End If

            End If

            ' c = 0 comes from 12 failed tries, a 'NO CARRIER' reply or a CRC error. The port is
            ' closed, all PortFound slots are cleared, and the sequence restarts at dialling or
            ' scanning.
            If c = 0 Then
              'QUARITIX-XMODEM error
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sTranError & " \b0\cf1\par\cf2 " & My.Resources.QUARITIX_WUpStrings.sWSrestart & " \line\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()

              ' A modem station is hung up and offered the direct path. A wired one goes back to
              ' step 1 with the modem path offered.
              If PortFound(PFindex).modem Then
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep1 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote2 & " \par\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                'auflegen
                If ModemHangUp().Contains("OK") Then
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()
                  ModemPost(PostMDCmd)
                End If
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\par\par}"

                ContextMenuStrip1.Items(0).Enabled = True
                ContextMenuStrip1.Items(0).Image = ImageList1.Images(4)
                ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect
                ContextMenuStrip1.Items(1).Enabled = True
                schritt = 0

              Else
                'QUARITIX CRC Error
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " \par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                ContextMenuStrip1.Items(0).Enabled = True
                ContextMenuStrip1.Items(0).Image = ImageList1.Images(3)
                ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote
                ContextMenuStrip1.Items(1).Enabled = True
                schritt = 1
              End If
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()

              Try
                Wait(100)
                If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)

                SerialPort1.DiscardInBuffer()
                SerialPort1.DiscardOutBuffer()
                SerialPort1.Close()

              Catch

              End Try

              PFindex = -1

              For e = 0 To PortFound.Length - 1
                PortFound(e) = Nothing
              Next

              InProgress = False
              ProgressBar1.Value = 0
              RichTextBox1.Enabled = True

              ShowCloseButton(Me.Handle, True)
              Me.Cursor = Cursors.Default

              FS.Close()
              Exit Sub

            End If
          Loop Until u Is Nothing
          ' Reached only after EOT set u to Nothing, since the loop's only other way out is the
          ' error exit.
          FS.Close()
          Timer1.Enabled = False

          'TalkDown hOut, TX_CMD_EOT & Chr(13)
          If c > -99 Then
            ' c above -99 means the EOT came together with an ACK, so the tool sends its own DLE
            ' EOT and expects one back. c of -99 means the station's EOT alone closed the
            ' transfer.
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sTranEnd & "...  \cf1\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            v = TalkQUARITIX(PrefixChars & sDLE_EOT, sDLE_EOT, 2, 500, 10)

            If v.Contains(sDLE_EOT) Then
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par\par}"

            Else
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par\par}"
            End If

            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

          ElseIf c <= -99 Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf3 " & My.Resources.QUARITIX_WUpStrings.sTranEndAck & "  \cf1\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()

          End If

          ' After a pass with the boot part flagged and its pass already run, the appendix
          ' commands follow if flagged and the loop ends. With the boot part flagged but not yet
          ' run, the station is awaited and the loop repeats as a boot pass. Without the boot part
          ' the loop ends, so the appendix is only reached after a boot pass.
          If ProgrammingFlags And PGM_FLG_BOOT Then
            If ProgrammingFlags And PGM_FLG_PRGBOOT Then
              If ProgrammingFlags And PGM_FLG_APDX Then
                ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PRGAPDX
                ' Of the part flags only APDX is kept, together with the step bits.
                ProgrammingFlags = (ProgrammingFlags And Not (PGM_FLG_PROG Or PGM_FLG_DEFS Or PGM_FLG_BOOT)) Or PGM_FLG_APDX

                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sUpdateDefs & " " & My.Resources.QUARITIX_WUpStrings.sWaitingForStationRestart & "  \par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                Wait(10)

                ' The bar counts 30 steps on a 1000 ms timer while the restarting station is
                ' polled until it answers '<!>' or elapsedTime passes 30.
                ProgressBar1.Tag = 1
                ProgressBar1.Value = 0
                ProgressBar1.Maximum = 30
                SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)
                elapsedTime = 0
                Timer1.Interval = 1000
                Timer1.Enabled = True
                Wait(10)

                j = 0

                Do
                  v = TalkQUARITIX(PrefixChars & "!" & StaAddr & CR, "<!>", 5, 500, 6)

                  If v.Contains("<!>") Then
                    j = 1

                  ElseIf v.Contains(sDLE_NAK) Then
                    ' A NAK is answered with a further command, without waiting for a reply, and
                    ' polling continues.
                    TalkQUARITIX(PrefixChars & "!" & StaAddr & "*" & CR, "", 0, 100, 0)

                  Else
                    Wait(10)

                  End If

                Loop Until elapsedTime > 30 Or j <> 0

                Timer1.Enabled = False
                ProgressBar1.Tag = 0
                ProgressBar1.Value = 0
                elapsedTime = 0

                If j = 1 Then
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()
                  SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)
                  Wait(10)
                  k = 0
                  ' The file is read again for the '{' lines only, and the bar counts them against
                  ' LenApdx.
                  FS = New StreamReader(OpenFileDialog1.FileName)
                  ProgressBar1.Maximum = LenApdx

                  Do
                    v = FS.ReadLine
                    If IsNothing(v) = False AndAlso v.StartsWith("{") Then
                      ProgressBar1.Increment(1)
                      ' Appendix line layout: characters 1-6 hold a version, and the command
                      ' starts at character 8. Only commands whose version is at least the
                      ' station's version from the scan are sent.
                      d = Val(v.Substring(1, 6))

                      ' With the station at 3.0221, a line versioned 3.0300 is sent and one
                      ' versioned 3.0100 is skipped.
                      If d >= PortFound(PFindex).MicroVersion Then
                        RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sSending & ": " & Mid(v, 9, 10) & "... \b0\cf0\par\par}"
                        RichTextBox1.SelectionStart = RichTextBox1.TextLength
                        RichTextBox1.ScrollToCaret()

                        ' A command starting with '*' is confirmed by DLE ACK, and any other is
                        ' expected to be echoed in angle brackets. Command '!XYZ' is sent as
                        ' PrefixChars & '!' & StaAddr & 'XYZ' & CR and expects '<!XYZ>'.
                        If v.Substring(8, 1).StartsWith("*") Then
                          u = sDLE_ACK
                        Else
                          u = "<" & v.Substring(8) & ">"
                        End If

                        v = TalkQUARITIX(PrefixChars & v.Substring(8, 1) & StaAddr & v.Substring(9) & CR, u, u.Length, 1000, 3)

                        If v.Contains(u) Then
                          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par\par}"
                          RichTextBox1.SelectionStart = RichTextBox1.TextLength
                          RichTextBox1.ScrollToCaret()

                        Else
                          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par\par}"
                          RichTextBox1.SelectionStart = RichTextBox1.TextLength
                          RichTextBox1.ScrollToCaret()

                        End If

                      End If

                    End If

                  Loop Until v Is Nothing

                  FS.Close()

                Else
                  ' The station did not answer within the wait, so the same reset as for a failed
                  ' transfer follows.
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()

                  If PortFound(PFindex).modem Then
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep1 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote2 & " \par\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                    'auflegen
                    If ModemHangUp().Contains("OK") Then
                      RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
                      RichTextBox1.SelectionStart = RichTextBox1.TextLength
                      RichTextBox1.ScrollToCaret()
                      ModemPost(PostMDCmd)
                    End If
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\par\par}"

                    ContextMenuStrip1.Items(0).Enabled = True
                    ContextMenuStrip1.Items(0).Image = ImageList1.Images(4)
                    ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect
                    ContextMenuStrip1.Items(1).Enabled = True
                    schritt = 0

                  Else
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " \par\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                    ContextMenuStrip1.Items(0).Enabled = True
                    ContextMenuStrip1.Items(0).Image = ImageList1.Images(3)
                    ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote
                    ContextMenuStrip1.Items(1).Enabled = True
                    schritt = 1
                  End If

                  Try
                    Wait(100)
                    If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)

                    SerialPort1.DiscardInBuffer()
                    SerialPort1.DiscardOutBuffer()
                    SerialPort1.Close()

                  Catch

                  End Try

                  PFindex = -1

                  For e = 0 To PortFound.Length - 1
                    PortFound(e) = Nothing
                  Next

                  InProgress = False
                  ProgressBar1.Value = 0
                  RichTextBox1.Enabled = True

                  ShowCloseButton(Me.Handle, True)
                  Me.Cursor = Cursors.Default

                  Exit Sub

                End If

              End If

              ' Ends the pass loop whether or not an appendix ran.
              ProgrammingFlags = 0

            Else
              ' Marks the boot pass and drops program and defs, so the next pass sends only boot
              ' records.
              ProgrammingFlags = ProgrammingFlags Or PGM_FLG_PRGBOOT
              ProgrammingFlags = (ProgrammingFlags And Not (PGM_FLG_PROG Or PGM_FLG_DEFS)) Or PGM_FLG_BOOT

              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sUpdateBoot & " " & My.Resources.QUARITIX_WUpStrings.sWaitingForStationRestart & "  \par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()
              Wait(10)

              ProgressBar1.Tag = 1
              ProgressBar1.Value = 0
              ProgressBar1.Maximum = 30
              SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)
              elapsedTime = 0
              Timer1.Interval = 1000
              Timer1.Enabled = True
              Wait(10)

              j = 0

              Do
                ' The restarted station is polled with UPDATE until it answers with 'VERSION ' or
                ' elapsedTime passes 30, which puts it back into update mode for the boot pass.
                v = TalkQUARITIX(PrefixChars & "*" & StaAddr & "UPDATE" & CR, "VERSION ", 11, 500, 6)

                If v.Contains("VERSION ") Then
                  j = 1

                ElseIf v.Contains(sDLE_NAK) Then
                  TalkQUARITIX(PrefixChars & "!" & StaAddr & "*" & CR, "", 0, 100, 0)

                Else
                  Wait(10)

                End If

              Loop Until elapsedTime > 30 Or j <> 0

              Timer1.Enabled = False
              ProgressBar1.Tag = 0
              ProgressBar1.Value = 0
              elapsedTime = 0

              'Restart-Antwort OK
              If j = 1 Then
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()
                Wait(10)

                ' A success leaves the flags non-zero, so the loop starts the boot pass, whose
                ' first step sets LenFile to LenBoot again.
                LenFile = LenBoot + 1

              Else
                RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \cf1\par\par}"
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.ScrollToCaret()

                If PortFound(PFindex).modem Then
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote1 & " \cf1\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep1 & " \cf2\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sClickRetryRemote2 & " \par\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()
                  'auflegen
                  If ModemHangUp().Contains("OK") Then
                    RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
                    RichTextBox1.SelectionStart = RichTextBox1.TextLength
                    RichTextBox1.ScrollToCaret()
                    ModemPost(PostMDCmd)
                  End If
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\par\par}"

                  ContextMenuStrip1.Items(0).Enabled = True
                  ContextMenuStrip1.Items(0).Image = ImageList1.Images(4)
                  ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgDirect
                  ContextMenuStrip1.Items(1).Enabled = True
                  schritt = 0

                Else
                  RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & " \par\par}"
                  RichTextBox1.SelectionStart = RichTextBox1.TextLength
                  RichTextBox1.ScrollToCaret()
                  ContextMenuStrip1.Items(0).Enabled = True
                  ContextMenuStrip1.Items(0).Image = ImageList1.Images(3)
                  ContextMenuStrip1.Items(0).Text = My.Resources.QUARITIX_WUpStrings.sMenuCfgRemote
                  ContextMenuStrip1.Items(1).Enabled = True
                  schritt = 1
                End If

                Try
                  Wait(100)
                  If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)

                  SerialPort1.DiscardInBuffer()
                  SerialPort1.DiscardOutBuffer()
                  SerialPort1.Close()

                Catch

                End Try

                PFindex = -1

                For e = 0 To PortFound.Length - 1
                  PortFound(e) = Nothing
                Next

                InProgress = False
                ProgressBar1.Value = 0
                RichTextBox1.Enabled = True

                ShowCloseButton(Me.Handle, True)
                Me.Cursor = Cursors.Default

                Exit Sub

              End If
            End If

          Else
            ' With no boot part flagged, the transfer is complete.
            ProgrammingFlags = 0

          End If

        Loop While ProgrammingFlags <> 0

        ' The user is offered to load the backup back only when step 2 saved one.
        If PortFound(PFindex).backup Then
          j = 0
          i = MsgBox(My.Resources.QUARITIX_WUpStrings.sBackupMade1 & vbCrLf & My.Resources.QUARITIX_WUpStrings.sBackupMade2, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, My.Resources.QUARITIX_WUpStrings.sAttention)

          If i = vbYes Then
            Me.Cursor = Cursors.WaitCursor
            ' The load is started, and a first answer containing '|' means it is running.
            v = TalkQUARITIX(PrefixChars & "*" & StaAddr & "ADMIN LOAD CONFIG" & CR, "|", 2, 3000, 3)

            If v.Contains("|") Then
              RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf3\b " & My.Resources.QUARITIX_WUpStrings.sTranRunning & "... \b0\cf1  0%      \par\par}"
              RichTextBox1.SelectionStart = RichTextBox1.TextLength
              RichTextBox1.ScrollToCaret()
              ' s points back into the line just written, where the percentage is overwritten on
              ' each answer.
              s = RichTextBox1.SelectionStart - 10
              ProgressBar1.Value = 0
              ProgressBar1.Maximum = 100

              Do
                ' Reads answers one by one. Each non-empty one moves the bar one step, and an 'I'
                ' jumps it to 50. It ends on '|' or a DLE, or after more than 30 empty reads in a
                ' row, since any answer resets j.
                v = TalkQUARITIX(Nothing, "", 1, 3000, 3)

                If v.Length > 0 Then
                  ProgressBar1.Increment(1)
                  If v.Contains("I") Then
                    ProgressBar1.Value = 50
                  End If
                  j = 0
                  u = " " & ProgressBar1.Value.ToString("D") & "% "
                  RichTextBox1.SelectionStart = s
                  RichTextBox1.SelectionLength = u.Length
                  RichTextBox1.SelectedText = u
                Else
                  j += 1
                End If
              Loop Until v.Contains("|") Or v.Contains(sDLE) Or j > 30

            Else
              ' 99 is above 30, so a missing first answer, or declining the load, also shows
              ' sBackupMadeErr below.
              j = 99

            End If

          Else
            j = 99

          End If

          Me.Cursor = Cursors.Default
          Wait(10)

          If j > 30 Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c600ff00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111134431111111102222111110111111111444411111111102222111211111111114444111111111102221123111111111134431111111111302221211111111111111111111111111022223111111111111441111111111113022211111111111114411111111111110222111111111111344311111111111102221111111111112442111111111111022211111111111144441111111111110222111111111111444411111111111102123111111111114444111111111113021121111111111144441111111111102111231111111111444411111111113011111211111111114444111111111101111111211111111114411111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sBackupMadeErr & " \b0\cf1\par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
          End If

        End If

        ' A modem station is hung up, and the sequence ends with schritt = 9, so the next call
        ' disposes and closes. A wired station goes on to step 5 to read its new version.
        If PortFound(PFindex).modem Then
          'auflegen
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          If ModemHangUp().Contains("OK") Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            ModemPost(PostMDCmd)
          End If

          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0080808000ffff0000bfbf00000000ff000000bf000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111001111111111111111111111111111123400111111111111111111111111111234440011111111111111111111111112344444001111111111111111111111123444444400111111111111111111111234444444440011110000000000011112344444444444000011111111110111123444444444444011111111111101111234444444444440111111111111000002344444444444401111111111110222223444444444444011111111111102222234444444444440111111111111022222344444444444401111111111160222223440044444444011111111111562222234020444444440111111111115562222342104444444401161616666655562223442044444444011515155555555562234444444444440115151555555555562344444444444401151515555555555223444444444444011515155555555522234444444444440111111111115552222344444444444401111111111155222223444444444444011111111111502222234444444444440111111111111022222334444444444401111111111110222222233444444444011111111111102222222223344444440111111111111022222222222334444401111111111110222222222222233444011111111111102222222222222223340111111111111022222222222222222301111111111110000000000000000000011040000002701ffff030000000000}\cf0\lang7\b\fs22  " & My.Resources.QUARITIX_WUpStrings.sEnd & ": \cf1 \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sEndTxt & " \par\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          schritt = 9

        Else
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}\cf3\b " & My.Resources.QUARITIX_WUpStrings.sTranSuccess & " \b0\cf1\par\cf0\lang7\b\fs22 " & My.Resources.QUARITIX_WUpStrings.sStep5 & ":\cf1  \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sStep5Txt & " \cf0\lang7\par\par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          schritt += 1
        End If

        ' Restores the UI, sets the bar to green with 30 steps and stops the timer.
        InProgress = False
        RichTextBox1.Enabled = True
        ShowCloseButton(Me.Handle, True)
        Me.Cursor = Cursors.Default
        ProgressBar1.Tag = 0
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = 30
        SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)
        elapsedTime = 0
        Timer1.Interval = 1000
        Timer1.Enabled = False

      Case 5
        ' Same index guard as step 3; here the modem hang-up runs without a modem check inside the
        ' Try.
        If PFindex < 0 Or PFindex >= PortFound.Length Then
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00393c3900f7fbff007b797b00dedbde00f7ffd600e7e7e700848684009c9e9c00a5a2a50084828400181818006b6d6b00b5b6b50000000000111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111110001111111111110011111111111110023a0011111111104200111111111102623b400011110008a2520111111111023279b25a0000d23982e2011111111102623552558235a23562220111111111022263523332636262224201111111110232222c222c22222242b2011111111100323ab2598235b2389230111111111110003332333233323330011111111111111100000000000000001111111111111111111111111111111111111111111111111000111111000011111111111111111008b200110008b000111111111111110855aab200ba55a8b011111111111110053355ab00553379a001111111111110533003a84033006788011111111111105370035ab0360036740111111111111003333379003333736001111111111111053637680053733650111111111111111033334011033335401111111111111110000001111000000011111111111111121111111111111100111111111111111120111111111110211111111111111111110001111120001111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111040000002701ffff030000000000}\cf2\b " & My.Resources.QUARITIX_WUpStrings.sErrIdx & "\b0\line " & My.Resources.QUARITIX_WUpStrings.sClickHereStartOver & "\cf1\par\par}"
          schritt = 1
          Try
            ModemHangUp()
            Wait(100)
            If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)

            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            SerialPort1.Close()

          Catch

          End Try

          PFindex = -1

          For e = 0 To PortFound.Length - 1
            PortFound(e) = Nothing
          Next

          InProgress = False
          ProgressBar1.Tag = 0
          ProgressBar1.Value = 0
          RichTextBox1.Enabled = True

          ShowCloseButton(Me.Handle, True)
          Me.Cursor = Cursors.Default

          Exit Sub

        End If

        ' The bar runs 30 one-second steps while the station is polled for its identity banner
        ' after the update.
        ProgressBar1.Tag = 1
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = 30
        SendMessage(ProgressBar1.Handle, &H410, PROG_BAR_COL_GREEN, 0)
        elapsedTime = 0
        Timer1.Interval = 1000
        Timer1.Enabled = True

        'RXD-Pegel muss im Wundfarbenbereich sein - ?0<cr> sollte funktionieren
        ContextMenuStrip1.Items(0).Enabled = False
        ContextMenuStrip1.Items(1).Enabled = False
        RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("\")) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sSendRequestCmd & "... \par\par}"
        RichTextBox1.SelectionStart = RichTextBox1.TextLength
        RichTextBox1.ScrollToCaret()
        Wait(100)
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()

        Do
          ' Up to 10 tries per round; the loop repeats until the banner arrives or elapsedTime
          ' passes 30.
          v = TalkQUARITIX(PrefixChars & "!" & StaAddr & "?0" & CR, "*+ QUARITIX/EZ V", 14, 1000, 10)

          If v.Contains("*+ QUARITIX/EZ V") Then
            ' The version is the number after the 16-character banner, printed with four decimals:
            ' '...V3.0300' gives '3.0300'.
            sVerQUARITIX = Val(v.Substring(v.IndexOf("*+ QUARITIX/EZ V") + 16)).ToString("F4", System.Globalization.CultureInfo.InvariantCulture)
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf3 OK \cf1\par{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00ff00000080000000c0c0c00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111000111111111111111111111111111103330111111111111111111111111110322230111111111111111111111111102222301111111111111111111111111022223011111111111111111111111110222230111111111111111111111111102422301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110242230111111111111111111111111102242301111111111111111111111111102230111111111111111111111111111100011111111111111111111111111111111111111111111111111111111111110001111111111111111111111111111033301111111111111111111111111103222301111111111111111111111111024223011111111111111111111111110214230111111111111111111111111110223011111111111111111111111111110001111111111111040000002701ffff030000000000}\cf0 " & My.Resources.QUARITIX_WUpStrings.sInfoFirmVersQUARITIX & " \cf1 " & sVerQUARITIX & " \par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            schritt = 9

          Else
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ") + 1) & "\cf2 " & My.Resources.QUARITIX_WUpStrings.sErr & " \par{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00ff00000080000000c0c0c00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111000111111111111111111111111111103330111111111111111111111111110322230111111111111111111111111102222301111111111111111111111111022223011111111111111111111111110222230111111111111111111111111102422301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110242230111111111111111111111111102242301111111111111111111111111102230111111111111111111111111111100011111111111111111111111111111111111111111111111111111111111110001111111111111111111111111111033301111111111111111111111111103222301111111111111111111111111024223011111111111111111111111110214230111111111111111111111111110223011111111111111111111111111110001111111111111040000002701ffff030000000000}" & My.Resources.QUARITIX_WUpStrings.sNoFirmVers & " \line " & My.Resources.QUARITIX_WUpStrings.sNoFirmVersTxt & " \par\par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
          End If

        Loop Until elapsedTime > 30 Or schritt = 9

        ' schritt is 9 whether or not the version was read, so the next call closes the form.
        schritt = 9
        RichTextBox1.SelectionStart = RichTextBox1.TextLength
        RichTextBox1.ScrollToCaret()

        ProgressBar1.Tag = 0

        ' A modem station is hung up, and PostMDCmd runs only after an OK.
        If PortFound(PFindex).modem Then
          'auflegen
          RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}") - 1) & "\cf0 " & My.Resources.QUARITIX_WUpStrings.sHangup & "... \cf1 \par}"
          RichTextBox1.SelectionStart = RichTextBox1.TextLength
          RichTextBox1.ScrollToCaret()

          If ModemHangUp().Contains("OK") Then
            RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf(" ")) & "\cf3 OK  \cf1 \par}"
            RichTextBox1.SelectionStart = RichTextBox1.TextLength
            RichTextBox1.ScrollToCaret()
            ModemPost(PostMDCmd)
          End If

        End If

        Try
          SerialPort1.Write(CRLF)
          Wait(100)
          ' A blank line goes out, then PostCmd with a single port, and the port is closed; errors
          ' are ignored.
          If AvailablePorts.Length = 1 Then SendPrePostCommands(PostCmd, 1)
          SerialPort1.DiscardInBuffer()
          SerialPort1.DiscardOutBuffer()
          SerialPort1.Close()

        Catch

        End Try

        RichTextBox1.Rtf = Mid(RichTextBox1.Rtf, 1, RichTextBox1.Rtf.LastIndexOf("}")) & "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0080808000ffff0000bfbf00000000ff000000bf000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111001111111111111111111111111111123400111111111111111111111111111234440011111111111111111111111112344444001111111111111111111111123444444400111111111111111111111234444444440011110000000000011112344444444444000011111111110111123444444444444011111111111101111234444444444440111111111111000002344444444444401111111111110222223444444444444011111111111102222234444444444440111111111111022222344444444444401111111111160222223440044444444011111111111562222234020444444440111111111115562222342104444444401161616666655562223442044444444011515155555555562234444444444440115151555555555562344444444444401151515555555555223444444444444011515155555555522234444444444440111111111115552222344444444444401111111111155222223444444444444011111111111502222234444444444440111111111111022222334444444444401111111111110222222233444444444011111111111102222222223344444440111111111111022222222222334444401111111111110222222222222233444011111111111102222222222222223340111111111111022222222222222222301111111111110000000000000000000011040000002701ffff030000000000}\cf0\lang7\b\fs22  " & My.Resources.QUARITIX_WUpStrings.sEnd.ToUpper & ": \cf1 \lang1031\b0\fs20 " & My.Resources.QUARITIX_WUpStrings.sEndTxt & " \par\par}"
        RichTextBox1.SelectionStart = RichTextBox1.TextLength
        RichTextBox1.ScrollToCaret()
        PFindex = -1

        InProgress = False
        ProgressBar1.Value = 0
        RichTextBox1.Enabled = True

        ShowCloseButton(Me.Handle, True)
        Me.Cursor = Cursors.Default

      ' The final call disposes the timer, the dialogs, the port and the controls, then closes the
      ' form.
      Case 9
        ShowCloseButton(Me.Handle, True)
        PFindex = -1
        InProgress = False
        Timer1.Enabled = False
        ' The timer stops first, the port is closed and given 100 ms before Dispose, and the form
        ' closes last.
        Timer1.Dispose()
        OpenFileDialog1.Dispose()
        SaveFileDialog1.Dispose()

        Try
          SerialPort1.DiscardInBuffer()
          SerialPort1.DiscardOutBuffer()
          SerialPort1.Close()
          Wait(100)
          SerialPort1.Dispose()

        Catch

        End Try

        ProgressBar1.Enabled = False
        ProgressBar1.Dispose()
        ContextMenuStrip1.Enabled = False
        ContextMenuStrip1.Dispose()
        RichTextBox1.Enabled = False
        RichTextBox1.Dispose()
        Me.Cursor = Cursors.Default
        Me.Close()

    End Select

    Exit Sub

  End Sub

End Class
