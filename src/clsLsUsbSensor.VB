Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports LoadVUE.clsConstants
Imports System.Math
Imports System.Text

Public Class clsLsUsbSensor

    Inherits clsLsDevice

#Region "        DATA"
    Protected WithEvents thisPort As SerialPort = Nothing
    Private serialNo_ As String                     'Serial number of this port
    Private partNo_ As String                       'Partnumber for this port
    Private readingsToAverage_ As Short
    Private twoPtFit_ As CurveFit
    Private linearFit_ As CurveFit
    Private quadraticFit_ As CurveFit
    Private cubicFit_ As CurveFit
    Private nPoint_ As Short
    Private isCalibrated_ As Boolean = False

    Protected w0Avg As clsMovingAverage         'load average
    Public s0Avg(3) As clsMovingAverage         'signal averages

    Protected delimiters() As Char = "A" & ControlChars.Cr & ControlChars.Lf & ControlChars.Tab & Space(1)
    Public tag As String

    Public Event PortException(message As String)
    Private pCounts As ArrayList
    Private pLoads As ArrayList
    Private countsAtTare_ As Double
    Private tareLoad_ As Double = 0.0
    Private _loadCapacity As Integer = 10     '10 percent above calibrated unit is default
    Const WTIME As Integer = 150 'ms
    Const MAX_ATTEMPTS As Integer = 2       'num times to try to open port
    Public isPortAlive_ As Boolean = False

    Enum ENUM_QUERY_TYPE
        none
        counts = 2
        load
        hardwareTare = &H8
        tareAndContinue = &H10
    End Enum

    Protected timeStampStopwatch_ As New System.Diagnostics.Stopwatch
    Protected sensorId_ As UInt16 = 0

    Structure STRUCT_DATA_PACKET
        Dim timeStamp As Date
        Dim w As Double
        Dim peak As Double
        Dim low As Double
        Dim cc As Long
        Dim cx As Long
        Dim cr As Long
        Dim temperature As Double
    End Structure
    Public dataPacket_ As STRUCT_DATA_PACKET
    Private ReadOnly _o0s1 As String
    Private ReadOnly _o0w1 As String
    Protected _queryType As ENUM_QUERY_TYPE = ENUM_QUERY_TYPE.none
    Protected startTime_ As New Date

    Protected _calibratedUnits As clsUnits.ENUM_UNITS = clsUnits.ENUM_UNITS.POUNDS '// English units used when originally calibrated

    Public Event WData_Received(sensorId As UInt16, dataPacket As STRUCT_DATA_PACKET)
    Public Event SData_Received(sensorId As UInt16, dataPacket As STRUCT_DATA_PACKET)

    ' 8/2/2011 Add an option to slow-write commands out. Read from ini file [UsbDirectoptions]WriteIntervalMSecs
    '          Leave as undefined to disable.
    Private _slowWriteInterval As UInt16 = 0

    Friend ReadOnly Property SerialNo() As String
        Get
            Return serialNo_
        End Get
    End Property

    Friend ReadOnly Property PartNo() As String
        Get
            Return partNo_
        End Get
    End Property

#End Region


