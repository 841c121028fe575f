' Stores one serial connection's port name, baud rate, device kind and a vid/pid string. The
' constructor sets each value once and the properties only read it back, so none can change after
' construction. Being MustInherit, the class is used only through derived classes.
Option Compare Text
Public MustInherit Class clsLsDevice
    ''' <summary>
    ''' Unknown is the first member (value 0), so an unset Enum_LsDevice field defaults to it.
    ''' </summary>
    Public Enum Enum_LsDevice
        Unknown
        iLoad
        FCM
        DS3000
        DS2500
    End Enum
    Private _portName As String
    Private _comPortType As Enum_LsDevice
    Private _sVidPid As String

    Private firmwareVersion_ As String
    Public ReadOnly Property PortName As String
        Get
            Return _portName
        End Get
    End Property
    Public ReadOnly Property ComPortType As Enum_LsDevice
        Get
            Return _comPortType
        End Get
    End Property
    Private _baudRate As UInt32
    Public ReadOnly Property BaudRate As UInt32
        Get
            Return _baudRate
        End Get
    End Property
    Public ReadOnly Property VidPid As String
        Get
            Return _sVidPid
        End Get
    End Property
    ''' <summary>
    ''' Arguments are stored as given, with no check for an empty port name or a zero baud rate.
    ''' </summary>
    Public Sub New(ByVal comPort As String, ByVal baudrate As UInt32, ByVal comPortType As Enum_LsDevice, ByVal vidpid As String)
        _portName = comPort
        _comPortType = comPortType
        _sVidPid = vidpid
        _baudRate = baudrate
    End Sub
End Class
