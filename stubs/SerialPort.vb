' Stand-in for the members of System.IO.Ports.SerialPort that Mono lacks or does otherwise than
' Windows. Built into LoadVUE where the OS is not Windows: the classes that name SerialPort under
' Imports System.IO.Ports get this one, the program's own namespace coming first.
' - DiscardNull and ReceivedBytesThreshold throw NotImplementedException under Mono; here they
'   are kept. The stand-in devices send no null bytes, and the launcher's DataReceivedPump reads
'   the threshold from here.
' - ReadExisting waits for ReadTimeout and throws when nothing is there; Windows gives "".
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

    Public Shadows Function ReadExisting() As String
        If BytesToRead = 0 Then Return String.Empty
        Return MyBase.ReadExisting()
    End Function

    Public Shared Shadows Function GetPortNames() As String()
        Return IO.Directory.GetFiles(Environment.CurrentDirectory, "COM*").Select(AddressOf IO.Path.GetFileName).ToArray
    End Function
End Class