#Region "CONSTRUCTOR, DESTRUCTOR , PORT CREATION"
    Public Sub New(ByVal comPort As String, baudrate As UInt32, model As Enum_LsDevice, vidpid As String)
        'Constructor
        MyBase.New(comPort, baudrate, model, vidpid)

        Dim thisIniFile As New LvIniFile
        Dim tempString As String
        Dim m As Byte

        sensorId_ = SensorId

        thisIniFile.Section = "UsbDirectOptions"
        isCalibrated_ = False
        readingsToAverage_ = thisIniFile.GetInteger("OperateReadingsToAverage", 1)
        _slowWriteInterval = thisIniFile.GetInteger("WriteIntervalMSecs", 0)

        w0Avg = New clsMovingAverage(readingsToAverage_)
        For m = 0 To s0Avg.Length - 1
            s0Avg(m) = New clsMovingAverage(readingsToAverage_)
        Next m

        Try
            CreateThisPort()
            TryOpen() 'go ahead and open port when instance created

            '' Determine if there is a UsbDirect sensor active on this port
            _queryType = ENUM_QUERY_TYPE.none
            serialNo_ = ""
            partNo_ = ""

            ' 9/15/2011 Do not change these values
            thisPort.ReceivedBytesThreshold = 1000

            SerialPortSlowWrite("SS1" & ControlChars.Cr)
            tempString = thisPort.ReadTo(ControlChars.Cr).Trim
            thisPort.DiscardInBuffer()
            If Len(tempString) = 0 OrElse tempString.StartsWith("??") Then
                serialNo_ = "Unknown"
            Else
                serialNo_ = tempString
            End If

            SerialPortSlowWrite("UNITS" & ControlChars.Cr)
            tempString = thisPort.ReadTo(ControlChars.Cr)
            If Not String.IsNullOrEmpty(tempString) Then
                tempString = tempString.Trim

                If tempString = "E" Then
                    ' loadcell is calibrated to obsolete units
                    thisIniFile.Section = "CalibratedUnits"
                    Me._calibratedUnits = clsUnits.GetUnitNumber(thisIniFile.GetString(serialNo_, clsUnits.GetUnitString(clsUnits.ENUM_UNITS.POUNDS)))

                Else            '// digits not entered. 
                    Me._calibratedUnits = clsUnits.GetUnitNumber(tempString)
                End If
            End If

            'NOTE - must be mLB not LB or we will mess up the resolution.
            If tempString = "LB" Then
                MsgBox("Sensor ""UNITS"" set to ""LB"". Must be set to ""mLB""")
            End If

            SerialPortSlowWrite("SLC" & ControlChars.Cr)
            tempString = thisPort.ReadTo(ControlChars.Cr).Trim
            thisPort.DiscardInBuffer()

            If Val(tempString) > 0.0 Then
                Me._loadCapacity = clsUnits.ConvertToOutputUnits(Me._calibratedUnits, Val(tempString))
            Else
                Me._loadCapacity = 1
            End If

            If baudrate > 9600 Then
                _o0s1 = "S" & ControlChars.Cr
                _o0w1 = "W" & ControlChars.Cr
            Else
                _o0s1 = "o0S1" & ControlChars.Cr
                _o0w1 = "o0W1" & ControlChars.Cr
            End If


            isPortAlive_ = True

        Catch ex As UnauthorizedAccessException
            Me._queryType = ENUM_QUERY_TYPE.none
            'Access denied
            Me.isPortAlive_ = False
            Me.thisPort = Nothing
            Throw New Exception("Port is in use.")

        Catch ex As Exception
            Me._queryType = ENUM_QUERY_TYPE.none
            'Generic porterror Like ComPort Not yet installed/Hardware removed during measool
            Me.isPortAlive_ = False
            Me.thisPort = Nothing
            Throw ex
        Finally

            Try
                TryClose() 'close it, will open for query later
            Catch
            End Try

        End Try

    End Sub

    Private Function CreateThisPort() As Boolean
        Try
            thisPort = New SerialPort(PortName, BaudRate, Parity.None, 8, StopBits.One)
            thisPort.Handshake = IO.Ports.Handshake.None
            thisPort.ReadBufferSize = 128000
            thisPort.ReadTimeout = 1000
            thisPort.WriteTimeout = WTIME
            thisPort.DiscardNull = True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    Public Function ReadHardwareCoefficients(ByRef coeff() As String) As Boolean
        Try
            Hourglass.ShowHourglass()
            TryOpen()
            thisPort.ReceivedBytesThreshold = 1000

            Me._queryType = ENUM_QUERY_TYPE.none

            FlushThisPort()

            SerialPortSlowWrite("SQA" & vbCr)
            Dim tempString As String = thisPort.ReadTo(ControlChars.Cr).Trim
            thisPort.DiscardInBuffer()
            coeff(2) = tempString

            SerialPortSlowWrite("SQB" & vbCr)
            tempString = thisPort.ReadTo(ControlChars.Cr).Trim
            thisPort.DiscardInBuffer()
            coeff(1) = tempString

            SerialPortSlowWrite("SQC" & vbCr)
            tempString = thisPort.ReadTo(ControlChars.Cr).Trim
            thisPort.DiscardInBuffer()
            coeff(0) = tempString
            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try
    End Function

    Public Sub BurnHardwareCoefficients()
        If Not Me.isCalibrated_ Then Exit Sub
        Try
            Hourglass.ShowHourglass()
            TryOpen()
            Me._queryType = ENUM_QUERY_TYPE.none       'wrong query for this command set
            thisPort.ReceivedBytesThreshold = 1000

            Dim cmd As String

            cmd = Format(quadraticFit_.Coeff(2), "0.0000000E0")
            cmd = "CQA " & cmd
            SerialPortSlowWrite(cmd & ControlChars.Cr)
            Thread.Sleep(200)

            cmd = Format(quadraticFit_.Coeff(1), "0.0000000E0")
            cmd = "CQB " & cmd
            SerialPortSlowWrite(cmd & ControlChars.Cr)
            Thread.Sleep(200)

            cmd = Format(quadraticFit_.Coeff(0), "0.0000000E0")
            cmd = "CQC " & cmd
            SerialPortSlowWrite(cmd & ControlChars.Cr)
            Thread.Sleep(200)

            FlushThisPort()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try
    End Sub 'BurnHardwareCoefficients

    Protected Shared lockObject As New [Object]()

