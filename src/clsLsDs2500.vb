' Drives a four-channel serial indicator. The constructor opens the port once to read the serial
' number and units, then closes it. StartQuery reopens the port, sets the mode in queryType_ and
' sends the first command. From then on the DataReceived handler parses each
' carriage-return-terminated reply, updates the per-channel moving averages and dataPacket_, and
' writes the next command itself, so polling runs until StopQuery sets the mode back to none.
' Direct ReadTo calls and the event handler share one port, so queryType_ and
' ReceivedBytesThreshold are switched to keep the handler out while a direct read is waiting.
Option Compare Text

Imports System.Threading
Imports System.Management
Imports System.IO.Ports
Imports System.Text.RegularExpressions

Public Class clsLsDs2500
    Inherits clsLsDevice

#Region " Declarations "
    Protected WithEvents thisPort As SerialPort = Nothing
    Protected serialNo_ As String
    Protected partNo_ As String
    Protected readingsToAverage_ As Short
    Private nPoint_ As Short
    Private Const CHANNEL_COUNT As Integer = 4

    ''' <summary>
    ''' One averager per channel: w0Avg smooths load readings and s0Avg smooths counts readings.
    ''' </summary>
    Protected w0Avg() As clsMovingAverage = New clsMovingAverage(CHANNEL_COUNT - 1) {}
    Protected s0Avg() As clsMovingAverage = New clsMovingAverage(CHANNEL_COUNT - 1) {}

    ''' <summary>
    ''' The uppercase letter A also separates reply fields, along with CR, LF, tab and space; Split
    ''' compares characters ordinally, so a lowercase a does not.
    ''' </summary>
    Protected delimiters() As Char = ("A" & vbCrLf & vbTab & Space(1)).ToCharArray
    Public tag As String
    Public Event PortException(ByVal message As String)
    Private loadCapacity_ As Integer = 10

    Private Const WTIME As Integer = 150

    Private Const MAX_ATTEMPTS As Integer = 2
    Public isPortAlive_ As Boolean = False
    Protected Const o0x1 As String = "O0X1" & vbCr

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

#Region " Constructors & Destructor"

    Public Sub New(ByVal comPort As String, ByVal baudrate As UInteger, ByVal model As clsLsDevice.Enum_LsDevice, ByVal vidpid As String)
        MyBase.New(comPort, baudrate, model, vidpid)

        Dim iniFile As LvIniFile = New LvIniFile
        ' A VB array bound is the upper index, so w gets five slots; index 4 holds the sum of the
        ' four channels.
        dataPacket_.w = New Double(CHANNEL_COUNT) {}
        dataPacket_.cc = New Double(CHANNEL_COUNT - 1) {}

        iniFile.Section = "UsbDirectOptions"
        ' The default is 1, so without an ini entry each average is just the latest reading.
        readingsToAverage_ = iniFile.GetInteger("OperateReadingsToAverage", 1S)

        For i As UInt16 = 0 To CHANNEL_COUNT - 1
            w0Avg(i) = New clsMovingAverage(readingsToAverage_)
            s0Avg(i) = New clsMovingAverage(readingsToAverage_)
        Next

        Try
            CreateThisPort()
            TryOpen()
            queryType_ = clsLsDs2500.ENUM_QUERY_TYPE.none
            serialNo_ = ""
            partNo_ = ""
            ' With a threshold of 1000 DataReceived does not fire for the short replies, so the
            ' ReadTo below receives the serial-number line.
            thisPort.ReceivedBytesThreshold = 1000

            thisPort.Write("SS1" & vbCr)
            Dim sn As String = thisPort.ReadTo(vbCr).Trim
            thisPort.DiscardInBuffer()
            ' An empty reply, or one starting with "??", is recorded as "Unknown".
            If Len(sn) = 0 OrElse sn.StartsWith("??") Then
                serialNo_ = "Unknown"
            Else
                serialNo_ = sn
            End If
            ReadUnits()
            isPortAlive_ = True
        Catch ex As Exception
            Try
                queryType_ = clsLsDs2500.ENUM_QUERY_TYPE.none
                TryClose()
                isPortAlive_ = False
            Catch ex1 As Exception

            End Try
            ' Clearing thisPort turns the Finally TryClose into a no-op before the original
            ' exception is rethrown.
            thisPort = Nothing
            Throw ex
        Finally
            ' On success the port is closed here; StartQuery reopens it through TryOpen.
            TryClose()
        End Try
    End Sub

    Private Function CreateThisPort() As Boolean
        Try
            ' Because thisPort is declared WithEvents, assigning a new port rebinds the
            ' DataReceived handler to it. Failures return False instead of throwing.
            thisPort = New SerialPort(PortName, BaudRate, Parity.None, 8, StopBits.One)
            thisPort.Handshake = Handshake.None
            thisPort.ReadBufferSize = 128000 'to allow for sporadic clock delays
            ' Each ReadTo waits at most one second; a silent device makes it throw a
            ' TimeoutException.
            thisPort.ReadTimeout = 1000
            thisPort.WriteTimeout = WTIME
            thisPort.DiscardNull = True
            CreateThisPort = True
        Catch ex As Exception
            CreateThisPort = False
        End Try
    End Function

#End Region

#Region " Query Handshake "

    Public Enum ENUM_QUERY_TYPE
        none = 0
        counts = 1
        load = 3
        hardwareTare = 8
        units = 9
        tareWhileReading = 10
    End Enum

    Public Sub StartQuery(ByVal qType As ENUM_QUERY_TYPE)
        ' Starting at plus and minus 1,000,000 lets the first total replace both peak and low.
        dataPacket_.peak = -1000000
        dataPacket_.low = 1000000
        ' The handler sets this again when any data arrives, so it shows whether the device has
        ' answered since this call.
        isPortAlive_ = False

        Try
            Hourglass.ShowHourglass()
            TryOpen()
            Select Case qType
                Case ENUM_QUERY_TYPE.load
                    ' queryType_ is none until the units are read, also when a load query already
                    ' runs, so the UNIT reply is read here with ReadTo and not taken by the
                    ' DataReceived handler.
                    queryType_ = ENUM_QUERY_TYPE.none
                    FlushThisPort()
                    ReadUnits()
                    queryType_ = qType
                    For i As UInt16 = 0 To CHANNEL_COUNT - 1
                        w0Avg(i).Reset()
                        s0Avg(i).Reset()
                    Next
                    ' A threshold of 1 runs the handler as soon as a byte arrives, which starts
                    ' the reply-driven loop.
                    thisPort.ReceivedBytesThreshold = 1
                    thisPort.Write("SST" & vbCr)

                Case ENUM_QUERY_TYPE.counts
                    FlushThisPort()
                    queryType_ = qType
                    thisPort.ReceivedBytesThreshold = 1
                    ' After each reply the handler writes the next "R" itself.
                    thisPort.Write("R" & vbCr)

                ' The tare modes leave queryType_ unchanged, so any running loop keeps going; the
                ' averages are cleared so samples from before the tare do not mix with later ones.
                Case ENUM_QUERY_TYPE.hardwareTare, ENUM_QUERY_TYPE.tareWhileReading
                    dataPacket_.peak = -1000000
                    dataPacket_.low = 1000000
                    thisPort.Write("CT0" & vbCr)
                    For i As UInt16 = 0 To CHANNEL_COUNT - 1
                        w0Avg(i).Reset()
                        s0Avg(i).Reset()
                    Next
                    If qType = ENUM_QUERY_TYPE.tareWhileReading Then
                        Thread.Sleep(1000)
                        thisPort.Write(o0x1)
                    End If
            End Select
        Catch ex As Exception
            Throw ex
        Finally
            Hourglass.ReleaseHourglass(False)
        End Try
    End Sub

    ''' <summary>
    ''' With the mode set to none the handler ignores incoming data and writes no follow-up command;
    ''' the high threshold restores direct reads.
    ''' </summary>
    Public Sub StopQuery()
        queryType_ = clsLsDs2500.ENUM_QUERY_TYPE.none
        FlushThisPort()
        thisPort.ReceivedBytesThreshold = 1000
    End Sub

    Private Sub thisPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles thisPort.DataReceived
        ' A Static local keeps its count across calls and across queries; StartQuery does not
        ' reset it.
        Static iGood As UInt16 = 0
        Dim sData As String
        Dim data() As String
        Dim w_total As Double = 0
        isPortAlive_ = True
        Select Case queryType_
            Case clsLsDs2500.ENUM_QUERY_TYPE.load
                Dim w As UInt16
                Try
                    sData = thisPort.ReadTo(vbCr).Trim
                    ' Discarding after each line means only the first complete line in the buffer
                    ' is used; anything behind it is dropped.
                    thisPort.DiscardInBuffer()
                    iGood += 1
                    If iGood = 50 Then    'reassert SST every 50 readings, because SDS2000 and XR3000 reboot after an inactivity delay
                        iGood = 0
                        thisPort.Write("SST" & vbCr)
                    Else
                        thisPort.Write(o0x1)
                    End If


                    data = sData.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
                    ' A reply is taken as readings only if it starts with a digit or a minus and a
                    ' digit, ends with a digit, and splits into exactly four fields, for example
                    ' "12 -3 450 0".
                    If (sData Like "#*" OrElse sData Like "-#*") AndAlso sData Like "*#" AndAlso data.Length = CHANNEL_COUNT Then
                        dataPacket_.timeStamp = Now
                        For w = 0 To CHANNEL_COUNT - 1
                            ' A channel whose status is not 1 reports 0. portStatus_ starts all
                            ' zero, so every weight stays 0 until a status line has been parsed.
                            If portStatus_(w) = 1 Then
                                w0Avg(w).NewValue(Val(data(w)))
                                ' Example: with one reading to average, a raw "2500" averages to
                                ' 2500 and 2.5 is passed to ConvertToOutputUnits.
                                dataPacket_.w(w) = clsUnits.ConvertToOutputUnits(w0Avg(w).Average / 1000.0)
                                w_total += dataPacket_.w(w)
                            Else
                                dataPacket_.w(w) = 0
                            End If
                        Next

                        ' The total goes into the extra fifth slot, and peak and low follow that
                        ' total, not the individual channels.
                        dataPacket_.w(CHANNEL_COUNT) = w_total
                        dataPacket_.peak = Math.Max(dataPacket_.peak, w_total)
                        dataPacket_.low = Math.Min(dataPacket_.low, w_total)

                        RaiseEvent WData_Received(dataPacket_)

                    ElseIf sData.ToUpper Like "UNITS CHANGED TO *" Then 'handle external units command received on serial port
                        ' 17 is the length of "UNITS CHANGED TO ", so the rest of the line is the
                        ' unit name.
                        units_ = clsUnits.GetUnitNumber(sData.Substring(17))
                        RaiseEvent IndicatorUnitsChanged(units_)
                        thisPort.Write(o0x1)

                    Else
                        ' Any other line with four single digits separated by non-digits is read
                        ' as port status. For example, "P 1,0,1,1" sets channels 0, 2 and 3 to 1
                        ' and channel 1 to 0.
                        Dim m As Match = Regex.Match(sData, "(\d)\D+(\d)\D+(\d)\D+(\d)")

                        If m.Success Then
                            For w = 0 To CHANNEL_COUNT - 1
                                portStatus_(w) = m.Groups(w + 1).Value
                            Next
                        End If
                    End If
                Catch ex As Exception
                    ' Errors, including a ReadTo timeout, are reported through PortException
                    ' rather than escaping the port's event thread.
                    RaiseEvent PortException(ex.Message)
                End Try
            Case clsLsDs2500.ENUM_QUERY_TYPE.counts
                Dim w As UInt16

                Try
                    sData = thisPort.ReadTo(vbCr).Trim
                    thisPort.DiscardInBuffer()
                    data = sData.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
                    ' Counts replies must have the same shape as load replies, but all four
                    ' channels are averaged regardless of port status.
                    If sData Like "#*" OrElse sData Like "-#*" Then
                        If sData Like "*#" AndAlso data.Length = CHANNEL_COUNT Then
                            For w = 0 To CHANNEL_COUNT - 1
                                s0Avg(w).NewValue(Val(data(w)))
                                dataPacket_.cc(w) = s0Avg(w).Average
                            Next
                        End If
                    End If
                Catch ex As Exception

                Finally
                    ' The next "R" is written even after a malformed or failed reply, so counts
                    ' polling continues until StopQuery sets the mode to none.
                    thisPort.Write("R" & vbCr)
                End Try

        End Select
    End Sub

    Public Property ReadingsToAverage() As Short
        Get
            Return readingsToAverage_
        End Get

        Set(ByVal value As Short)
            ' Each load averager is replaced with a new one of the new length, so the samples
            ' collected so far are dropped.
            readingsToAverage_ = value
            For i As Byte = 0 To w0Avg.Length - 1
                w0Avg(i) = New clsMovingAverage(readingsToAverage_)
            Next
        End Set
    End Property

#End Region

#Region "Helper Methods"

    Public ReadOnly Property LoadCapacity() As Short
        Get
            Return loadCapacity_
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return thisPort.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' On a closed port this does nothing, so callers need not check first.
    ''' </summary>
    Public Sub FlushThisPort()
        With thisPort
            If .IsOpen Then
                thisPort.DiscardInBuffer()
            End If
        End With
    End Sub

    Protected Sub TryOpen()
        Dim sMsg As String = String.Empty
        Dim btn As Short
        ' With no port there is nothing to open, and the method returns without an error.
        If thisPort Is Nothing Then Exit Sub
        ' An open port is flushed and reused. If flushing throws, the port is disposed and
        ' recreated, and the open loop below runs on the new port.
        If thisPort.IsOpen Then
            Try
                FlushThisPort()
                Exit Sub
            Catch ex As Exception
                Try : thisPort.Dispose() : Catch : End Try
                CreateThisPort()
            End Try
        End If

        'ensure that port is open and available.
        Do
            Try
                thisPort.Open()
                FlushThisPort()
            Catch ex1 As Exception
                sMsg = ex1.Message
            End Try
            ' On success the retry loop is skipped entirely.
            If thisPort.IsOpen Then Exit Sub

            Hourglass.ReleaseHourglass(True)

            ' A second attempt on a freshly created port is made before the user is asked.
            Try
                CreateThisPort()
                thisPort.Open()
                FlushThisPort()
                Exit Sub
            Catch ex2 As Exception
            End Try

            ' Retry repeats both attempts; Cancel ends the loop and throws.
            btn = MsgBox("Error opening " & _
                   thisPort.PortName & vbCrLf & sMsg, _
                    MsgBoxStyle.Question Or MsgBoxStyle.RetryCancel, Nothing)

        Loop Until btn = MsgBoxResult.Cancel

        Throw New Exception("Error opening " & thisPort.PortName)
    End Sub

    ''' <summary>
    ''' Errors from Close are swallowed. A port that is still open afterwards causes an exception.
    ''' </summary>
    Protected Sub TryClose()
        If Not thisPort Is Nothing Then
            If Not thisPort.IsOpen Then Exit Sub

            Try
                FlushThisPort()
                thisPort.Close()
            Catch ex As Exception
            End Try

            If thisPort.IsOpen Then
                Throw New Exception("Error closing " & thisPort.PortName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Finally clears thisPort even when TryClose throws, so a second call returns at once.
    ''' </summary>
    Public Sub Dispose()
        If thisPort Is Nothing Then Exit Sub

        Try
            queryType_ = clsLsDs2500.ENUM_QUERY_TYPE.none
            TryClose()
        Catch ex As Exception
            Throw ex
        Finally
            thisPort = Nothing
        End Try
    End Sub

    Public Sub CheckIfPortIsAlive()

    End Sub

