Imports System.IO

''' <summary>
''' The rules under the sensors and the program: moving averages, units, curve fits and the ini file.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub MovingAverage_AveragesTheLastNValues_OrAllWhileFewer_UntilReset()
        Dim average As New clsMovingAverage(3)
        ' With no value yet, the average is 0.
        Assert.Equal(0.0, average.Average)
        average.NewValue(3)
        average.NewValue(6)
        ' Fewer than three values are averaged over the ones present: (3 + 6) / 2 = 4.5.
        Assert.Equal(4.5, average.Average)
        average.NewValue(9)
        average.NewValue(30)
        ' The window holds the last three values, so 3 drops out: (6 + 9 + 30) / 3 = 15.
        Assert.Equal(15.0, average.Average)
        average.Reset()
        average.NewValue(8)
        ' Reset empties the window, so 8 alone averages to 8.
        Assert.Equal(8.0, average.Average)
    End Sub

    <Fact>
    Public Sub Units_NameTheDevicesUnits_AndConvertThroughPounds()
        Assert.Equal(clsUnits.ENUM_UNITS.POUNDS, clsUnits.GetUnitNumber("mLB"))
        ' The trailing space in "KG " still maps to kilograms.
        Assert.Equal(clsUnits.ENUM_UNITS.KILOGRAMS, clsUnits.GetUnitNumber("KG "))
        Assert.Equal(clsUnits.ENUM_UNITS.KILONEWTONS, clsUnits.GetUnitNumber("KN"))
        ' Naming a unit and reading the name back returns the same unit.
        Assert.Equal(clsUnits.ENUM_UNITS.NEWTONS, clsUnits.GetUnitNumber(clsUnits.GetUnitString(clsUnits.ENUM_UNITS.NEWTONS)))
        ' With output units at their default of pounds, the one-argument call returns 12.5
        ' unchanged.
        Assert.Equal(12.5, clsUnits.ConvertToOutputUnits(12.5))
        ' 4.53592 kg is 10 lb, checked to nine decimal places.
        Assert.Equal(10.0, clsUnits.ConvertToOutputUnits(clsUnits.ENUM_UNITS.KILOGRAMS, 4.53592), 9)
        ' 0.00444822 kN is 4.44822 N, which is 1 lb.
        Assert.Equal(1.0, clsUnits.ConvertToOutputUnits(clsUnits.ENUM_UNITS.KILONEWTONS, 0.00444822), 9)
        ' OutputUnits is shared, so the Finally restores POUNDS, which other tests' conversions
        ' assume.
        clsUnits.OutputUnits = clsUnits.ENUM_UNITS.NEWTONS
        Try
            ' 4.44822 kN in newtons is 4448.22.
            Assert.Equal(4448.22, clsUnits.ConvertToOutputUnits(clsUnits.ENUM_UNITS.KILONEWTONS, 4.44822), 6)
        Finally
            clsUnits.OutputUnits = clsUnits.ENUM_UNITS.POUNDS
        End Try
    End Sub

    ''' <summary>
    ''' Fits every point given, since the count passed is the array's length.
    ''' </summary>
    Private Shared Function Fitted(ByVal x() As Double, ByVal y() As Double, ByVal type As CurveFit.FitType) As CurveFit
        Dim fit As New CurveFit(x, y, x.Length)
        fit.Fit(type)
        Return fit
    End Function

    <Fact>
    Public Sub CurveFit_GivesExactCoefficientsForExactData_OfEachDegree()
        Dim x() As Double = {100000, 250000, 400000, 600000, 900000}
        ' The data follows -5 + 2E-4 c - 3E-10 c^2 + 2E-16 c^3 exactly, so the cubic fit must
        ' return these coefficients with r-squared 1.
        Dim cubic As CurveFit = Fitted(x, x.Select(Function(c) -5 + 0.0002 * c - 0.0000000003 * c ^ 2 + 2.0E-16 * c ^ 3).ToArray, CurveFit.FitType.Cubic)
        Assert.Equal(-5.0, cubic.Coeff(0), 6)
        Assert.Equal(0.0002, cubic.Coeff(1), 12)
        ' The tiny coefficients are scaled up first, so the precision argument compares meaningful
        ' digits.
        Assert.Equal(-0.3, cubic.Coeff(2) * 1000000000.0, 9)
        Assert.Equal(2.0, cubic.Coeff(3) * 1.0E+16, 9)
        Assert.Equal(1.0, cubic.rsquared, 9)

        Dim quadratic As CurveFit = Fitted(x, x.Select(Function(c) 1 + 0.001 * c + 0.00000001 * c ^ 2).ToArray, CurveFit.FitType.Quadratic)
        ' A quadratic fit leaves the cubic coefficient at 0. Rounding to nine places absorbs
        ' floating-point error.
        Assert.Equal({1.0, 0.001, 0.00000001, 0.0}, Enumerable.Range(0, 4).Select(Function(k) Math.Round(quadratic.Coeff(k), 9)))
        Assert.Equal(1.0, quadratic.rsquared, 9)
    End Sub

    <Fact>
    Public Sub CurveFit_TwoPointPassesTheEnds_WhereLinearFitsLeastSquares()
        Dim x() As Double = {0, 1, 2, 3}
        Dim y() As Double = {1, 4, 4, 7}
        Dim twoPoint As CurveFit = Fitted(x, y, CurveFit.FitType.TwoPoint)
        ' Two-point uses only the ends, (0, 1) and (3, 7): slope 6 / 3 = 2 and intercept 1. The
        ' middle points are ignored.
        Assert.Equal({1.0, 2.0, 0.0, 0.0}, Enumerable.Range(0, 4).Select(Function(k) twoPoint.Coeff(k)))
        Dim linear As CurveFit = Fitted(x, y, CurveFit.FitType.Linear)
        ' Least squares: the means are 1.5 and 4, Sxy = 9 and Sxx = 5, so the slope is 1.8 and the
        ' intercept is 4 - 1.8 * 1.5 = 1.3.
        Assert.Equal(1.3, linear.Coeff(0), 9)
        Assert.Equal(1.8, linear.Coeff(1), 9)
        Assert.Equal(0.0, linear.Coeff(2))
        ' The line predicts 1.3, 3.1, 4.9 and 6.7. The squared residuals sum to 1.8 and the total
        ' sum of squares is 18, so r-squared is 0.9.
        Assert.Equal(1 - 1.8 / 18, linear.rsquared, 9)
    End Sub

    <Fact>
    Public Sub Ieee754Hex_HoldsTheExponentAndTheSignedMantissa_AndReadsBack()
        ' Each value becomes a ten-digit hex string. -2.5 must read back exactly, and zero gives
        ' all zeros.
        Assert.Equal("8220000000", DoubleToIEEE754HexString(10))
        Assert.Equal(-2.5, IEEEDecimalToDouble(DoubleToIEEE754HexString(-2.5)))
        Assert.Equal("0000000000", DoubleToIEEE754HexString(0))
    End Sub

    <Fact>
    Public Sub IniFile_GivesDefaultsForWhatIsMissing_AndWritesSectionsAndKeys()
        ' Deleting the file means every read below starts from the default.
        File.Delete(Path.Combine(GetAppPath(), "LoadVUE.ini"))
        Dim ini As New LvIniFile
        ini.Section = "UsbDirectOptions"
        ' A missing key returns the default it was given.
        Assert.Equal(7, ini.GetInteger("OperateReadingsToAverage", 7))
        ini.WriteInteger("OperateReadingsToAverage", 4)
        ' The value keeps its own "=", which reads back whole below.
        ini.WriteString("Name", "a=b")
        ini.Section = "Other"
        Assert.Equal("none", ini.GetString("Name", "none"))
        Assert.Equal(2.5, ini.GetDouble("Ratio", 2.5))
        ini.WriteString("Ratio", "0.125")
        ' Key look-ups ignore case: "ratio" finds "Ratio".
        Assert.Equal(0.125, ini.GetDouble("ratio", 0))
        ini.Section = "usbdirectoptions"
        ' Section names ignore case too, so this overwrites the existing key; the file keeps the
        ' section's first spelling.
        ini.WriteInteger("OperateReadingsToAverage", 5)
        Assert.Equal(5, ini.GetInteger("operatereadingstoaverage", 7))
        Assert.Equal("a=b", ini.GetString("Name", ""))
        ' The file keeps sections and keys in the order they were first written, with the 4
        ' overwritten by 5.
        Assert.Equal({"[UsbDirectOptions]", "OperateReadingsToAverage=5", "Name=a=b", "[Other]", "Ratio=0.125"},
                     File.ReadAllLines(Path.Combine(GetAppPath(), "LoadVUE.ini")))
    End Sub
End Class
