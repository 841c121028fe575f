Option Compare Text
Imports System.Drawing
Imports System.Threading
Imports System.Reflection
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Text.RegularExpressions

Friend Module AuxFunctions
    Public Structure PortStructure
        Public portName As String
        Public sensorName As String
    End Structure

    Public Sub FlashControl(ByVal ctl As Control)
        Dim originalColor As Color

        Try
            originalColor = ctl.BackColor
            My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Beep)
            ctl.BackColor = Color.Red
            ctl.Refresh()
            ' Sleep stops message handling, so Refresh forces each colour to paint. The flash
            ' holds the calling thread for about 900 ms.
            System.Threading.Thread.Sleep(300) 'Delay 300msec
            ctl.BackColor = originalColor
            ctl.Refresh()
            System.Threading.Thread.Sleep(300) 'Delay 300msec
            ctl.BackColor = Color.Red
            ctl.Refresh()
            System.Threading.Thread.Sleep(300) 'Delay 300msec
            ctl.BackColor = originalColor
            ctl.Focus()
        Catch ex As Exception
            'Ignore flashing control, don't throw an exception to avoid dialogs popping up
        End Try
    End Sub

    Public Sub Pause(ByVal millisecondsTimeout As Integer)
        Dim initTime As DateTime
        Dim endTime As DateTime
        Dim diffTime As TimeSpan

        initTime = DateTime.Now
        ' Busy-waits on the wall clock and processes no messages. A zero or negative timeout
        ' returns after one pass.
        Do
            endTime = DateTime.Now
            diffTime = endTime - initTime
        Loop While diffTime.TotalMilliseconds < millisecondsTimeout
    End Sub

    Public Function GetAppPath() As String
        Return My.Computer.FileSystem.GetParentPath(Assembly.GetExecutingAssembly.Location)
    End Function


    Public Function isMyNumeric(ByVal textToCheck As String) As Boolean
        ' Needs a fraction and an exponent with uppercase E: 1.5E+3 and -2.0E-1 match, while 15,
        ' 1.5 and 1.5e3 do not.
        Return Regex.IsMatch(textToCheck, "^-?\d+(\.\d+)(E\+?\d+|E\-?\d+)$")
    End Function



    'Transform double into IEEE754 Hex Bytes 

    Public Function DoubleToIEEE754HexString(ByVal inputValue As Double) As String

        Dim arIEE754(32) As Int64
        Dim sIEE754 As String = ""
        Dim sHexIEE754 As String
        Dim sign As Int16
        Dim exponent As Int64
        Dim exponentFIX As Int16
        Dim realValueAndMantissa As Double
        Dim i As Int64
        Dim j As Int64

        ' Zero has no logarithm; it is all zero bits, as in IEEE 754.
        If inputValue = 0 Then Return "0000000000"
        sign = IIf(inputValue <= 0, 0, 1)   'Sign is 0 for values <= 0 and 1 for positive values
        inputValue = Math.Abs(inputValue)   'Get Absolute Value of Decimal Measurement 

        ' Example: 10 gives log2 = 3.32, so exponent 3 and exponentFIX 130, hex 82.
        exponent = Int(Math.Log(inputValue) / Math.Log(2))    'Gets the exponent of 2**exp as the 0,1,2,3.... value. This is originally represented as 127+exp in binary inside the IEE754 standard
        exponentFIX = exponent + 127    'Stores the CONSTANT 127+exponent to identify the exponent of the number as 2*exp INSIDE the IEE754 standard

        If exponent > (Math.Log(inputValue) / Math.Log(2)) Then exponent -= 1 'Correct 1 bit if necessary in exponent VALUE
        realValueAndMantissa = inputValue / (2 ^ exponent) 'Calculates Real Number Value + mantissa taking 1 as the Real Value and the rest of the REAL dec Value as the mantissa (0 < mantissa < 1 decimal)
        For i = 0 To 31
            ' Greedy binary expansion: bit i is worth 2^-i, so bit 0 is the 1 and bits 1 to 31 are
            ' the fraction.
            If realValueAndMantissa >= 2 ^ (-i) Then arIEE754(i) = 1 Else arIEE754(i) = 0
            realValueAndMantissa -= arIEE754(i) * (2 ^ (-i))
        Next
        ' Bit 0 holds the leading 1 of the 1.x value; it is overwritten with the sign because the
        ' decoder adds that 1 back. For 10, 1.25 gives bits 1,0,1, and the sign 0 makes the hex
        ' 20000000.
        arIEE754(0) = IIf(sign = 0, 1, 0)   'The first bit holds the sign: 1 for values <= 0, 0 for positive values

        'Assign to binary string the value of the 32 binary bit of IEEE754
        'IEE754 binary structure 32 bit = b31b30b29b28.b27b26...b1b0
        sIEE754 = arIEE754(0)   'Bits 31, 30, 29 and 28
        For i = 1 To 3 : sIEE754 &= arIEE754(i) : Next
        For i = 1 To 7
            For j = 0 To 3
                sIEE754 &= arIEE754((i * 4) + j)
            Next
        Next

        'Get Hexadecimal (it starts with the exponent). Then place the IEE754 binary string into HEX value, 4 bits at a time.
        sHexIEE754 = ""
        For i = 0 To 7
            ' Each 4-bit group is parsed as base 2, so Hex yields exactly one digit.
            sHexIEE754 += Hex(Convert.ToInt32(Mid(sIEE754, (4 * i) + 1, 4), 2))
        Next
        ' The exponent digits come first, so 10 encodes to 8220000000. Hex gives two digits only
        ' while exponentFIX is 16 to 255.
        Return Hex(exponentFIX) & sHexIEE754

    End Function

    Private Function HexToBin(ByVal hexLetter As Char) As String

        Select Case hexLetter
            Case "F"c
                Return "1111"
            Case "E"c
                Return "1110"
            Case "D"c
                Return "1101"
            Case "C"c
                Return "1100"
            Case "B"c
                Return "1011"
            Case "A"c
                Return "1010"
            Case "9"c
                Return "1001"
            Case "8"c
                Return "1000"
            Case "7"c
                Return "0111"
            Case "6"c
                Return "0110"
            Case "5"c
                Return "0101"
            Case "4"c
                Return "0100"
            Case "3"c
                Return "0011"
            Case "2"c
                Return "0010"
            Case "1"c
                Return "0001"
            Case "0"c
                Return "0000"
            Case Else
                Return String.Empty
        End Select

    End Function

    'Transform 8 Hex digit data into a Decimal Double Value. Exponent 2 Hex + LSB (so that NOT ONLY 3 Hexa digits)
    Public Function IEEEDecimalToDouble(ByVal inputHex As String) As Double
        Dim exponentDecimal As Integer
        Dim realValuePlusMantissaToFloat As Double 'It gets a IEEE754 HEX (4 bytes = 8 HEX digits) into its FLOAT value
        Dim inputHexMinusExponent As String
        Dim inputHexMinusExponentBin As String
        Dim sign As Int16

        'First get exponent 
        exponentDecimal = Convert.ToInt32(inputHex.Substring(0, 2), 16)
        exponentDecimal -= 127

        'Then, Get Decimal Value of INTEGER REAL VALUE + MANTISSA

        inputHexMinusExponent = inputHex.Substring(2)
        inputHexMinusExponentBin = String.Empty
        For i As Byte = 0 To inputHexMinusExponent.Length - 1
            inputHexMinusExponentBin += HexToBin(inputHexMinusExponent.Substring(i, 1))
        Next

        'The first bit is the sign bit
        If inputHexMinusExponentBin.Substring(0, 1) = "1" Then
            Mid(inputHexMinusExponentBin, 1, 1) = "0"
            sign = -1
        Else
            sign = 1
        End If

        'Not include the first bit (the sign)
        realValuePlusMantissaToFloat = 0
        For i As Byte = 0 To inputHexMinusExponentBin.Length - 1
            If inputHexMinusExponentBin.Substring(i, 1) = "1" Then
                ' Bit 0 is 0 here in both branches, so only bits 1 onward add 2^-i. For 20000000
                ' the sum is 0.25.
                realValuePlusMantissaToFloat += 1 / (2 ^ i)
            End If
        Next

        ' Both branches give sign * (1 + fraction) * 2^exponent, so 3 and 0.25 give 10.
        If exponentDecimal > 0 Then
            Return (2 ^ exponentDecimal) * (1 + realValuePlusMantissaToFloat) * sign
        Else
            Return sign * (1 + realValuePlusMantissaToFloat) / (2 ^ Math.Abs(exponentDecimal))
        End If

    End Function


    'Convert Load in Pounds into Current Load Units
    Public Function ConvertLbIntoCurrentUnits(ByVal currentUnits As String, ByVal loadInLb As Double) As Double
        ' Option Compare Text makes these cases ignore letter case. Any other unit, including lb,
        ' is returned unchanged. 1 lb = 0.453592 kg = 4.44822 N.
        Select Case currentUnits
            Case "kg"
                Return loadInLb * 0.453592
            Case "N"
                Return loadInLb * 4.44822
            Case "kN"
                Return loadInLb * 0.00444822
            Case Else
                Return loadInLb
        End Select
    End Function

    'Convert Load in Current Load Units into Pounds
    Public Function ConvertCurrentUnitsIntoLbs(ByVal currentUnits As String, ByVal load As Double) As Double
        Select Case currentUnits
            Case "kg"
                Return load / 0.453592
            Case "N"
                Return load / 4.44822
            Case "kN"
                Return load / 0.00444822
            Case Else
                Return load
        End Select
    End Function

    Public Sub SetToolTip(ByVal ctl As Control, ByVal tip As String)
        Dim myToolTip As ToolTip = New ToolTip()
        myToolTip.IsBalloon = True
        myToolTip.SetToolTip(ctl, tip)
    End Sub

End Module
