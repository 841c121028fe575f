''' <summary>
''' The public calls of the sensor classes, on stand-in devices: an iLoad (clsLsUsbSensor) on a
''' USB port at 9600 and an FCM (clsLsFcm) on an FTDI port at 230400.
''' </summary>
Public Class SensorTests
    Private Shared Function NewSensor(ByVal model As String, ByVal port As String) As Object
        ' The FCM is built for an FTDI port at 230400 and the iLoad for a USB port at 9600. Pump
        ' registers each with the shared DataReceived pump.
        If model = "fcm" Then Return Pump(New clsLsFcm(port, 230400, clsLsDevice.Enum_LsDevice.FCM, "VID_0403&PID_6001"))
        Return Pump(New clsLsUsbSensor(port, 9600, clsLsDevice.Enum_LsDevice.iLoad, "VID_04D8&PID_000A"))
    End Function

    ' Loads of 2 + 0.001 c + 1E-8 c^2 lb.
    Private Shared ReadOnly counts_() As Double = {10000, 20000, 40000, 80000}
    ''' <summary>
    ''' The loads are 13, 26, 58 and 146 lb for the four counts.
    ''' </summary>
    Private ReadOnly loads_() As Double = counts_.Select(Function(c) 2 + 0.001 * c + 0.00000001 * c * c).ToArray

    <Theory, InlineData("iload"), InlineData("fcm")>
    Public Sub Calibration_FitsSavesLoadsBackAndTares(ByVal model As String)
        WriteIni("")
        Using device As New StandIn(model, "COM10", "60000")
            Dim sensor As Object = NewSensor(model, "COM10")
            ' One point cannot calibrate, and SaveFit then has no fit to save.
            Assert.False(sensor.Calibrate(1S, counts_, loads_))
            Assert.False(sensor.SaveFit())
            Assert.True(sensor.Calibrate(4S, counts_, loads_))
            ' Four points on an exact quadratic recover its 1E-8 square term.
            Assert.Equal(0.00000001, sensor.QuadraticFit.Coeff(2), 12)
            Assert.True(sensor.SaveFit())

            ' The arrays hold ten entries (0 to 9); only the first n, 4 here, are compared.
            Dim n As Short, x(9) As Double, y(9) As Double
            Assert.True(sensor.LoadFit(n, x, y))
            Assert.Equal(4, n)
            Assert.Equal(counts_, x.Take(4))
            Assert.Equal(loads_, y.Take(4))
            Assert.True(IsDate(sensor.GetSavedCalibrationDate()))

            ' The device's counts are 60000: 2 + 60 + 36 lb on the quadratic, 0 once tared there.
            sensor.SetSoftwareTare()
            ' The tare records the device's current counts, 60000.
            Assert.Equal(60000.0, sensor.CountsAtSoftwareTare)
            Assert.Equal(98.0, sensor.GetLoadFromCounts(CurveFit.FitType.Quadratic), 6)
            ' Taring at the quadratic's point shifts the curve, so the 98 lb at 60000 counts now
            ' reads 0.
            sensor.SetSoftwareTarePoint(CurveFit.FitType.Quadratic)
            Assert.Equal(0.0, sensor.GetLoadFromCounts(CurveFit.FitType.Quadratic), 6)

            ' From two points, the default (quadratic) fit is the line.
            Assert.True(sensor.Calibrate(2S, counts_, loads_))
            ' With no fit type given, the load comes from the default fit, which from two points
            ' equals the linear one.
            Assert.Equal(sensor.GetLoadFromCounts(CurveFit.FitType.Linear), sensor.GetLoadFromCounts(), 6)
            sensor.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub Counts_ILoadStreamsCountsAndAveragesCalibrationCounts()
        ' Only the last two readings are averaged, under the iLoad's [UsbDirectOptions] section.
        WriteIni("[UsbDirectOptions]" & vbLf & "OperateReadingsToAverage=2" & vbLf)
        Using device As New StandIn("iload", "COM10", "1000", "2000", "6000")
            Dim sensor As clsLsUsbSensor = CType(NewSensor("iload", "COM10"), clsLsUsbSensor)
            ' Three replies, 1000, 2000 and 6000, averaged over the last two.
            Assert.Equal(4000.0, sensor.GetCalibrationCounts())

            Dim packets As New ConcurrentQueue(Of clsLsUsbSensor.STRUCT_DATA_PACKET)
            AddHandler sensor.WData_Received, Sub(id, packet) packets.Enqueue(packet)
            sensor.StartQuery(clsLsUsbSensor.ENUM_QUERY_TYPE.counts)
            ' Waits for at least three streamed packets, enough to contain the averaged value.
            Assert.True(Until(Function() packets.Count >= 3))
            sensor.StopQuery()
            ' No single reply is 1500; only the pair 1000 and 2000 averages to it. The temperature
            ' comes with the same packet.
            Assert.Contains(packets, Function(p) p.cc = 1500 AndAlso p.temperature = 21.5)
            sensor.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub Counts_FcmStreamsCountsAndAveragesCalibrationCounts()
        ' The same averaging of two readings, read from the FCM's own [FcmOptions] section.
        WriteIni("[FcmOptions]" & vbLf & "OperateReadingsToAverage=2" & vbLf)
        Using device As New StandIn("fcm", "COM10", "1000", "2000", "6000")
            Dim sensor As clsLsFcm = CType(NewSensor("fcm", "COM10"), clsLsFcm)
            ' As for the iLoad, 2000 and 6000 average to 4000.
            Assert.Equal(4000.0, sensor.GetCalibrationCounts())

            Dim packets As New ConcurrentQueue(Of clsLsFcm.STRUCT_DATA_PACKET)
            AddHandler sensor.WData_Received, Sub(id, packet) packets.Enqueue(packet)
            sensor.StartQuery(clsLsFcm.ENUM_QUERY_TYPE.counts)
            Assert.True(Until(Function() packets.Count >= 3))
            sensor.StopQuery()
            ' 1500 again means a streamed count averaged from 1000 and 2000. The FCM packet's
            ' temperature is not checked.
            Assert.Contains(packets, Function(p) p.cc = 1500)
            sensor.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub CalibratedUnits_ComeFromTheIni_ForAnILoadThatAnswersEToUnits()
        ' The ini maps the serial number ILOAD-1001 to kilograms.
        WriteIni("[CalibratedUnits]" & vbLf & "ILOAD-1001=kg" & vbLf)
        Using device As New StandIn("iload", "COM10", "0")
            ' The test sends the command itself, and its Using closes the port before the sensor
            ' is built, so the sensor can open it.
            Using port As New System.IO.Ports.SerialPort("COM10", 9600)
                port.Open()
                port.Write("UNITS E" & vbCr)
            End Using
            ' The capacity, 50 kg, in pounds.
            Assert.Equal(110, CType(NewSensor("iload", "COM10"), clsLsUsbSensor).LoadCapacity)
        End Using
    End Sub

    <Theory, InlineData("iload"), InlineData("fcm")>
    Public Sub HardwareCoefficients_BurnsTheQuadraticFitAndReadsItBack(ByVal model As String)
        WriteIni("")
        Using device As New StandIn(model, "COM10", "0")
            Dim sensor As Object = NewSensor(model, "COM10")
            ' Three points give the quadratic fit, whose three coefficients are burnt.
            Assert.True(sensor.Calibrate(3S, counts_, loads_))
            sensor.BurnHardwareCoefficients()
            Dim coefficients(2) As String
            Assert.True(sensor.ReadHardwareCoefficients(coefficients))
            For k As Integer = 0 To 2
                ' Coefficients are compared as strings formatted "0.0000000E0", so agreement is to
                ' eight significant digits.
                Assert.Equal(Format(sensor.QuadraticFit.Coeff(k), "0.0000000E0"), coefficients(k))
            Next

            ' From two points, the line is burnt, with no square term.
            Assert.True(sensor.Calibrate(2S, counts_, loads_))
            sensor.BurnHardwareCoefficients()
            Assert.True(sensor.ReadHardwareCoefficients(coefficients))
            ' The burnt values are the linear fit's coefficients 0 to 2; the third is its zero
            ' square term.
            Assert.Equal({0, 1, 2}.Select(Function(k) Format(sensor.LinearFit.Coeff(k), "0.0000000E0")), coefficients)
            sensor.Dispose()
        End Using
    End Sub

    <Theory, InlineData("iload"), InlineData("fcm")>
    Public Sub Identity_BurnsAndReadsBackSerialPartAndCapacity(ByVal model As String)
        WriteIni("")
        Using device As New StandIn(model, "COM10", "0")
            Dim sensor As Object = NewSensor(model, "COM10")
            Assert.Equal("SN-77", sensor.BurnSerialNo("SN-77"))
            Assert.Equal("PN-5", sensor.BurnPartNo("PN-5"))
            ' The capacity is passed as an unsigned short, and it reads back as 20 through
            ' LoadCapacity.
            Assert.Equal(20, CInt(sensor.BurnLoadCapacity(20US)))
            Assert.Equal(20, CInt(sensor.LoadCapacity))
            ' The calibration section follows the serial number, which the part number leaves.
            Dim typed As Object = If(TypeOf sensor Is clsLsFcm, CType(sensor, clsLsFcm).SerialNo & " " & CType(sensor, clsLsFcm).PartNo,
                                     CType(sensor, clsLsUsbSensor).SerialNo & " " & CType(sensor, clsLsUsbSensor).PartNo)
            ' Both the serial and the part number must read back from the typed properties after
            ' the two burns.
            Assert.Equal("SN-77 PN-5", typed)
            sensor.Dispose()
        End Using
    End Sub
End Class
