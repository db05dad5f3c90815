Imports System.IO

''' <summary>Load and check a firmware file, update mode, transfer, new version.</summary>
Public Class UpdateTests
    Friend Const Plain As String = "QUARITIX_UpV3.0300.hex"
    Friend Const Crypt As String = "QUARITIX_UpV3.0300_crypt.hex"

    ''' <summary>
    ''' Scans (choosing the station of the given index when there are two), then loads the file at
    ''' step 2 with the given replies to what it asks. Returns what step 2 wrote in the log.
    ''' </summary>
    Friend Shared Function LoadFile(ByVal f As GalneVia.QUARITIX_Main, ByVal station As Integer, ByVal file As String, ParamArray questions As Action(Of Form)()) As String
        Dim replies As New List(Of Action(Of Form))
        If station >= 0 Then
            replies.Add(Sub(d)
                            Dim c = DirectCast(d, GalneVia.ComChoice)
                            c.ComboPort.SelectedIndex = station
                            c.OK_Button.PerformClick()
                        End Sub)
        End If
        replies.Add(ChooseFile(f.OpenFileDialog1, file))
        replies.AddRange(questions)
        Answer(replies.ToArray())
        ClickLog(f)
        Return NextStep(f)
    End Function

    <Fact>
    Public Sub FirmwareFileDecidesTheParts()
        ForgetSettings()
        Dim file As String = Firmware(Plain)
        Using station As New StandIn("/dev/ttyUSB10", "version=3.0221", "boot=2269")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 Dim shown As String = LoadFile(f, -1, file)
                                 Assert.Contains("(Boot = ja, Program = ja, Defs = nein, Appendix = ja)", shown)
                                 Assert.Contains(Str("sStep3Txt"), shown)
                             End Using
                         End Sub)
        End Using
        Assert.Equal(Path.GetDirectoryName(file), Settings().GetValue("Load Path"))
    End Sub

    <Fact>
    Public Sub FirmwareFileBranches()
        ForgetSettings()
        Dim invalid As String = Firmware(Plain)
        IO.File.AppendAllText(invalid, "#not a record" & vbCrLf)
        Using station As New StandIn("/dev/ttyUSB10", "version=3.0221"), older As New StandIn("/dev/ttyUSB11", "version=3.01")
            UiThread.Run(Sub()
                             ' The encrypted file decides as the plain one.
                             Using f = StartForm()
                                 Assert.Contains("(Boot = ja, Program = ja, Defs = nein, Appendix = ja)", LoadFile(f, 0, Firmware(Crypt)))
                             End Using
                             ' A line outside the allowed first characters refuses the file.
                             Using f = StartForm()
                                 Dim shown As String = LoadFile(f, 0, invalid)
                                 Assert.Contains(Str("sFileInvalid"), shown)
                                 Assert.DoesNotContain(Str("sStep3Txt"), shown)
                             End Using
                             ' Defs to update: the backup is offered, and Yes saves it on the station.
                             Using f = StartForm()
                                 Dim shown As String = LoadFile(f, 1, Firmware(Plain), Press(DialogResult.Yes))
                                 Assert.Contains("Defs = ja", shown)
                                 Assert.Contains(Str("sStep3Txt"), shown)
                             End Using
                             ' Cancel goes back to the station search.
                             Using f = StartForm()
                                 LoadFile(f, 1, Firmware(Plain), Press(DialogResult.Cancel))
                                 Answer(Press(DialogResult.Cancel))
                                 Assert.Contains(Str("sIdentQUARITIX"), NextStep(f))
                             End Using
                         End Sub)
            Assert.Contains("*ADMIN SAVE CONFIG", older.Received)
        End Using
    End Sub


    <Fact>
    Public Sub UpdateModeIsSwitchedOn()
        ForgetSettings()
        Using station As New StandIn("/dev/ttyUSB10")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 LoadFile(f, -1, Firmware(Plain))
                                 Dim shown As String = NextStep(f)
                                 Assert.Contains("OK", shown)
                                 Assert.Contains(Str("sInfoFirmVersQUARITIX") & " 3.0221", shown)
                                 Assert.Contains(Str("sStep4Txt"), shown)
                                 ' Asked again, the station is already in update mode: NAK, and on to step 4.
                                 ChooseStep(f, Str("sStepPrev"))
                                 Assert.Contains(Str("sAlreadyUpdateMode"), Log(f))
                             End Using
                         End Sub)
        End Using
        ' No answer: the wizard stays at step 3.
        Using silent As New StandIn("/dev/ttyUSB10", "noupdate=1")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 LoadFile(f, -1, Firmware(Plain))
                                 Assert.Contains(Str("sWarnMode"), NextStep(f))
                                 Assert.Contains(Str("sWarnMode"), NextStep(f))
                             End Using
                         End Sub)
        End Using
    End Sub
End Class
