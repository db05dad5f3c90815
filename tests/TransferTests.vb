''' <summary>The transfer of the records, then the new version and the end.</summary>
Public Class TransferTests


    <Fact>
    Public Sub RecordsAreSentPatchedAndTheBackupComesBack()
        ForgetSettings()
        Using station As New StandIn("/dev/ttyUSB10", "version=3.01", "DA=1", "DV=2", "DC=3", "OD=120", "A#=7", "IF=0", "PS=1")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 Dim decision As String = UpdateTests.LoadFile(f, -1, Firmware(UpdateTests.Crypt), Press(DialogResult.Yes))
                                 Assert.Contains("(Boot = ja, Program = ja, Defs = ja, Appendix = ja)", decision)
                                 NextStep(f)
                                 Answer(Press(DialogResult.Yes))
                                 Dim shown As String = NextStep(f)
                                 Assert.Contains(Str("sCRCok"), shown)
                                 Assert.DoesNotContain(Str("sBackupMadeErr"), shown)
                                 Assert.Contains(Str("sStep5Txt"), shown)
                             End Using
                         End Sub)
            Dim received As List(Of String) = station.Received
            ' Program records arrive decrypted, as the plain file has them.
            Assert.Contains(":107F000000000700FFEF0700CDAB341203000000B4", received)
            ' The settings records carry the station's own values: protocol, baud rate and line
            ' format at 0x78000, then address, device version, caps, operation days,
            ' Abgleichnummer, input flags and protocol select.
            Dim expected As String() = {":1080000001000000802500000300000000000000",
                                        ":10C33000111111111111111111111111" & "01000000",
                                        ":10C3400011111111" & "02000000" & "03000000" & "78000000",
                                        ":10C35000" & "07000000" & "111111111111111111111111",
                                        ":10C36000" & "00000000" & "11111111" & "01000000" & "11111111"}
            For Each record As String In expected
                Assert.Contains(received, Function(r) r.StartsWith(record))
            Next
            ' The boot pass after the restart, the appendix commands and the backup loaded back.
            Assert.Contains(":083F300000000000FC08000085", received)
            Assert.Contains("*APDX TEST", received)
            ' A command shorter than ten characters, then the one after it.
            Assert.Equal(received.IndexOf("!PING") + 1, received.IndexOf("!SETUP 1234"))
            Assert.Contains("*ADMIN LOAD CONFIG", received)
        End Using
    End Sub

    <Fact>
    Public Sub TransferFailuresStopIt()
        ForgetSettings()
        Dim broken As String = Firmware(UpdateTests.Plain)
        IO.File.WriteAllText(broken, IO.File.ReadAllText(broken).Replace(":1000100010171E252C333A41484F565D646B727998", ":1000100010171E252C333A41484F565D646B727999"))
        ' A record with a wrong checksum: the CRC answer is CAN, and back to step 1, port closed.
        Using station As New StandIn("/dev/ttyUSB10")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 UpdateTests.LoadFile(f, -1, broken)
                                 NextStep(f)
                                 Dim shown As String = NextStep(f)
                                 Assert.Contains(Str("sCRCerror"), shown)
                                 Assert.Contains(Str("sTranError"), shown)
                                 Assert.False(f.SerialPort1.IsOpen)
                                 Assert.Equal(Str("sMenuCfgRemote"), MenuItem(f, 0).Text)
                             End Using
                         End Sub)
        End Using
        ' A low voltage stops before a record is written.
        Using weak As New StandIn("/dev/ttyUSB10", "voltage=4.2")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ClickLog(f)
                                 Answer(ChooseFile(f.OpenFileDialog1, Firmware(UpdateTests.Plain)))
                                 ChooseStep(f, Str("sStepNext"))
                                 NextStep(f)
                                 Assert.Contains(Str("sWarnLevelPow"), NextStep(f))
                             End Using
                         End Sub)
            Assert.DoesNotContain(weak.Received, Function(r) r.StartsWith(":"))
        End Using
        ' More than 25 seconds between step 3 and step 4: back to step 3.
        Using slow As New StandIn("/dev/ttyUSB10")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 UpdateTests.LoadFile(f, -1, Firmware(UpdateTests.Plain))
                                 NextStep(f)
                                 Pump(26500)
                                 Assert.Contains(Str("sUpdateModeTimeOut"), NextStep(f))
                             End Using
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub NewVersionIsReadAndTheWindowCloses()
        ForgetSettings()
        Using station As New StandIn("/dev/ttyUSB10", "version=3.0221")
            UiThread.Run(Sub()
                             Dim f = StartForm()
                             UpdateTests.LoadFile(f, -1, Firmware(UpdateTests.Plain))
                             NextStep(f)
                             NextStep(f)
                             Assert.Contains(Str("sInfoFirmVersQUARITIX") & " 3.0300", NextStep(f))
                             NextStep(f)
                             Assert.True(f.IsDisposed)
                         End Sub)
        End Using
    End Sub
End Class