#Region "QUERY"
    ' 8/2/2011 - 'Slow down writes if necessary
    Public Overridable Sub StartQuery(ByVal qType As ENUM_QUERY_TYPE)

        dataPacket_.peak = -1000000.0
        dataPacket_.low = 1000000.0
        Me.isPortAlive_ = False

        Try
            Hourglass.ShowHourglass()
            TryOpen()

            Select Case qType
                Case ENUM_QUERY_TYPE.load
                    FlushThisPort()
                    _queryType = qType
                    w0Avg.Reset()
                    thisPort.ReceivedBytesThreshold = 1
                    SerialPortSlowWrite(_o0w1)
                    startTime_ = Date.Now
                    timeStampStopwatch_.Start()

                Case ENUM_QUERY_TYPE.counts
                    FlushThisPort()
                    _queryType = qType
                    w0Avg.Reset()
                    Dim k As Byte
                    For k = 0 To s0Avg.Length - 1

                        s0Avg(k).Reset()
                    Next k

                    thisPort.ReceivedBytesThreshold = 1
                    SerialPortSlowWrite(_o0s1)
                    startTime_ = Date.Now
                    timeStampStopwatch_.Start()

                Case ENUM_QUERY_TYPE.hardwareTare, ENUM_QUERY_TYPE.tareAndContinue
                    thisPort.ReceivedBytesThreshold = 1
                    dataPacket_.peak = -1000000.0
                    dataPacket_.low = 1000000.0
                    ' 4/30/2013 - Increase wait  from 200 Hz to 1000 Hz to flush remaining NULL bytes on a sensor using USB port with 1 kHz sample rate
                    Thread.Sleep(1000)
                    FlushThisPort()

                    _queryType = ENUM_QUERY_TYPE.none
                    SerialPortSlowWrite("CT0" & vbCr)
                    w0Avg.Reset()
                    _queryType = qType
            End Select

        Catch ex As Exception
            Throw ex
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try

    End Sub

    Public Overridable Sub StopQuery()
        ' 8/15/2011 - Increase the threshold since we no longer poll the sensor to stop it.
        _queryType = ENUM_QUERY_TYPE.none
        thisPort.ReceivedBytesThreshold = 1000
        timeStampStopwatch_.Stop()
    End Sub

    ' 8/17/2011 - Data is comma-delimited
    Protected Overridable Sub thisPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles thisPort.DataReceived
        Dim temp As String
        Dim data() As String
        Dim k As Byte

        If Me._queryType = ENUM_QUERY_TYPE.none Then
            Return
        End If

        Thread.CurrentThread.Priority = ThreadPriority.Highest

        ' This provides an heartbeat so that the application 
        ' can detect that the port is active.
        Me.isPortAlive_ = True

        Select Case _queryType
            Case ENUM_QUERY_TYPE.load
                Try
                    temp = thisPort.ReadTo(ControlChars.Cr).Trim

                    ' 9/15/2011 - This is necessary to handle the NULL-byte that precedes the
                    '             actual reading. But we do not want to delete it for a regular
                    '             event reading.
                    ' Check for NULL
                    thisPort.ReadTo(ControlChars.Lf)

                    thisPort.DiscardInBuffer()
                    ' 9/15/2011 - Had to put this line here to avoid processing a partial record
                    '             received from linearization.
                    ' HARDBUG 8/11/15

                    If temp.StartsWith("GT") Then Exit Try

                    data = temp.Split(Me.delimiters, StringSplitOptions.RemoveEmptyEntries)
                    If data.Length = 0 Then Exit Select
                    w0Avg.NewValue(Val(data(data.Length - 1)))
                    dataPacket_.timeStamp = startTime_.AddMilliseconds(timeStampStopwatch_.ElapsedMilliseconds)
                    dataPacket_.w = clsUnits.ConvertToOutputUnits(_calibratedUnits, w0Avg.Average)
                    If Me._calibratedUnits = clsUnits.ENUM_UNITS.POUNDS Then
                        dataPacket_.w = dataPacket_.w / 1000.0
                    End If
                    dataPacket_.peak = Math.Max(dataPacket_.peak, dataPacket_.w)
                    dataPacket_.low = Math.Min(dataPacket_.low, dataPacket_.w)

                    SyncLock lockObject
                        RaiseEvent WData_Received(Me.sensorId_, dataPacket_)
                    End SyncLock

                Catch ex As Exception
                    RaiseEvent PortException(ex.Message)
                End Try

                Try
                    SerialPortSlowWrite(_o0w1)

                Catch ex As IOException
                    Thread.Sleep(100)
                    Try
                        SerialPortSlowWrite(_o0w1)
                    Catch
                    End Try
                End Try


            Case ENUM_QUERY_TYPE.counts
                Try
                    temp = thisPort.ReadTo(ControlChars.Cr).Trim

                    ' 9/15/2011
                    ' Check for NULL
                    If temp.StartsWith("A") Then
                        temp = thisPort.ReadTo(ControlChars.Cr).Trim
                    End If

                    thisPort.DiscardInBuffer()

                    SerialPortSlowWrite(_o0s1)

                    data = temp.Trim.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
                    If data.Length >= 4 Then
                        For k = 0 To s0Avg.Length - 1
                            s0Avg(k).NewValue(Val(data(k)))
                        Next
                        dataPacket_.timeStamp = startTime_.AddMilliseconds(timeStampStopwatch_.ElapsedMilliseconds)
                        dataPacket_.cc = s0Avg(0).Average
                        dataPacket_.cx = s0Avg(1).Average
                        dataPacket_.cr = s0Avg(2).Average
                        dataPacket_.temperature = s0Avg(3).Average / 100.0
                        SyncLock lockObject
                            RaiseEvent WData_Received(Me.sensorId_, dataPacket_)

                        End SyncLock
                    End If

                Catch ex As Exception
                    RaiseEvent PortException(ex.Message)
                End Try

            Case ENUM_QUERY_TYPE.hardwareTare, ENUM_QUERY_TYPE.tareAndContinue
                Try
                    temp = thisPort.ReadTo(ControlChars.Cr).Trim

                    ' 8/18/2011 -
                    ' Empty rest of buffer
                    thisPort.ReadExisting()
                    thisPort.DiscardInBuffer()
                    Thread.Sleep(500)

                Catch ex As Exception
                    RaiseEvent PortException(ex.Message)
                End Try

                If _queryType = ENUM_QUERY_TYPE.tareAndContinue Then
                    Try
                        SerialPortSlowWrite(_o0w1)
                    Catch ex As IOException
                        Thread.Sleep(100)
                        Try
                            SerialPortSlowWrite(_o0w1)
                        Catch
                        End Try
                    End Try
                    _queryType = ENUM_QUERY_TYPE.load
                End If

        End Select

    End Sub