#End Region

#Region " Units "

    Public Delegate Sub IndicatorUnitsChangedEventHandler(ByVal units As clsUnits.ENUM_UNITS)
    Public Event IndicatorUnitsChanged As IndicatorUnitsChangedEventHandler
    Protected portStatus_() As UInt16 = New UInt16(CHANNEL_COUNT - 1) {}
    Public dataPacket_ As STRUCT_DATA_PACKET
    Public Structure STRUCT_DATA_PACKET
        Public timeStamp As DateTime
        Public w() As Double
        Public cc() As Double
        Public peak As Double
        Public low As Double
    End Structure

    Public Delegate Sub WData_ReceivedEventHandler(ByVal dataPacket As STRUCT_DATA_PACKET)
    Public Event WData_Received As WData_ReceivedEventHandler
    Protected queryType_ As ENUM_QUERY_TYPE = ENUM_QUERY_TYPE.none

    '8/13/19 parse DS port status

#End Region

#Region " Units "

    Private units_ As clsUnits.ENUM_UNITS
    ''' <summary>
    ''' Default property: obj(n) gives the status of channel n for n from 0 to 3; any other index
    ''' throws.
    ''' </summary>
    Default Public ReadOnly Property PortStatus(ByVal channelNo As UInt16) As UInt16
        Get
            Return portStatus_(channelNo)
        End Get
    End Property

    Public ReadOnly Property Units() As clsUnits.ENUM_UNITS
        Get
            Return units_
        End Get
    End Property

    ''' <summary>
    ''' On a timeout or any parse error units_ keeps its previous value.
    ''' </summary>
    Private Sub ReadUnits()
        Dim sData As String
        thisPort.Write("UNIT" & vbCr)
        Try
            sData = thisPort.ReadTo(vbCr).Trim
            thisPort.DiscardInBuffer()

            units_ = clsUnits.GetUnitNumber(sData)
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
