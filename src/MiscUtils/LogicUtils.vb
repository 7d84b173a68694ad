' Clamps numbers to a range and compares two integers by how close they are in ratio.
Namespace MiscUtils
Public Class LogicUtils
    ''' <summary>
    ''' For example, putInRange(12, 0, 10) gives 10 and putInRange(-3, 0, 10) gives 0. The max check
    ''' comes first, so it wins when lMin &gt; lMax.
    ''' </summary>
    Public Shared Function putInRange(lnum As Integer, lMin As Integer, lMax As Integer) As Integer
        If lnum > lMax Then
            lnum = lMax
        ElseIf lnum < lMin Then
            lnum = lMin
        End If
        Return lnum
    End Function

    Public Shared Function putInRange(lnum As Double, lMin As Double, lMax As Double) As Double
        If lnum > lMax Then
            lnum = lMax
        ElseIf lnum < lMin Then
            lnum = lMin
        End If
        Return lnum
    End Function

    ''' <summary>
    ''' dRng is the lowest allowed ratio of smaller to larger. For example, 80 and 100 give 0.8, so
    ''' dRng 0.75 passes and dRng 0.85 fails.
    ''' </summary>
    Public Shared Function numbersAreWithinRange(dRng As Double, lVal1 As Integer, lVal2 As Integer) As Boolean
        If lVal1 = lVal2 Then
            Return True
        End If
        If lVal1 < lVal2 Then
            Return (lVal1 / lVal2) >= dRng
        ElseIf lVal1 > lVal2 Then
            Return (lVal2 / lVal1) >= dRng
        End If
        Return False
    End Function

    ''' <summary>
    ''' Here dRng is instead the largest allowed fractional difference: 80 and 100 set
    ''' dRangePercDiff to 0.2. Equal values return True without writing dRangePercDiff, and when the
    ''' larger value is 0 the method returns False.
    ''' </summary>
    Public Shared Function numbersAreWithinRangeWithPctDiff(dRng As Double, lVal1 As Integer, lVal2 As Integer, ByRef dRangePercDiff As Decimal) As Boolean
        Dim lmin = 0
        Dim lmax = 0
        If lVal1 = lVal2 Then
            Return True
        End If
        If lVal1 < lVal2 Then
            lmin = lVal1
            lmax = lVal2
        Else
            lmin = lVal2
            lmax = lVal1
        End If

        If lmax = 0 Then
            Return False
        End If
        dRangePercDiff = 1 - lmin / lmax

        Return dRangePercDiff <= dRng
    End Function
End Class
End Namespace