#End Region

#Region "CALIBRATION"
    Public Function Calibrate(ByVal nPoint As Short, x() As Double, y() As Double) As Boolean
        isCalibrated_ = False
        If nPoint < 2 Then Return False

        pLoads = New ArrayList
        pCounts = New ArrayList
        nPoint_ = nPoint

        Try
            If nPoint_ >= 2 Then
                twoPtFit_ = New CurveFit(x, y, nPoint_)
                twoPtFit_.Fit(CurveFit.FitType.TwoPoint)

                linearFit_ = New CurveFit(x, y, nPoint_)
                linearFit_.Fit(CurveFit.FitType.Linear)
                isCalibrated_ = True
            Else
                Return False
            End If

            ' With fewer points, the quadratic and cubic fits are the fit of the degree below.
            If nPoint_ >= 3 Then
                quadraticFit_ = New CurveFit(x, y, nPoint_)
                quadraticFit_.Fit(CurveFit.FitType.Quadratic)
            Else
                quadraticFit_ = linearFit_
            End If

            If nPoint_ >= 4 Then
                cubicFit_ = New CurveFit(x, y, nPoint_)
                cubicFit_.Fit(CurveFit.FitType.Cubic)
            Else
                cubicFit_ = quadraticFit_
            End If

            Dim i As Integer
            For i = 0 To x.Length - 1
                pLoads.Add(y(i))
                pCounts.Add(x(i))
            Next

            Return isCalibrated_

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Property ReadingsToAverage() As Short
        Get
            Return readingsToAverage_
        End Get

        Set(ByVal value As Short)
            readingsToAverage_ = value
            w0Avg = New clsMovingAverage(readingsToAverage_)
            Dim k As Byte
            For k = 0 To s0Avg.Length - 1
                s0Avg(k) = New clsMovingAverage(readingsToAverage_)
            Next k
        End Set
    End Property
    Public ReadOnly Property TwoPointFit() As CurveFit
        Get
            Return twoPtFit_
        End Get

    End Property

    Public ReadOnly Property LinearFit() As CurveFit
        Get
            Return linearFit_
        End Get

    End Property

    Public ReadOnly Property QuadraticFit() As CurveFit
        Get
            Return quadraticFit_
        End Get

    End Property

    Public ReadOnly Property CubicFit() As CurveFit
        Get
            Return cubicFit_
        End Get

    End Property

    Public ReadOnly Property IsCalibrated() As Boolean
        Get
            Return isCalibrated_
        End Get

    End Property


    Public Function SaveFit() As Boolean
        If Not isCalibrated_ Then Return False
        Dim thisIniFile As New LvIniFile
        Dim i As Integer
        Dim k As Int16

        With thisIniFile

            .Section = serialNo_ & "__Calibration"
            .WriteInteger("nPoint", nPoint_)

            For i = 0 To nPoint_ - 1
                .WriteString("C" & CStr(i), pCounts.Item(i))
                .WriteString("L" & CStr(i), pLoads.Item(i))
            Next

            For k = 0 To 3
                'WITH THE POLYREG use coeff2,coeff1,coeff0
                If nPoint_ > 2 Then .WriteString("Quadratic-K" & CStr(k), quadraticFit_.Coeff(k))
                If nPoint_ > 3 Then .WriteString("Cubic-K" & CStr(k), cubicFit_.Coeff(k))

                .WriteString("Linear-K" & CStr(k), linearFit_.Coeff(k))
                .WriteString("TwoPoint-K" & CStr(k), twoPtFit_.Coeff(k))

            Next

            .WriteString("DateTime", Now.ToString)

            ' WITH THE POLYREG regress code use the .rSquared value
            If nPoint_ > 2 Then .WriteString("Quadratic-rSq", quadraticFit_.rsquared)
            If nPoint_ > 3 Then .WriteString("Cubic-rSq", cubicFit_.rsquared)
        End With

        Return True

    End Function

    Public Function LoadFit(ByRef nPoint As Short, ByRef x() As Double, ByRef y() As Double) As Boolean
        Dim thisIniFile As New LvIniFile
        Dim xx As Short

        With thisIniFile
            .Section = serialNo_ & "__Calibration"

            nPoint = .GetInteger("nPoint", 0)
            If nPoint > 0 Then
                For xx = 0 To nPoint - 1
                    x(xx) = .GetDouble("C" & xx, 0.0)
                    y(xx) = .GetDouble("L" & xx, 0.0)
                Next
            End If

        End With

        Return nPoint > 1

    End Function

    Public Function GetSavedCalibrationDate() As String
        Dim thisIniFile As New LvIniFile
        Dim temp As String

        With thisIniFile
            .Section = serialNo_ & "__Calibration"
            temp = .GetString("DateTime", "")
            If IsDate(temp) Then Return temp

            If .GetString("C0", String.Empty) <> String.Empty Then

                ' BAD 12/31/1899 12:00:00 AM
                '  OR, reading from .INI defaulted to Now.ToString
                Return Now
            End If
        End With

        Return String.Empty

    End Function

    Public Function GetLoadFromCounts(Optional ByVal fitType As CurveFit.FitType = CurveFit.FitType.Quadratic) As Double
        Dim c As Double = s0Avg(0).Average

        'Caller decides how many points to use to fit the curve:
        Select Case fitType
            Case CurveFit.FitType.TwoPoint
                With twoPtFit_
                    Return .Coeff(1) * c + .Coeff(0) - Me.tareLoad_
                End With
            Case CurveFit.FitType.Linear
                With linearFit_
                    Return .Coeff(1) * c + .Coeff(0) - Me.tareLoad_
                End With
            Case CurveFit.FitType.Quadratic
                With quadraticFit_
                    Return .Coeff(0) + c * (.Coeff(1) + c * .Coeff(2)) - Me.tareLoad_
                End With
            Case CurveFit.FitType.Cubic
                With cubicFit_
                    Return .Coeff(0) + c * (.Coeff(1) + c * (.Coeff(2) + c * .Coeff(3))) - Me.tareLoad_
                End With
            Case Else
                Return 0.0
        End Select
    End Function

    Public ReadOnly Property CountsAtSoftwareTare() As Double
        Get
            Return Me.countsAtTare_
        End Get
    End Property

    Public Sub SetSoftwareTarePoint(ByVal fitType As CurveFit.FitType)
        Select Case fitType            'Caller decides how many points to use to fit the curve
            Case CurveFit.FitType.TwoPoint
                With twoPtFit_
                    Me.tareLoad_ = .Coeff(1) * Me.countsAtTare_ + .Coeff(0)
                End With
            Case CurveFit.FitType.Linear
                With linearFit_
                    Me.tareLoad_ = .Coeff(1) * Me.countsAtTare_ + .Coeff(0)
                End With
            Case CurveFit.FitType.Quadratic
                With quadraticFit_
                    Me.tareLoad_ = .Coeff(0) + Me.countsAtTare_ * (.Coeff(1) + Me.countsAtTare_ * .Coeff(2))
                End With
            Case CurveFit.FitType.Cubic
                With cubicFit_
                    Me.tareLoad_ = .Coeff(0) + Me.countsAtTare_ * (.Coeff(1) + Me.countsAtTare_ * (.Coeff(2) + Me.countsAtTare_ * .Coeff(3)))
                End With
            Case Else
                Me.tareLoad_ = 0.0
        End Select
    End Sub


    Public ReadOnly Property LoadCapacity() As Short
        Get
            Return (Me._loadCapacity)
        End Get

    End Property

    Public Function GetCalibrationCounts() As Double
        Me._queryType = ENUM_QUERY_TYPE.none
        w0Avg.Reset()
        Dim returnValue As String
        Dim data() As String
        Dim k As Byte
        Dim readingCount As Short
        For k = 0 To s0Avg.Length - 1
            s0Avg(k).Reset()
        Next k

        Try
            With Me.thisPort

                Hourglass.ShowHourglass()
                If Not .IsOpen Then .Open()

                FlushThisPort()

                .ReceivedBytesThreshold = 30000

                '9/15/2011
                SerialPortSlowWrite(_o0s1)


                Thread.Sleep(WTIME)      'ms to transmit 10 digit number at 9600 bd

                readingCount = 0
                Do
                    returnValue = thisPort.ReadTo(ControlChars.Cr).Trim
                    thisPort.DiscardInBuffer()

                    data = returnValue.Split(Me.delimiters, StringSplitOptions.RemoveEmptyEntries)

                    If data.Length >= 4 Then
                        s0Avg(0).NewValue(CLng(data(0)))
                        readingCount += 1

                        If readingCount > readingsToAverage_ Then
                            FlushThisPort()
                            GetCalibrationCounts = s0Avg(0).Average()
                            Exit Function
                        End If

                        '9/15/2011
                        SerialPortSlowWrite(_o0s1)

                    Else
                        ' Get one more reading

                    End If
                Loop While readingCount <= readingsToAverage_
            End With
            thisPort.Close()
            While thisPort.IsOpen()     'wait here until port is closed
            End While

        Catch ex As Exception
            Throw New Exception("Error reading port.")
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try

    End Function
    Public Sub SetSoftwareTare()
        Try
            countsAtTare_ = CLng(GetCalibrationCounts())
        Catch ex As Exception
            countsAtTare_ = 0.0
            Throw ex
        Finally
        End Try
    End Sub
