Option Compare Text

Imports System.Management
Imports System.IO.Ports


Public Class clsLsDs3000
  Inherits clsLsDevice

  Private WithEvents thisPort As SerialPort = Nothing
  Private serialNo_ As String
  Private partNo_ As String
  Private readingsToAverage_ As Short
  Private nPoint_ As Short
  Private Const CHANNEL_COUNT = 4
  Private w0Avg(CHANNEL_COUNT - 1) As clsMovingAverage
  ''' <summary>
  ''' The letter A is a separator as well as CR, LF, tab and space; RemoveEmptyEntries keeps runs of
  ''' separators from giving empty values.
  ''' </summary>
  Private delimiters() As Char = ("A" & ControlChars.Cr & ControlChars.Lf & ControlChars.Tab & Space(1)).ToCharArray()
  Public tag As String
  Public Event PortException(ByVal message As String)
  Private loadCapacity_ As Integer = 10

  Private Const WTIME = 150
  Private Const MAX_ATTEMPTS = 2
  Public isPortAlive_ As Boolean = False
  Private Const o0x1 As String = "O0X1" & ControlChars.Cr

  Public Enum ENUM_QUERY_TYPE
    none = 0
    load = 3
    hardwareTare = 8
    units = 9
  End Enum

  Private units_ As clsUnits.ENUM_UNITS

  Public Structure STRUCT_DATA_PACKET
    Public timeStamp As Date
    Public w() As Double
    Public peak As Double
    Public low As Double
  End Structure

  Public Event WData_Received(ByVal dataPacket As STRUCT_DATA_PACKET)
  Private portStatus_() As UShort = New UShort(CHANNEL_COUNT - 1) {}
  Public dataPacket_ As STRUCT_DATA_PACKET
  Private queryType_ As ENUM_QUERY_TYPE = ENUM_QUERY_TYPE.none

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

  Public Sub New(ByVal comPort As String, ByVal baudrate As UInteger, _
  ByVal model As Enum_LsDevice, ByVal vidpid As String)
    MyBase.New(comPort, baudrate, model, vidpid)

    Dim ans As String

    Dim iniFile As LvIniFile = New LvIniFile
    ' The array gets CHANNEL_COUNT + 1 elements, indices 0 to 4: four channel loads plus the total
    ' stored at index CHANNEL_COUNT.
    ReDim dataPacket_.w(CHANNEL_COUNT)

    iniFile.Section = "UsbDirectOptions"
    readingsToAverage_ = iniFile.GetInteger("OperateReadingsToAverage", 5)

    Dim ch As UShort
    For ch = 0 To CHANNEL_COUNT - 1
      w0Avg(ch) = New clsMovingAverage(readingsToAverage_)
    Next ch       'ch

    Try
      'Create the port
      CreateThisPort()

      'Reset and reopen
      TryOpen()

      queryType_ = ENUM_QUERY_TYPE.none

      serialNo_ = ""
      partNo_ = ""

      'Do not expect decodable data
      thisPort.ReceivedBytesThreshold = 1000

      'Read the serial number
      'Note:  If the controller is not powered on, this serial number query will fail
      'and the subsequent creation of a new device will proceed quickly.  However, if it
      'is not immediately turned on at the right time, the thisPort.Open() will succeed (silently)
      'even though the command doesn't respond - and the creation of the new device will
      'wait the full time-out period (1 second) before throwing the exception
      thisPort.Write("SS1" & ControlChars.Cr)

      'Expect something like IL210-001
      ans = thisPort.ReadTo(ControlChars.Cr).Trim
      thisPort.DiscardInBuffer()
      ' An empty reply or one starting with "??" leaves the serial number as "Unknown".
      If Len(ans) = 0 OrElse ans.StartsWith("??") Then
        serialNo_ = "Unknown"
      Else
        serialNo_ = ans
      End If

      'Read the load capacity
      thisPort.Write("SLC" & ControlChars.Cr)
      ans = thisPort.ReadTo(ControlChars.Cr).Trim
      thisPort.DiscardInBuffer()
      ' A reply that is not a positive number gives Val 0 or less, and capacity falls back to 1.
      If Val(ans) > 0 Then
        loadCapacity_ = CInt(clsUnits.ConvertToOutputUnits(Val(ans)))
      Else
        loadCapacity_ = 1
      End If

      'Read the current units
      ReadUnits()

      isPortAlive_ = True

    Catch ex As Exception
      ' On failure the port is closed and released, and the original exception still reaches the
      ' caller.
      Try
        queryType_ = ENUM_QUERY_TYPE.none
        TryClose()
        isPortAlive_ = False
      Catch exx As Exception
        'Ignore problems from not closing port
      End Try
      thisPort = Nothing
      Throw ex

    Finally

    End Try    'on error
  End Sub

  Private Function CreateThisPort() As Boolean
    Try
      thisPort = New SerialPort(PortName, BaudRate, _
        System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
      thisPort.Handshake = System.IO.Ports.Handshake.None
      thisPort.ReadBufferSize = 128000         '128kb, not 4kb
      ' A ReadTo that finds no CR within 1000 ms throws, which ends the constructor through the
      ' Catch.
      thisPort.ReadTimeout = 1000 'ms
      thisPort.WriteTimeout = WTIME  'ms
      thisPort.DiscardNull = True
      Return True

    Catch ex As Exception
      Return False

    End Try   'On Error
  End Function

  Public Sub StartQuery(ByVal qType As ENUM_QUERY_TYPE)
    ' These sentinels let the first total replace both peak and low.
    dataPacket_.peak = -1000000
    dataPacket_.low = 1000000
    isPortAlive_ = False

    Try
      Hourglass.ShowHourglass()

      TryOpen()

      Select Case (qType)
        Case ENUM_QUERY_TYPE.load
          ' ReadUnits uses a synchronous ReadTo. queryType_ is none until it has run, also when
          ' a load query already runs, so the DataReceived handler cannot take its reply.
          queryType_ = ENUM_QUERY_TYPE.none
          'Flush the buffers
          FlushThisPort()
          ReadUnits()

          'Start readings
          queryType_ = qType
          Dim ch As UShort
          For ch = 0 To CHANNEL_COUNT - 1
            w0Avg(ch).Reset()
          Next ch       'ch

          'Do expect decodable data
          thisPort.ReceivedBytesThreshold = 1

          thisPort.Write("SST" & ControlChars.Cr)

        ' queryType_ is left unchanged here, so any reply to CT0 is ignored by the handler.
        Case ENUM_QUERY_TYPE.hardwareTare
          dataPacket_.peak = -1000000
          dataPacket_.low = 1000000
          FlushThisPort()
          'Do not expect decodable data
          thisPort.Write("CT0" & ControlChars.Cr)
          Dim ch As UShort
          For ch = 0 To CHANNEL_COUNT - 1
            w0Avg(ch).Reset()
          Next ch       'ch

      End Select

    Catch ex As Exception
      Throw ex

    Finally
      Hourglass.ReleaseHourglass(False)

    End Try
  End Sub

  Public Sub StopQuery()
    queryType_ = ENUM_QUERY_TYPE.none
    FlushThisPort()
    'Do not expect decodable data
    thisPort.ReceivedBytesThreshold = 1000
  End Sub

  Private Sub thisPort_DataReceived(ByVal sender As Object, _
    ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles thisPort.DataReceived

    'Pattern for successful readings
    Dim matchReadings As Text.RegularExpressions.Match

    ' Static keeps the count across events; it runs 1 to 50 and then returns to 0.
    Static nextCommand As UShort
    Dim ans As String
    Dim listOfVals() As String
    Dim ch As UShort
    Dim totalLoad As Double = 0

    ' Any DataReceived event marks the port alive, even one that is then ignored.
    isPortAlive_ = True

    Select Case (queryType_)

      Case ENUM_QUERY_TYPE.load
        Try
          ans = thisPort.ReadTo(ControlChars.Cr).Trim
          ' Anything after the first CR-terminated line is dropped, so only one reply is handled
          ' per event.
          thisPort.DiscardInBuffer()

          'Toggle the querying bit
          nextCommand += 1
          ' Each received reply sends the next command, so streaming is paced by replies; every
          ' 50th reply resends SST and the others poll O0X1 status.
          If (nextCommand = 50) Then
            nextCommand = 0
            thisPort.Write("SST" & ControlChars.Cr)
          Else
            thisPort.Write(clsLsDs3000.o0x1)
          End If

          'Does it look like reading data?
          listOfVals = ans.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
          ' A line counts as a reading only if it starts and ends with a digit and splits into
          ' exactly four values.
          If ans Like "#*" AndAlso ans Like "*#" AndAlso listOfVals.Length = CHANNEL_COUNT Then
            dataPacket_.timeStamp = Now()
            For ch = 0 To CHANNEL_COUNT - 1
              w0Avg(ch).NewValue(Val(listOfVals(ch)))
              'The w0Avg(ch) values are in lbs
              dataPacket_.w(ch) = clsUnits.ConvertToOutputUnits(w0Avg(ch).Average / 1000)
              totalLoad += dataPacket_.w(ch)
            Next ch       'ch
            dataPacket_.w(CHANNEL_COUNT) = totalLoad
            dataPacket_.peak = Math.Max(dataPacket_.peak, totalLoad)
            dataPacket_.low = Math.Min(dataPacket_.low, totalLoad)

            'Pass this information on
            RaiseEvent WData_Received(dataPacket_)

          Else
            'Not reading data so see if the text could be a response to some other command
            'ex:
            'O0X1=5555
            matchReadings = Text.RegularExpressions.Regex.Match(ans, "(\d)\D+(\d)\D+(\d)\D+(\d)")
            If matchReadings.Success Then
              'This is a response to an o0x1 query
              For ch = 0 To CHANNEL_COUNT - 1
                'O0X1 returns a nibble of info which is easier to decode for the SISMO
                portStatus_(ch) = CUShort(matchReadings.Groups(ch + 1).Value)
              Next ch       'ch
            Else
              'Don't know what to do with the response
              'ex:
              'CT0 - clear hardware tare
              '=1500
              'OK
              'CC3 - Lb or kg
              '0
              'OK
            End If
          End If

        Catch ex As Exception
          RaiseEvent PortException(ex.Message)

        End Try

    End Select

  End Sub

  Public Property ReadingsToAverage() As Short
    Get
      Return readingsToAverage_
    End Get
    Set(ByVal value As Short)
      readingsToAverage_ = value
      Dim ch As Byte
      ' Replacing the averagers discards every value collected so far.
      For ch = 0 To w0Avg.Length - 1
        w0Avg(ch) = New clsMovingAverage(Me.readingsToAverage_)
      Next ch       'ch
    End Set
  End Property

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

  Public Sub FlushThisPort()
    With thisPort
      If .IsOpen Then
        thisPort.DiscardInBuffer()
      End If
    End With
  End Sub

  Private Sub TryOpen()
    Dim ans As Short
    Dim rStr As String = String.Empty

    If thisPort Is Nothing Then GoTo FinishedIt

    'Try #1
    If thisPort.IsOpen Then
      'It does not seem to be safe to call thisPort.Close(); often when the device
      'is unplugged unexpectedly, the command to close or to change to a different
      'port (other than the one in use) results in a frozen UI.  This approach works, however:
      'dispose of the port and create a new one....
      Try
        FlushThisPort()
        Exit Sub
      Catch ex As Exception
        Try : thisPort.Dispose() : Catch : End Try
        CreateThisPort()
      End Try
    End If

    Do
      'Try a few times
      Try
        thisPort.Open()
        'Flush the devices communications
        FlushThisPort()
      Catch ex As Exception
        rStr = ex.Message
      End Try
      If (thisPort.IsOpen) Then
        'Good outcome
        Exit Sub
      End If

      'Problem opening it
      Hourglass.ReleaseHourglass(True)
      ' The second attempt uses a freshly created port object. If it fails, the user chooses to
      ' retry or to cancel, and Cancel throws.
      Try
        CreateThisPort()
        thisPort.Open()
        'Flush the devices communications
        FlushThisPort()
      Catch ex As Exception
        GoTo ErrHandler
      End Try

      Exit Sub
ErrHandler:
      ans = MsgBox("Error opening " & thisPort.PortName & ControlChars.NewLine & rStr, _
        MsgBoxStyle.OkCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
    Loop While (ans <> MsgBoxResult.Cancel)
    Throw New Exception("Error opening " & thisPort.PortName)

FinishedIt:
  End Sub

  Private Sub TryClose()
    If thisPort Is Nothing Then Exit Sub

    If (thisPort.IsOpen) = False Then Exit Sub

    'Try #1
    Try
      FlushThisPort()
      thisPort.Close()
    Catch ex As Exception
      'go on to try #2
    End Try

    ' A failed Close is judged only by IsOpen afterwards; an exception from Close alone is not
    ' reported.
    If (thisPort.IsOpen) = False Then
      'Good
    Else
      Throw New Exception("Error closing " & thisPort.PortName)
    End If
  End Sub

  Public Sub Dispose()
    If thisPort Is Nothing Then Exit Sub
    Try
      queryType_ = ENUM_QUERY_TYPE.none
      TryClose()

    Catch ex As Exception
      Throw ex

    Finally
      thisPort = Nothing
    End Try
  End Sub

  Public Sub CheckIfPortIsAlive()

  End Sub

  Default Public ReadOnly Property PortStatus(ByVal channelNo As UShort) As UShort
    Get
      ' channelNo must be 0 to 3, or the array index throws.
      Return portStatus_(channelNo)
    End Get
  End Property

  Public ReadOnly Property Units() As clsUnits.ENUM_UNITS
    Get
      Return units_
    End Get
  End Property

  Private Sub ReadUnits()
    Dim ans As String

    thisPort.Write("UNIT" & ControlChars.Cr)
    'Expect something like LB
    ans = thisPort.ReadTo(ControlChars.Cr).Trim
    thisPort.DiscardInBuffer()
    units_ = clsUnits.GetUnitNumber(ans)
  End Sub
End Class
