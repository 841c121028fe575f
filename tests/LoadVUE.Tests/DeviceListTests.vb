''' <summary>
''' clsLsDevices over the WMI stand-in's device table and stand-in devices: the scan, the
''' look-ups and the hot-plug watchers.
''' </summary>
Public Class DeviceListTests
    <Fact>
    Public Sub Scan_TellsTheKindAndBaudOfEachPort_AndLooksThemUp()
        WriteIni("")
        NewDeviceList()
        Using iLoad As New StandIn("iload", "COM20", "1"), ds2500 As New StandIn("ds2500", "COM21", "1"),
              fcm As New StandIn("fcm", "COM22", "1"), ds3000 As New StandIn("ds3000", "COM23", "1"),
              ftdiILoad As New StandIn("ftdi-iload", "COM24", "1"), other As New StandIn("other", "COM25", "1")
            ModuleLvMain._gUseHighSpeed = True
            Dim devices As clsLsDevices = clsLsDevices.Instance
            Try
                Dim found As String() = devices.Select(Function(d) d.PortName & " " & d.ComPortType.ToString & " " & d.BaudRate & " " & d.GetType.Name).ToArray
                Assert.Equal({"COM20 iLoad 9600 clsLsUsbSensor", "COM21 DS2500 9600 clsLsDs2500", "COM22 FCM 230400 clsLsFcm",
                              "COM23 DS3000 230400 clsLsDs3000", "COM24 iLoad 230400 clsW0Sensor"}, found)

                ' Look-ups; port names in any letter case.
                Assert.Equal(5, devices.Count)
                Assert.Same(devices(2), devices.Find("com22"))
                Assert.Null(devices.Find("COM25"))
                Assert.True(devices.Contains("com23"))
                Assert.False(devices.Contains("COM25"))
                Assert.Equal(3, devices.IndexOf(devices(3)))
                devices.RemoveAt(0)
                Assert.Equal("COM21", devices(0).PortName)
                Assert.Equal(4, devices.Count)
            Finally
                devices.DestroyWatchers()
                ModuleLvMain._gUseHighSpeed = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Scan_WithoutHighSpeed_TakesAnFtdiILoadForAUsbSensor()
        WriteIni("")
        NewDeviceList()
        Using ftdiILoad As New StandIn("ftdi-iload", "COM24", "1")
            Dim devices As clsLsDevices = clsLsDevices.Instance
            devices.DestroyWatchers()
            Assert.Equal("clsLsUsbSensor", devices(0).GetType.Name)
        End Using
    End Sub

    <Fact>
    Public Sub HotPlug_AddsAndDeletesDevices_UntilTheWatchersAreDestroyed()
        WriteIni("")
        NewDeviceList()
        Dim devices As clsLsDevices = clsLsDevices.Instance
        Dim added As New ConcurrentQueue(Of String), deleted As New ConcurrentQueue(Of String)
        AddHandler devices.Added, Sub(port) added.Enqueue(port)
        AddHandler devices.Deleted, Sub(port) deleted.Enqueue(port)
        Try
            Using fcm As New StandIn("fcm", "COM26", "1")
                Assert.True(Until(Function() added.Contains("COM26") AndAlso devices.Contains("COM26"), 30))
                Using iLoad As New StandIn("iload", "COM27", "1")
                    Assert.True(Until(Function() added.Contains("COM27") AndAlso devices.Contains("COM27"), 30))
                    Assert.IsType(Of clsLsUsbSensor)(devices.Find("COM27"))
                End Using
                ' The iLoad goes, though an FCM stands before it in the list.
                Assert.True(Until(Function() deleted.Contains("COM27") AndAlso Not devices.Contains("COM27")))
                Assert.True(devices.Contains("COM26"))
            End Using
            Assert.True(Until(Function() deleted.Contains("COM26") AndAlso devices.Count = 0))

            devices.DestroyWatchers()
            Using iLoad As New StandIn("iload", "COM28", "1")
                Thread.Sleep(6000)
            End Using
            Assert.DoesNotContain("COM28", added)
        Finally
            devices.DestroyWatchers()
        End Try
    End Sub
End Class
