''' <summary>
''' clsLsDevices over the WMI stand-in's device table and stand-in devices: the scan, the
''' look-ups and the hot-plug watchers.
''' </summary>
Public Class DeviceListTests
    ''' <summary>
    ''' Six StandIn devices are plugged, but only five are listed: the "other" model on COM25 is
    ''' left out. The expected order follows the ports, COM20 to COM24. With high speed on, the FTDI
    ''' iLoad on COM24 becomes a clsW0Sensor at 230400 and the plain iLoad stays a clsLsUsbSensor at
    ''' 9600.
    ''' </summary>
    <Fact>
    Public Sub Scan_TellsTheKindAndBaudOfEachPort_AndLooksThemUp()
        WriteIni("")
        ' Forgets any cached list so that reading Instance below scans afresh instead of returning
        ' an earlier test's list.
        NewDeviceList()
        ' The devices exist before Instance is first read, and each StandIn constructor waits
        ' until its port is in the device table, so the scan can see all six.
        Using iLoad As New StandIn("iload", "COM20", "1"), ds2500 As New StandIn("ds2500", "COM21", "1"),
              fcm As New StandIn("fcm", "COM22", "1"), ds3000 As New StandIn("ds3000", "COM23", "1"),
              ftdiILoad As New StandIn("ftdi-iload", "COM24", "1"), other As New StandIn("other", "COM25", "1")
            ' Must be set before Instance is first read, because that read is what scans. The
            ' Finally resets it so that later scans run without high speed.
            ModuleLvMain._gUseHighSpeed = True
            Dim devices As clsLsDevices = clsLsDevices.Instance
            Try
                ' Port, kind, baud and class are joined into one string per device, so a single
                ' Equal checks the whole scan.
                Dim found As String() = devices.Select(Function(d) d.PortName & " " & d.ComPortType.ToString & " " & d.BaudRate & " " & d.GetType.Name).ToArray
                Assert.Equal({"COM20 iLoad 9600 clsLsUsbSensor", "COM21 DS2500 9600 clsLsDs2500", "COM22 FCM 230400 clsLsFcm",
                              "COM23 DS3000 230400 clsLsDs3000", "COM24 iLoad 230400 clsW0Sensor"}, found)

                ' Look-ups; port names in any letter case.
                Assert.Equal(5, devices.Count)
                ' Index 2 is COM22 in the expected order, and a lower-case look-up still returns
                ' that same object.
                Assert.Same(devices(2), devices.Find("com22"))
                ' COM25 was never listed, so Find gives Nothing and Contains gives False.
                Assert.Null(devices.Find("COM25"))
                Assert.True(devices.Contains("com23"))
                Assert.False(devices.Contains("COM25"))
                Assert.Equal(3, devices.IndexOf(devices(3)))
                ' Removing COM20 shifts the rest down, so COM21 is now first and the count drops
                ' from 5 to 4.
                devices.RemoveAt(0)
                Assert.Equal("COM21", devices(0).PortName)
                Assert.Equal(4, devices.Count)
            Finally
                ModuleLvMain._gUseHighSpeed = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Scan_WithoutHighSpeed_TakesAnFtdiILoadForAUsbSensor()
        WriteIni("")
        NewDeviceList()
        Using ftdiILoad As New StandIn("ftdi-iload", "COM24", "1")
            ' Instance() is called first and then indexed; its first entry is the only device
            ' plugged.
            Assert.Equal("clsLsUsbSensor", clsLsDevices.Instance()(0).GetType.Name)
        End Using
    End Sub

    <Fact>
    Public Sub HotPlug_WhileTheWindowRuns_AddsAndDeletesDevices_UntilTheProgramEnds()
        WriteIni("")
        Dim added As New ConcurrentQueue(Of String), deleted As New ConcurrentQueue(Of String)
        Dim plugged As StandIn
        Using fcm As New StandIn("fcm", "COM26", "1")
            ' StartProgram clears the old list and its watchers first, so only this program's
            ' watchers raise the events counted here.
            Dim program As Thread = StartProgram()
            Dim form As Form = WaitForm("frmFcmFree")
            Assert.NotNull(form)
            Dim devices As clsLsDevices = ModuleLvMain.gLsDevices_
            ' The handlers only enqueue; the Until loops poll the concurrent queues and need the
            ' event and the list to agree.
            AddHandler devices.Added, Sub(port) added.Enqueue(port)
            AddHandler devices.Deleted, Sub(port) deleted.Enqueue(port)
            Using fcm2 As New StandIn("fcm", "COM28", "1")
                ' Hot-plug detection is given up to 30 s, against Until's default of 20.
                Assert.True(Until(Function() added.Contains("COM28") AndAlso devices.Contains("COM28"), 30))
                Using iLoad As New StandIn("iload", "COM27", "1")
                    Assert.True(Until(Function() added.Contains("COM27") AndAlso devices.Contains("COM27"), 30))
                    Assert.IsType(Of clsLsUsbSensor)(devices.Find("COM27"))
                    Assert.Equal(9600UI, devices.Find("COM27").BaudRate)
                End Using
                ' The iLoad goes, though FCMs stand before it in the list.
                Assert.True(Until(Function() deleted.Contains("COM27") AndAlso Not devices.Contains("COM27")))
            End Using
            ' COM28 is unplugged when its Using ends, so both its Deleted event and its removal
            ' from the list are awaited.
            Assert.True(Until(Function() deleted.Contains("COM28") AndAlso Not devices.Contains("COM28")))
            ' COM26, present since before the program started, must survive the other ports'
            ' removal.
            Assert.True(devices.Contains("COM26"))

            ' Once the program ends, its watchers see nothing come or go.
            OnUi(form, Sub() form.Close())
            Assert.True(program.Join(20000))
            ' COM29 is plugged only after Main has returned; leaving the outer Using then unplugs
            ' COM26, still with no program running.
            plugged = New StandIn("iload", "COM29", "1")
        End Using
        Using plugged
            ' Six seconds gives running watchers time to report COM29 coming or COM26 going; the
            ' two checks below pass only if neither was reported.
            Thread.Sleep(6000)
        End Using
        Assert.DoesNotContain("COM29", added)
        Assert.DoesNotContain("COM26", deleted)
    End Sub
End Class