#End Region

#Region "QUERY AND BURN SERIAL NUMBER"
    Public Function BurnSerialNo(ByVal newName As String) As String
        BurnSerialNo = String.Empty
        Dim tempString As String
        Try

            TryOpen()
            With Me.thisPort
                .ReceivedBytesThreshold = 1000
                SerialPortSlowWrite("CS1 " & newName & ControlChars.Cr)
                ' 7/18/2013 Increase wait time from 150 to 500 ms
                Thread.Sleep(500)
                FlushThisPort()
                SerialPortSlowWrite("SS1" & ControlChars.Cr)
                tempString = thisPort.ReadTo(ControlChars.Cr).Trim
                thisPort.DiscardInBuffer()

                Me.serialNo_ = tempString
                If (Me.serialNo_ = newName) Then BurnSerialNo = Me.serialNo_
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Function
#End Region

#Region "_PART NUMBER_ "

    Public Function BurnPartNo(ByVal newValue As String) As String
        BurnPartNo = String.Empty
        Dim tempString As String
        Try

            TryOpen()
            With Me.thisPort
                .ReceivedBytesThreshold = 1000
                SerialPortSlowWrite("CS0 " & newValue & ControlChars.Cr)
                ' 7/18/2013 Increase wait time from 150 to 500 ms
                Thread.Sleep(500)
                FlushThisPort()
                SerialPortSlowWrite("SS0" & ControlChars.Cr)
                tempString = thisPort.ReadTo(ControlChars.Cr).Trim
                thisPort.DiscardInBuffer()

                Me.partNo_ = tempString
                If (Me.partNo_ = newValue) Then BurnPartNo = Me.partNo_
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Function

