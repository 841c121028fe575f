' Wait cursor with a nesting count: the default cursor returns once releases balance shows, or on
' a forced release.
Option Compare Text
Option Explicit On
Option Infer Off 
Option Strict On

Module Hourglass
    Private iCount_ As Short

    Public Sub ShowHourglass()
        Cursor.Current = Cursors.WaitCursor
        iCount_ += CType(1, Short)
    End Sub

    Public Sub ReleaseHourglass(Optional ByVal force As Boolean = False)
        If force Then
            ' Force clears any count left by unbalanced calls.
            iCount_ = 0
        Else
            iCount_ -= CType(1, Short)
        End If
        If iCount_ = 0 Then
            Cursor.Current = Cursors.Default
        End If
    End Sub
End Module
