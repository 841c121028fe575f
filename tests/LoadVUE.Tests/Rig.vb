Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the stand-in devices, the launcher's DataReceived pump, the ini file,
''' a fresh device list and the program run on a thread of its own, as the launcher runs it.
''' </summary>
Friend Module Rig
    Private ReadOnly pumped_ As New ConcurrentBag(Of Object)
    Private program_ As Thread

    Sub New()
        ' The launcher's pump, for the program's device list and for the devices that tests make.
        Launcher.DataReceivedPump.Start(Function() pumped_.Concat(If(ModuleLvMain.gLsDevices_, Enumerable.Empty(Of clsLsDevice))))
        ' A message box that no test answers is closed after 20 s, so that no test waits forever.
        Dim watchdog As New Thread(
            Sub()
                Dim seen As New Dictionary(Of Form, Integer)
                Do
                    Thread.Sleep(1000)
                    For Each box As Form In OpenForms().Where(Function(f) f.GetType.Name = "MessageBoxForm")
                        seen(box) = If(seen.ContainsKey(box), seen(box), 0) + 1
                        If seen(box) = 20 Then Answer(box, DialogResult.Cancel)
                    Next
                Loop
            End Sub)
        watchdog.IsBackground = True
        watchdog.Start()
    End Sub

    Public Function Pump(Of T)(ByVal device As T) As T
        pumped_.Add(device)
        Return device
    End Function

    Public Sub WriteIni(ByVal text As String)
        File.WriteAllText(Path.Combine(GetAppPath(), "LoadVUE.ini"), text)
    End Sub

    ''' <summary>
    ''' Closes what a failed test left open and waits for its program to end, then stops the
    ''' watchers of the device list and forgets it, so that Instance scans anew.
    ''' </summary>
    Public Sub NewDeviceList()
        Array.ForEach(OpenForms(), Sub(f) f.BeginInvoke(New Action(AddressOf f.Close)))
        Until(Function() OpenForms().Length = 0)
        If program_ IsNot Nothing Then program_.Join(20000)
        Dim instance As FieldInfo = GetType(clsLsDevices).GetField("instance_", BindingFlags.NonPublic Or BindingFlags.Static)
        If instance.GetValue(Nothing) IsNot Nothing Then CType(instance.GetValue(Nothing), clsLsDevices).DestroyWatchers()
        instance.SetValue(Nothing, Nothing)
        ModuleLvMain.gLsDevices_ = Nothing
    End Sub

    Public Function Until(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function OpenForms() As Form()
        Try
            Return Application.OpenForms.Cast(Of Form).ToArray
        Catch ex As InvalidOperationException
            Return {}
        End Try
    End Function

    Public Function OnUi(Of T)(ByVal form As Form, ByVal read As Func(Of T)) As T
        Return CType(form.Invoke(read), T)
    End Function

    Public Sub OnUi(ByVal form As Form, ByVal action As Action)
        form.Invoke(action)
    End Sub

    Public Sub Answer(ByVal box As Form, ByVal result As DialogResult)
        OnUi(box, Sub() box.DialogResult = result)
    End Sub

    ''' <summary>
    ''' The program's Sub Main, run on a thread of its own with a fresh device list, once the
    ''' windows that a failed test left open are closed.
    ''' </summary>
    Public Function StartProgram() As Thread
        NewDeviceList()
        program_ = New Thread(AddressOf ModuleLvMain.Main)
        program_.SetApartmentState(ApartmentState.STA)
        program_.IsBackground = True
        program_.Start()
        Return program_
    End Function

    Public Function WaitForm(ByVal kind As String, Optional ByVal seconds As Integer = 60) As Form
        Dim found As Form = Nothing
        Until(Function()
                  found = OpenForms().FirstOrDefault(Function(f) f.GetType.Name = kind AndAlso f.Visible)
                  Return found IsNot Nothing
              End Function, seconds)
        Return found
    End Function
End Module

''' <summary>
''' A stand-in device of stubs/device.sh on a pseudo-terminal in the tests' folder, listed in the
''' WMI stand-in's device table until it is disposed (unplugged).
''' </summary>
Friend NotInheritable Class StandIn
    Implements IDisposable

    Private ReadOnly script_ As Process

    Public Sub New(ByVal model As String, ByVal port As String, ParamArray loads() As String)
        Dim script As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "device.sh"))
        script_ = Process.Start(New ProcessStartInfo("bash", String.Join(" ", {script, model, port}.Concat(loads))) With {.UseShellExecute = False})
        Assert.True(Until(Function() File.Exists("DeviceTable.txt") AndAlso File.ReadAllText("DeviceTable.txt").Contains("(" & port & ")")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", CStr(script_.Id)).WaitForExit()
        script_.WaitForExit(10000)
    End Sub
End Class
