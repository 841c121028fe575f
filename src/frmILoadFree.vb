' Single-channel load display form for an iLoad USB sensor. On load it takes the first iLoad
' device from the global device list, stores it in the one channel slot and subscribes to its data
' event. Start, Tare and Stop send query commands to each channel's sensor and report any
' exception as a status message. The data event keeps only the newest weight in _load, and a
' display timer started by a successful Start shows it in lblTotal. On closing, the sensor is
' unhooked and disposed.
Option Compare Text
Option Explicit On
Option Infer Off 
Option Strict On

Imports System.IO.Ports

Public Class frmILoadFree

    Private Const CHANNEL_COUNT As Integer = 1

    Private _sensor(CHANNEL_COUNT - 1) As clsLsUsbSensor
    Private _load As Double
    ''' <summary>
    ''' Per-channel state. ChannelInfo is a structure, so For Each yields copies, and writes must
    ''' index _channel directly.
    ''' </summary>
    Private _channel(CHANNEL_COUNT - 1) As ChannelInfo
    ''' <summary>
    ''' Total LoadCapacity of the bound sensors, reset to zero before each load.
    ''' </summary>
    Private _totalCapacity As Double


    Private Structure ChannelInfo
        Dim chNo As Byte
        Dim sensor As clsLsUsbSensor
        Dim portName As String
        Dim lblPort As ToolStripStatusLabel
        Dim capacity As Double
    End Structure

    Private Sub frmILoadFree_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub

    Private Sub frmILoadFree_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        CloseAllPorts()
    End Sub

    Private Sub frmILoadFree_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _iniSection = "iload"

        Me.Text = "LoadVUE"

        Dim x As Short
        For x = 0 To CHANNEL_COUNT - 1
            _channel(x) = New ChannelInfo
            With _channel(x)
                .chNo = CByte(x)
                ' Looks up the status label named "portName" plus the slot number. If it is
                ' absent, lblPort is Nothing and setting its Text below throws.
                .lblPort = DirectCast(StatusStrip1.Items("portName" & x), System.Windows.Forms.ToolStripStatusLabel)
            End With
        Next
        For x = 0 To CHANNEL_COUNT - 1
            _channel(x).lblPort.Text = "--"
            _channel(x).sensor = Nothing
        Next

        ' Starting at -1 puts the first iLoad device in slot 0. Exit For at slot 0 stops before a
        ' second device would overrun the single-slot array.
        x = -1
        _totalCapacity = 0
        For Each sensr As clsLsDevice In ModuleLvMain.gLsDevices_
            ' Devices of other types are skipped, so with no iLoad device the slot keeps a Nothing
            ' sensor.
            If sensr.ComPortType = clsLsDevice.Enum_LsDevice.iLoad Then
                x = CShort(x + 1)
                _channel(x).sensor = CType(sensr, clsLsUsbSensor)
                _channel(x).sensor.SensorId = CType(x, UInt16)
                AddHandler _channel(x).sensor.WData_Received, AddressOf Me.Sensor_DataReceived
                _channel(x).sensor.tag = CStr(x)
                _channel(x).capacity = _channel(x).sensor.LoadCapacity
                _totalCapacity += _channel(x).capacity
                _channel(x).lblPort.Text = sensr.PortName
                _channel(x).lblPort.ToolTipText = sensr.BaudRate.ToString
                If x = 0 Then Exit For  '  This version is declared for 1 port
            End If
        Next

        SetControlStates()
    End Sub

    Protected Overrides Sub cmdStart_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.cmdStart_Click(sender, e)

        Dim started As Boolean = False
        ' ci is a copy, but its sensor field points at the real object. A Nothing sensor throws
        ' here, the message is shown, and started remains False.
        For Each ci As ChannelInfo In _channel
            Try
                ci.sensor.StartQuery(clsLsUsbSensor.ENUM_QUERY_TYPE.load)
                started = True
            Catch ex As Exception
                ShowStatusMessage(ex.Message, True)
            Finally
                ShowStatusMessage("")
            End Try
        Next
        lblTotal.Text = String.Empty
        ' If no channel started, the timer stays off and the control state is unchanged.
        If Not started Then Exit Sub
        TimerDisplay.Enabled = True
        _isOperating = True
        SetControlStates()
    End Sub

    Private Sub TimerDisplay_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerDisplay.Tick
        ' The label shows only the most recent stored reading; earlier ones between ticks are
        ' lost.
        lblTotal.Text = Format(_load, _sDisplayFormat)

        If Me.WindowState = FormWindowState.Minimized Then Me.Text = Me.lblTotal.Text
    End Sub

    Protected Overrides Sub cmdTare_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.cmdTare_Click(sender, e)
        ' The Finally clause releases with force, so the cursor returns to default whatever
        ' nesting count was left.
        Hourglass.ShowHourglass()
        Try      '20100410
            Try
                For Each ci As ChannelInfo In _channel
                    ShowStatusMessage("Taring " & ci.sensor.PortName & "...")
                    Try
                        ' While the Stop button is visible the tare uses the tareAndContinue
                        ' query; otherwise it uses hardwareTare.
                        If cmdStop.Visible Then
                            ci.sensor.StartQuery(clsLsUsbSensor.ENUM_QUERY_TYPE.tareAndContinue)
                        Else
                            ci.sensor.StartQuery(clsLsUsbSensor.ENUM_QUERY_TYPE.hardwareTare)
                        End If
                    Catch ex As Exception
                        ShowStatusMessage(ex.Message, True)
                    Finally
                        ShowStatusMessage("")
                    End Try
                Next
                ' lblTotal is set to zero immediately, before the sensor reports a new weight.
                lblTotal.Text = Format(0, _sDisplayFormat)
            Catch ex As Exception
                ShowStatusMessage(ex.Message, True)
            End Try
        Finally
            Hourglass.ReleaseHourglass(True)
        End Try
    End Sub

    Protected Overrides Sub cmdStop_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.cmdStop_Click(sender, e)

        For Each ci As ChannelInfo In _channel
            Try
                ci.sensor.StopQuery()
            Catch ex As Exception
                ShowStatusMessage(ex.Message, True)
            End Try
        Next

    End Sub

    Private Sub Sensor_DataReceived(ByVal sensorId As UInt16, ByVal dataPacket As clsLsUsbSensor.STRUCT_DATA_PACKET)
        ' The sensor id is not checked, so _load holds whatever packet arrived last.
        _load = dataPacket.w
    End Sub

    Private Sub CloseAllPorts()
        ' Disabling the form blocks user actions while sensors are disposed.
        Me.Enabled = False
        Dim chNo As UInt16
        For chNo = 0 To CType(CHANNEL_COUNT - 1, UInt16)
            If Not _channel(chNo).sensor Is Nothing Then
                ' Unsubscribing before Dispose means no late reading updates _load.
                RemoveHandler _channel(chNo).sensor.WData_Received, AddressOf Me.Sensor_DataReceived
                ' A sensor whose port name the system no longer lists is neither disposed nor
                ' cleared.
                If Array.IndexOf(SerialPort.GetPortNames, _channel(chNo).sensor.PortName) >= 0 Then
                    ShowStatusMessage("Closing " & _channel(chNo).sensor.PortName & ". Please wait...")
                    Try
                        _channel(chNo).sensor.Dispose()
                    Catch ex As Exception
                        ShowStatusMessage(ex.Message, True)
                    Finally
                        ShowStatusMessage("")
                    End Try
                    ' Written through the array index so the Nothing is kept, unlike a For Each
                    ' copy.
                    _channel(chNo).sensor = Nothing
                End If
            End If
        Next
        Me.Enabled = True
    End Sub

    Protected Overrides Sub SetControlStates()
        MyBase.SetControlStates()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub frmILoadFree_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Restoring the window replaces the reading in the title with "LoadVUE".
        If Me.WindowState <> FormWindowState.Minimized Then Me.Text = "LoadVUE"
    End Sub

End Class