#End Region

#Region "_LOAD CAPACITY_"
    Public Function BurnLoadCapacity(ByVal lc As UInt16) As UInt16
        Dim tempString As String

        Try
            Hourglass.ShowHourglass()
            TryOpen()
            With Me.thisPort
                .ReceivedBytesThreshold = 1000
                If lc = 0 Then lc = 10
                SerialPortSlowWrite("CLC " & Convert.ToString(lc) & ControlChars.Cr)
                Thread.Sleep(500)
                FlushThisPort()
                SerialPortSlowWrite("SLC" & ControlChars.Cr)
                Thread.Sleep(500)
                tempString = thisPort.ReadTo(ControlChars.Cr).Trim
                thisPort.DiscardInBuffer()

                ' Kept in output units, as in the constructor.
                Me._loadCapacity = clsUnits.ConvertToOutputUnits(Me._calibratedUnits, Val(tempString))
                BurnLoadCapacity = Me._loadCapacity

            End With

        Catch ex As Exception
            MsgBox(ex.Message)
            BurnLoadCapacity = 0
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try

    End Function

#End Region

#Region "   PORT MANAGEMENT"
    ' ================ PORT MANAGEMENT ===============
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return (thisPort.IsOpen)
        End Get
    End Property

    '7/25/2012
    Public Overridable Sub FlushThisPort()
        Dim q As ENUM_QUERY_TYPE = Me._queryType
        Me._queryType = ENUM_QUERY_TYPE.none

        With thisPort
            If .IsOpen Then
                Do
                    Try
                        thisPort.ReadExisting()
                        Thread.Sleep(100)

                    Catch ex As Exception
                    End Try

                Loop While thisPort.BytesToRead <> 0
            End If
        End With
        Me._queryType = q

    End Sub

    Protected Sub TryOpen()
        Dim errormsg As String = String.Empty
        ' 10/15/2013
        If Me.thisPort Is Nothing Then
            Exit Sub
        End If

        Dim answer As Short

        If Me.thisPort.IsOpen Then
            Try
                Me.FlushThisPort()
                Exit Sub
            Catch ex As Exception
                ' 4/16/2012 added "Moxa4plus" or "USB-to-Serial" CLASS

                Me.CreateThisPort()
            End Try
        End If

        Do
            Try
                Me.thisPort.Open()
                Me.FlushThisPort()
            Catch e As Exception
                errormsg = e.Message
            End Try
            If Me.thisPort.IsOpen Then Exit Sub      'FIXES HIGH CPU PROBLEM
            Hourglass.ReleaseHourglass(True)
            Try
                Me.CreateThisPort()
                Me.thisPort.Open()
                Me.FlushThisPort()
                Exit Sub
            Catch e As Exception
            End Try

            answer = MsgBox("Error opening " & Me.thisPort.PortName & vbCrLf & errormsg, MsgBoxStyle.Question + MsgBoxStyle.RetryCancel)      'try again
        Loop While answer <> MsgBoxResult.Cancel

        Throw New Exception("Error opening " & Me.thisPort.PortName)
    End Sub
    Protected Sub TryClose()

        If Me.thisPort Is Nothing OrElse Not Me.thisPort.IsOpen Then Return
        Try
            FlushThisPort()
            Me.thisPort.Close()

            While Me.thisPort.IsOpen
            End While
        Catch ex As Exception
        End Try
        If Me.thisPort.IsOpen Then Throw New Exception("Error closing " & Me.thisPort.PortName)
    End Sub

    Public Sub Dispose()
        If thisPort Is Nothing Then Return
        Try
            _queryType = ENUM_QUERY_TYPE.none
            Me.TryClose()
        Catch ex As Exception
            Throw ex

        Finally
            thisPort = Nothing
        End Try

    End Sub

    ' 5/8/2012
    Public Sub CheckIfPortIsAlive()
    End Sub


    Public Property SensorId() As UInt16
        Get
            Return Me.sensorId_
        End Get
        Set(ByVal value As UInt16)
            Me.sensorId_ = value
        End Set
    End Property

#End Region

    ' 8/2/2011 - Add 'slow' write here, if necessary. See the .INI file
    Protected Sub SerialPortSlowWrite(ByVal str As String)

        Dim c As Char
        For Each c In str
            thisPort.Write(c)

            If Me._slowWriteInterval > 0 Then
                Thread.Sleep(Me._slowWriteInterval)
            End If

        Next c
    End Sub

    Protected Sub Do_WData_Received(ByVal sensorId As UInt16, dataPacket As STRUCT_DATA_PACKET)
        RaiseEvent WData_Received(sensorId, dataPacket)
    End Sub

    Protected Sub Do_PortException(message As String)
        RaiseEvent PortException(message)
    End Sub
End Class
