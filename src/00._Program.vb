' Stress-tests the Rational type against Double on random operand pairs for sums, differences,
' products, quotients and powers. Main draws seeded random doubles, builds Rationals from them and
' calls Check once per operator. Check computes both results, prints them with their relative
' difference and throws when that difference exceeds a tolerance. The module fields hold a start
' tick and a running tick total for each type; Main and Check share them, so timings add up across
' all calls. The test loop only compiles while _ISTESTING is 1.
#Const _ISTESTING = 1

Imports System.Globalization
Imports System.Numerics

Friend Module Program
    Dim us As CultureInfo = New CultureInfo("en-US")
    Private tDBl, tdb As Long
    Private tpr, tp As Long

    Sub Main(args As String())
        Console.OutputEncoding = System.Text.Encoding.UTF8
        Console.Write("Press Enter key to start testing...")
        Console.ReadLine()
        Dim rnd As Random
        ' Seed 1 makes every run draw the same operands, so a failure can be reproduced.
        rnd = New Random(1)
#If _ISTESTING = 1 Then
        Dim rep As Integer = 10000

        For k As Integer = 1 To rep

            tdb = Now.Ticks
            tDBl += Now.Ticks - tdb
            Dim db1 As Double
            Dim db2 As Double
            Dim typetest = rnd.Next(0, 5)
            ' The sign is + or - with equal odds, and the magnitude is NextDouble times 10^k for k
            ' from -150 to 149; for example, 0.5 with k = -3 gives 0.0005.
            db1 = (-1.0) ^ rnd.Next(0, 2) * rnd.NextDouble() * 10 ^ rnd.Next(-150, 150)
            If typetest = 0 Then
                ' One draw in five is scaled by pi.
                db1 *= Math.PI
            End If
            db2 = (-1.0) ^ rnd.Next(0, 2) * rnd.NextDouble() * 10 ^ rnd.Next(-150, 150)
            tp = Now.Ticks
            Dim pr1 As Rational
            Dim pr2 As Rational
            pr1 = New Rational(db1)
            pr2 = New Rational(db2)
            tpr += Now.Ticks - tp
            Check(db1, db2, pr1, pr2, "+")
            Check(db1, db2, pr1, pr2, "-")
            Check(db1, db2, pr1, pr2, "*")
            Check(db1, db2, pr1, pr2, "/")
            ' The power base is never negative, so a fractional exponent cannot make Double ^
            ' return NaN.
            db1 = rnd.NextDouble() * 10 ^ rnd.Next(-10, 30)
            db2 = (-1.0) ^ rnd.Next(0, 2) * rnd.NextDouble() * 10 ^ rnd.Next(-3, 3)
            pr1 = New Rational(db1)
            pr2 = New Rational(db2)
            Check(db1, db2, pr1, pr2, "^")
        Next
        Dim sp As TimeSpan
        Dim spr As TimeSpan
        sp = New TimeSpan(tDBl)
        spr = New TimeSpan(tpr)
        Console.WriteLine($"{rep} iterations:")
        Console.WriteLine($"Double total time: {sp.TotalSeconds} s")
        Console.WriteLine($"Rational total time: {spr.TotalSeconds} s")
        ' Long / Integer yields a Double, which is rounded back to whole ticks for TimeSpan.
        Dim tsn = New TimeSpan(tDBl / rep)
        Console.WriteLine($"'Double' type average: {tsn.TotalMilliseconds} ms")
        tsn = New TimeSpan(tpr / rep)
        Console.WriteLine($"'Rational' type average: {tsn.TotalMilliseconds} ms")

        Console.Write("Press Enter key to close.")
        Console.ReadLine()
#End If
    End Sub

    Sub Check(db1 As Double, db2 As Double, pr1 As Rational, pr2 As Rational, sOperator As String)
        Dim dbr1, dbr2 As Double
        Dim sPrTest As String = ""
        Dim sPrCalcTest As String = ""
        tdb = Now.Ticks
        Select Case sOperator
            Case "+" : dbr1 = db1 + db2
            Case "-" : dbr1 = db1 - db2
            Case "*" : dbr1 = db1 * db2
            Case "/" : dbr1 = db1 / db2
            Case "^" : dbr1 = db1 ^ db2
        End Select
        tDBl += Now.Ticks - tdb
        tp = Now.Ticks
        Select Case sOperator
            Case "+" : dbr2 = (pr1 + pr2).ToDouble
            Case "-" : dbr2 = (pr1 - pr2).ToDouble
            Case "*" : dbr2 = (pr1 * pr2).ToDouble
            Case "/" : dbr2 = (pr1 / pr2).ToDouble
            Case "^" : dbr2 = (pr1 ^ pr2).ToDouble
        End Select
        tpr += Now.Ticks - tp
        sPrCalcTest = dbr1.ToString(us)
        sPrTest = dbr2.ToString(us)

        Dim db As Double
        ' This is the relative error against the Double result. When dbr1 is 0 it becomes NaN or
        ' infinity, and NaN never exceeds a tolerance.
        db = Math.Abs((dbr1 - dbr2) / dbr1)
        Console.Write(sOperator & " " & sPrCalcTest & "  " & sPrTest)
        Console.WriteLine(db.ToString(us))
        ' Power gets a tolerance ten times looser, 1e-12 against 1e-13.
        If sOperator <> "^" AndAlso db > 0.0000000000001 Then
            Throw New System.Exception("Error, difference not acceptable ")
        End If
        If sOperator = "^" AndAlso db > 0.000000000001 Then
            Throw New System.Exception("Error, difference not acceptable ")
        End If
        ' Both results go through en-US strings and back, so the parsed values don't depend on the
        ' current culture, and are held to the same tolerances.
        db1 = Double.Parse(sPrCalcTest, us)
        db2 = Double.Parse(sPrTest, us)
        db = Math.Abs((db1 - db2) / db1)
        ' The check is skipped when the parsed Double result is zero, because dividing by it gives
        ' no usable ratio.
        If db > If(sOperator = "^", 0.000000000001, 0.0000000000001) AndAlso db1 <> 0 Then
            Throw New System.Exception("Error, difference not acceptable ")
        End If
    End Sub

End Module
