' Drives a force sensor over a serial port: it sends short text commands and reads the replies,
' which end in a carriage return. The constructor opens the port, reads the ID, load capacity and
' current units, switches the device to pounds and closes the port again. StartQuery sets
' queryType_ and sends one W or R request. From then on the DataReceived handler parses each
' reply, updates the moving averages, raises WData_Received and sends the next request, until
' StopQuery or GetCalibrationCounts sets queryType_ to none. Calibrate builds curve fits from
' count/load pairs. SaveFit and LoadFit store them in an ini section named after the serial
' number, and GetLoadFromCounts evaluates them against the averaged counts. Option Compare Text
' makes the = and <> operators on strings case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.IO.Ports
Imports System.Management

''' <summary>
''' The base constructor supplies PortName and BaudRate, which CreateThisPort uses every time it
''' builds a new SerialPort.
''' </summary>
Public Class clsLsFcm
    Inherits clsLsDevice

    REM ========================================================================================
    REM  FCM Commands
    REM ========================================================================================
    REM  Interrogate  Store  Description
    REM  ID                  Get ID
    REM  LC                  Get Load capacity in output units
    REM  SQA          CQA    Get/Store quadratic coefficient K2
    REM  SQB          CQB    Get/Store quadratic coefficient K1
    REM  SQC          CQC    Get/Store quadratic coefficient K0
    REM               TARE   Tares FCM
    REM               UNIT LB Sets output units to lbs

    REM  R\r                 Gets counts as 4-5 numbers, separated by spaces.
    REM  W\r                 Gets load reading.
    Public Structure STRUCT_DATA_PACKET
        ''' <summary>
        ''' Each polling handler sets this when it parses a reply; every WData_Received event
        ''' carries it.
        ''' </summary>
        Public timeStamp As DateTime
        ''' <summary>
        ''' Averaged load, converted to output units; only load polling updates it.
        ''' </summary>
        Public w As Double
        ''' <summary>
        ''' Peak and low are running extremes of w. StartQuery seeds them with +/-1,000,000, so the
        ''' first reading replaces both.
        ''' </summary>
        Public peak As Double
        Public low As Double
        ''' <summary>
        ''' Averaged counts from channel 0; only counts polling updates it.
        ''' </summary>
        Public cc As Long
    End Structure
    Public Delegate Sub WData_ReceivedEventHandler _
           (ByVal sensorId As UInt16, ByVal dataPacket As STRUCT_DATA_PACKET)
    ''' <summary>
    ''' Raised for both load and counts replies, from the serial port's event thread rather than the
    ''' UI thread.
    ''' </summary>
    Public Event WData_Received As WData_ReceivedEventHandler
    Public Delegate Sub SData_ReceivedEventHandler _
           (ByVal sensorId As UInt16, ByVal dataPacket As STRUCT_DATA_PACKET)
    Public Event SData_Received As SData_ReceivedEventHandler
    ''' <summary>
    ''' Raised by the DataReceived handler with the message of any exception caught while reading or
    ''' parsing.
    ''' </summary>
    Public Event PortException(ByVal message As String)

    ''' <summary>
    ''' Shared by all instances, so the events of several sensors are raised one at a time.
    ''' </summary>
    Private Shared lockObject As New Object
    ''' <summary>
    ''' WithEvents lets the Handles clause attach thisPort_DataReceived to each new SerialPort that
    ''' CreateThisPort assigns here.
    ''' </summary>
    Private WithEvents thisPort As SerialPort = Nothing
    Private serialNo_ As String
    Friend ReadOnly Property SerialNo As String
        Get
            Return serialNo_
        End Get
    End Property
    Private partNo_ As String
    Friend ReadOnly Property PartNo As String
        Get
            Return partNo_
        End Get
    End Property
    ''' <summary>
    ''' Window size of every moving average, read from the ini file in the constructor and
    ''' replaceable through ReadingsToAverage.
    ''' </summary>
    Private readingsToAverage_ As Int16
    Private twoPtFit_ As CurveFit
    Private linearFit_ As CurveFit
    Private quadraticFit_ As CurveFit
    Private cubicFit_ As CurveFit
    Private nPoint_ As Int16
    Private isCalibrated_ As Boolean = False
    ''' <summary>
    ''' w0Avg averages load readings. s0Avg(3) holds four averagers, indices 0 to 3, one for each
    ''' count field of an R reply. Only index 0 feeds cc and GetLoadFromCounts.
    ''' </summary>
    Private w0Avg As clsMovingAverage
    Public s0Avg(3) As clsMovingAverage
    '-------------------------------------------------------------------
    ' Used to delimit S0 responses
    Private delimiters() As Char = ("A" & vbCrLf & vbTab & Space(1)).ToCharArray 'to parse output
    '-------------------------------------------------------------------

    Private Const BYTES_W0 As Integer = 15
    Private Const BYTES_S0 As Integer = 37
    ''' <summary>
    ''' Calibrate fills both lists; SaveFit writes their first nPoint_ entries.
    ''' </summary>
    Dim pCounts As ArrayList
    Dim pLoads As ArrayList

    Public tag As String


    ''' <summary>
    ''' countsAtTare_ is set by SetSoftwareTare. tareLoad_ is derived from it by
    ''' SetSoftwareTarePoint and subtracted by GetLoadFromCounts. loadCapacity_ keeps its default of
    ''' 10 only if the constructor fails before reading LC.
    ''' </summary>
    Private countsAtTare_ As Double
    Private tareLoad_ As Double = 0
    Private loadCapacity_ As Integer = 10

    ''' <summary>
    ''' Write timeout in milliseconds, also used as the pause after the first R request in
    ''' GetCalibrationCounts.
    ''' </summary>
    Private Const WTIME As Integer = 150
    Private Const MAX_ATTEMPTS As Integer = 2
    ''' <summary>
    ''' StartQuery sets this False and every DataReceived event sets it True, so a caller can tell
    ''' whether any reply arrived since the last StartQuery.
    ''' </summary>
    Public isPortAlive_ As Boolean = False
    Private sensorId_ As UInt16 = 0
    Public Property SensorId As UInt16
        Get
            Return sensorId_
        End Get
        Set(value As UInt16)
            sensorId_ = value
        End Set
    End Property

    Public Sub New(ByVal comPort As String, ByVal baudrate As UInt32, ByVal model As clsLsDevice.Enum_LsDevice, ByVal vidpid As String)
        MyBase.New(comPort, baudrate, model, vidpid)
        Dim s0 As String
        Dim oIniFile As New LvIniFile

        sensorId_ = Me.SensorId
        oIniFile.Section = "FcmOptions"
        isCalibrated_ = False
        ' Defaults to a window of 1 when the key is missing.
        readingsToAverage_ = oIniFile.GetInteger("OperateReadingsToAverage", 1)
        w0Avg = New clsMovingAverage(readingsToAverage_)
        For i As Byte = 0 To s0Avg.Length - 1
            s0Avg(i) = New clsMovingAverage(readingsToAverage_)
        Next

        Try
            CreateThisPort()
            TryOpen()
            queryType_ = ENUM_QUERY_TYPE.none
            serialNo_ = ""
            partNo_ = ""
            ' A high threshold keeps DataReceived from firing during the synchronous ReadTo calls
            ' below.
            thisPort.ReceivedBytesThreshold = 1000

            ' Read Serial number
            thisPort.Write("ID" & vbCr)
            s0 = thisPort.ReadTo(vbCr).Trim
            thisPort.DiscardInBuffer()
            ' An empty reply or one starting with "??" is recorded as "Unknown". SaveFit and
            ' LoadFit then use the "Unknown__Calibration" section for every such sensor.
            If Len(s0) = 0 Or s0.StartsWith("??") Then
                serialNo_ = "Unknown"
            Else
                serialNo_ = s0
            End If
            ' Read load capacity
            thisPort.Write("LC" & vbCr)
            s0 = thisPort.ReadTo(vbCr).Trim()
            thisPort.DiscardInBuffer()
            ' Val reads the leading number and returns 0 for non-numeric text. That case, and a
            ' zero or negative value, give a capacity of 1.
            If Val(s0) > 0 Then
                loadCapacity_ = CInt(clsUnits.ConvertToOutputUnits(Val(s0)))
            Else
                loadCapacity_ = 1
            End If

            ' save original units
            thisPort.Write("UNIT" & vbCr)
            s0 = thisPort.ReadTo(vbCr)
            thisPort.DiscardInBuffer()
            ' Kept so that Dispose can send the device's original units back.
            If Not String.IsNullOrEmpty(s0) Then _sOldUnits = s0.Trim()
            ' switch units to lbs
            thisPort.Write("UNIT LB" & vbCr)

            ' The UNIT LB reply is not read here; TryClose flushes it before closing.
            isPortAlive_ = True
            TryClose()

        Catch ex As Exception
            ' A failed constructor leaves thisPort as Nothing before it rethrows, so TryOpen,
            ' TryClose and Dispose all return early on this object.
            Try
                ' make sure no timer is running
                queryType_ = ENUM_QUERY_TYPE.none
                TryClose()
                isPortAlive_ = False
            Catch exInner As Exception
                ' do nothing
            End Try
            thisPort = Nothing
            Throw ex
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' On failure it returns False and leaves the previous thisPort in place. The 1000 ms
    ''' ReadTimeout bounds every ReadTo in this class.
    ''' </summary>
    Private Function CreateThisPort() As Boolean
        Try
            thisPort = New SerialPort(Me.PortName, BaudRate, Parity.None, 8, StopBits.One)
            thisPort.Handshake = Handshake.None
            thisPort.ReadBufferSize = 128000
            thisPort.ReadTimeout = 1000
            thisPort.WriteTimeout = WTIME
            thisPort.DiscardNull = True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The coeff array must already have at least three elements. Index 2 receives K2 from SQA, 1
    ''' receives K1 and 0 receives K0, as raw trimmed text. The port is left open afterwards.
    ''' </summary>
    Public Function ReadHardwareCoefficients(ByRef coeff() As String) As Boolean
        Dim s0 As String

        Try
            Hourglass.ShowHourglass()

            TryOpen()
            thisPort.ReceivedBytesThreshold = 1000
            queryType_ = ENUM_QUERY_TYPE.none
            Me.FlushThisPort()
            ' read quadratic coefficients used for operation
            thisPort.Write("SQA" & vbCr)
            s0 = thisPort.ReadTo(vbCr).Trim
            thisPort.DiscardInBuffer()
            coeff(2) = s0

            thisPort.Write("SQB" & vbCr)
            s0 = thisPort.ReadTo(vbCr).Trim
            thisPort.DiscardInBuffer()
            coeff(1) = s0

            thisPort.Write("SQC" & vbCr)
            s0 = thisPort.ReadTo(vbCr).Trim
            thisPort.DiscardInBuffer()
            coeff(0) = s0
            Return True

        Catch ex As Exception
            ' Only the message is kept; the original exception type is lost.
            Throw New Exception(ex.Message)
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try
    End Function

    Public Sub BurnHardwareCoefficients()
        Dim s0 As String

        ' Nothing is written unless Calibrate succeeded. From two points the quadratic fit is the
        ' line, so K2 is written as 0.
        If isCalibrated_ = False Then Exit Sub

        Try
            Hourglass.ShowHourglass()

            TryOpen()
            queryType_ = ENUM_QUERY_TYPE.none
            thisPort.ReceivedBytesThreshold = 1000
            ' The format gives eight significant digits; for example 1234.5 becomes "1.2345000E3".
            s0 = Format(quadraticFit_.Coeff(2), "0.0000000E0")
            s0 = "CQA " & s0
            thisPort.Write(s0 & vbCr)
            ' No reply is read between the stores. The 200 ms pauses space out the commands, and
            ' the final flush discards any acknowledgements.
            Thread.Sleep(200)
            s0 = Format(quadraticFit_.Coeff(1), "0.0000000E0")
            s0 = "CQB " & s0
            thisPort.Write(s0 & vbCr)
            Thread.Sleep(200)
            s0 = Format(quadraticFit_.Coeff(0), "0.0000000E0")
            s0 = "CQC " & s0
            thisPort.Write(s0 & vbCr)
            Thread.Sleep(200)
            FlushThisPort()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try

    End Sub
    ''' <summary>
    ''' queryType_ takes only none, counts or load; hardwareTare is a StartQuery request and is
    ''' never stored.
    ''' </summary>
    Public Enum ENUM_QUERY_TYPE As Integer
        none = 0
        counts = 2
        load = 3
        hardwareTare = 8
    End Enum
    Public Sub StartQuery(ByVal qType As ENUM_QUERY_TYPE)

        Dim i As Byte

        dataPacket_.peak = -1000000
        dataPacket_.low = 1000000
        ' Cleared here and set True again only when DataReceived fires.
        isPortAlive_ = False
        Try


            Hourglass.ShowHourglass()

            TryOpen()

            Select Case qType
                Case ENUM_QUERY_TYPE.load
                    ' The flush runs before queryType_ is set, so the handler ignores any stale
                    ' reply that arrives during the one-second wait.
                    FlushThisPort()
                    queryType_ = qType
                    w0Avg.Reset()
                    ' A threshold of 10 bytes makes DataReceived fire for each short reply. Only
                    ' this first W is sent here; the handler sends every later one.
                    thisPort.ReceivedBytesThreshold = 10
                    thisPort.Write(o0w1)

                Case ENUM_QUERY_TYPE.counts
                    FlushThisPort()
                    queryType_ = qType
                    w0Avg.Reset()
                    For i = 0 To s0Avg.Length - 1
                        s0Avg(i).Reset()
                    Next
                    thisPort.ReceivedBytesThreshold = 10
                    thisPort.Write(o0s1)

                Case ENUM_QUERY_TYPE.hardwareTare
                    ' qType is reused to hold the running mode. Polling is suspended while the
                    ' flush runs. The mode is restored before TARE is sent, so the handler takes
                    ' the "Tared" reply, however soon it comes, and polls on.
                    qType = queryType_
                    queryType_ = ENUM_QUERY_TYPE.none
                    ' clear data packets
                    dataPacket_.peak = -1000000
                    dataPacket_.low = 1000000

                    FlushThisPort()
                    thisPort.DiscardOutBuffer()
                    queryType_ = qType
                    thisPort.Write("TARE" & vbCr)
                    w0Avg.Reset()

            End Select
        Catch ex As Exception
            Throw ex

        Finally
            Hourglass.ReleaseHourglass(False)
        End Try

    End Sub
    Public Sub StopQuery()
        ' Setting the mode first makes the handler ignore replies that arrive during the
        ' one-second flush.
        queryType_ = ENUM_QUERY_TYPE.none
        FlushThisPort()
        ' Although polling has stopped, the handler still fires after 4 bytes but does nothing,
        ' because queryType_ is none.
        thisPort.ReceivedBytesThreshold = 4
    End Sub


    Private Sub thisPort_DataReceived _
    (ByVal sender As Object, _
            ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) _
            Handles thisPort.DataReceived
        Dim s0 As String
        Dim words() As String

        Dim k As Byte
        Dim ex As Exception

        ' This runs on the serial port's event thread, and the mode set by the other methods
        ' decides what it reads.
        isPortAlive_ = True
        Select Case queryType_
            Case ENUM_QUERY_TYPE.load
                Try
                    ' Only the first CR-terminated line is used, and DiscardInBuffer drops
                    ' anything after it. One reply is handled per request.
                    s0 = thisPort.ReadTo(vbCr).Trim()
                    thisPort.DiscardInBuffer()
                    ' The next W request is sent before this reply is parsed, so a parse error
                    ' does not stop polling. Each reply triggers exactly one new request.
                    thisPort.Write(o0w1)    ' query for more

                    ' The reply to a hardware TARE is skipped; the W request above keeps polling
                    ' going.
                    If s0.Contains("Tared") Then
                        Exit Try
                    End If
                    words = s0.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)

                    ' Val takes the leading number of the first field. If the reply splits into no
                    ' fields, words(0) throws and the error is reported through PortException.
                    w0Avg.NewValue(Val(words(0)))
                    dataPacket_.timeStamp = Now
                    dataPacket_.w = clsUnits.ConvertToOutputUnits(w0Avg.Average)
                    dataPacket_.peak = Math.Max(dataPacket_.peak, dataPacket_.w)
                    dataPacket_.low = Math.Min(dataPacket_.low, dataPacket_.w)
                    SyncLock lockObject
                        RaiseEvent WData_Received(sensorId_, dataPacket_)
                    End SyncLock
                Catch ex
                    RaiseEvent PortException(ex.Message)
                    ' A reply that never ended sent no request, so one is sent here, unless a
                    ' tare or stop has suspended polling meanwhile.
                    If TypeOf ex Is TimeoutException AndAlso queryType_ = ENUM_QUERY_TYPE.load Then thisPort.Write(o0w1)
                Finally
                End Try

            Case ENUM_QUERY_TYPE.counts
                Try
                    ' A line beginning with A is passed over and the following line is parsed
                    ' instead.
                    s0 = thisPort.ReadTo(vbCr).Trim()
                    If s0.StartsWith("A") Then s0 = thisPort.ReadTo(vbCr).Trim()
                    thisPort.DiscardInBuffer()
                    words = s0.Trim.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
                    ' At least four fields are needed to fill s0Avg(0..3). For example, "12 34 56
                    ' 78" feeds 12, 34, 56 and 78 to the four averagers, and shorter lines are
                    ' ignored.
                    If words.Length >= 4 Then
                        For k = 0 To s0Avg.Length - 1
                            s0Avg(k).NewValue(Val(words(k)))
                        Next

                        dataPacket_.timeStamp = Now
                        ' Only cc and timeStamp change here; w, peak and low keep their last load
                        ' values.
                        dataPacket_.cc = CLng(s0Avg(0).Average)

                        SyncLock lockObject
                            RaiseEvent WData_Received(sensorId_, dataPacket_)
                        End SyncLock

                    End If
                Catch ex
                    RaiseEvent PortException(ex.Message)
                Finally
                    ' In counts mode the next R is sent from Finally, so a failed parse still
                    ' keeps polling going.
                    thisPort.Write(o0s1)
                End Try
        End Select


    End Sub


    ''' <summary>
    ''' x holds counts and y holds loads, and y must be at least as long as x. isCalibrated_ is
    ''' cleared first, so any failure or exception leaves the sensor uncalibrated. For example,
    ''' nPoint = 3 fits two-point, linear and quadratic curves, and CubicFit then returns the same
    ''' object as QuadraticFit.
    ''' </summary>
    Public Function Calibrate(ByVal nPoint As Int16, ByVal x() As Double, ByVal y() As Double) As Boolean
        Dim i As Integer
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

            ' With fewer points, the quadratic and cubic fits are the fit of the degree below,
            ' so none is left from an earlier calibration; SaveFit uses nPoint_ to skip them.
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

            ' All of x is stored, not just nPoint entries; SaveFit writes only the first nPoint_.
            For i = 0 To x.Length - 1
                pLoads.Add(y(i))
                pCounts.Add(x(i))
            Next
            Return (isCalibrated_)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Property ReadingsToAverage() As Int16
        Get
            Return Me.readingsToAverage_
        End Get
        Set(ByVal value As Int16)
            ' Fresh averagers replace the old ones, so accumulated readings are lost, and polling
            ' continues into the new windows.
            Me.readingsToAverage_ = value

            Me.w0Avg = New clsMovingAverage(readingsToAverage_)
            For i As Byte = 0 To Me.s0Avg.Length - 1
                s0Avg(i) = New clsMovingAverage(readingsToAverage_)
            Next
        End Set
    End Property
    ReadOnly Property TwoPointFit() As CurveFit
        Get
            Return Me.twoPtFit_
        End Get
    End Property
    ReadOnly Property LinearFit() As CurveFit
        Get
            Return Me.linearFit_
        End Get
    End Property
    ReadOnly Property QuadraticFit() As CurveFit
        Get
            Return Me.quadraticFit_
        End Get
    End Property
    ReadOnly Property CubicFit() As CurveFit
        Get
            Return Me.cubicFit_
        End Get
    End Property
    ReadOnly Property IsCalibrated() As Boolean
        Get
            Return Me.isCalibrated_
        End Get
    End Property

    ''' <summary>
    ''' Writes nPoint, the points as C0.. and L0.., four coefficients K0..K3 for each fit and a
    ''' timestamp. Quadratic entries are written only for three or more points and cubic entries
    ''' only for four or more, matching what Calibrate actually fitted.
    ''' </summary>
    Public Function SaveFit() As Boolean
        Dim i As Int32
        Dim k As Int16
        If Me.isCalibrated_ = False Then Return False
        Dim oIniFile As New LvIniFile

        With oIniFile
            .Section = Me.serialNo_ & "__Calibration"
            .WriteInteger("nPoint", Me.nPoint_)
            For i = 0 To Me.nPoint_ - 1
                .WriteString("C" & i, CStr(pCounts(i)))
                .WriteString("L" & i, CStr(pLoads(i)))
            Next
            For k = 0 To 3
                ' Each fit's Coeff is read at indices 0 to 3, so it needs at least four elements.
                If Me.nPoint_ > 2 Then .WriteString("Quadratic-K" & k, CStr(Me.quadraticFit_.Coeff(k)))
                If Me.nPoint_ > 3 Then .WriteString("Cubic-K" & k, CStr(Me.cubicFit_.Coeff(k)))
                .WriteString("Linear-K" & k, CStr(Me.linearFit_.Coeff(k)))
                .WriteString("TwoPoint-K" & k, CStr(Me.twoPtFit_.Coeff(k)))
            Next
            .WriteString("DateTime", Now.ToString)
            If Me.nPoint_ > 2 Then .WriteString("Quadratic-rSq", CStr(Me.quadraticFit_.rsquared))
            If Me.nPoint_ > 3 Then .WriteString("Cubic-rSq", CStr(Me.cubicFit_.rsquared))
        End With
        Return True
    End Function

    ''' <summary>
    ''' x and y are ByRef but are not resized, so the caller must allocate at least nPoint elements.
    ''' A missing key reads as 0, and the result is True only for two or more points, the minimum
    ''' Calibrate accepts.
    ''' </summary>
    Public Function LoadFit(ByRef nPoint As Int16, ByRef x() As Double, ByRef y() As Double) As Boolean
        ' Load the saved calibration points for this FCM.
        Dim v As Int16
        Dim oIniFile As New LvIniFile

        With oIniFile
            .Section = Me.serialNo_ & "__Calibration"
            nPoint = .GetInteger("nPoint", 0)
            If nPoint > 0 Then
                For v = 0 To nPoint - 1
                    x(v) = .GetDouble("C" & v, 0)
                    y(v) = .GetDouble("L" & v, 0)
                Next
            End If

            Return (nPoint > 1)

        End With
    End Function
    ''' <summary>
    ''' If the saved DateTime cannot be read as a date but point C0 exists, the current time is
    ''' returned as the date string.
    ''' </summary>
    Function GetSavedCalibrationDate() As String
        ' Don't look through the data points on the device.  Just check that there are
        ' some stored.  Return string.empty if there are not, Or an actual datestamp if
        ' one exists.
        Dim s0 As String
        Dim dte As String
        Dim oIniFile As New LvIniFile

        With oIniFile
            .Section = Me.serialNo_ & "__Calibration"
            dte = .GetString("DateTime", "")
            If IsDate(dte) = True Then
                Return dte
            Else
                s0 = .GetString("C0", String.Empty)
                If s0 <> String.Empty Then
                    Return Now
                Else
                    Return String.Empty
                End If
            End If
        End With

    End Function
    ''' <summary>
    ''' Evaluates the chosen fit at the current channel-0 average in nested (Horner) form, then
    ''' subtracts tareLoad_. For example, with K0 = 1, K1 = 0.5, K2 = 0.001 and c = 100, the
    ''' quadratic gives 1 + 100 * (0.5 + 100 * 0.001) = 61, minus tareLoad_. Any other fit type
    ''' returns 0. The chosen fit must already exist from Calibrate.
    ''' </summary>
    Function GetLoadFromCounts(Optional ByVal fitType As CurveFit.FitType = CurveFit.FitType.Quadratic) As Double
        With s0Avg(0)
            Dim c As Double = .Average

            Select Case fitType
                Case CurveFit.FitType.TwoPoint
                    With Me.twoPtFit_
                        Return .Coeff(1) * c + .Coeff(0) - tareLoad_
                    End With
                Case CurveFit.FitType.Linear
                    With Me.linearFit_
                        Return .Coeff(1) * c + .Coeff(0) - tareLoad_
                    End With
                Case CurveFit.FitType.Quadratic
                    With Me.quadraticFit_
                        Return .Coeff(0) + c * (.Coeff(1) + c * .Coeff(2)) - tareLoad_
                    End With
                Case CurveFit.FitType.Cubic
                    With Me.cubicFit_
                        Return .Coeff(0) + c * (.Coeff(1) + c * (.Coeff(2) + c * .Coeff(3))) - tareLoad_
                    End With
            End Select
        End With

    End Function
    ReadOnly Property CountsAtSoftwareTare() As Double
        Get
            Return countsAtTare_
        End Get
    End Property
    ''' <summary>
    ''' Evaluates the same polynomial at countsAtTare_. GetLoadFromCounts with the same fit type
    ''' therefore returns 0 at the tare counts.
    ''' </summary>
    Sub SetSoftwareTarePoint(ByVal fitType As CurveFit.FitType)
        Select Case fitType
            Case CurveFit.FitType.TwoPoint
                With Me.twoPtFit_
                    tareLoad_ = .Coeff(1) * countsAtTare_ + .Coeff(0)
                End With
            Case CurveFit.FitType.Linear
                With Me.linearFit_
                    tareLoad_ = .Coeff(1) * countsAtTare_ + .Coeff(0)
                End With
            Case CurveFit.FitType.Quadratic
                With Me.quadraticFit_
                    tareLoad_ = .Coeff(0) + countsAtTare_ * (.Coeff(1) + countsAtTare_ * .Coeff(2))
                End With
            Case CurveFit.FitType.Cubic
                With Me.cubicFit_
                    tareLoad_ = .Coeff(0) + countsAtTare_ * (.Coeff(1) + countsAtTare_ * (.Coeff(2) + countsAtTare_ * .Coeff(3)))
                End With
            Case Else
                tareLoad_ = 0
        End Select
    End Sub
    ReadOnly Property LoadCapacity() As Int16
        Get
            Return loadCapacity_
        End Get
    End Property

    ''' <summary>
    ''' queryType_ is set to none and the threshold is raised to 30000, so the DataReceived handler
    ''' stays idle while this method reads synchronously.
    ''' </summary>
    Public Function GetCalibrationCounts() As Double
        '
        ' returns the filtered counts from this sensor
        ' assumes that caller has paused polling..
        '
        Dim s0 As String
        Dim words() As String


        Dim k As Byte
        Dim counter As Int16

        queryType_ = ENUM_QUERY_TYPE.none

        ' perform a moving avg mean reset at the start
        w0Avg.Reset()
        For k = 0 To s0Avg.Length - 1
            s0Avg(k).Reset()
        Next

        Try
            With thisPort
                Hourglass.ShowHourglass()


                If .IsOpen = False Then
                    .Open()
                End If

                FlushThisPort()
                ' collect data until readings to average has beeen reached
                .ReceivedBytesThreshold = 30000
                .Write(o0s1)
                Thread.Sleep(WTIME)
                counter = 0
                ' A new R is sent only after a line with four or more fields. After a shorter
                ' line, the next ReadTo waits for more data for up to the 1 s timeout.
                Do
                    s0 = thisPort.ReadTo(vbCr).Trim()
                    thisPort.DiscardInBuffer()
                    words = s0.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
                    If words.Length >= 4 Then
                        s0Avg(0).NewValue(CLng(words(0)))
                        counter += 1
                        ' The loop returns after readingsToAverage_ + 1 valid lines; for example,
                        ' a window of 1 reads two replies. The port stays open.
                        If counter > readingsToAverage_ Then
                            FlushThisPort()
                            Return s0Avg(0).Average
                        Else
                            .Write(o0s1)
                        End If

                    End If
                Loop While counter <= readingsToAverage_
            End With
            thisPort.Close()
            Do While thisPort.IsOpen
                ' need this wait so that serial communications is not broken when port is closed and reopended.
            Loop
        Catch ex As Exception
            ' Every failure, including a timeout or a CLng conversion of a non-numeric field,
            ' becomes this one message.
            Throw New Exception("Error reading port.")
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try

    End Function
    Public Sub SetSoftwareTare()
        Try
            ' CLng rounds the averaged counts to a whole number. tareLoad_ is unchanged until
            ' SetSoftwareTarePoint is called.
            countsAtTare_ = CLng(Me.GetCalibrationCounts)
        Catch ex As Exception
            countsAtTare_ = 0
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns newName only if the ID read back matches; the comparison is case-insensitive under
    ''' Option Compare Text. serialNo_ takes whatever was read back, which also changes the ini
    ''' section used by SaveFit and LoadFit. On an error it shows a message box and returns an empty
    ''' string.
    ''' </summary>
    Public Function BurnSerialNo(ByVal newName As String) As String
        Dim s1 As String

        BurnSerialNo = String.Empty
        Try
            TryOpen()
            With thisPort
                .ReceivedBytesThreshold = 1000
                .Write("ID " & newName & vbCr)
                Thread.Sleep(500)
                ' The flush waits one second and discards the reply to the store command, so the
                ' ReadTo below gets only the ID reply.
                FlushThisPort()
                ' read ID 
                .Write("ID" & vbCr)
                s1 = thisPort.ReadTo(vbCr).Trim
                thisPort.DiscardInBuffer()
                Me.serialNo_ = s1
                If serialNo_ = newName Then BurnSerialNo = serialNo_
            End With


        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Function
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Stores the part number with CS0 and reads it back with SS0. It follows the same pattern and
    ''' return rule as BurnSerialNo.
    ''' </summary>
    Public Function BurnPartNo(ByVal newValue As String) As String
        Dim s1 As String

        BurnPartNo = String.Empty
        Try
            TryOpen()
            With thisPort
                .ReceivedBytesThreshold = 1000
                .Write("CS0 " & newValue & vbCr)
                Thread.Sleep(500)
                FlushThisPort()
                ' read CS0 
                .Write("SS0" & vbCr)
                s1 = thisPort.ReadTo(vbCr).Trim
                thisPort.DiscardInBuffer()
                partNo_ = s1
                If partNo_ = newValue Then BurnPartNo = partNo_
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Function
        Finally
        End Try
    End Function
    Public Function BurnLoadCapacity(ByVal lc As UInt16) As UInt16
        Dim s1 As String

        Try
            Hourglass.ShowHourglass()
            TryOpen()
            With thisPort
                .ReceivedBytesThreshold = 1000
                ' A requested capacity of 0 is stored as 10.
                If lc = 0 Then lc = 10
                .Write("LC " & Convert.ToString(lc) & vbCr)
                Thread.Sleep(500)
                FlushThisPort()
                ' read LC
                .Write("LC" & vbCr)
                Thread.Sleep(500)
                s1 = thisPort.ReadTo(vbCr).Trim()
                thisPort.DiscardInBuffer()
                ' The capacity is kept in output units, as in the constructor. On failure the
                ' function returns 0.
                loadCapacity_ = CInt(clsUnits.ConvertToOutputUnits(Val(s1)))
                Return loadCapacity_
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try
    End Function
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return thisPort.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Each call on an open port costs one second, which lets in-flight replies arrive before they
    ''' are discarded. On a closed port it does nothing.
    ''' </summary>
    Public Sub FlushThisPort()
        With thisPort
            If .IsOpen Then
                Thread.Sleep(1000)
                thisPort.DiscardInBuffer()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns at once if thisPort is Nothing. An already open port is only flushed. Otherwise it
    ''' tries to open the port, then tries once with a freshly created port, and then asks the user.
    ''' Cancel throws and any other answer repeats the whole attempt.
    ''' </summary>
    Private Sub TryOpen()
        Dim errormsg As String = String.Empty
        Dim tryAgain As Int16

        If thisPort Is Nothing Then Exit Sub

        If thisPort.IsOpen Then
            Try
                FlushThisPort()
                Exit Sub
            Catch ex As Exception
                CreateThisPort()
            End Try
        End If

        Do
            Try
                thisPort.Open()
                FlushThisPort()
            Catch ex As Exception
                errormsg = ex.Message
            End Try
            If thisPort.IsOpen Then Exit Sub

            ' The hourglass is released so the user can answer the dialog below.
            Hourglass.ReleaseHourglass(True)

            Try
                CreateThisPort()
                thisPort.Open()
                FlushThisPort()
                Exit Sub
            Catch ex As Exception
            End Try

            tryAgain = MsgBox("Error opening " & thisPort.PortName & vbCrLf & errormsg, MsgBoxStyle.OkCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question)

            If tryAgain = MsgBoxResult.Cancel Then
                Throw New Exception("Error opening " & thisPort.PortName)
            End If

        Loop
    End Sub
    ''' <summary>
    ''' Errors from the flush or Close are ignored; an exception is thrown only if the port is still
    ''' open afterwards.
    ''' </summary>
    Private Sub TryClose()
        If thisPort Is Nothing Then Exit Sub
        If thisPort.IsOpen = False Then Exit Sub

        Try
            FlushThisPort()
            thisPort.Close()
        Catch ex As Exception

        End Try

        If thisPort.IsOpen Then Throw New Exception("Error closing " & thisPort.PortName)
    End Sub

    ''' <summary>
    ''' A plain method that callers must invoke themselves. It reopens the port to send the saved
    ''' units back, then closes it, and sets thisPort to Nothing even if that fails.
    ''' </summary>
    Public Sub Dispose()
        If thisPort Is Nothing Then Exit Sub
        Try
            queryType_ = ENUM_QUERY_TYPE.none
            TryOpen()

            ' reset original units
            thisPort.Write("UNIT " & _sOldUnits & vbCr)

            ' close port
            TryClose()
        Catch ex As Exception
            Throw ex
        Finally
            thisPort = Nothing
        End Try
    End Sub

    Public Sub CheckIfPortIsAlive()

    End Sub

#Region " Outsource for Non-LoadVUE Apps "

    ''' <summary>
    ''' Single-request commands: R asks for counts and W asks for a load reading.
    ''' </summary>
    Private Const o0s1 As String = "R" & vbCr
    Private Const o0w1 As String = "W" & vbCr

    Private _sOldUnits As String

    ''' <summary>
    ''' One shared packet is updated in place. It is passed ByVal to the events, so each handler
    ''' receives a copy.
    ''' </summary>
    Public dataPacket_ As STRUCT_DATA_PACKET

    ''' <summary>
    ''' Written by the UI-side methods and read by the DataReceived handler on the serial thread;
    ''' this mode decides whether replies are parsed and whether polling continues.
    ''' </summary>
    Private queryType_ As ENUM_QUERY_TYPE = ENUM_QUERY_TYPE.none


#End Region


End Class
