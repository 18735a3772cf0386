' An exact rational number: a BigInteger numerator and denominator, the sign on the numerator,
' always reduced.
Public Class Rational
    ' Binary digits of the fixed-point values that a non-integer power is approximated with.
    Private Const P As Integer = 128
    Private num, den As BigInteger

    Private Sub New(n As BigInteger, d As BigInteger)
        num = n : den = d
        Reduce()
    End Sub

    ' The exact value of the Double: its mantissa times a power of two.
    Public Sub New(db As Double)
        Dim bits = BitConverter.DoubleToInt64Bits(db)
        Dim ex = CInt((bits >> 52) And &H7FF)
        Dim mant As BigInteger = bits And &HFFFFFFFFFFFFFL
        If ex = 0 Then ex = 1 Else mant += BigInteger.One << 52
        If bits < 0 Then mant = -mant
        ex -= 1075
        num = mant << Math.Max(ex, 0)
        den = BigInteger.One << Math.Max(-ex, 0)
        Reduce()
    End Sub

    Private Sub Reduce()
        If den.Sign < 0 Then num = -num : den = -den
        Dim g = BigInteger.GreatestCommonDivisor(num, den)
        If Not g.IsOne Then num /= g : den /= g
    End Sub

    Public Shared Operator +(a As Rational, b As Rational) As Rational
        Return New Rational(a.num * b.den + b.num * a.den, a.den * b.den)
    End Operator

    Public Shared Operator -(a As Rational, b As Rational) As Rational
        Return New Rational(a.num * b.den - b.num * a.den, a.den * b.den)
    End Operator

    Public Shared Operator *(a As Rational, b As Rational) As Rational
        Return New Rational(a.num * b.num, a.den * b.den)
    End Operator

    Public Shared Operator /(a As Rational, b As Rational) As Rational
        Return New Rational(a.num * b.den, a.den * b.num)
    End Operator

    ' An integer exponent gives the exact power. Otherwise a ^ (n + f) = a^n * m^f * 2^(e * f),
    ' where m = a / 2^e lies between 1/2 and 2, and the roots are taken at P binary digits.
    Public Shared Operator ^(a As Rational, b As Rational) As Rational
        Dim n = Floor(b)
        Dim f = b - New Rational(n, BigInteger.One)
        Dim r = IntPow(a, CInt(n))
        If f.num.IsZero Then Return r
        Dim two = New Rational(2.0)
        Dim e = CInt(a.num.GetBitLength() - a.den.GetBitLength())
        Dim ef = New Rational(e * f.num, f.den)
        Dim k = Floor(ef)
        Dim m = Floor(a * IntPow(two, P - e))
        Dim g = ef - New Rational(k, BigInteger.One)
        Return r * IntPow(two, CInt(k)) * New Rational(Root(m, f) * Root(BigInteger.One << (P + 1), g), BigInteger.One << (2 * P))
    End Operator

    Private Shared Function Floor(r As Rational) As BigInteger
        Dim rest As BigInteger
        Dim q = BigInteger.DivRem(r.num, r.den, rest)
        Return If(rest.Sign < 0, q - 1, q)
    End Function

    Private Shared Function IntPow(a As Rational, n As Integer) As Rational
        If n < 0 Then Return New Rational(BigInteger.Pow(a.den, -n), BigInteger.Pow(a.num, -n))
        Return New Rational(BigInteger.Pow(a.num, n), BigInteger.Pow(a.den, n))
    End Function

    ' v ^ f for a fixed-point v (P binary digits) and 0 <= f < 1: the product of the repeated
    ' square roots of v that the first 64 binary digits of f select.
    Private Shared Function Root(v As BigInteger, f As Rational) As BigInteger
        If v.IsZero Then Return v
        Dim digits = (f.num << 64) / f.den
        Dim r = BigInteger.One << P
        For i = 63 To 0 Step -1
            Dim sq = v << P
            ' (v + 1) / 2 is never below the root, so Newton's steps fall to it from above.
            Dim s = (v + (BigInteger.One << P)) >> 1
            Do
                Dim t = (s + sq / s) >> 1
                If t >= s Then Exit Do
                s = t
            Loop
            v = s
            If Not (digits >> i).IsEven Then r = r * v >> P
        Next
        Return r
    End Function

    ' The nearest Double, ties to even, as Double's own arithmetic rounds: a quotient of 53
    ' binary digits, fewer where the value is subnormal, scaled by a power of two.
    Public Function ToDouble() As Double
        Dim a = BigInteger.Abs(num), d = den, rest As BigInteger
        If a.IsZero Then Return 0
        Dim sh = Math.Max(CInt(a.GetBitLength() - d.GetBitLength()) - 53, -1074)
        If sh > 0 Then d <<= sh Else a <<= -sh
        If a >= d << 53 Then sh += 1 : d <<= 1
        Dim q = BigInteger.DivRem(a, d, rest)
        rest <<= 1
        If rest > d OrElse (rest = d AndAlso Not q.IsEven) Then q += 1
        Return Math.ScaleB(CDbl(q), sh) * num.Sign
    End Function
End Class
