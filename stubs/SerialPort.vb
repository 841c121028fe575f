' Stand-in for the members of System.IO.Ports.SerialPort that Mono lacks or does otherwise than
' Windows. Built into LoadVUE where the OS is not Windows: the classes that name SerialPort under
' Imports System.IO.Ports get this one, the program's own namespace coming first.
' - DiscardNull and ReceivedBytesThreshold throw NotImplementedException under Mono; here they
'   are kept. The stand-in devices send no null bytes, and the launcher's DataReceivedPump reads
'   the threshold from here.
' - ReadExisting waits for ReadTimeout and throws when nothing is there; Windows gives "".
' - DataReceived never comes under Mono; the launcher's DataReceivedPump raises it, and tells by
'   InputTaken whether a handler took any input.
' - GetPortNames lists /dev/tty*; Windows lists its COM ports, here the ports in the folder the
'   program runs in, where Mono opens a port named COMn.
Public Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Public Sub New()
    End Sub

    Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity, ByVal dataBits As Integer, ByVal stopBits As System.IO.Ports.StopBits)
        MyBase.New(portName, baudRate, parity, dataBits, stopBits)
    End Sub

    Public Shadows Property DiscardNull As Boolean

    Public Shadows Property ReceivedBytesThreshold As Integer = 1

    ''' <summary>
    ''' How often the program has read or discarded input.
    ''' </summary>
    Public Property InputTaken As Integer

    Public Shadows Function ReadExisting() As String
        InputTaken += 1
        If BytesToRead = 0 Then Return String.Empty
        Return MyBase.ReadExisting()
    End Function

    Public Shadows Function ReadTo(ByVal value As String) As String
        InputTaken += 1
        Return MyBase.ReadTo(value)
    End Function

    Public Shadows Sub DiscardInBuffer()
        InputTaken += 1
        MyBase.DiscardInBuffer()
    End Sub

    Public Shared Shadows Function GetPortNames() As String()
        Return IO.Directory.GetFiles(Environment.CurrentDirectory, "COM*").Select(AddressOf IO.Path.GetFileName).ToArray
    End Function
End Class
