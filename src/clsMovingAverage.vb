Option Compare Text

''' <summary>
''' Moving average of the last n values given to NewValue; of all of them while there are fewer
''' than n. Reset forgets every value.
''' </summary>
Public Class clsMovingAverage
    Private ReadOnly values_ As New Queue(Of Double)
    Private ReadOnly size_ As Integer

    Public Sub New(ByVal n As Integer)
        size_ = Math.Max(n, 1)
    End Sub

    Public Sub NewValue(ByVal value As Double)
        values_.Enqueue(value)
        If values_.Count > size_ Then values_.Dequeue()
    End Sub

    ''' <summary>
    ''' 0 while no value has been given.
    ''' </summary>
    Public ReadOnly Property Average() As Double
        Get
            If values_.Count = 0 Then Return 0
            Return values_.Average()
        End Get
    End Property

    Public Sub Reset()
        values_.Clear()
    End Sub
End Class
