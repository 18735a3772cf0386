Imports System.IO
Imports Xunit

Public Class RationalTests
    Private Shared Function R(db As Double) As Rational
        Return New Rational(db)
    End Function

    <Fact>
    Public Sub ProgramRunsAllIterations()
        ' Two empty input lines are supplied and all console output is captured for the Contains
        ' checks.
        Dim out As New StringWriter()
        Console.SetIn(New StringReader(vbLf & vbLf))
        Console.SetOut(out)
        GetType(Rational).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        Dim text = out.ToString()
        Assert.Contains("10000 iterations:", text)
        Assert.Contains("'Rational' type average:", text)
        ' A power within its 1e-12 tolerance passes the check.
        Dim check = GetType(Rational).Assembly.GetType("Rational.Program").GetMethod("Check")
        ' Check is reached by reflection, so any exception it throws fails the test wrapped in a
        ' TargetInvocationException.
        check.Invoke(Nothing, {2.0, 1.0, R(2.000000000001), R(1), "^"})
    End Sub

    <Fact>
    Public Sub ArithmeticIsExactWhereDoubleLoses()
        ' Doubles near 1e16 are 2 apart, so Double arithmetic would round 1e16 + 1 back to 1e16
        ' and give 0.
        Assert.Equal(1.0, (R(1.0E+16) + R(1) - R(1.0E+16)).ToDouble())
        Assert.Equal(0.1, (R(0.1) * R(3) / R(3)).ToDouble())
    End Sub

    <Fact>
    Public Sub DoubleRoundTripsExactly()
        ' Zero and the subnormals take the constructor's ex = 0 branch.
        For Each db In {-0.1, Double.Epsilon, -2.5E-310, 1.7E+308, 0.0}
            Assert.Equal(db, R(db).ToDouble())
        Next
    End Sub

    <Fact>
    Public Sub ToDoubleRoundsAsDoubleDoes()
        ' tie is half the gap between 1 and the next Double, so 1 + tie ties to even at 1.
        Dim tie = Math.ScaleB(1, -53)
        Assert.Equal(1.0 / 3, (R(1) / R(3)).ToDouble())
        Assert.Equal(1.0, (R(1) + R(tie)).ToDouble())
        Assert.Equal(1 + 3 * tie, (R(1) + R(3 * tie)).ToDouble())
        Assert.Equal(Double.PositiveInfinity, (R(1.0E+308) * R(10)).ToDouble())
        Assert.Equal(Double.NegativeInfinity, (R(-1.0E+308) * R(10)).ToDouble())
        Assert.Equal(1.0E-300 * 1.0E-10, (R(1.0E-300) * R(1.0E-10)).ToDouble())
        ' Just over half of Epsilon rounds up to it; exactly half would tie to 0.
        Assert.Equal(Double.Epsilon, (R(Double.Epsilon) * (R(0.5) + R(Math.ScaleB(1, -60)))).ToDouble())
        Assert.Equal(0.0, (R(1.0E-308) / R(1.0E+100)).ToDouble())
    End Sub

    <Fact>
    Public Sub PowerIsExactForIntegersAndCloseOtherwise()
        Assert.Equal(1024.0, (R(2) ^ R(10)).ToDouble())
        Assert.Equal(0.0016, (R(5) ^ R(-4)).ToDouble())
        Assert.Equal(Math.Pow(0.5, 1070), (R(0.5) ^ R(1070)).ToDouble())
        Assert.Equal(Math.Sqrt(2), (R(2) ^ R(0.5)).ToDouble())
        ' A zero base gives m = 0, and Root returns zero at once.
        Assert.Equal(0.0, (R(0) ^ R(0.5)).ToDouble())
        Assert.Equal(1 / Math.Sqrt(1.0E+30), (R(1.0E+30) ^ R(-0.5)).ToDouble(), 1.0E-15 / 1.0E+15)
    End Sub
End Class
