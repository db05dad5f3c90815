''' <summary>A click at step 1 scans the serial ports for a station.</summary>
Public Class ScanTests

    <Fact>
    Public Sub ScanFindsStationAndMovesToStep2()
        ' StartTests expects a first start after ForgetSettings to write RecognizeAllCOMs = 1, so
        ' this scan runs with full detection of every port.
        ForgetSettings()
        Using station As New StandIn("/dev/ttyUSB10", "version=3.0221", "DI=1", "A#=42")
            ' Run hands the body to the single STA worker thread, waits for it, and rethrows any
            ' exception from it so the test fails.
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ClickLog(f)
                                 Dim text As String = Log(f)
                                 Assert.Contains("QUARITIX 5", text)
                                 Assert.Contains("/dev/ttyUSB10", text)
                                 Assert.Contains(Str("sInfoQUARITIX_AbglNr") & ": 42", text)
                                 Assert.Contains("3.0221", text)
                                 Assert.Contains(Str("sStep2Txt"), text)
                                 ' After a successful scan the first context-menu entry becomes
                                 ' the step back.
                                 Assert.Equal(Str("sStepPrev"), MenuItem(f, 0).Text)
                             End Using
                         End Sub)
            ' This is checked after the form is gone. Version 3.0221 is not below the limit, so
            ' the station is asked for its boot build number with this command.
            Assert.Contains("?XR00003F30,8", station.Received)
        End Using
    End Sub

    <Fact>
    Public Sub LowVoltageWarnsAndOffersNext()
        ForgetSettings()
        ' A station reporting 5.2 V makes the scan warn. The wizard stays before step 2, and the
        ' first menu entry offers the next step instead.
        Using station As New StandIn("/dev/ttyUSB10", "voltage=5.2")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ClickLog(f)
                                 Assert.Contains(Str("sWarnLevel"), Log(f))
                                 Assert.DoesNotContain(Str("sStep2Txt"), Log(f))
                                 Assert.Equal(Str("sStepNext"), MenuItem(f, 0).Text)
                             End Using
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub OldFirmwareIsReported()
        ForgetSettings()
        ' Version 2.5 is below 3.0221, so the scan reports an old station.
        Using station As New StandIn("/dev/ttyUSB10", "version=2.5")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ClickLog(f)
                                 Assert.Contains(Str("sErrOldStation"), Log(f))
                             End Using
                         End Sub)
            ' Stations below 3.0221 are not asked for their boot build number.
            Assert.DoesNotContain("?XR00003F30,8", station.Received)
        End Using
    End Sub

    <Fact>
    Public Sub NoStationOffersRemoteAndManual()
        ForgetSettings()
        UiThread.Run(Sub()
                         Using f = StartForm()
                             ' A right click only opens the context menu.
                             Dim welcome As String = Log(f)
                             ClickLog(f, MouseButtons.Right)
                             ' An unchanged log shows that no scan was started.
                             Assert.Equal(welcome, Log(f))
                             ClickLog(f)
                             Assert.Contains(Str("sErrNoStation"), Log(f))
                             Assert.Contains("'" & Str("sMenuCfgRemote") & "'", Log(f))
                             Assert.Equal(Str("sMenuCfgRemote"), MenuItem(f, 0).Text)
                             Assert.True(MenuItem(f, 1).Enabled)
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub TwoStationsWithFullDetectionAskForThePort()
        ForgetSettings()
        ' Two stations with different A# values let the log show which port was chosen.
        Using first As New StandIn("/dev/ttyUSB10", "A#=1"), second As New StandIn("/dev/ttyUSB11", "A#=2")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 Dim offered As New List(Of String)
                                 Dim bauds As Integer = -1
                                 ' Answer takes over the next dialog, the port choice, that the
                                 ' scan opens when it finds more than one station.
                                 Answer(Sub(form)
                                            Dim d = DirectCast(form, GalneVia.ComChoice)
                                            For Each item As Object In d.ComboPort.Items
                                                offered.Add(CStr(item))
                                            Next
                                            ' The baud list is read for the assertion below, which
                                            ' expects it to be empty in this dialog.
                                            bauds = d.ComboBaud.Items.Count
                                            ' Index 1 is /dev/ttyUSB11, whose A#=2 is what the log
                                            ' must show.
                                            d.ComboPort.SelectedIndex = 1
                                            d.OK_Button.PerformClick()
                                        End Sub)
                                 ClickLog(f)
                                 Assert.Equal(2, offered.Count)
                                 ' StartsWith is used because an entry may carry more text after
                                 ' the port name.
                                 Assert.StartsWith("/dev/ttyUSB10", offered(0))
                                 Assert.Equal(0, bauds)
                                 Assert.Contains(Str("sInfoQUARITIX_AbglNr") & ": 2", Log(f))
                             End Using
                         End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutFullDetectionTheScanStopsAtTheFirst()
        ForgetSettings()
        ' A first start writes its defaults, including RecognizeAllCOMs = 1, so it runs before the
        ' value is turned off.
        UiThread.Run(Sub() StartForm().Dispose())
        Settings(True).SetValue("RecognizeAllCOMs", 0)
        Using first As New StandIn("/dev/ttyUSB10"), second As New StandIn("/dev/ttyUSB11")
            UiThread.Run(Sub()
                             Using f = StartForm()
                                 ClickLog(f)
                                 Assert.Contains("/dev/ttyUSB10", Log(f))
                                 ' With full detection off, the scan takes the first station found
                                 ' and never mentions the second port.
                                 Assert.DoesNotContain("/dev/ttyUSB11", Log(f))
                             End Using
                         End Sub)
        End Using
    End Sub
End Class
