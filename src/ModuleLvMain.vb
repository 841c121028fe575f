Option Compare Text

''' <summary>
''' The start. The splash scans the ports into gLsDevices_ and closes; then the hot-plug watchers
''' start and the window of the first kind of device found runs: frmILoadFree for an iLoad, else
''' frmFcmFree for an FCM. With nothing found the program ends.
''' </summary>
Module ModuleLvMain
    Public gLsDevices_ As clsLsDevices

    ''' <summary>
    ''' [UsbDirectOptions] UseHighSpeed of the ini file, off when missing.
    ''' </summary>
    Public _gUseHighSpeed As Boolean

    Public Sub Main()
        Dim iniFile As New LvIniFile
        iniFile.Section = "UsbDirectOptions"
        _gUseHighSpeed = iniFile.GetInteger("UseHighSpeed", 0) <> 0

        Application.EnableVisualStyles()
        Application.Run(New frmSplash)
        If gLsDevices_ Is Nothing OrElse gLsDevices_.Count = 0 Then Return
        gLsDevices_.StartWatchers()

        If gLsDevices_.Any(Function(d) d.ComPortType = clsLsDevice.Enum_LsDevice.iLoad) Then
            Application.Run(New frmILoadFree)
        ElseIf gLsDevices_.Any(Function(d) d.ComPortType = clsLsDevice.Enum_LsDevice.FCM) Then
            Application.Run(New frmFcmFree)
        End If
        gLsDevices_.DestroyWatchers()
    End Sub
End Module
