' Stand-in for the one member of System.IO.Ports.SerialPort that Mono lacks: its DiscardNull
' throws NotImplementedException, which would end every port probe of clsLsDevices. Built into
' LoadVUE where the OS is not Windows; the classes that name SerialPort under Imports
' System.IO.Ports get this one, the program's own namespace coming first. The stand-in devices
' send no null bytes, so the setting is only kept.
Public Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Public Sub New()
    End Sub

    Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity, ByVal dataBits As Integer, ByVal stopBits As System.IO.Ports.StopBits)
        MyBase.New(portName, baudRate, parity, dataBits, stopBits)
    End Sub

    Public Shadows Property DiscardNull As Boolean
End Class
