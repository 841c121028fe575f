' Keeps one shared list of the serial devices attached to the PC and works out which kind of
' device sits behind each COM port. RefreshPortList rebuilds the list from two WMI queries. It
' probes each matching port by writing to it and reading the reply, then wraps the port in the
' device object for that reply. The constructor runs it once, so the first call to Instance pays
' for a full scan. After StartWatchers, four WMI event watchers add or remove entries as ports
' come and go, raising Added and Deleted, until DestroyWatchers stops them. Option Compare Text
' makes every = and Like comparison on strings in this file case-insensitive.
Option Compare Text

Imports System.Management
Imports System.IO.Ports
Imports System.Text.RegularExpressions

''' <summary>
''' Count, enumeration, indexing, IndexOf, Contains and Find all read the private list. Entries
''' change only through RefreshPortList, the four watcher handlers and RemoveAt.
''' </summary>
Public Class clsLsDevices
    Implements Generic.IList(Of clsLsDevice)

#Region "    singleton variables"
    ''' <summary>
    ''' Created lazily by Instance and kept for the life of the process.
    ''' </summary>
    Private Shared instance_ As clsLsDevices

    ''' <summary>
    ''' Lock object that guards only the creation of instance_, not the device list.
    ''' </summary>
    Private Shared padlock As New Object
#End Region
#Region "    member variables"
    ''' <summary>
    ''' Backing list of detected devices. It is cleared and refilled by RefreshPortList, appended to
    ''' by the add handlers and pruned by the delete handlers.
    ''' </summary>
    Private lsDevices_ As List(Of clsLsDevice)
    ''' <summary>
    ''' Read from My.Settings in the constructor before the first scan. Each is matched as a
    ''' substring of a device's PNPDeviceID with String.Contains, which Option Compare Text does not
    ''' affect.
    ''' </summary>
    Private ReadOnly iLoadVidPid_ As String
    Private ReadOnly ftdiVidPid_ As String
    Private ReadOnly ds2500VidPid_ As String 'Dallas 2500 chip VID/PID
    ''' <summary>
    ''' The two Win32_SerialPort watchers react only to ports whose PNPDeviceID holds iLoadVidPid_.
    ''' The two Win32_PnPEntity watchers react only to ftdiVidPid_.
    ''' </summary>
    Private WithEvents deleteILoadWatcher_ As ManagementEventWatcher
    Private WithEvents addILoadWatcher_ As ManagementEventWatcher
    Private WithEvents deleteFtdiWatcher_ As ManagementEventWatcher
    Private WithEvents addFtdiWatcher_ As ManagementEventWatcher
#End Region

#Region "    Definitions"
    ''' <summary>
    ''' Added and Deleted carry the COM port name, such as "COM4". PortError carries the message of
    ''' an exception caught while probing a port.
    ''' </summary>
    Public Event Deleted(ByVal comPort As String)
    Public Event Added(ByVal comPort As String)
    Public Event PortError(ByVal errorMessage As String)
    ''' <summary>
    ''' Raised before each baud rate is tried on a port. Because it is Shared, handlers can be
    ''' attached before Instance first runs, and the constructor's scan already raises it.
    ''' </summary>
    Public Shared Event PortScanning(ByVal portName As String, ByVal baudrate As UInt32)
#End Region

#Region "    singleton member routines"
    ''' <summary>
    ''' Double use of the lock is avoided by checking instance_ inside it, so two threads cannot
    ''' both construct. The first caller blocks through RefreshPortList. An unresponsive port on the
    ''' second pass costs about 6 seconds of sleeps (three baud rates times 2 seconds).
    ''' </summary>
    Public Shared Function Instance() As clsLsDevices
        SyncLock padlock

            If instance_ Is Nothing Then
                instance_ = New clsLsDevices
            End If

            Instance = instance_

        End SyncLock
    End Function
