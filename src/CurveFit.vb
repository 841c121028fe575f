Option Compare Text

''' <summary>
''' Fits loads y to counts x over the first n points. Coeff(k), k = 0 to 3, is the coefficient of
''' x^k, and the terms above the fit's degree are 0.
''' </summary>
Public Class CurveFit
    ''' <summary>
    ''' TwoPoint is the line through the first and the last point; the others are least squares
    ''' polynomials whose degree is the enum's value.
    ''' </summary>
    Public Enum FitType
        TwoPoint
        Linear
        Quadratic
        Cubic
    End Enum

    Private ReadOnly x_() As Double
    Private ReadOnly y_() As Double
    Private ReadOnly n_ As Integer
    Private ReadOnly coeff_(3) As Double
    Private rSquared_ As Double

    Public Sub New(ByVal x() As Double, ByVal y() As Double, ByVal n As Integer)
        x_ = x
        y_ = y
        n_ = n
    End Sub

    Public ReadOnly Property Coeff(ByVal k As Integer) As Double
        Get
            Return coeff_(k)
        End Get
    End Property

    ''' <summary>
    ''' Coefficient of determination of the last Fit: 1 when the curve passes through every point.
    ''' </summary>
    Public ReadOnly Property rsquared() As Double
        Get
            Return rSquared_
        End Get
    End Property

    Public Sub Fit(ByVal type As FitType)
        Dim i, j, k, r As Integer
        Array.Clear(coeff_, 0, coeff_.Length)

        If type = FitType.TwoPoint Then
            coeff_(1) = (y_(n_ - 1) - y_(0)) / (x_(n_ - 1) - x_(0))
            coeff_(0) = y_(0) - coeff_(1) * x_(0)
        Else
            ' The normal equations are built in t = x / scale, so that the powers of large counts
            ' stay near 1, and solved by Gauss-Jordan elimination with partial pivoting.
            Dim m As Integer = CInt(type) + 1
            Dim scale As Double = 0
            For i = 0 To n_ - 1
                scale = Math.Max(scale, Math.Abs(x_(i)))
            Next
            If scale = 0 Then scale = 1
            Dim a(m - 1, m) As Double
            For i = 0 To n_ - 1
                Dim t As Double = x_(i) / scale
                For r = 0 To m - 1
                    For j = 0 To m - 1
                        a(r, j) += t ^ (r + j)
                    Next
                    a(r, m) += y_(i) * t ^ r
                Next
            Next
            For k = 0 To m - 1
                Dim pivot As Integer = k
                For r = k + 1 To m - 1
                    If Math.Abs(a(r, k)) > Math.Abs(a(pivot, k)) Then pivot = r
                Next
                For j = 0 To m
                    Dim swap As Double = a(k, j)
                    a(k, j) = a(pivot, j)
                    a(pivot, j) = swap
                Next
                For r = 0 To m - 1
                    If r <> k Then
                        Dim f As Double = a(r, k) / a(k, k)
                        For j = k To m
                            a(r, j) -= f * a(k, j)
                        Next
                    End If
                Next
            Next
            For k = 0 To m - 1
                coeff_(k) = a(k, m) / a(k, k) / scale ^ k
            Next
        End If

        Dim mean, ssTotal, ssResidual As Double
        For i = 0 To n_ - 1
            mean += y_(i) / n_
        Next
        For i = 0 To n_ - 1
            Dim c As Double = x_(i)
            ssTotal += (y_(i) - mean) ^ 2
            ssResidual += (y_(i) - (coeff_(0) + c * (coeff_(1) + c * (coeff_(2) + c * coeff_(3))))) ^ 2
        Next
        rSquared_ = 1 - ssResidual / ssTotal
    End Sub
End Class
