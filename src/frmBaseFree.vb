Option Compare Text

''' <summary>
''' The window that frmILoadFree and frmFcmFree build on: the reading in lblTotal, the Start,
''' Stop and Tare buttons, the display timer and the status strip with the port's name. The
''' forms set _iniSection in Load and override the buttons' handlers, calling these first.
''' </summary>
Public Class frmBaseFree
    ''' <summary>
    ''' Section of the ini file that holds the form's settings.
    ''' </summary>
    Protected _iniSection As String = String.Empty

    ''' <summary>
    ''' Format of the reading, from the form's section of the ini file when Start is clicked.
    ''' </summary>
    Protected _sDisplayFormat As String = "0.00"

    Protected _isOperating As Boolean

    Protected Overridable Sub cmdStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStart.Click
        Dim iniFile As New LvIniFile
        iniFile.Section = _iniSection
        _sDisplayFormat = iniFile.GetString("DisplayFormat", "0.00")
    End Sub

    Protected Overridable Sub cmdStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStop.Click
        TimerDisplay.Enabled = False
        _isOperating = False
        SetControlStates()
    End Sub

    Protected Overridable Sub cmdTare_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTare.Click
    End Sub

    ''' <summary>
    ''' Start shows while the form is not operating, Stop while it is.
    ''' </summary>
    Protected Overridable Sub SetControlStates()
        cmdStart.Visible = Not _isOperating
        cmdStop.Visible = _isOperating
    End Sub

    Protected Sub ShowStatusMessage(ByVal text As String, Optional ByVal isError As Boolean = False)
        lblStatusMessage.ForeColor = If(isError, Color.Red, SystemColors.ControlText)
        lblStatusMessage.Text = text
        StatusStrip1.Refresh()
    End Sub
End Class
