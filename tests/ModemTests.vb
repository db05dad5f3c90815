''' <summary>Step 0 reaches a station through a modem; the update over it hangs up at its end.</summary>
Public Class ModemTests

    ''' <summary>A reply for ModemDialog: the number and the lines of the pre modem commands, then OK.</summary>
    Private Shared Function Dial(ByVal number As String, ParamArray pre As String()) As Action(Of Form)
        ' The reply fills only the number and the pre commands, leaving the post commands as the
        ' dialog holds them.
        Return Sub(d)
                   Dim m = DirectCast(d, GalneVia.ModemDialog)
                   m.TeleBox.Text = number
                   m.PreText.Lines = pre
                   m.OK_Button.PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub ModemIsFoundDialledAndTheStationReached()
        ForgetSettings()
        Using station As New StandIn("/dev/ttyUSB10"), modem As New StandIn("/dev/ttyUSB11", "mode=modem")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ' The reply is queued first, because choosing the remote
                                 ' connection shows ModemDialog modally.
                                 Answer(Dial("0123456", "ATM0", "ATFOO"))
                                 ' ChooseStep calls the menu handler with a new item carrying the
                                 ' chosen text, so the handler acts on that text.
                                 ChooseStep(f, Str("sMenuCfgRemote"))
                                 Dim text As String = Log(f)
                                 Assert.Contains(Str("sIdentModem") & " /dev/ttyUSB10", text)
                                 Assert.Contains("ATM0... OK", text)
                                 ' A pre command answered with ERROR is logged, but dialling still
                                 ' follows, as the CONNECT line shows.
                                 Assert.Contains("ATFOO... ERROR", text)
                                 Assert.Contains("CONNECT 9600", text)
                                 Assert.Contains(Str("sStep2Txt"), text)
                                 ' The dialled number is kept as Last Number.
                                 Assert.Equal("0123456", Settings().GetValue("Last Number"))
                             End Using
                         End Sub)
            ' ATE0 is sent by the program itself, since it is not among the pre lines. *LEVEL
            ' shows that traffic reached the far side after CONNECT.
            Assert.Contains("ATE0", modem.Received)
            Assert.Contains("ATM0", modem.Received)
            Assert.Contains("ATFOO", modem.Received)
            Assert.Contains("ATD0123456", modem.Received)
            Assert.Contains("*LEVEL", modem.Received)
        End Using
    End Sub

    <Fact>
    Public Sub NoCarrierAndCancelEndTheDialling()
        ForgetSettings()
        Using modem As New StandIn("/dev/ttyUSB10", "mode=modem", "nocarrier=999")
            UiThread.Run(Sub()
                             ' No carrier: the timeout text, hang-up, port closed.
                             Using f = StartForm()
                                 Answer(Dial("999"))
                                 ChooseStep(f, Str("sMenuCfgRemote"))
                                 Assert.Contains(Str("sErrTimeout"), Log(f))
                                 ' After the failure, the program hung up and closed the port.
                                 Assert.False(f.SerialPort1.IsOpen)
                             End Using
                             ' Cancel in ModemDialog offers the direct connection.
                             Using f = StartForm()
                                 Answer(Press(DialogResult.Cancel))
                                 ChooseStep(f, Str("sMenuCfgRemote"))
                                 Assert.Contains(Str("sAbortUser"), Log(f))
                                 Assert.Equal(Str("sMenuCfgDirect"), MenuItem(f, 0).Text)
                             End Using
                         End Sub)
            ' Only the first case dials, so ATH comes from its hang-up.
            Assert.Contains("ATH", modem.Received)
        End Using
    End Sub

    <Fact>
    Public Sub ModemDialogChecksItsLines()
        UiThread.Run(Sub()
                         ' The dialog is shown modelessly, so its OK only sets DialogResult. The
                         ' warnings it raises are modal and go to note.
                         Using d As New GalneVia.ModemDialog()
                             d.Show()
                             Dim warnings As New List(Of String)
                             ' The message box text is read by reflection before the box is closed
                             ' with OK.
                             Dim note As Action(Of Form) = Sub(m)
                                                               ' Mono's message box draws its text, which it keeps in msgbox_text.
                                                               Dim text = m.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                                               warnings.Add(CStr(text.GetValue(m)))
                                                               m.DialogResult = DialogResult.OK
                                                           End Sub
                             ' An empty number and a line without AT are each refused with a warning.
                             Answer(note, note)
                             d.TeleBox.Text = ""
                             d.PostText.Text = "ATH"
                             d.OK_Button.PerformClick()
                             Assert.NotEqual(DialogResult.OK, d.DialogResult)
                             d.TeleBox.Text = "42"
                             d.PostText.Lines = {"ATH", "hangup"}
                             d.OK_Button.PerformClick()
                             ' Pending messages are pumped before the warnings are counted.
                             Pump(300)
                             Assert.Equal(2, warnings.Count)
                             Assert.Contains("AT", warnings(1))
                             Assert.NotEqual(DialogResult.OK, d.DialogResult)
                             ' A single line starting with AT is accepted, so OK now sets the
                             ' result.
                             d.PostText.Text = "ATH"
                             d.OK_Button.PerformClick()
                             Assert.Equal(DialogResult.OK, d.DialogResult)
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub UpdateOverTheModemHangsUpAtTheEnd()
        ' Step 0 reads no version, so every part is updated and the settings backup is offered.
        ForgetSettings()
        Using modem As New StandIn("/dev/ttyUSB10", "mode=modem")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ' This reply adds ATZ as a post command before dialling. The next
                                 ' two replies pick the firmware file and decline the settings
                                 ' backup with No.
                                 Answer(Sub(d)
                                            Dim m = DirectCast(d, GalneVia.ModemDialog)
                                            m.PostText.Text = "ATZ"
                                            Dial("0123456")(d)
                                        End Sub,
                                        ChooseFile(f.OpenFileDialog1, Firmware(UpdateTests.Plain)),
                                        Press(DialogResult.No))
                                 ChooseStep(f, Str("sMenuCfgRemote"))
                                 NextStep(f)
                                 NextStep(f)
                                 ' The third click runs the transfer. Its output holds the CRC
                                 ' result, the hang-up and the closing text.
                                 Dim shown As String = NextStep(f)
                                 Assert.Contains(Str("sCRCok"), shown)
                                 Assert.Contains(Str("sHangup") & "...OK", shown)
                                 Assert.Contains(Str("sEndTxt"), shown)
                                 ' One more click after the closing text closes and disposes the
                                 ' form.
                                 NextStep(f)
                                 Assert.True(f.IsDisposed)
                             End Using
                         End Sub)
            Dim received As List(Of String) = modem.Received
            Assert.Contains("ATH", received)
            ' ATZ arrives last, so the post commands are sent after the hang-up.
            Assert.Equal("ATZ", received.Last())
            ' The station reported no address, input flags or protocol select: the file's values stay.
            Assert.Contains(":10C3300011111111111111111111111111111111ED", received)
            Assert.Contains(":10C3600011111111111111111111111111111111BD", received)
        End Using
        ' More than 25 seconds between step 3 and step 4: hang up, and no transfer begins.
        Using modem As New StandIn("/dev/ttyUSB10", "mode=modem")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ' The replies are the same as above, but without a post command.
                                 Answer(Dial("0123456"), ChooseFile(f.OpenFileDialog1, Firmware(UpdateTests.Plain)), Press(DialogResult.No))
                                 ChooseStep(f, Str("sMenuCfgRemote"))
                                 NextStep(f)
                                 NextStep(f)
                                 ' The wait is 26.5 seconds, which is 1.5 seconds past the limit.
                                 Pump(26500)
                                 Dim shown As String = NextStep(f)
                                 Assert.Contains(Str("sUpdateModeTimeOut"), shown)
                                 Assert.Contains(Str("sHangup") & "...OK", shown)
                                 Assert.DoesNotContain(Str("sTranBegin"), shown)
                             End Using
                         End Sub)
            ' The hang-up after the time-out reaches the modem.
            Assert.Contains("ATH", modem.Received)
        End Using
    End Sub
End Class
