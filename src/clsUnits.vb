Option Compare Text

''' <summary>
''' Load units of the devices and of the program's output. A load is turned into the output
''' units through pounds, with AuxFunctions' ConvertCurrentUnitsIntoLbs and
''' ConvertLbIntoCurrentUnits.
''' </summary>
Public Class clsUnits
    Public Enum ENUM_UNITS
        POUNDS
        KILOGRAMS
        NEWTONS
        KILONEWTONS
    End Enum

    ' The name of each unit, in the order of ENUM_UNITS, as AuxFunctions' conversions know it.
    Private Shared ReadOnly unitStrings_() As String = {"lb", "kg", "N", "kN"}

    ''' <summary>
    ''' The units that ConvertToOutputUnits gives.
    ''' </summary>
    Public Shared OutputUnits As ENUM_UNITS = ENUM_UNITS.POUNDS

    ''' <summary>
    ''' The unit of a device's answer to UNIT or UNITS, in any letter case. Any other answer,
    ''' such as LB or an iLoad's mLB, is pounds.
    ''' </summary>
    Public Shared Function GetUnitNumber(ByVal unitText As String) As ENUM_UNITS
        For u As Integer = 0 To unitStrings_.Length - 1
            If unitText.Trim = unitStrings_(u) Then Return CType(u, ENUM_UNITS)
        Next
        Return ENUM_UNITS.POUNDS
    End Function

    Public Shared Function GetUnitString(ByVal units As ENUM_UNITS) As String
        Return unitStrings_(units)
    End Function

    Public Shared Function ConvertToOutputUnits(ByVal lbValue As Double) As Double
        Return ConvertLbIntoCurrentUnits(GetUnitString(OutputUnits), lbValue)
    End Function

    Public Shared Function ConvertToOutputUnits(ByVal units As ENUM_UNITS, ByVal value As Double) As Double
        Return ConvertToOutputUnits(ConvertCurrentUnitsIntoLbs(GetUnitString(units), value))
    End Function
End Class
