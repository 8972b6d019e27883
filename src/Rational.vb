''' <summary>
''' Exact fraction Num/Den of two BigIntegers, always reduced, with Den positive. A zero is 0/1.
''' </summary>
Public Class Rational
    Public Enum Base
        [Decimal]
    End Enum

    Public ReadOnly Num As BigInteger
    Public ReadOnly Den As BigInteger

    Public Sub New(ByVal numerator As BigInteger, ByVal denominator As BigInteger)
        If denominator.Sign < 0 Then
            numerator = -numerator
            denominator = -denominator
        End If
        Dim g = BigInteger.GreatestCommonDivisor(numerator, denominator)
        Num = numerator / g
        Den = denominator / g
    End Sub

    Public Sub New(ByVal rtnl As Rational)
        Num = rtnl.Num
        Den = rtnl.Den
    End Sub

    ''' <summary>
    ''' The exact binary value of db: doubling is exact until no fraction is left, e.g. 0.375 gives
    ''' 3/8, already reduced because the last doubling leaves an odd numerator.
    ''' </summary>
    Public Sub New(ByVal db As Double)
        Dim twos = 0
        While db <> Math.Floor(db)
            db *= 2
            twos += 1
        End While
        Num = New BigInteger(db)
        Den = BigInteger.Pow(2, twos)
    End Sub

    Public ReadOnly Property Sign As Integer
        Get
            Return Num.Sign
        End Get
    End Property

    Public Function IsZero() As Boolean
        Return Num.IsZero
    End Function

    Public Function ToDouble() As Double
        Return CDbl(Num) / CDbl(Den)
    End Function

    ''' <summary> "n/d", or only "n" when the denominator is 1. </summary>
    Public Function ToStringBigInteger() As String
        If Den.IsOne Then
            Return Num.ToString()
        End If
        Return Num.ToString() & "/" & Den.ToString()
    End Function

    Public Overrides Function ToString() As String
        Return ToStringBigInteger()
    End Function

    ''' <summary>
    ''' One "p/q" term of a list, where p and q are integers or decimals. Nothing when either part is
    ''' no number.
    ''' </summary>
    Public Shared Function ParseFraction(ByVal s As String) As Rational
        Dim parts = Split(s, "/")
        Dim p = ParseRational(parts(0), Nothing)
        Dim q = ParseRational(parts(1), Nothing)
        If p Is Nothing OrElse q Is Nothing Then
            Return Nothing
        End If
        Return p / q
    End Function

    ''' <summary>
    ''' An integer or decimal such as "-0.25" read exactly as -25/100 = -1/4. Without a culture the
    ''' separator is the one of G10.us. Nothing when s is no number.
    ''' </summary>
    Public Shared Function ParseRational(ByVal s As String, ByVal culture As CultureInfo) As Rational
        If culture Is Nothing Then culture = G10.us
        Dim parts = Split(s, culture.NumberFormat.NumberDecimalSeparator)
        Dim digits As BigInteger
        If parts.Length > 2 OrElse Not BigInteger.TryParse(String.Join("", parts), NumberStyles.AllowLeadingSign, culture, digits) Then
            Return Nothing
        End If
        Return New Rational(digits, BigInteger.Pow(10, If(parts.Length = 2, parts(1).Length, 0)))
    End Function

    ''' <summary>
    ''' Lets the late-bound arithmetic on TermsList items mix Rationals with Integer and Double
    ''' literals, e.g. a.terms(1) * a.terms(2) + 1.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal db As Double) As Rational
        Return New Rational(db)
    End Operator

    Public Shared Operator +(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.Num * b.Den + b.Num * a.Den, a.Den * b.Den)
    End Operator

    Public Shared Operator -(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.Num * b.Den - b.Num * a.Den, a.Den * b.Den)
    End Operator

    Public Shared Operator -(ByVal a As Rational) As Rational
        Return New Rational(-a.Num, a.Den)
    End Operator

    Public Shared Operator *(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.Num * b.Num, a.Den * b.Den)
    End Operator

    Public Shared Operator /(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.Num * b.Den, a.Den * b.Num)
    End Operator

    Public Shared Operator =(ByVal a As Rational, ByVal b As Rational) As Boolean
        Return a.Num = b.Num AndAlso a.Den = b.Den
    End Operator

    Public Shared Operator <>(ByVal a As Rational, ByVal b As Rational) As Boolean
        Return Not (a = b)
    End Operator

    Public Shared Operator >(ByVal a As Rational, ByVal b As Rational) As Boolean
        Return a.Num * b.Den > b.Num * a.Den
    End Operator

    Public Shared Operator <(ByVal a As Rational, ByVal b As Rational) As Boolean
        Return b > a
    End Operator
End Class
