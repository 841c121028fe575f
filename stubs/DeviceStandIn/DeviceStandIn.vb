' Stand-in for a load cell device, as these machines have none: plays one iLoad, FCM, DS3000 or
' DS2500 on its standard input and output, which stubs/device.sh joins to a pseudo-terminal
' named COMn. It answers the commands that LoadVUE's classes send, in the form they read.
'   DeviceStandIn MODEL LOAD [LOAD ...]
' MODEL is iload, fcm, ds3000 or ds2500. The loads are raw: mLB for the iLoad and the interfaces,
' lb for the FCM. The iLoad and the FCM give them in turn, one a reading; an interface has a
' channel for each (at most four) and gives channel c the load c mod the number of loads, its
' status being 1 for the channels that have a load of their own and 0 for the others. An FCM load
' written with a ! after it, as 7.25!, is a reply that stops before its line end.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Globalization

Module DeviceStandIn
    Private model_ As String
    Private ReadOnly loads_ As New List(Of Double)
    Private ReadOnly cut_ As New List(Of Boolean)
    Private turn_ As Integer
    Private ReadOnly offsets_(3) As Double
    Private serialNo_ As String
    Private partNo_ As String = ""
    Private units_ As String
    Private capacity_ As String = "50"
    Private ReadOnly coefficients_ As New Dictionary(Of String, String) From {{"A", "0"}, {"B", "1"}, {"C", "0"}}
    Private output_ As Stream
    Private lastCommand_ As DateTime
    Private streaming_ As Boolean

    Sub Main(ByVal args() As String)
        model_ = args(0)
        For Each load As String In args.Skip(1)
            loads_.Add(Double.Parse(load.TrimEnd("!"c), CultureInfo.InvariantCulture))
            cut_.Add(load.EndsWith("!"))
        Next
        If loads_.Count = 0 Then loads_.Add(0) : cut_.Add(False)
        serialNo_ = model_.ToUpper & "-1001"
        units_ = If(model_ = "iload", "mLB", If(model_ = "fcm", "KG", "LB"))
        output_ = Console.OpenStandardOutput()

        Dim input As Stream = Console.OpenStandardInput()
        Dim command As New Text.StringBuilder
        Do
            Dim b As Integer = input.ReadByte()
            If b < 0 Then Exit Do
            If b = 13 Then
                lastCommand_ = Now
                Dim reply As String = Answer(command.ToString.Trim)
                If reply IsNot Nothing Then Send(reply)
                command.Clear()
            ElseIf b <> 10 Then
                command.Append(ChrW(b))
            End If
        Loop
    End Sub

    Private Sub Send(ByVal line As String, Optional ByVal ending As String = vbCrLf)
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(line & ending)
        SyncLock output_
            output_.Write(bytes, 0, bytes.Length)
            output_.Flush()
        End SyncLock
    End Sub

    Private Function Answer(ByVal command As String) As String
        Dim word As String = command.Split(" "c)(0)
        Dim value As String = command.Substring(word.Length).Trim
        Select Case word
            Case ""
                Return If(model_ = "iload", "E", If(model_ = "fcm", "A", model_.ToUpper))
            Case "MODEL"
                Return If(model_ = "fcm", "FCMX6", model_.ToUpper)
            Case "ID", "SS1", "CS1"
                If value <> "" Then serialNo_ = value : Return "OK"
                Return serialNo_
            Case "SS0", "CS0"
                If value <> "" Then partNo_ = value : Return "OK"
                Return partNo_
            Case "LC", "SLC", "CLC"
                If value <> "" Then capacity_ = value : Return "OK"
                Return capacity_
            Case "UNIT", "UNITS"
                If value = "" Then Return units_
                units_ = value
                Return If(model_ = "ds2500", "UNITS CHANGED TO " & value, "OK")
            Case "SQA", "SQB", "SQC"
                Return coefficients_(word.Substring(2))
            Case "CQA", "CQB", "CQC"
                coefficients_(word.Substring(2)) = value
                Return "OK"
            Case "CT0", "TARE"
                For c As Integer = 0 To 3
                    offsets_(c) = ChannelLoad(If(model_.StartsWith("ds"), c, turn_))
                Next
                Return If(model_ = "fcm", "Unit Tared", "OK")
            Case "W", "o0W1"
                Dim load As Double = loads_(turn_ Mod loads_.Count) - offsets_(0)
                Dim cut As Boolean = cut_(turn_ Mod loads_.Count)
                turn_ += 1
                If model_ = "fcm" Then
                    Dim reply As String = String.Format(CultureInfo.InvariantCulture, "{0,8:0.00} {1}", ConvertCurrentUnits(load), units_)
                    If Not cut Then Return reply
                    Send(reply, "")
                    Return Nothing
                End If
                Return load.ToString(CultureInfo.InvariantCulture)
            Case "S", "o0S1", "R"
                If model_.StartsWith("ds") Then Return Channels(False)
                Dim counts As Double = loads_(turn_ Mod loads_.Count)
                turn_ += 1
                Return counts.ToString(CultureInfo.InvariantCulture) & If(model_ = "iload", " 0 0 2150", " 0 0 0")
            Case "SST"
                If Not streaming_ Then
                    streaming_ = True
                    Dim streamer As New Thread(AddressOf Stream)
                    streamer.IsBackground = True
                    streamer.Start()
                End If
                Return Nothing
            Case "O0X1"
                Return String.Join(",", Enumerable.Range(0, 4).Select(Function(c) If(c < loads_.Count, "1", "0")))
            Case Else
                Return If(model_ = "iload", "E", "??")
        End Select
    End Function

    Private Function ChannelLoad(ByVal c As Integer) As Double
        Return loads_(c Mod loads_.Count)
    End Function

    ' One reading of the four channels, tared or raw.
    Private Function Channels(ByVal tared As Boolean) As String
        Return String.Join(" ", Enumerable.Range(0, 4).Select(Function(c) (ChannelLoad(c) - If(tared, offsets_(c), 0)).ToString(CultureInfo.InvariantCulture)))
    End Function

    ' An FCM gives its loads in the units it is set to.
    Private Function ConvertCurrentUnits(ByVal lb As Double) As Double
        Select Case units_
            Case "KG" : Return lb * 0.453592
            Case "N" : Return lb * 4.44822
            Case "KN" : Return lb * 0.00444822
            Case Else : Return lb
        End Select
    End Function

    ' After SST an interface sends a reading every 100 ms, until no command has come for 5 s.
    Private Sub Stream()
        Do While (Now - lastCommand_).TotalSeconds < 5
            Send(Channels(True))
            Thread.Sleep(100)
        Loop
        streaming_ = False
    End Sub
End Module
