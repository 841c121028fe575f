' Single-channel load display form for an FCM device. On load it binds the first FCM device from
' the global device list to its one channel slot and subscribes to that sensor's data event.
' Start, Tare and Stop send query commands to each channel's sensor and show any exception as a
' status message. The data event only stores the latest reading in _load, which a display timer,
' enabled by a successful Start, formats into lblTotal. Closing the form unhooks and disposes the
' sensor.
Option Compare Text
Option Explicit On
Option Infer Off 
Option Strict On

Imports System.IO.Ports

Public Class frmFcmFree

    Private Const CHANNEL_COUNT As Integer = 1

    Private _load As Double

    ''' <summary>
    ''' There is one slot per channel. ChannelInfo is a structure, so changes must be made through
    ''' _channel(x), not through a For Each copy.
    ''' </summary>
    Private _channel(CHANNEL_COUNT - 1) As ChannelInfo
    ''' <summary>
    ''' Sum of the bound sensors' LoadCapacity, rebuilt on each load.
    ''' </summary>
    Private _totalCapacity As Double


    Private Structure ChannelInfo
        Dim chNo As Byte
        Dim sensor As clsLsFcm
        Dim portName As String
        Dim lblPort As ToolStripStatusLabel
        Dim capacity As Double
    End Structure

    Private Sub frmFcmFree_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub

    Private Sub frmFcmFree_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        CloseAllPorts()
    End Sub

    Private Sub frmFcmFree_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _iniSection = "iload"

        Me.Text = "LoadVUE (DI-1000)"

        Dim x As Short
        For x = 0 To CHANNEL_COUNT - 1
            _channel(x) = New ChannelInfo
            With _channel(x)
                .chNo = CByte(x)
                ' Expects status labels named portName0, portName1 and so on in StatusStrip1. A
                ' missing label gives Nothing, and the next loop then throws.
                .lblPort = DirectCast(StatusStrip1.Items("portName" & x), System.Windows.Forms.ToolStripStatusLabel)
            End With
        Next
        For x = 0 To CHANNEL_COUNT - 1
            _channel(x).lblPort.Text = "--"
            _channel(x).sensor = Nothing
        Next

        ' x starts at -1 so the first matching device lands in slot 0. The Exit For at slot 0
        ' keeps further FCM devices from indexing past the one-slot array.
        x = -1
        _totalCapacity = 0
        For Each sensr As clsLsDevice In ModuleLvMain.gLsDevices_
            If sensr.ComPortType = clsLsDevice.Enum_LsDevice.FCM Then
                x = CShort(x + 1)
                _channel(x).sensor = CType(sensr, clsLsFcm)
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
        ' The copy ci shares the sensor reference, so calls reach the real device. With no FCM
        ' device found, sensor is Nothing: the call throws, its message is shown and started stays
        ' False.
        For Each ci As ChannelInfo In _channel
            Try
                ci.sensor.StartQuery(clsLsFcm.ENUM_QUERY_TYPE.load)
                started = True
            Catch ex As Exception
                ShowStatusMessage(ex.Message, True)
            Finally
                ShowStatusMessage("")
            End Try
        Next
        lblTotal.Text = String.Empty
        ' The timer and operating state change only if at least one channel started.
        If Not started Then Exit Sub
        TimerDisplay.Enabled = True
        _isOperating = True
        SetControlStates()
    End Sub

    Private Sub TimerDisplay_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerDisplay.Tick
        ' Shows the last reading stored by Sensor_DataReceived. Readings arriving between ticks
        ' are overwritten, not averaged.
        lblTotal.Text = Format(_load, _sDisplayFormat)

        If Me.WindowState = FormWindowState.Minimized Then Me.Text = Me.lblTotal.Text
    End Sub

    Protected Overrides Sub cmdTare_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.cmdTare_Click(sender, e)
        ' The forced release in Finally resets the cursor even if ShowHourglass was called
        ' elsewhere without a matching release.
        Hourglass.ShowHourglass()
        Try      '20100410
            ' The outer Catch handles failures outside the per-channel Try, such as reading
            ' PortName when no sensor is bound.
            Try
                For Each ci As ChannelInfo In _channel
                    ShowStatusMessage("Taring " & ci.sensor.PortName & "...")
                    Try
                        ci.sensor.StartQuery(clsLsFcm.ENUM_QUERY_TYPE.hardwareTare)
                    Catch ex As Exception
                        ShowStatusMessage(ex.Message, True)
                    Finally
                        ShowStatusMessage("")
                    End Try
                Next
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

    Private Sub Sensor_DataReceived(ByVal sensorId As UInt16, ByVal dataPacket As clsLsFcm.STRUCT_DATA_PACKET)
        ' sensorId is ignored, so with one channel _load is that channel's latest weight.
        _load = dataPacket.w
    End Sub

    Private Sub CloseAllPorts()
        ' The form stays disabled while ports close, so no button can act on a sensor being
        ' disposed.
        Me.Enabled = False
        Dim chNo As UInt16
        For chNo = 0 To CType(CHANNEL_COUNT - 1, UInt16)
            If Not _channel(chNo).sensor Is Nothing Then
                ' The handler is removed first so no reading reaches this form during or after
                ' disposal.
                RemoveHandler _channel(chNo).sensor.WData_Received, AddressOf Me.Sensor_DataReceived
                ' Disposes only if the system still lists the port name. Otherwise the sensor
                ' stays referenced and is not disposed.
                If Array.IndexOf(SerialPort.GetPortNames, _channel(chNo).sensor.PortName) >= 0 Then
                    ShowStatusMessage("Closing " & _channel(chNo).sensor.PortName & ". Please wait...")
                    Try
                        _channel(chNo).sensor.Dispose()
                    Catch ex As Exception
                        ShowStatusMessage(ex.Message, True)
                    Finally
                        ShowStatusMessage("")
                    End Try
                    ' Assigns through the array, not a copy, so the cleared reference sticks.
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

    Private Sub frmFcmFree_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' On restore the title becomes "LoadVUE", replacing both the reading shown while minimized
        ' and the title set on load.
        If Me.WindowState <> FormWindowState.Minimized Then Me.Text = "LoadVUE"
    End Sub


End Class
