''' <summary>
''' The four-channel interfaces on stand-in devices whose channels read 1000 and 2000 mLB, the
''' third and fourth repeating the first two with status 0.
''' </summary>
Public Class InterfaceTests
    <Fact>
    Public Sub Ds3000_StreamsFourChannelsAndTheirTotal_AndTares()
        WriteIni("")
        Using device As New StandIn("ds3000", "COM11", "1000", "2000")
            Dim ds As clsLsDs3000 = Pump(New clsLsDs3000("COM11", 230400, clsLsDevice.Enum_LsDevice.DS3000, "VID_0403&PID_6001"))
            Dim totals As New ConcurrentQueue(Of Double)
            AddHandler ds.WData_Received, Sub(packet) totals.Enqueue(packet.w(4))
            ds.StartQuery(clsLsDs3000.ENUM_QUERY_TYPE.load)
            ' The DS3000 adds every channel, whatever its status.
            Assert.True(Until(Function() totals.Contains(6.0)))
            Assert.True(Until(Function() ds(0) = 1 AndAlso ds(1) = 1 AndAlso ds(2) = 0 AndAlso ds(3) = 0))
            Assert.Equal({1.0, 2.0, 1.0, 2.0, 6.0}, ds.dataPacket_.w)
            Assert.Equal(6.0, ds.dataPacket_.peak)

            ds.StartQuery(clsLsDs3000.ENUM_QUERY_TYPE.hardwareTare)
            Assert.True(Until(Function() ds.dataPacket_.w(4) = 0))
            ds.StopQuery()
            ds.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Lets the test speak to the device on the DS2500's own port, as its front panel would.
    ''' </summary>
    Private Class Ds2500OnPanel
        Inherits clsLsDs2500

        Public Sub New(ByVal port As String)
            MyBase.New(port, 9600, clsLsDevice.Enum_LsDevice.DS2500, "VID_04D8&PID_F2C4")
        End Sub

        Public Sub Send(ByVal command As String)
            thisPort.Write(command & vbCr)
        End Sub
    End Class

    <Fact>
    Public Sub Ds2500_CountsActiveChannels_FollowsUnitChanges_TaresAndStreamsCounts()
        WriteIni("")
        Using device As New StandIn("ds2500", "COM12", "1000", "2000")
            Dim ds As Ds2500OnPanel = Pump(New Ds2500OnPanel("COM12"))
            Dim units As New ConcurrentQueue(Of clsUnits.ENUM_UNITS)
            AddHandler ds.IndicatorUnitsChanged, Sub(u) units.Enqueue(u)
            ds.StartQuery(clsLsDs2500.ENUM_QUERY_TYPE.load)
            ' Only channels 0 and 1 have status 1: 1 + 2 lb.
            Assert.True(Until(Function() ds.dataPacket_.w(4) = 3.0))
            Assert.Equal({1.0, 2.0, 0.0, 0.0, 3.0}, ds.dataPacket_.w)

            ' The handler reads one line an event and drops the rest, so the panel may have to say it again.
            Assert.True(Until(Function()
                                  ds.Send("UNIT KG")
                                  Thread.Sleep(500)
                                  Return units.Contains(clsUnits.ENUM_UNITS.KILOGRAMS)
                              End Function))
            Assert.Equal(clsUnits.ENUM_UNITS.KILOGRAMS, ds.Units)

            ds.StartQuery(clsLsDs2500.ENUM_QUERY_TYPE.tareWhileReading)
            Assert.True(Until(Function() ds.dataPacket_.w(4) = 0))
            ds.StopQuery()

            ds.StartQuery(clsLsDs2500.ENUM_QUERY_TYPE.counts)
            Assert.True(Until(Function() ds.dataPacket_.cc.SequenceEqual({1000.0, 2000.0, 1000.0, 2000.0})))
            ds.StopQuery()
            ds.Dispose()
        End Using
    End Sub
End Class
