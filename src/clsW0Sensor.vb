Option Compare Text

''' <summary>
''' An iLoad on an FTDI port, which clsLsDevices.RefreshPortList creates in place of
''' clsLsUsbSensor when [UsbDirectOptions] UseHighSpeed is on. It talks to the sensor as
''' clsLsUsbSensor does.
''' </summary>
Public Class clsW0Sensor
    Inherits clsLsUsbSensor

    Public Sub New(ByVal comPort As String, ByVal baudrate As UInt32, ByVal model As Enum_LsDevice, ByVal vidpid As String)
        MyBase.New(comPort, baudrate, model, vidpid)
    End Sub
End Class
