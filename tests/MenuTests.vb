Imports System.IO
Imports System.Reflection

''' <summary>The context menu, the settings and closing the window.</summary>
Public Class MenuTests
    ''' <summary>Types a character into a control as the keyboard does; True when the control took it.</summary>
    Private Shared Function Typed(ByVal box As Control, ByVal c As Char) As Boolean
        ' OnKeyPress raises KeyPress, where the control's handlers may set Handled to refuse the
        ' character; the event arguments start with Handled False, so the function returns False
        ' only when a handler refused it.
        Dim e As New KeyPressEventArgs(c)
        ' The method is protected, so it is reached through reflection. Only the KeyPress handlers
        ' decide here, because no real keyboard message is sent.
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, {e})
        Return Not e.Handled
    End Function

    <Fact>
    Public Sub ManualInterfaceIsSavedAndScanned()
        ' Deleting the settings makes the dialog open with its defaults, which the reply below
        ' checks: AUTO, 9600, parity index 0 and stop index 2.
        ForgetSettings()
        ' The constructor waits up to ten seconds for the port's link to appear, so /dev/ttyUSB10
        ' exists before the form lists and scans ports.
        Using station As New StandIn("/dev/ttyUSB10")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ' The reply is queued before the menu click, because that click
                                 ' shows ComChoice modally and blocks. Answer's timer fires inside
                                 ' the dialog's modal loop.
                                 Answer(Sub(d)
                                            Dim c = DirectCast(d, GalneVia.ComChoice)
                                            Assert.Contains("AUTO", c.ComboPort.Items.Cast(Of Object).Select(Function(o) CStr(o)))
                                            Assert.Equal("AUTO", c.ComboPort.SelectedItem)
                                            Assert.Equal("9600", c.ComboBaud.SelectedItem)
                                            Assert.Equal(0, c.ComboParity.SelectedIndex)
                                            Assert.Equal(2, c.ComboStop.SelectedIndex)
                                            ' "+" shows the prefix, address and command boxes, "-" hides them again.
                                            Dim height As Integer = c.Height, okTop As Integer = c.OK_Button.Top
                                            Assert.False(c.AddressBox.Visible)
                                            c.MoreLessButton.PerformClick()
                                            Assert.True(c.AddressBox.Visible)
                                            ' Expanding adds exactly the heights of GroupBox6 and
                                            ' PrefixCharBox. For example, 300 plus 60 plus 20
                                            ' gives 380.
                                            Assert.Equal(height + c.GroupBox6.Height + c.PrefixCharBox.Height, c.Height)
                                            c.MoreLessButton.PerformClick()
                                            Assert.False(c.AddressBox.Visible)
                                            Assert.Equal(height, c.Height)
                                            ' Collapsing must also move the OK button back to
                                            ' where it was, not only restore the height.
                                            Assert.Equal(okTop, c.OK_Button.Top)
                                            ' The dialog is expanded again so that AddressBox is
                                            ' visible for the typing checks below.
                                            c.MoreLessButton.PerformClick()
                                            ' The address takes digits and a space, three at most; backspace always.
                                            Assert.True(Typed(c.AddressBox, "1"c))
                                            Assert.False(Typed(c.AddressBox, "x"c))
                                            ' Setting Text bypasses KeyPress. With three
                                            ' characters already in the box, a fourth digit is
                                            ' refused.
                                            c.AddressBox.Text = "1 2"
                                            Assert.False(Typed(c.AddressBox, "3"c))
                                            ' ChrW(8) is backspace, which is accepted even when
                                            ' the box is full.
                                            Assert.True(Typed(c.AddressBox, ChrW(8)))
                                            ' The address is cleared, so it is saved as an empty
                                            ' Sta_Address.
                                            c.AddressBox.Text = ""
                                            c.ComboPort.SelectedItem = "/dev/ttyUSB10"
                                            c.ComboBaud.SelectedItem = "19200"
                                            ' The lines use backslash escapes: \65 becomes A, \\
                                            ' becomes one backslash, and \13 ends the line. The
                                            ' station therefore receives xAy, a\b and Ab.
                                            c.PreCmdBox.Lines = {"x\65y\13", "a\\b\13", "\65b\13"}
                                            c.OK_Button.PerformClick()
                                        End Sub)
                                 ' By the time this click returns, the dialog has closed and the
                                 ' scan over the chosen port has written its result to the log.
                                 f.SchnittstelleManuellToolStripMenuItem.PerformClick()
                                 Dim text As String = Log(f)
                                 ' Tildes are removed so that the match depends only on the port
                                 ' and the baud rate.
                                 Assert.Contains("/dev/ttyUSB10: 19200", text.Replace("~", ""))
                                 ' Nothing after the port's first mention shows 9600, so the scan
                                 ' used only the chosen rate and not the default.
                                 Assert.DoesNotContain("9600", text.Substring(text.IndexOf("/dev/ttyUSB10")))
                             End Using
                         End Sub)
            Assert.Contains("xAy", station.Received)
            Assert.Contains("a\b", station.Received)
            Assert.Contains("Ab", station.Received)
        End Using
        Using key = Settings()
            ' The settings are read after the form is disposed, so they hold what the program
            ' wrote on OK or on closing.
            Assert.Equal("/dev/ttyUSB10", key.GetValue("Default_COM"))
            Assert.Equal(19200, key.GetValue("Default_Baud"))
            ' The pre commands are stored as typed, with their escapes unexpanded, joined by CRLF.
            Assert.Equal("x\65y\13" & vbCrLf & "a\\b\13" & vbCrLf & "\65b\13", key.GetValue("Pre Commands"))
            Assert.Equal("", key.GetValue("Sta_Address"))
        End Using
    End Sub

    <Fact>
    Public Sub FullAutoDetectionIsToggledAndKept()
        ForgetSettings()
        UiThread.Run(Sub()
                         Using f = StartForm()
                             f.VollständigeAutoerkennungToolStripMenuItem.PerformClick()
                             ' With the settings forgotten, the item starts checked, so one click
                             ' unchecks it.
                             Assert.False(f.VollständigeAutoerkennungToolStripMenuItem.Checked)
                         End Using
                     End Sub)
        ' The unchecked state is stored as 0. The second form below must read it back and start
        ' unchecked.
        Assert.Equal(0, Settings().GetValue("RecognizeAllCOMs"))
        UiThread.Run(Sub()
                         Using f = StartForm()
                             Assert.False(f.VollständigeAutoerkennungToolStripMenuItem.Checked)
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub StepMenuMovesAndAborts()
        ForgetSettings()
        Using modem As New StandIn("/dev/ttyUSB10", "mode=modem")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ' During a scan item 0 reads abort, and so does item 6: either stops it.
                                 For Each abort As ToolStripMenuItem In {DirectCast(MenuItem(f, 0), ToolStripMenuItem), f.AbbrechenToolStripMenuItem}
                                     ' The timer ticks while the scan keeps pumping messages,
                                     ' which lets the abort click arrive in the middle of the
                                     ' step.
                                     Dim timer As New Timer With {.Interval = 1500}
                                     AddHandler timer.Tick, Sub()
                                                                ' The timer is stopped first, so the abort is
                                                                ' clicked once per pass.
                                                                timer.Stop()
                                                                abort.PerformClick()
                                                            End Sub
                                     timer.Start()
                                     Dim started As Date = Now
                                     Dim shown As String = NextStep(f)
                                     ' Finishing in under ten seconds shows that the abort cut the
                                     ' scan short instead of letting it run to its end.
                                     Assert.True((Now - started).TotalSeconds < 10)
                                     Assert.Contains(Str("sAbort"), shown)
                                     Assert.Contains(Str("sErrNoStation"), shown)
                                 Next
                             End Using
                         End Sub)
        End Using
        Using station As New StandIn("/dev/ttyUSB10", "voltage=5")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ' Next from step 1 goes on to step 2, previous from there back to step 1.
                                 ClickLog(f)
                                 ' Whatever dialog the next step opens is answered with Cancel.
                                 Answer(Press(DialogResult.Cancel))
                                 MenuItem(f, 0).PerformClick()
                                 Assert.Equal(Str("sStepNext"), MenuItem(f, 0).Text)
                                 ' Each scan of step 1 logs the identification once. Previous must
                                 ' rescan and add exactly one more.
                                 Dim rescans As Integer = CountOf(Log(f), Str("sIdentQUARITIX") & " /dev/ttyUSB10")
                                 ChooseStep(f, Str("sStepPrev"))
                                 Assert.Equal(rescans + 1, CountOf(Log(f), Str("sIdentQUARITIX") & " /dev/ttyUSB10"))
                             End Using
                         End Sub)
        End Using
    End Sub

    Private Shared Function CountOf(ByVal text As String, ByVal part As String) As Integer
        ' Each occurrence shortens the text by part.Length. For example, "abab" with part "ab"
        ' gives (4 − 0) \ 2 = 2.
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub LogIsSavedAsRtf()
        ForgetSettings()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, "log.rtf")
        UiThread.Run(Sub()
                         Using f = StartForm()
                             ' The first save picks log.rtf in the fresh folder through the save
                             ' dialog. The second save is cancelled.
                             Answer(ChooseFile(f.SaveFileDialog1, file))
                             f.LogSpeichernToolStripMenuItem.PerformClick()
                             Answer(Press(DialogResult.Cancel))
                             f.LogSpeichernToolStripMenuItem.PerformClick()
                             ' The cancelled dialog still starts in the folder of the first save.
                             Assert.Equal(folder, f.SaveFileDialog1.InitialDirectory)
                         End Using
                     End Sub)
        Dim saved As String = IO.File.ReadAllText(file)
        Assert.StartsWith("{\rtf", saved)
        ' The saved RTF holds the welcome text in the process's default UI language, which is
        ' expected to be German here.
        Assert.Contains("Willkommen", saved)
        Assert.Equal(folder, Settings().GetValue("Save Path"))
    End Sub

    <Fact>
    Public Sub ClosingIsRefusedWhileAStepRunsAndKeepsThePlace()
        ForgetSettings()
        Using modem As New StandIn("/dev/ttyUSB10", "mode=modem")
            UiThread.Run(Sub()
                             ' The form is not in a Using block, because the test closes it itself
                             ' and checks that it is disposed.
                             Dim f = StartForm()
                             ' Bounds set before closing should be stored in the settings and
                             ' restored by the next form.
                             f.SetBounds(123, 77, 640, 320)
                             Dim timer As New Timer With {.Interval = 1000}
                             Dim stillOpen As Boolean
                             AddHandler timer.Tick, Sub()
                                                        timer.Stop()
                                                        ' Close is tried while ClickLog's step is still
                                                        ' running. The window must stay, and the abort then
                                                        ' lets the step end.
                                                        f.Close()
                                                        ' This is read right after Close, before the abort,
                                                        ' so it records whether the close was refused.
                                                        stillOpen = Not f.IsDisposed AndAlso f.Visible
                                                        f.AbbrechenToolStripMenuItem.PerformClick()
                                                    End Sub
                             timer.Start()
                             ClickLog(f)
                             Assert.True(stillOpen)
                             ' With no step running, Close goes through and disposes the form.
                             f.Close()
                             Assert.True(f.IsDisposed)
                         End Sub)
        End Using
        UiThread.Run(Sub()
                         Using f = StartForm()
                             ' A fresh form takes its place from the settings written when the
                             ' previous form closed.
                             Assert.Equal(New Drawing.Rectangle(123, 77, 640, 320), f.Bounds)
                         End Using
                     End Sub)
    End Sub
End Class
