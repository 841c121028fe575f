Imports System.IO.Ports

''' <summary>
''' The program as a user meets it: the start's scan, the window it opens, Start, Tare, Stop and
''' Close, with stand-in devices.
''' </summary>
Public Class ProgramTests
    <Fact>
    Public Sub Start_RetriesTheScan_ThenTheILoadWindowStartsTaresAndStops()
        ' The [iload] DisplayFormat gives lblTotal three decimals, so the device's 12500 shows as
        ' "12.500" and a tare as "0.000".
        WriteIni("[iload]" & vbLf & "DisplayFormat=0.000" & vbLf)
        Dim scans As New ConcurrentQueue(Of String)
        ' Records each port and baud that the scan tries, so the test can check COM3 was tried at
        ' 9600.
        Dim onScan As clsLsDevices.PortScanningEventHandler = Sub(port, baud) scans.Enqueue(port & " " & baud)
        ' PortScanning is a shared event, so the handler is removed in the Finally; otherwise it
        ' would outlive this test.
        AddHandler clsLsDevices.PortScanning, onScan
        Try
            Dim program As Thread = StartProgram()
            ' No device exists yet, so the first scan finds nothing and shows a box. The devices
            ' are plugged only afterwards, so the program sees them only when Retry scans again.
            Dim box As Form = WaitForm("MessageBoxForm")
            Assert.NotNull(box)
            Using iLoad As New StandIn("iload", "COM3", "12500"), fcm As New StandIn("fcm", "COM4", "7.25")
                Answer(box, DialogResult.Retry)
                Dim form As frmILoadFree = CType(WaitForm("frmILoadFree"), frmILoadFree)
                Assert.NotNull(form)
                Assert.Contains("COM3 9600", scans)
                Assert.True(Until(Function() OnUi(form, Function() form.portName0.Text) = "COM3"))
                Assert.Equal("9600", OnUi(form, Function() form.portName0.ToolTipText))
                Dim sensor As clsLsUsbSensor = CType(ModuleLvMain.gLsDevices_.Find("COM3"), clsLsUsbSensor)

                ' Controls are touched through OnUi, which runs the call on the form's thread
                ' through Invoke.
                OnUi(form, Sub() form.cmdStart.PerformClick())
                Assert.True(Until(Function() OnUi(form, Function() form.lblTotal.Text) = "12.500"))
                Assert.True(OnUi(form, Function() form.cmdStop.Visible AndAlso Not form.cmdStart.Visible))
                ' Clicking Tare and reading the label in one Invoke shows that the label reads
                ' 0.000 at once, before any new reading arrives.
                Assert.Equal("0.000", OnUi(form, Function()
                                                     form.cmdTare.PerformClick()
                                                     Return form.lblTotal.Text
                                                 End Function))
                ' Only a packet stamped after the tare and reading 0 shows that the tare holds on
                ' fresh data.
                Dim taredAt As Date = Now
                Assert.True(Until(Function() sensor.dataPacket_.timeStamp > taredAt AndAlso sensor.dataPacket_.w = 0))
                Assert.True(Until(Function() OnUi(form, Function() form.lblTotal.Text) = "0.000"))

                OnUi(form, Sub() form.cmdStop.PerformClick())
                ' After Stop, the buttons swap back and the display timer is off.
                Assert.True(OnUi(form, Function() form.cmdStart.Visible AndAlso Not form.cmdStop.Visible AndAlso Not form.TimerDisplay.Enabled))
                ' The half second lets a reply already on its way arrive; a timestamp unchanged
                ' over the next second then shows that querying has stopped.
                Thread.Sleep(500)
                Dim stoppedAt As Date = sensor.dataPacket_.timeStamp
                Thread.Sleep(1000)
                Assert.Equal(stoppedAt, sensor.dataPacket_.timeStamp)

                OnUi(form, Sub() form.Close())
                ' Closing the only window lets Main return, which Join waits up to 20 s for.
                Assert.True(program.Join(20000))
            End Using
        Finally
            RemoveHandler clsLsDevices.PortScanning, onScan
        End Try
    End Sub

    ''' <summary>
    ''' Every second reply from this FCM lacks its line end, and the tare must still hold across
    ''' such replies.
    ''' </summary>
    <Fact>
    Public Sub Start_WithAnFcmPluggedWhileTheBoxWaits_OpensItsWindow_AndCloseGivesTheFcmBackItsUnits()
        WriteIni("")
        Dim program As Thread = StartProgram()
        Dim box As Form = WaitForm("MessageBoxForm")
        Assert.NotNull(box)
        ' Every other reply stops before its line end.
        Using fcm As New StandIn("fcm", "COM4", "7.25!", "7.25")
            ' Time for a watcher to see it, were one running while the box waits.
            Thread.Sleep(8000)
            ' The box is answered only after the wait, so the window opens from the Retry scan and
            ' not from a watcher.
            Answer(box, DialogResult.Retry)
            ' Waits up to 20 s here, against WaitForm's default of 60.
            Dim form As frmFcmFree = CType(WaitForm("frmFcmFree", 20), frmFcmFree)
            Assert.NotNull(form)
            Assert.True(Until(Function() OnUi(form, Function() form.portName0.Text) = "COM4"))
            Assert.Equal("LoadVUE (DI-1000)", OnUi(form, Function() form.Text))

            OnUi(form, Sub() form.cmdStart.PerformClick())
            ' There is no ini format, so the reading 7.25 shows with two decimals, and a tare
            ' shows as "0.00".
            Assert.True(Until(Function() OnUi(form, Function() form.lblTotal.Text) = "7.25"))
            OnUi(form, Sub() form.cmdTare.PerformClick())
            Assert.True(Until(Function() OnUi(form, Function() form.lblTotal.Text) = "0.00"))
            ' A second later the label must still read 0.00, so later replies, including the
            ' broken ones, keep the tare.
            Thread.Sleep(1000)
            Assert.Equal("0.00", OnUi(form, Function() form.lblTotal.Text))

            OnUi(form, Sub() form.Close())
            Assert.True(program.Join(20000))
            ' The program has ended and released COM4, so the test opens the port itself at the
            ' FCM's 230400 baud.
            Using port As New System.IO.Ports.SerialPort("COM4", 230400, Parity.None, 8, StopBits.One)
                port.ReadTimeout = 2000
                port.Open()
                port.Write("UNIT" & vbCr)
                ' The device must report KG after the program closes, which is the units it is
                ' expected to have been given back.
                Assert.Equal("KG", port.ReadTo(vbCr).Trim)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithNothingFound_CancelEndsTheProgram()
        WriteIni("")
        Dim program As Thread = StartProgram()
        Dim box As Form = WaitForm("MessageBoxForm")
        Assert.NotNull(box)
        ' Cancel on the first box must end Main without any device, leaving the list empty.
        Answer(box, DialogResult.Cancel)
        Assert.True(program.Join(20000))
        Assert.Equal(0, ModuleLvMain.gLsDevices_.Count)
    End Sub
End Class