#End Region

    ''' <summary>
    ''' Builds the watchers but does not start them; StartWatchers must be called for hot-plug
    ''' updates. The settings fields must be assigned before RefreshPortList, which matches against
    ''' them.
    ''' </summary>
    Protected Sub New()
        lsDevices_ = New List(Of clsLsDevice)
        ' WITHIN 2 makes WMI poll for the change every 2 seconds, so an event can arrive up to
        ' about 2 seconds after the device is plugged or unplugged.
        deleteILoadWatcher_ = New ManagementEventWatcher("SELECT * FROM __InstanceDeletionEvent WITHIN 2 WHERE TargetInstance ISA 'Win32_SerialPort'")
        addILoadWatcher_ = New ManagementEventWatcher("SELECT * FROM __InstanceCreationEvent WITHIN 2 WHERE TargetInstance ISA 'Win32_SerialPort'")
        deleteFtdiWatcher_ = New ManagementEventWatcher("SELECT * FROM __InstanceDeletionEvent WITHIN 2 WHERE TargetInstance ISA 'Win32_PnPEntity'")
        addFtdiWatcher_ = New ManagementEventWatcher("SELECT * FROM __InstanceCreationEvent WITHIN 2 WHERE TargetInstance ISA 'Win32_PnPEntity'")
        'Initialize fields
        iLoadVidPid_ = My.Settings.iLoadVidPid
        ftdiVidPid_ = My.Settings.ftdiVidPid
        ds2500VidPid_ = My.Settings.ds2500VidPid
        RefreshPortList()
    End Sub

    ''' <summary>
    ''' Starts all four watchers. Their handlers then run on WMI callback threads, not the caller's
    ''' thread.
    ''' </summary>
    Public Sub StartWatchers()
        For Each watcher In {deleteILoadWatcher_, addILoadWatcher_, deleteFtdiWatcher_, addFtdiWatcher_} : watcher.Start() : Next
    End Sub

    ''' <summary>
    ''' Two passes follow. First, Win32_SerialPort entries whose PNPDeviceID holds the iLoad or
    ''' DS2500 id are probed by DetectMicroChipWidgetType. Then Win32_PNPEntity entries holding the
    ''' FTDI id are probed by DetectFtdiWidgetType. No Added event is raised here. Any exception for
    ''' one device is swallowed, so that device is skipped and the scan goes on.
    ''' </summary>
    Public Sub RefreshPortList()
        Dim baudrate As UInt32
        ' Picks the first "COM" plus digits out of a PnP caption, for example "USB Serial Port
        ' (COM7)" gives "COM7".
        Dim regexSearch As New Regex("COM\d+")
        ' Shared across loop iterations, but each Detect call resets it to Unknown first, so no
        ' earlier result leaks into the next device.
        Dim comPortType As clsLsDevice.Enum_LsDevice = clsLsDevice.Enum_LsDevice.Unknown


        Dim portName As String

        ' Devices found by an earlier scan are dropped from the list, which then holds only what
        ' this scan finds.
        lsDevices_.Clear()

        'First we look for DS2500 and iLoad serial devices
        'This is necessary because FTDI needs to write commands, which result in errors in iLoad and DS2500 devices
        '-------------------------------------------


        Dim q As ObjectQuery = New ObjectQuery("SELECT * FROM Win32_SerialPort")
        Dim scope As ManagementScope = New ManagementScope
        Dim match As Match
        Dim search = New ManagementObjectSearcher(scope, q)
        Dim col = search.Get()
        Dim pnpDeviceId As String
        Dim friendlyName As String
        For Each mobj As ManagementObject In col
            Try
                ' If the property is null, ToString throws and the Catch skips this device.
                pnpDeviceId = mobj.Properties("PnpDeviceId").Value.ToString
                If pnpDeviceId.Contains(iLoadVidPid_) Or pnpDeviceId.Contains(ds2500VidPid_) Then

                    portName = mobj.Properties("DeviceId").Value
                    ' Like "COM#*" requires "COM" and at least one digit, so "COM12" passes while
                    ' a non-COM DeviceId is skipped.
                    If portName Like "COM#*" Then

                        ' The detected baud rate is not used on this pass; both device kinds are
                        ' created at a fixed 9600, the only rate this probe tries.
                        DetectMicroChipWidgetType(portName, baudrate, comPortType)
                        Select Case comPortType
                            Case clsLsDevice.Enum_LsDevice.iLoad
                                Dim iLoad = New clsLsUsbSensor(portName, CUInt(9600), clsLsDevice.Enum_LsDevice.iLoad, iLoadVidPid_)
                                lsDevices_.Add(iLoad)
                            Case clsLsDevice.Enum_LsDevice.DS2500
                                Dim ds2500 = New clsLsDs2500(portName, CUInt(9600), clsLsDevice.Enum_LsDevice.DS2500, ds2500VidPid_)
                                lsDevices_.Add(ds2500)
                                ' An Unknown result matches no Case and is simply not added.
                                Continue For
                        End Select
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        ' FTDI ports are found through Win32_PNPEntity, and their COM name is taken from the
        ' caption rather than a DeviceId property.
        q = New ObjectQuery("SELECT * FROM Win32_PNPEntity")
        scope = New ManagementScope
        search = New ManagementObjectSearcher(scope, q)
        col = search.Get()

        For Each mobj As ManagementObject In col
            Try
                pnpDeviceId = mobj.Properties("pnpDeviceId").Value
                If pnpDeviceId.Contains(ftdiVidPid_) Then 'USB\VID_0403&PID_6001
                    friendlyName = mobj.Properties("caption").Value
                    match = regexSearch.Match(friendlyName)
                    If match.Success Then
                        portName = match.Value
                        ' Here baudrate is the rate at which the device answered, and it is passed
                        ' on to the device object.
                        DetectFtdiWidgetType(portName, baudrate, comPortType)
                        Select Case comPortType
                            Case clsLsDevice.Enum_LsDevice.FCM
                                Dim fcm As New clsLsFcm(portName, baudrate, comPortType, pnpDeviceId)
                                lsDevices_.Add(fcm)
                            Case clsLsDevice.Enum_LsDevice.DS3000
                                Dim ds3000 As New clsLsDs3000(portName, baudrate, comPortType, pnpDeviceId)
                                lsDevices_.Add(ds3000)
                            Case clsLsDevice.Enum_LsDevice.iLoad
                                ' When _gUseHighSpeed is set, an iLoad on an FTDI port is wrapped
                                ' as clsW0Sensor instead of clsLsUsbSensor.
                                If _gUseHighSpeed Then
                                    Dim w0 As New clsW0Sensor(portName, baudrate, comPortType, pnpDeviceId)
                                    lsDevices_.Add(w0)
                                Else
                                    Dim iLoad As New clsLsUsbSensor(portName, baudrate, comPortType, pnpDeviceId)
                                    lsDevices_.Add(iLoad)
                                End If
                            Case Else
                                Continue For
                        End Select
                        Continue For
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Tries 230400, then 115200, then 9600 and stops at the first recognised reply, leaving
    ''' baudRate at that rate. If nothing is recognised, comPortType stays Unknown and baudRate is
    ''' left at 9600, the last rate tried.
    ''' </summary>
    Private Sub DetectFtdiWidgetType(ByVal portName As String,
                                     ByRef baudRate As UInt32,
                                     ByRef comPortType As clsLsDevice.Enum_LsDevice)
        Dim buf As String
        'We set the comPortType to unknown, so that if this routine doesn't correctly determine which widget type is on which comport, the user will be alerted of this condition
        comPortType = clsLsDevice.Enum_LsDevice.Unknown

        'clsLsDevices keeps ownership over commPort, so do not instanciate one here and take care not to leave it open when we are done here
        Dim comPort As SerialPort

                                                                            'An iLoad will give a terminating echo of the cr on init, 
                                                                            '   but will *not* do that if a @PL hasn't been issued for a few seconds.
        For Each item As UInt32 In New UInt32() {230400, 115200, 9600}      'The DS-2000 and FCM do.
            RaiseEvent PortScanning(portName, item)
            baudRate = item
            ' A fresh SerialPort is opened per baud rate, and the Finally closes it whether or not
            ' the probe throws.
            comPort = New SerialPort
            With comPort
                .BaudRate = baudRate
                .Parity = IO.Ports.Parity.None
                .StopBits = IO.Ports.StopBits.One
                .DataBits = 8
                .DiscardNull = True
                .Handshake = IO.Ports.Handshake.None
                .PortName = portName
                .ReadTimeout = 1000
                Try
                    .Open()
                    ' Whatever answers the first CR is thrown away. Only the text that arrives
                    ' within a second after the second CR is read and trimmed.
                    .Write(ControlChars.Cr)
                    Threading.Thread.Sleep(1000)
                    .DiscardInBuffer()
                    .Write(ControlChars.Cr)
                    Threading.Thread.Sleep(1000)
                    buf = .ReadExisting().Trim
                    ' A bare "A" leads to a MODEL query. ReadTo waits up to the 1000 ms
                    ' ReadTimeout for a CR; if none comes, the TimeoutException is caught, buf is
                    ' emptied and PortError is raised.
                    If buf = "A" Then
                        'This is an FCM and it is not initialized.
                        .DiscardInBuffer()
                        SerialPortSlowWrite(comPort, "MODEL" & ControlChars.Cr)
                        Threading.Thread.Sleep(1000)
                        buf = .ReadTo(ControlChars.Cr).Trim
                        .DiscardInBuffer()
                    End If
                Catch ex As Exception
                    buf = String.Empty  'If there is an error, the result of reading might be garbage, hence we will empty the result.
                    RaiseEvent PortError(ex.Message)
                Finally
                    If comPort.IsOpen Then
                        comPort.Close()
                        Do Until Not comPort.IsOpen : Loop
                    End If
                End Try
                ' The checks run in order: any reply beginning with FCM, then exactly DS3000, then
                ' E or iLoad, all case-insensitive. Any other reply falls through to the next baud
                ' rate.
                If buf Like "FCM*" Then         'This should handle any FCM version that starts with FCM like: FCMX, FCMX5, FCMX6, FCMX2016...
                    comPortType = clsLsDevice.Enum_LsDevice.FCM
                    Exit Sub
                ElseIf buf = "DS3000" Then
                    comPortType = clsLsDevice.Enum_LsDevice.DS3000
                    Exit Sub
                ElseIf buf = "E" Or buf = "iLoad" Then      '@PL needs to be issued within five seconds to get the iLoad's name.
                    comPortType = clsLsDevice.Enum_LsDevice.iLoad
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Makes a single attempt at 9600 with one CR. Its result drives the first pass of
    ''' RefreshPortList and the iLoad add handler.
    ''' </summary>
    Private Sub DetectMicroChipWidgetType(ByVal portName As String,
                                     ByRef baudRate As UInt32,
                                     ByRef comPortType As clsLsDevice.Enum_LsDevice)
        Dim buf As String = Nothing
        'We set the comPortType to unknown, so that if this routine doesn't correctly determine which widget type is on which comport, the user will be alerted of this condition
        comPortType = clsLsDevice.Enum_LsDevice.Unknown

        'clsLsDevices keeps ownership over commPort, so do not instanciate one here and take care not to leave it open when we are done here
        Dim comPort As SerialPort

        ' 2500s should baud at 9600 only.  I don't recall  them doing an echo of CR.
        ' They respond to the command ">FID" with their type plus a CR.
        For Each item As UInt32 In New UInt32() {9600}
            RaiseEvent PortScanning(portName, item)
            baudRate = item
            comPort = New SerialPort
            With comPort
                .BaudRate = baudRate
                .Parity = IO.Ports.Parity.None
                .StopBits = IO.Ports.StopBits.One
                .DataBits = 8
                .DiscardNull = True
                .Handshake = IO.Ports.Handshake.None
                .PortName = portName
                .ReadTimeout = 1000
                Try
                    .Open()
                    .Write(ControlChars.Cr)
                    Threading.Thread.Sleep(1000)
                    ' The text before the first CR is compared untrimmed. If no CR arrives within
                    ' 1000 ms, the timeout is caught, buf becomes empty and PortError is raised.
                    buf = .ReadTo(ControlChars.Cr)
                    If buf = "A" Then
                        'This is an FCM and it is not initialized.
                        .DiscardInBuffer()
                        ' The MODEL reply replaces buf, and only the three exact strings below are
                        ' then recognised.
                        SerialPortSlowWrite(comPort, "MODEL" & ControlChars.Cr)
                        Threading.Thread.Sleep(1000)
                        buf = .ReadTo(ControlChars.Cr).Trim
                        .DiscardInBuffer()
                    End If
                Catch ex As Exception
                    buf = String.Empty  'If there is an error, the result of reading might be garbage, hence we will empty the result.
                    RaiseEvent PortError(ex.Message)
                Finally
                    If comPort.IsOpen Then
                        comPort.Close()
                        Do Until Not comPort.IsOpen : Loop
                    End If
                End Try
                ' Only "DS2500", "E" or "iLoad" set a type, in any letter case. Any other reply
                ' leaves Unknown.
                If buf = "DS2500" Then
                    comPortType = clsLsDevice.Enum_LsDevice.DS2500
                    Exit Sub
                ElseIf buf = "E" Or buf = "iLoad" Then      '@PL needs to be issued within five seconds to get the iLoad's name.
                    comPortType = clsLsDevice.Enum_LsDevice.iLoad
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Runs on a WMI thread when a Win32_SerialPort instance appears. The loop acts only on the
    ''' PNPDeviceID property, so the port is probed at most once per event. Only an iLoad is added
    ''' and announced; a DS2500 port is ignored here.
    ''' </summary>
    Private Sub addILoadWatcher__EventArrived(ByVal sender As Object,
                                        ByVal e As EventArrivedEventArgs) Handles addILoadWatcher_.EventArrived

        Dim baudRate As UInt32
        Dim comPortType As clsLsDevice.Enum_LsDevice = clsLsDevice.Enum_LsDevice.Unknown

        Dim portName As String
        Dim mBase As ManagementBaseObject

        ' TargetInstance is the Win32_SerialPort object that was just created.
        mBase = e.NewEvent("TargetInstance")

        For Each pd As PropertyData In mBase.Properties
            Try
                If pd.Name = "PNPDeviceID" AndAlso pd.Value.ToString.Contains(iLoadVidPid_) Then
                    portName = mBase.Properties("DeviceId").Value      'a comport is a comport, iLoad or FCM
                    If portName Like "COM#*" Then
                        ' As in RefreshPortList, the port is probed as a USB device, whose
                        ' commands upset no iLoad, and only an iLoad is added, at 9600.
                        DetectMicroChipWidgetType(portName, baudRate, comPortType)
                        If comPortType = clsLsDevice.Enum_LsDevice.iLoad Then
                            ' baudRate is always 9600 here, since that is the only rate
                            ' DetectMicroChipWidgetType tries.
                            Dim iLoad = New clsLsUsbSensor(portName, baudRate, clsLsDevice.Enum_LsDevice.iLoad, iLoadVidPid_)
                            lsDevices_.Add(iLoad)
                            RaiseEvent Added(portName)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' When an iLoad serial port disappears, list entries whose PortName equals its DeviceId are
    ''' removed, and Deleted is raised with that name.
    ''' </summary>
    Private Sub deleteILoadWatcher__EventArrived(ByVal sender As Object, ByVal e As EventArrivedEventArgs) Handles deleteILoadWatcher_.EventArrived
        Dim portName As String
        Dim comPortType As clsLsDevice.Enum_LsDevice = clsLsDevice.Enum_LsDevice.Unknown

        Dim mBase As ManagementBaseObject

        mBase = e.NewEvent("TargetInstance")
        For Each pd As PropertyData In mBase.Properties
            Try
                If pd.Name = "PNPDeviceID" AndAlso pd.Value.ToString.Contains(iLoadVidPid_) Then
                    portName = mBase.Properties("DeviceId").Value
                    If portName Like "COM#*" Then
                        For Each lsDevice As clsLsDevice In lsDevices_
                            If lsDevice.PortName = portName Then
                                'Delete the port from the list of available serial ports
                                lsDevices_.Remove(lsDevice)
                                'Throw and event that the port has been deleted
                                RaiseEvent Deleted(portName)
                            End If
                        Next lsDevice
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Handles the FTDI side of removal. The port name is cut from the vanished entity's caption
    ''' with the same COM pattern, then matching list entries are removed and Deleted is raised.
    ''' </summary>
    Private Sub deleteFtdiWatcher__EventArrived(ByVal sender As Object, ByVal e As EventArrivedEventArgs) Handles deleteFtdiWatcher_.EventArrived
        Dim comPortType As clsLsDevice.Enum_LsDevice = clsLsDevice.Enum_LsDevice.Unknown
        Dim mBase As ManagementBaseObject
        Dim regex As Regex
        Dim match As Match

        regex = New Regex("COM\d+")

        mBase = e.NewEvent("TargetInstance")
        For Each pd As PropertyData In mBase.Properties
            Try
                If pd.Name = "PNPDeviceID" AndAlso pd.Value.ToString.Contains(ftdiVidPid_) Then
                    Dim friendlyName As String = mBase.Properties("caption").Value
                    match = regex.Match(friendlyName)
                    If match.Success Then
                        Dim portName As String = match.Value
                        For Each lsDev As clsLsDevice In lsDevices_
                            If lsDev.PortName = portName Then
                                lsDevices_.Remove(lsDev)
                                RaiseEvent Deleted(portName)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Probes a newly appeared FTDI port the same way as RefreshPortList. The objects here receive
    ''' ftdiVidPid_ instead of the full PNPDeviceID, and an iLoad always becomes clsLsUsbSensor
    ''' whatever _gUseHighSpeed is.
    ''' </summary>
    Private Sub addFtdiWatcher__EventArrived(ByVal sender As Object, ByVal e As EventArrivedEventArgs) Handles addFtdiWatcher_.EventArrived

        Dim baudRate As UInt32
        Dim comPortType As clsLsDevice.Enum_LsDevice = clsLsDevice.Enum_LsDevice.Unknown
        Dim mBase As ManagementBaseObject
        Dim regex As Regex
        Dim match As Match

        regex = New Regex("COM\d+")

        mBase = e.NewEvent("TargetInstance")
        For Each pd As PropertyData In mBase.Properties
            Try
                If pd.Name = "PNPDeviceID" AndAlso pd.Value.ToString.Contains(ftdiVidPid_) Then
                    Dim friendlyName As String = mBase.Properties("caption").Value
                    match = regex.Match(friendlyName)
                    If match.Success Then
                        Dim portName As String = match.Value
                        DetectFtdiWidgetType(portName, baudRate, comPortType)

                        Select Case comPortType
                            Case clsLsDevice.Enum_LsDevice.FCM
                                lsDevices_.Add(New clsLsFcm(portName, baudRate, comPortType, ftdiVidPid_))
                            Case clsLsDevice.Enum_LsDevice.DS3000
                                lsDevices_.Add(New clsLsDs3000(portName, baudRate, comPortType, ftdiVidPid_))
                            Case clsLsDevice.Enum_LsDevice.iLoad
                                lsDevices_.Add(New clsLsUsbSensor(portName, baudRate, comPortType, ftdiVidPid_))
                        End Select
                        ' Raised after the probe for any result, including Unknown, when no entry
                        ' was added.
                        RaiseEvent Added(portName)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Stops all four watchers; after this no further Added or Deleted events come from them.
    ''' </summary>
    Public Sub DestroyWatchers()
        For Each watcher In {deleteILoadWatcher_, addILoadWatcher_, deleteFtdiWatcher_, addFtdiWatcher_} : watcher.Stop() : Next
    End Sub

#Region "IList Methods"
    Private Sub Add(ByVal item As clsLsDevice) Implements Generic.ICollection(Of clsLsDevice).Add

    End Sub

    Private Sub Clear() Implements Generic.ICollection(Of clsLsDevice).Clear

    End Sub

    ''' <summary>
    ''' Uses List.Contains, which compares with clsLsDevice's Equals.
    ''' </summary>
    Public Function Contains(ByVal item As clsLsDevice) As Boolean Implements Generic.ICollection(Of clsLsDevice).Contains
        Return lsDevices_.Contains(item)
    End Function

    ''' <summary>
    ''' Compares with =, so under Option Compare Text "com3" matches a device on "COM3".
    ''' </summary>
    Public Function Contains(ByVal portName As String) As Boolean

        For Each item As clsLsDevice In lsDevices_
            If item.PortName = portName Then
                Return True
            End If
        Next
        Return False

    End Function

    Private Sub CopyTo(ByVal array() As clsLsDevice, ByVal arrayIndex As Integer) Implements Generic.ICollection(Of clsLsDevice).CopyTo

    End Sub

    ReadOnly Property Count() As Integer Implements Generic.ICollection(Of clsLsDevice).Count
        Get
            Return lsDevices_.Count
        End Get
    End Property

    ''' <summary>
    ''' Reports True even though RemoveAt still removes entries from the list.
    ''' </summary>
    ReadOnly Property IsReadOnly() As Boolean Implements Generic.ICollection(Of clsLsDevice).IsReadOnly
        Get
            Return True
        End Get
    End Property

    Private Function Remove(ByVal item As clsLsDevice) As Boolean Implements Generic.ICollection(Of clsLsDevice).Remove

    End Function

    ''' <summary>
    ''' Both enumerators walk the live backing list, not a copy.
    ''' </summary>
    Public Function GetEnumerator() As Generic.IEnumerator(Of clsLsDevice) Implements Generic.IEnumerable(Of clsLsDevice).GetEnumerator
        Return lsDevices_.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return lsDevices_.GetEnumerator
    End Function

    ''' <summary>
    ''' Returns the first device whose PortName matches, ignoring case, or Nothing when none does.
    ''' </summary>
    Public Function Find(ByVal portName As String) As clsLsDevice
        For Each device As clsLsDevice In lsDevices_
            If device.PortName = portName Then
                Return device
            End If
        Next device
        Return Nothing
    End Function

    ''' <summary>
    ''' Each character goes out in its own Write call, so the string is never handed to the port in
    ''' one block.
    ''' </summary>
    Private Sub SerialPortSlowWrite(ByVal port As SerialPort, ByVal str As String)
        ' 2017-12-29 added for both FT and DS2500 to do a slow write slowly instead of send a string at full speed.
        Dim ch As Char

        For Each ch In str
            port.Write(ch)
        Next
    End Sub

    Public Sub Insert(ByVal index As Integer,
                      ByVal item As clsLsDevice) Implements System.Collections.Generic.IList(Of clsLsDevice).Insert
        Throw New NotImplementedException
    End Sub

    Public Function IndexOf(ByVal item As clsLsDevice) As Integer Implements IList(Of clsLsDevice).IndexOf
        Return lsDevices_.IndexOf(item)
    End Function

    Default Property Item(index As Integer) As clsLsDevice Implements IList(Of clsLsDevice).Item
        Get
            ' Throws ArgumentOutOfRangeException for an index outside 0 to Count - 1, as List
            ' does.
            Return lsDevices_.Item(index)
        End Get
        Set(value As clsLsDevice)
            Throw New NotImplementedException
        End Set
    End Property

    ''' <summary>
    ''' Removes straight from the backing list and raises no Deleted event.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of clsLsDevice).RemoveAt
        lsDevices_.RemoveAt(index)
    End Sub

#End Region

End Class
