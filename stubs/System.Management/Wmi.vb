' Stand-in for Windows' WMI (System.Management), which Mono does not implement. It holds only
' what clsLsDevices calls, and answers from a device table instead of Windows' device manager:
' the text file DeviceTable.txt in the folder the program runs in, one row per port, its fields
' separated by tabs: WMI class (Win32_SerialPort or Win32_PnPEntity), DeviceID, PNPDeviceID and
' Caption. The device stand-ins' script, stubs/device.sh, adds and removes the rows.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ObjectQuery
        Friend ReadOnly QueryString As String

        Public Sub New(ByVal query As String)
            QueryString = query
        End Sub
    End Class

    Public Class ManagementScope
    End Class

    Public Class PropertyData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Properties by name, in any letter case, as in WMI.
    ''' </summary>
    Public Class PropertyDataCollection
        Inherits KeyedCollection(Of String, PropertyData)

        Friend Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As PropertyData) As String
            Return item.Name
        End Function
    End Class

    Public Class ManagementBaseObject
        Public ReadOnly Property Properties As New PropertyDataCollection

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One row of the device table.
    ''' </summary>
    Public Class ManagementObject
        Inherits ManagementBaseObject

        Friend Sub New(ByVal row As String)
            Dim fields() As String = row.Split(ControlChars.Tab)
            Properties.Add(New PropertyData("DeviceID", fields(1)))
            Properties.Add(New PropertyData("PNPDeviceID", fields(2)))
            Properties.Add(New PropertyData("Caption", fields(3)))
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query_ As ObjectQuery

        Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery)
            query_ = query
        End Sub

        ''' <summary>
        ''' The rows of the query's class (SELECT * FROM class).
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Return DeviceTable.Rows(query_.QueryString).ConvertAll(Function(row) New ManagementObject(row))
        End Function
    End Class

    Public Class EventArrivedEventArgs
        Inherits EventArgs

        Public ReadOnly Property NewEvent As New ManagementBaseObject
    End Class

    Public Delegate Sub EventArrivedEventHandler(ByVal sender As Object, ByVal e As EventArrivedEventArgs)

    ''' <summary>
    ''' Answers "SELECT * FROM __InstanceCreationEvent (or __InstanceDeletionEvent) WITHIN s
    ''' WHERE TargetInstance ISA 'class'": from Start to Stop it reads the device table every s
    ''' seconds, on a thread of its own, and raises EventArrived for each row of the class that
    ''' has appeared (or gone), with the row as NewEvent("TargetInstance").
    ''' </summary>
    Public Class ManagementEventWatcher
        Private ReadOnly query_ As String
        Private watching_ As Boolean

        Public Event EventArrived As EventArrivedEventHandler

        Public Sub New(ByVal query As String)
            query_ = query
        End Sub

        Public Sub Start()
            Dim within As Match = Regex.Match(query_, "WITHIN\s+(\d+)")
            Dim period As Integer = If(within.Success, CInt(within.Groups(1).Value), 1) * 1000
            Dim creation As Boolean = query_.Contains("__InstanceCreationEvent")
            Dim before As List(Of String) = DeviceTable.Rows(query_)
            watching_ = True
            Dim watcher As New Thread(
                Sub()
                    Do
                        Thread.Sleep(period)
                        If Not watching_ Then Exit Do
                        Dim now As List(Of String) = DeviceTable.Rows(query_)
                        Dim changed As List(Of String) = If(creation, now.Except(before), before.Except(now)).ToList
                        before = now
                        For Each row As String In changed
                            Dim e As New EventArrivedEventArgs
                            e.NewEvent.Properties.Add(New PropertyData("TargetInstance", New ManagementObject(row)))
                            RaiseEvent EventArrived(Me, e)
                        Next
                    Loop
                End Sub)
            watcher.IsBackground = True
            watcher.Start()
        End Sub

        Public Sub [Stop]()
            watching_ = False
        End Sub
    End Class

    Friend Module DeviceTable
        ''' <summary>
        ''' The rows whose class is the query's: the class after ISA, or else after FROM.
        ''' </summary>
        Public Function Rows(ByVal query As String) As List(Of String)
            Dim classes As MatchCollection = Regex.Matches(query, "(?:FROM|ISA)\s+'?(\w+)", RegexOptions.IgnoreCase)
            Dim wmiClass As String = classes(classes.Count - 1).Groups(1).Value
            Dim file As String = Path.Combine(Environment.CurrentDirectory, "DeviceTable.txt")
            If Not IO.File.Exists(file) Then Return New List(Of String)
            Return IO.File.ReadAllLines(file).Where(Function(row) row.Split(ControlChars.Tab).Length >= 4 AndAlso row.Split(ControlChars.Tab)(0) = wmiClass).ToList
        End Function
    End Module
End Namespace
