' Splash form that, on its first activation, fills the global gLsDevices_ by scanning for devices,
' showing each port and baud rate tried, then closes itself. If nothing is found, the user may
' retry the scan or cancel.
Option Compare Text
Option Explicit On
Option Infer Off 
Option Strict On

Public Class frmSplash

    Private Sub frmSplash_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Static keeps its value across activations, so the scan runs only once.
        Static activatedOnce As Boolean = True
        If activatedOnce Then
            activatedOnce = False
            ' Lets the splash paint before the blocking scan starts.
            Application.DoEvents()
            ScanPorts()
            RemoveHandler clsLsDevices.PortScanning, AddressOf gLsDevices__PortScanning
            'CLOSE FORM!!!
            Me.Close()
        End If
    End Sub

    Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblProgress.Text = String.Empty
    End Sub

    Private Sub gLsDevices__PortScanning(ByVal portName As String, ByVal baudrate As UInt32)
        lblProgress.Text = String.Format("Scanning {0}, Baud: {1}...", portName, baudrate.ToString)
        Application.DoEvents()
        ' Each progress report adds a 100 ms pause to the scan.
        Threading.Thread.Sleep(100)
    End Sub

    Private Sub ScanPorts()
        AddHandler clsLsDevices.PortScanning, AddressOf gLsDevices__PortScanning
        gLsDevices_ = clsLsDevices.Instance

        Try
            ' Retry rescans the ports; cancel leaves with the list still empty.
            While gLsDevices_.Count = 0
                Select Case MsgBox("No loadcells or interfaces detected. Please check your device setup.", MsgBoxStyle.Critical Or MsgBoxStyle.RetryCancel)
                    Case MsgBoxResult.Retry
                        gLsDevices_.RefreshPortList()
                    Case Else
                        Exit Sub
                End Select
            End While
        Catch ex As Exception
            MsgBox("Fatal error encountered. Program aborting..." & vbCrLf & ex.Message)
        End Try
    End Sub

End Class
