' Stand-in for what Windows does for a serial port and Mono on Linux does not: raising its
' DataReceived event. The launcher runs LoadVUE (Sub Main of ModuleLvMain) and, on a thread of
' its own, raises DataReceived for the ports of the devices in clsLsDevices' list. Tests hand
' DataReceivedPump the devices they make themselves.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports System.Collections.Concurrent

Module Launcher
    <STAThread>
    Sub Main()
        DataReceivedPump.Start(Function() ModuleLvMain.gLsDevices_)
        ModuleLvMain.Main()
    End Sub
End Module

''' <summary>
''' Raises a device's DataReceived as Windows does: when bytes have come in that bring the port's
''' BytesToRead to its ReceivedBytesThreshold, one call at a time per port, on a thread other than
''' the UI's. Mono's SerialPort has the event's raiser, internal OnDataReceived, but never calls it;
''' the threshold is that of the program's SerialPort stand-in.
''' </summary>
Public Module DataReceivedPump
    Private ReadOnly onDataReceived_ As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
    Private ReadOnly eventArgs_ As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {SerialData.Chars}, Nothing)

    ' The bytes a port held, and its input taken, when its handler last returned having taken none.
    Private ReadOnly untaken_ As New ConcurrentDictionary(Of LoadVUE.SerialPort, (Count As Integer, Taken As Integer))

    ''' <summary>
    ''' Starts a thread that, every millisecond, raises DataReceived for each device that devices() gives.
    ''' </summary>
    Public Sub Start(ByVal devices As Func(Of IEnumerable))
        Dim pump As New Thread(
            Sub()
                Do
                    Try
                        ' A copy, for the device watchers change the list; a copy that a change
                        ' breaks is made again next time, and a gap a change leaves in it is passed over.
                        Array.ForEach(If(devices(), {}).Cast(Of Object).Where(Function(d) d IsNot Nothing).ToArray, AddressOf RaiseDataReceived)
                    Catch ex As InvalidOperationException
                    End Try
                    Thread.Sleep(1)
                Loop
            End Sub)
        pump.IsBackground = True
        pump.Start()
    End Sub

    ''' <summary>
    ''' Raises DataReceived of the device's port (its thisPort) if its bytes reach the threshold,
    ''' unless its handler has just left them all untaken.
    ''' </summary>
    Public Sub RaiseDataReceived(ByVal device As Object)
        Dim port As LoadVUE.SerialPort = PortOf(device)
        If port Is Nothing Then Return
        SyncLock port
            Try
                If Not port.IsOpen Then Return
                Dim count As Integer = port.BytesToRead, taken As Integer = port.InputTaken
                ' A handler that took no input is called again only when bytes come or go.
                If count >= port.ReceivedBytesThreshold AndAlso Not untaken_.GetOrAdd(port, (-1, -1)).Equals((count, taken)) Then
                    onDataReceived_.Invoke(port, New Object() {eventArgs_})
                    untaken_(port) = If(port.InputTaken = taken, (count, taken), (-1, -1))
                End If
            Catch ex As Exception
                ' A port closed meanwhile, or a handler's error, which Windows would not pass on either.
            End Try
        End SyncLock
    End Sub

    Private Function PortOf(ByVal device As Object) As LoadVUE.SerialPort
        Dim t As Type = device.GetType
        Do While t IsNot Nothing
            Dim p As PropertyInfo = t.GetProperty("thisPort", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If p IsNot Nothing Then Return CType(p.GetValue(device), LoadVUE.SerialPort)
            t = t.BaseType
        Loop
        Return Nothing
    End Function
End Module
