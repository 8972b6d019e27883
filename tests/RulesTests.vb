''' <summary>
''' The rules the calculations rest on: Rational's reduced form and its late-bound arithmetic, and
''' CF's terms, zero removal and order.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' Terms are joined through Rational.ToString, so whole-number terms appear without "/1".
    ''' </summary>
    Private Shared Function Terms(cf As CF) As String
        Return String.Join(",", cf.terms)
    End Function

    <Fact>
    Public Sub RationalIsReducedWithAPositiveDenominator()
        ' The sign of 6/-4 moves to the numerator, and dividing by the gcd of 2 gives -3/2. 0.375
        ' doubles three times to 3, which gives 3/8.
        Dim r = New Rational(6, -4)
        Assert.Equal("-3/2", r.ToStringBigInteger())
        Assert.Equal(-1, r.Sign)
        Assert.Equal("2", New Rational(-4, -2).ToString())
        Assert.Equal("3/8", New Rational(0.375).ToString())
        Assert.True((New Rational(1, 2) - New Rational(2, 4)).IsZero())
    End Sub

    <Fact>
    Public Sub RationalParsingIsExactAndGivesNothingForNoNumber()
        ' "1.2/2" is 12/10 = 6/5, divided by 2, which gives 3/5. "1.-2" joins to "1-2", which
        ' fails because only a leading sign is allowed.
        Assert.Equal("-1/4", Rational.ParseRational("-0.25", Nothing).ToString())
        Assert.Equal("3/5", Rational.ParseFraction("1.2/2").ToString())
        Assert.Null(Rational.ParseRational("x", Nothing))
        Assert.Null(Rational.ParseRational("1.2.3", Nothing))
        Assert.Null(Rational.ParseRational("1.-2", Nothing))
    End Sub

    <Fact>
    Public Sub TermsMixRationalsWithNumberLiteralsAtRunTime()
        Dim t As New TermsList(New List(Of Rational) From {New Rational(1, 2), New Rational(3, 1)})
        ' The Integer 1 reaches the Rational + through the Double widening, so 1/2*3+1 gives 5/2.
        Assert.Equal("5/2", (t(0) * t(1) + 1).ToString())
        Assert.Equal("-3/2", (-1.0 - t(0)).ToString())
        Assert.Equal("-1/2", (-t(0)).ToString())
        Assert.True(t(1) > t(0))
        Assert.True(t(0) < t(1))
        Assert.True(t(0) <> t(1))
    End Sub

    <Fact>
    Public Sub GetTermsTakesTheFloorForNegatives()
        ' -7/3 has floor -3 and leaves 2/3. Then 3/2 gives 1 and leaves 1/2, which gives 2.
        Assert.Equal("-3,1,2", Terms(New CF(-7, 3)))
        Assert.Equal("0,1,3", Terms(New CF(3, 4)))
    End Sub

    ''' <summary>
    ''' A zero between two terms merges them, since [a;0,b] = a+b, as in 1,2,0,3 becoming 1,5. Two
    ''' zeros in a row cancel, and a trailing zero is dropped.
    ''' </summary>
    <Theory>
    <InlineData("1,0,0,2,3", "1,2,3")>
    <InlineData("1,2,0,3", "1,5")>
    <InlineData("-1,0,2", "1")>
    <InlineData("1,2,0", "1,2")>
    Public Sub RemoveZerosKeepsTheValue(given As String, expected As String)
        Dim cf = New CF(given.Split(","c).Select(Function(s) Rational.ParseRational(s, Nothing)).ToList())
        cf.removeZeros()
        Assert.Equal(expected, Terms(cf))
    End Sub

    <Theory>
    <InlineData(2, 3, 5, 11)>
    <InlineData(1, 2, 5, 11)>
    <InlineData(22, 7, 355, 113)>
    <InlineData(3, 4, 2, 3)>
    <InlineData(7, 2, 3, 1)>
    Public Sub ComparisonFollowsTheValues(p As Integer, q As Integer, smallerP As Integer, smallerQ As Integer)
        ' Each row has its smaller value second. 22/7 against 355/113 differ only in the fourth
        ' decimal place.
        Dim a = New CF(p, q), b = New CF(smallerP, smallerQ)
        Assert.True(a > b)
        Assert.False(b > a)
        Assert.True(a >= b)
        Assert.True(b < a)
        Assert.True(b <= a)
        Assert.True(a <> b)
        Assert.False(a > New CF(p, q))
        Assert.True(a >= New CF(p, q))
        Assert.True(a = New CF(p, q))
    End Sub
End Class
