' Represents a number as a continued fraction [a0; a1, a2, ...] of Rational terms. The terms are
' built either by a floored Euclidean expansion of a fraction or double (getTerms) or taken
' directly from a term list, and are evaluated back to an exact fraction through continuants
' (K_aj, ToNumDen). Addition and multiplication derive each next result term from a remainder
' ratio built from continuants of both operands and of the result terms already fixed; the last
' remainder is expanded in full, and a repeated pair of exact remainders marks a period. Division
' multiplies by a reciprocal formed by prefixing a zero term, and subtraction adds the negation.
' removeZeros folds away zero terms these steps leave, shifting the period start kept on the term
' list.
Imports System.Globalization
Imports System.Numerics
Imports System.Text.RegularExpressions

Public Class CF
    ''' <summary>
    ''' Value the terms come from: getTerms expands it, the list constructors set it from ToNumDen,
    ''' and * uses it directly when an operand has a single term.
    ''' </summary>
    Private r As Rational
    ''' <summary>
    ''' Copy of the starting value set by every constructor; nothing in this class writes it
    ''' afterwards.
    ''' </summary>
    Public rInitial As Rational
    ''' <summary>
    ''' Stored terms; indices up to Count - 1 + ExtraCount are read by ToNumDen, ToString and the
    ''' operators, and the list also holds the period start, which the operators treat as absent
    ''' when it is -1.
    ''' </summary>
    Public terms As New TermsList
    ''' <summary>
    ''' Set by + and * when either operand is infinite or periodic; ToString reads it to append
    ''' ",...".
    ''' </summary>
    Public IsInfinite As Boolean
    ''' <summary>
    ''' Fixed en-US culture, so the Double constructor always gets "." as decimal separator and "E"
    ''' as exponent marker, which its splitting and parsing depend on.
    ''' </summary>
    Shared us As New CultureInfo("en-US")

    ''' <summary>
    ''' getTerms divides by the stored denominator, so it must be nonzero.
    ''' </summary>
    Public Sub New(ByVal numerator As BigInteger, ByVal denominator As BigInteger)
        r = New Rational(numerator, denominator)
        rInitial = New Rational(numerator, denominator)
        getTerms()
    End Sub

    ''' <summary>
    ''' The floor correction in getTerms (remainder += b) only yields a non-negative remainder
    ''' because this denominator is positive.
    ''' </summary>
    Public Sub New(ByVal rtnl As Rational) 'numerator && denominator co-prime, denominator posetive big
        r = New Rational(rtnl)
        rInitial = New Rational(rtnl)
        getTerms()
    End Sub

    Public Sub New(ByVal db As Double) 'numerator not zero or denominator not 0.0 not NaN not infinibity
        Dim num, den As BigInteger
        Dim extracount = 0
        ' E15 gives one digit before the point and 15 after, e.g. 0.5 formats as
        ' "5.000000000000000E-001", right-aligned in 25 characters.
        Dim s = String.Format(us, "{0,25:E15}", db) 'with Mathematica compartible
        Dim sA = Split(s, "E")
        ' Index of the first character that is neither blank nor minus, i.e. the leading mantissa
        ' digit.
        Dim posNonBlank = Regex.Match(sA(0), "[^- ]").Index
        ' Leading digit plus the 15 digits after the decimal point at posNonBlank + 1, a 16-digit
        ' integer such as 5000000000000000 for 0.5.
        Dim smallstring = sA(0)(posNonBlank) & sA(0).Substring(posNonBlank + 2)
        ' That integer is the mantissa times 10^15, so the value is integer * 10^(exponent - 15);
        ' for 0.5 this gives -1 - 15 = -16.
        Dim exp = Integer.Parse(sA(1)) - 15

        ' A negative power is moved into the denominator: 0.5 gives extracount 16 and exp 0, so
        ' 5000000000000000 / 10^16, which the GCD step reduces to 1/2.
        If exp < 0 Then 'zeros befor the point .0000055 no significant digits to the left
            extracount += 0 - exp
            exp = 0
        End If
        num = BigInteger.Parse(smallstring) * BigInteger.Pow(10, exp)
        ' The sign is read from the formatted string because the digit string was built without
        ' it.
        If Regex.IsMatch(s, "^(\s*[-])") Then
            num = -num
        End If
        den = BigInteger.Pow(10, extracount)
        'to prevent big not need numerator && denominator and make easier    
        Dim g As BigInteger = BigInteger.GreatestCommonDivisor(num, den)

        ' Dividing by g is exact because g divides both, so the stored fraction is in lowest
        ' terms.
        r = New Rational(num / g, den / g)
        rInitial = New Rational(r)
        getTerms()
    End Sub

    ''' <summary>
    ''' A single term is re-expanded into integer terms through the Rational constructor; longer
    ''' lists are kept as given, so the terms may stay non-integer, and r is evaluated from them by
    ''' ToNumDen rather than expanded by getTerms.
    ''' </summary>
    Public Sub New(ByVal terms As List(Of Rational)) 'array of terms; length 2 at least, except maybe last or first
        Me.terms = New TermsList
        If terms.Count = 1 Then ' after an operation or smth else
            Dim expanded As New CF(terms(0))
            Me.terms.AddRange(expanded.terms)
        Else
            Me.terms.AddRange(terms)
        End If
        r = ToNumDen()
        rInitial = New Rational(r)
    End Sub

    ''' <summary>
    ''' The period start is passed to TermsList and then also set through StartPeriodicPosition, so
    ''' the single-term path that re-expands its term ends up with the same start index.
    ''' </summary>
    Public Sub New(ByVal terms As List(Of Rational), ByVal startPositionPeriodic As Integer) '0-based
        Me.terms = New TermsList
        If terms.Count = 1 Then ' after an operation or smth else
            Dim expanded As New CF(terms(0))
            Me.terms.AddRange(expanded.terms)
        Else
            Me.terms = New TermsList(terms, startPositionPeriodic)
        End If
        StartPeriodicPosition = startPositionPeriodic
        r = ToNumDen()
        rInitial = New Rational(r)
    End Sub

    ''' <summary>
    ''' Kept on terms; the operators treat -1 as no period, and removeZeros moves it left when terms
    ''' before it are removed.
    ''' </summary>
    Public Property StartPeriodicPosition As Integer
        Get
            Return terms.posPeriodic
        End Get
        Set(value As Integer)
            terms.posPeriodic = value
        End Set
    End Property

    ''' <summary>
    ''' Euclidean expansion of r with floored quotients, so every remainder is non-negative: -7/3
    ''' gives DivRem -2 rem -1, corrected to -3 rem 2, then 3/2 gives 1 and 2/1 gives 2, so [-3; 1,
    ''' 2]. Terms are appended to the current list, so the constructors call it only on a fresh
    ''' list.
    ''' </summary>
    Public Sub getTerms()
        Dim quotient, remainder As BigInteger
        Dim a As BigInteger = r.Num
        Dim b As BigInteger = r.Den
        Do
            quotient = BigInteger.DivRem(a, b, remainder) 'we look better to the right, like in my book
            If remainder < 0 Then
                quotient -= 1
                remainder += b 'because I show only positive fractional part
            End If
            a = b
            b = remainder
            ' The first quotient is kept even when zero, so 1/2 becomes [0; 2].
            If terms.Count = 0 OrElse quotient <> 0 Then 'to remove terms with first zero, except the first
                terms.Add(New Rational(quotient, BigInteger.One))
            End If
            ' At most 150 terms are stored; a longer expansion is cut off there, and the terms
            ' then give a value that differs from r.
            If b = 0 OrElse terms.Count >= 150 Then 'limit for long loop
                Exit Do
            End If
        Loop
        removeZeros()
    End Sub

    ''' <summary>
    ''' Removes zero terms after index 0 without changing the value. A pair of adjacent zeros
    ''' cancels because x + 1/(0 + 1/(0 + 1/y)) = x + 1/y. A single zero at j merges its neighbours
    ''' because a + 1/(0 + 1/(b + t)) = (a + b) + t, e.g. [1; 0, 2, 3] becomes [3; 3], both 10/3. A
    ''' zero at index 0 is left as it is.
    ''' </summary>
    Public Sub removeZeros()
        Dim pos As New List(Of Integer)
        For i = 1 To terms.Count - 1
            If terms(i).IsZero() Then
                pos.Add(i)
            End If
        Next
        While pos.Count <> 0
            ' Walks zero positions from the back, so removing terms does not shift the indices
            ' still waiting in pos.
            For i = pos.Count - 2 To 0 Step -1
                Dim j = pos(i + 1)
                Dim k = pos(i)
                If k + 1 = j Then
                    terms.RemoveAt(j)
                    terms.RemoveAt(k)
                    pos.RemoveAt(i + 1)
                    pos.RemoveAt(i)
                    ' Two terms before the period start were removed, so it moves two places left.
                    If StartPeriodicPosition > k Then
                        StartPeriodicPosition -= 2
                    End If
                    i -= 1
                End If
            Next
            ' Positions are collected again because the pair removals shifted later indices.
            pos.Clear()
            For i = 1 To terms.Count - 1
                If terms(i).IsZero() Then
                    pos.Add(i)
                End If
            Next
            Dim sgn As Integer = terms(0).Sign
            For i = pos.Count - 1 To 0 Step -1
                Dim j = pos(i)
                ' At j = 1 with a negative first term the following term is added straight into
                ' terms(0). Both branches add the term after the zero into the one before it and
                ' drop the zero and that term. The If branch only drops a trailing zero when no
                ' term follows it.
                If j > 1 OrElse sgn <> -1 Then
                    If j + 1 < terms.Count Then
                        terms(j - 1) += terms(j + 1)
                        terms.RemoveAt(j + 1)
                    End If
                    If j < terms.Count Then
                        terms.RemoveAt(j)
                    End If
                Else
                    terms(0) += terms(j + 1)
                    terms.RemoveAt(1)
                    terms.RemoveAt(1)
                End If
                If StartPeriodicPosition > j Then
                    StartPeriodicPosition -= 1
                End If

                pos.RemoveAt(i)
            Next
        End While
    End Sub

    ''' <summary>
    ''' Each call re-evaluates the whole value through ToNumDen.
    ''' </summary>
    Public ReadOnly Property Sign As Integer
        Get
            Return ToNumDen().Sign
        End Get
    End Property

    ''' <summary>
    ''' Structural equality: same stored term count and equal terms index by index; ExtraCount and
    ''' the period start are not compared, so [1; 2] and [1; 1, 1], both 3/2, are unequal.
    ''' </summary>
    Public Shared Operator =(ByVal a As CF, ByVal b As CF) As Boolean
        Dim lenA = a.terms.Count - 1
        Dim lenB = b.terms.Count - 1
        If lenA <> lenB Then
            Return False
        End If

        For i = 0 To lenA
            If a.terms(i) <> b.terms(i) Then
                Return False
            End If
        Next
        Return True
    End Operator

    Public Shared Operator <>(ByVal a As CF, ByVal b As CF) As Boolean
        Return Not (a = b)
    End Operator

    ''' <summary>
    ''' Orders by the terms: after equal first terms, the first differing term decides, a larger
    ''' term at an even index meaning a larger value and at an odd index a smaller one. For example,
    ''' [0; 2] = 1/2 &gt; [0; 3] = 1/3 because index 1 is odd and 2 &lt; 3. This parity rule rests
    ''' on the terms after index 0 being positive, as getTerms produces them.
    ''' </summary>
    Public Shared Operator >(ByVal a As CF, ByVal b As CF) As Boolean
        If a.terms(0) > b.terms(0) Then
            Return True
        ElseIf a.terms(0) < b.terms(0) Then
            Return False
        Else
            Dim lenA = a.terms.Count - 1
            Dim lenB = b.terms.Count - 1
            Dim lenS = Math.Min(lenA, lenB)

            For i = 1 To lenS
                If a.terms(i) <> b.terms(i) Then
                    If (i Mod 2 = 0) = (a.terms(i) > b.terms(i)) Then 'if rational terms is a-after-ward (standard definition SelfContinuedFractions, our word; zero based numbering)
                        Return True 'the number is bigger convex, b-after-word is concav => a>b
                    Else
                        Return False
                    End If
                End If
            Next
            ' One list is the start of the other. The longer one has a larger term at index lenS,
            ' its term plus the inverted tail, so the same even/odd rule decides.
            If lenA = lenB Then
                Return False
            ElseIf lenS Mod 2 <> 0 Then
                Return lenA < lenB
            Else
                Return lenA > lenB
            End If

        End If
    End Operator
    Public Shared Operator >=(ByVal a As CF, ByVal b As CF) As Boolean
        Return a = b OrElse a > b
    End Operator

    Public Shared Operator <(ByVal a As CF, ByVal b As CF) As Boolean
        Return Not (a >= b)
    End Operator

    Public Shared Operator <=(ByVal a As CF, ByVal b As CF) As Boolean
        Return a = b OrElse a < b
    End Operator

    ''' <summary>
    ''' Multiplies |x| by |y| and reapplies the sign at the end. Each index i yields the next
    ''' complete quotient of the product as aNUM/aDEN; while i &lt; min its integer part becomes
    ''' kTerms(i), and at the last index the exact ratio is expanded in full into c and appended.
    ''' Example: [1; 2] * [0; 2] gives kTerms(0) = 0, then at i = 1 aNUM = 4 and aDEN = 3, so c =
    ''' [1; 3] and the result is [0; 1, 3] = 3/4.
    ''' </summary>
    Public Shared Operator *(ByVal x As CF, ByVal y As CF) As CF
        Dim resultCF As CF = Nothing
        Dim signOfX = 1
        Dim signOfY = 1
        Dim startPeriodicPositionOfResult As Integer = -1 '-1 for no period found
        Try

            Dim a As CF = Nothing
            Dim b As CF = Nothing

            ' Negative operands are rebuilt from their absolute value, so the formulas below only
            ' see non-negative numbers; non-negative ones copy their term list.
            signOfX = x.Sign
            signOfY = y.Sign
            If signOfX = -1 Then
                a = New CF(-x.ToNumDen())
            Else
                a = New CF(x.terms) 'makes solid copy ,the list is not ok
            End If
            ' The list constructor starts a fresh TermsList, so the period start is copied over
            ' explicitly.
            a.StartPeriodicPosition = x.StartPeriodicPosition
            If signOfY = -1 Then
                b = New CF(-y.ToNumDen())
            Else
                b = New CF(y.terms) 'make solid copy
            End If
            b.StartPeriodicPosition = y.StartPeriodicPosition
            Dim c As CF = Nothing
            ' Last index including ExtraCount terms; after the swap a has the smaller count (max)
            ' and b the larger (min), which the two loops below rely on.
            Dim max As Integer = a.terms.Count - 1 + a.terms.ExtraCount
            Dim min As Integer = b.terms.Count - 1 + b.terms.ExtraCount
            If max > min Then
                Dim temp = a 'swap a by b
                a = b
                b = temp
                Dim temp2 = max
                max = min
                min = temp2
            End If

            If max + min = 0 Then
                resultCF = New CF(CType(a.terms(0) * b.terms(0), Rational))
                Exit Try
            End If

            ' With one single-term operand the product comes from the stored values r, which both
            ' copies above set.
            If b.terms.Count = 1 OrElse a.terms.Count = 1 Then
                resultCF = New CF(a.r * b.r)
                Exit Try
            End If

            ' kTerms holds result terms 0 to min - 1; the remainder at index min is expanded into
            ' c instead of being stored here.
            Dim kTerms(min - 1) As Rational
            Dim kpTerms(min - 1) As Rational

            If min = 0 Then
                ReDim kTerms(0)
                ReDim kpTerms(0)
            End If

            kTerms(0) = a.terms(0) * b.terms(0)
            kpTerms(0) = New Rational(kTerms(0)) 'solid copy

            Dim aNUM As Rational
            Dim aDEN As Rational
            ' The first max indices use terms of both operands; i = 1 and i = 2 are written out,
            ' and higher indices use continuants, with odd and even i swapping the order of the
            ' two products in each difference.
            For i = 1 To max
                If i = 1 Then
                    aNUM = a.terms(1) * b.terms(1)
                    aDEN = a.terms(0) * a.terms(1) + b.terms(0) * b.terms(1) + 1
                ElseIf i = 2 Then
                    Dim a1 As Rational = a.terms(1) * a.terms(2) + 1
                    Dim b1 As Rational = b.terms(1) * b.terms(2) + 1
                    Dim c1 As Rational = a.terms(2) * b.terms(2)
                    aNUM = a.terms(0) * b.terms(2) * a1 + a.terms(2) * b.terms(0) * b1 + c1
                    aDEN = a1 * b1 - kTerms(1) * (a.terms(0) * b.terms(2) * a1 +
                                                a.terms(2) * b.terms(0) * b1 + c1)
                ElseIf i Mod 2 <> 0 Then
                    aNUM = a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms) - (a.terms(0) * a.K_aj(i, 1) * b.K_aj(i - 1, 2) +
                    b.terms(0) * a.K_aj(i - 1, 2) * b.K_aj(i, 1) + a.K_aj(i - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 2, 1, kTerms)
                    aDEN = (a.terms(0) * a.K_aj(i, 1) * b.K_aj(i - 1, 2) + b.terms(0) * a.K_aj(i - 1, 2) * b.K_aj(i, 1) +
                    a.K_aj(i - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 1, 1, kTerms) - a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms)
                Else
                    aNUM = (a.terms(0) * b.K_aj(i - 1, 2) * a.K_aj(i, 1) + b.terms(0) * a.K_aj(i - 1, 2) * b.K_aj(i, 1) +
                    a.K_aj(i - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 2, 1, kTerms) - a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms)
                    aDEN = a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms) - (a.terms(0) * b.K_aj(i - 1, 2) * a.K_aj(i, 1) +
                    b.terms(0) * a.K_aj(i - 1, 2) * b.K_aj(i, 1) +
                    a.K_aj(i - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 1, 1, kTerms)
                End If
                If min > i Then
                    ' BigInteger division truncates toward zero, so for non-negative remainders
                    ' this is the integer part of aNUM/aDEN.
                    Dim quotient As BigInteger = aNUM.Num * aDEN.Den / (aDEN.Num * aNUM.Den)
                    kTerms(i) = New Rational(quotient, BigInteger.One)
                    If startPeriodicPositionOfResult = -1 Then
                        ' The exact remainder is kept for period detection. When the ratios at i
                        ' and i - 1 equal those at an earlier j and j - 1, the following terms
                        ' repeat, so kTerms is cut after index i and the period starts at j - 1.
                        kpTerms(i) = New Rational(aNUM.Num * aDEN.Den, aDEN.Num * aNUM.Den)
                        For j = 1 To i - 2
                            If kpTerms(i) = kpTerms(j) AndAlso kpTerms(i - 1) = kpTerms(j - 1) Then
                                ReDim Preserve kTerms(i)
                                startPeriodicPositionOfResult = j - 1
                                ' Zeroing min and max makes the second loop (max + 1 To min) run
                                ' zero times after the Exit For below.
                                min = 0
                                max = 0
                                Exit For
                            End If
                        Next
                        If startPeriodicPositionOfResult > -1 Then
                            Exit For
                        End If
                    End If

                Else
                    ' Only reached at i = min = max: the exact remaining ratio is expanded into
                    ' integer terms and later appended after kTerms.
                    c = New CF(aNUM.Num * aDEN.Den, aNUM.Den * aDEN.Num)
                End If
            Next

            ' Beyond max, a has no more terms, so its continuants stay at K_aj(max, 1) and
            ' K_aj(max - 1, 2) while those of b advance with i.
            For i = max + 1 To min
                If i Mod 2 <> 0 Then
                    aNUM = a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms) - (a.terms(0) * a.K_aj(max, 1) * b.K_aj(i - 1, 2) + b.terms(0) * a.K_aj(max - 1, 2) * b.K_aj(i, 1) +
                    a.K_aj(max - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 2, 1, kTerms)
                    aDEN = (a.terms(0) * a.K_aj(max, 1) * b.K_aj(i - 1, 2) + b.terms(0) * a.K_aj(max - 1, 2) * b.K_aj(i, 1) +
                               a.K_aj(max - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 1, 1, kTerms) - a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms)
                Else
                    aNUM = (a.terms(0) * b.K_aj(i - 1, 2) * a.K_aj(max, 1) + b.terms(0) * a.K_aj(max - 1, 2) * b.K_aj(i, 1) +
                    a.K_aj(max - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 2, 1, kTerms) - a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms)
                    aDEN = a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms) - (a.terms(0) * b.K_aj(i - 1, 2) * a.K_aj(max, 1) +
                    b.terms(0) * a.K_aj(max - 1, 2) * b.K_aj(i, 1) +
                    a.K_aj(max - 1, 2) * b.K_aj(i - 1, 2)) * K_aj(i - 1, 1, kTerms)
                End If
                If min > i Then
                    Dim quotient As BigInteger = aNUM.Num * aDEN.Den / (aDEN.Num * aNUM.Den)
                    kTerms(i) = New Rational(quotient, BigInteger.One)
                    If startPeriodicPositionOfResult = -1 Then
                        kpTerms(i) = New Rational(aNUM.Num * aDEN.Den, aDEN.Num * aNUM.Den)
                        For j = 1 To i - 2
                            If kpTerms(i) = kpTerms(j) AndAlso kpTerms(i - 1) = kpTerms(j - 1) Then
                                startPeriodicPositionOfResult = j - 1
                                ReDim Preserve kTerms(i)
                                min = 0
                                max = 0
                                Exit For
                            End If
                        Next
                        If startPeriodicPositionOfResult > -1 Then
                            Exit For
                        End If
                    End If
                Else
                    c = New CF(aNUM.Num * aDEN.Den, aNUM.Den * aDEN.Num)
                End If
            Next

            ' Result terms followed by the expanded tail; the list constructor evaluates r from
            ' them.
            Dim aDieListe As New List(Of Rational)
            aDieListe.AddRange(kTerms)
            If c IsNot Nothing Then aDieListe.AddRange(c.terms.ToArray())
            resultCF = New CF(aDieListe)

        Catch ex As Exception
            ' Rethrows unchanged, so exceptions from the arithmetic reach the caller with their
            ' original stack.
            Throw
        End Try

        ' IsInfinite and the period start are set after construction because the list constructor
        ' does not receive them.
        resultCF.IsInfinite = (x.IsInfinite OrElse y.IsInfinite OrElse x.StartPeriodicPosition > -1 OrElse y.StartPeriodicPosition > -1)
        resultCF.StartPeriodicPosition = startPeriodicPositionOfResult
        ' A first term a0 * b0 can be below the integer part of the product, which leaves a zero
        ' term to fold: [1; 2] * [1; 2] gives [1; 0, 1, 4], which becomes [2; 4] = 9/4.
        resultCF.removeZeros()
        ' A negative product is rebuilt from its negated exact value, i.e. expanded again by
        ' getTerms.
        If signOfX * signOfY = -1 Then
            resultCF = New CF(-resultCF.ToNumDen())
        End If
        Return resultCF
    End Operator

    ''' <summary>
    ''' Multiplies |x| by 1/|y|: a leading zero term turns [b0; b1, ...] into [0; b0, b1, ...] =
    ''' 1/|y|, e.g. [2] becomes [0; 2] = 1/2. A zero sign counts as positive.
    ''' </summary>
    Public Shared Operator /(ByVal x As CF, ByVal y As CF) As CF
        Dim aResultCf As CF = Nothing

        Try

            Dim a As CF = Nothing
            Dim b As CF = Nothing
            ' A zero y has no reciprocal, and the product below would give 0 for [1; 2] / 0.
            If y.IsZero Then Throw New DivideByZeroException()

            Dim signOfX = If(x.Sign < 0, -1, 1)
            Dim signOfY = If(y.Sign < 0, -1, 1)
            Dim newSign = signOfX * signOfY
            If signOfX = -1 Then
                ' |x| is always re-expanded from its exact value; |y| is re-expanded only when
                ' negative, otherwise its term list is copied.
                a = New CF(-x.ToNumDen())
            Else
                a = New CF(x.ToNumDen())
            End If

            If signOfY = -1 Then
                b = New CF(-y.ToNumDen())
            Else
                b = New CF(y.terms)
            End If


            b.terms.Insert(0, New Rational(0.0)) 'according definition SelfContinuedFractions  //Zero is here 0.; ;  Then terms continue rather with second term, see kAJ(n, j) and kAJstar(n,j)


            ' * copies b through the list constructor, so the value it uses is recomputed from the
            ' terms including the inserted zero.
            aResultCf = a * b
            If aResultCf.StartPeriodicPosition > -1 Then
                aResultCf.StartPeriodicPosition -= 1
            End If

            If newSign = -1 Then
                aResultCf = New CF(-aResultCf.ToNumDen())
            End If
        Catch ex As Exception
            Throw
        End Try


        Return aResultCf
    End Operator

    ''' <summary>
    ''' Adds with the same remainder scheme as *, starting from kTerms(0) = a0 + b0. Example: [1; 2]
    ''' + [0; 3] gives kTerms(0) = 1, aNUM = 6 and aDEN = 5, so c = [1; 5] and the result is [1; 1,
    ''' 5] = 11/6.
    ''' </summary>
    Public Shared Operator +(ByVal x As CF, ByVal y As CF) As CF
        Dim aResult As CF = Nothing
        Dim signOfX = 1
        Dim signOfY = 1
        Dim startPeriodicPositionOfResult = -1

        Try
            Dim a = If(signOfX = -1, New CF(x.ToNumDen()), New CF(x.terms)) 'here we now about exactly capacity of the list
            a.StartPeriodicPosition = x.StartPeriodicPosition ' or periodic then toNumDen do problem
            Dim b = If(signOfY = -1, New CF(y.ToNumDen()), New CF(y.terms))
            b.StartPeriodicPosition = y.StartPeriodicPosition


            Dim max As Integer = a.terms.Count - 1 + a.terms.ExtraCount
            Dim min As Integer = b.terms.Count - 1 + b.terms.ExtraCount
            If max > min Then
                Dim temp = a 'swap a by b
                a = b
                b = temp
                Dim temp2 = max
                max = min
                min = temp2
            End If
            Dim c As CF = Nothing

            Dim kTerms(min - 1) As Rational
            Dim kpTerms(min - 1) As Rational

            ' With both operands single-term, min is 0, and the arrays are widened to hold
            ' kTerms(0).
            If min = 0 Then
                ReDim kTerms(0)
                ReDim kpTerms(0)
            End If

            kTerms(0) = a.terms(0) + b.terms(0)
            kpTerms(0) = New Rational(kTerms(0))
            If max = 0 Then 'means if all smaller terms after extractCount
                ' Adding a single term only changes the first term of the other list: [2] + [1; 2]
                ' gives [3; 2] = 7/2.
                Dim dieNeuenTerms As New List(Of Rational)
                dieNeuenTerms.AddRange(b.terms)
                dieNeuenTerms.Item(0) = kTerms(0)
                aResult = New CF(dieNeuenTerms)
                ' The period start is taken from whichever input has one, x first; only index 0
                ' changed, so its index still holds.
                If x.StartPeriodicPosition > -1 Then
                    startPeriodicPositionOfResult = x.StartPeriodicPosition
                ElseIf y.StartPeriodicPosition > -1 Then
                    startPeriodicPositionOfResult = y.StartPeriodicPosition
                End If
            Else
                If min >= 1 Then
                    ' 1/a1 + 1/b1 = (a1 + b1)/(a1 * b1), so the next complete quotient is a1 * b1
                    ' / (a1 + b1).
                    Dim aNUM As Rational = a.terms(1) * b.terms(1)
                    Dim aDEN As Rational = a.terms(1) + b.terms(1)
                    If min > 1 Then
                        Dim quotient As BigInteger = aNUM.Num * aDEN.Den / (aDEN.Num * aNUM.Den)
                        kTerms(1) = New Rational(quotient, BigInteger.One)
                        kpTerms(1) = New Rational(aNUM.Num * aDEN.Den, aDEN.Num * aNUM.Den)
                    Else
                        ' With min = 1 this is the last index, so the remaining value aNUM/aDEN is
                        ' expanded in full and appended after kTerms(0).
                        c = New CF(aNUM.Num * aDEN.Den, aNUM.Den * aDEN.Num)
                    End If
                End If
                ' The i = 2 case writes out the two-term continuants a1 * a2 + 1 and b1 * b2 + 1;
                ' higher indices use K_aj, with odd and even i swapping the order of each
                ' difference.
                For i = 2 To max
                    Dim aNUM As Rational
                    Dim aDEN As Rational
                    If i = 2 Then
                        Dim a1 As Rational = a.terms(1) * a.terms(2) + 1
                        Dim b1 As Rational = b.terms(1) * b.terms(2) + 1

                        aNUM = a.terms(2) * b1 + b.terms(2) * a1
                        aDEN = a1 * b1 - kTerms(1) * (a.terms(2) * b1 + b.terms(2) * a1)
                    ElseIf i Mod 2 <> 0 Then
                        aNUM = (a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms) - (a.K_aj(i - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(i, 1)) * K_aj(i - 2, 1, kTerms))
                        aDEN = ((a.K_aj(i - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(i, 1)) * K_aj(i - 1, 1, kTerms) - a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms))
                    Else
                        aNUM = ((a.K_aj(i - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(i, 1)) * K_aj(i - 2, 1, kTerms) - a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms))
                        aDEN = (a.K_aj(i, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms) - (a.K_aj(i - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(i, 1)) * K_aj(i - 1, 1, kTerms))
                    End If
                    If min > i Then
                        Dim quotient As BigInteger = aNUM.Num * aDEN.Den / (aDEN.Num * aNUM.Den)
                        kTerms(i) = New Rational(quotient, BigInteger.One)
                        If startPeriodicPositionOfResult = -1 Then 'search for lowest index before that periodic terms are repead
                            kpTerms(i) = New Rational(aNUM.Num * aDEN.Den, aDEN.Num * aNUM.Den)
                            For j = 1 To i - 2
                                If kpTerms(i) = kpTerms(j) AndAlso kpTerms(i - 1) = kpTerms(j - 1) Then
                                    startPeriodicPositionOfResult = j - 1
                                    ReDim Preserve kTerms(i)
                                    min = 0
                                    max = 0
                                    Exit For
                                End If
                            Next
                            If startPeriodicPositionOfResult > -1 Then
                                Exit For
                            End If
                        End If
                    Else 'K may min = max
                        c = New CF(aNUM.Num * aDEN.Den, aNUM.Den * aDEN.Num)
                    End If
                Next
                ' Only b still has terms here; the continuants of a stay at K_aj(max, 1) and
                ' K_aj(max - 1, 2).
                For i = max + 1 To min
                    Dim aNUM As Rational
                    Dim aDEN As Rational
                    If i Mod 2 <> 0 Then
                        aNUM = (a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms) - (a.K_aj(max - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(max, 1)) * K_aj(i - 2, 1, kTerms))
                        aDEN = ((a.K_aj(max - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(max, 1)) * K_aj(i - 1, 1, kTerms) - a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms))
                    Else
                        aNUM = ((a.K_aj(max - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(max, 1)) * K_aj(i - 2, 1, kTerms) - a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 3, 2, kTerms))
                        aDEN = (a.K_aj(max, 1) * b.K_aj(i, 1) * K_aj(i - 2, 2, kTerms) - (a.K_aj(max - 1, 2) * b.K_aj(i, 1) + b.K_aj(i - 1, 2) * a.K_aj(max, 1)) * K_aj(i - 1, 1, kTerms))
                    End If
                    If min > i Then
                        Dim quotient As BigInteger = aNUM.Num * aDEN.Den / (aDEN.Num * aNUM.Den)
                        kTerms(i) = New Rational(quotient, BigInteger.One)
                        If startPeriodicPositionOfResult = -1 Then 'search for lowest index before that periodic terms are repead
                            kpTerms(i) = New Rational(aNUM.Num * aDEN.Den, aDEN.Num * aNUM.Den)
                            For j = 1 To i - 2
                                If kpTerms(i) = kpTerms(j) AndAlso kpTerms(i - 1) = kpTerms(j - 1) Then
                                    startPeriodicPositionOfResult = j - 1
                                    ReDim Preserve kTerms(i)
                                    min = 0
                                    max = 0
                                    Exit For
                                End If
                            Next
                            If startPeriodicPositionOfResult > -1 Then
                                Exit For
                            End If
                        End If
                    Else
                        c = New CF(aNUM.Num * aDEN.Den, aNUM.Den * aDEN.Num)
                    End If
                Next

                Dim aDieListe As New List(Of Rational)
                aDieListe.AddRange(kTerms)
                If c IsNot Nothing Then aDieListe.AddRange(c.terms.ToArray())
                aResult = New CF(aDieListe)
            End If
        Catch ex As Exception
            Throw
        End Try
        ' Flags are set after construction, and removeZeros folds any zero terms left by quotients
        ' of remainders below 1.
        aResult.IsInfinite = (x.IsInfinite OrElse y.IsInfinite OrElse x.StartPeriodicPosition > -1 OrElse y.StartPeriodicPosition > -1)
        aResult.StartPeriodicPosition = startPeriodicPositionOfResult
        aResult.removeZeros()
        If signOfX * signOfY = -1 Then
            aResult = New CF(-aResult.ToNumDen())
        End If
        Return aResult
    End Operator

    ''' <summary>
    ''' True only for a list of exactly one term that is zero.
    ''' </summary>
    Public ReadOnly Property IsZero As Boolean
        Get
            Return terms.Count = 1 AndAlso terms(0).IsZero()
        End Get
    End Property

    ''' <summary>
    ''' Scales through c * [a0; a1, a2, ...] = [c*a0; a1/c, c*a2, a3/c, ...]: [1; 2] * 3 gives [3;
    ''' 2/3] = 3 + 3/2 = 9/2. The terms stay rational, and the result is typed Object, so callers
    ''' must cast it.
    ''' </summary>
    Public Shared Operator *(ByVal a As CF, ByVal rtnl As Rational) As Object
        Dim t As New List(Of Rational)
        If rtnl.IsZero() OrElse a.IsZero Then
            t.Add(New Rational(0.0))
        Else
            t.AddRange(a.terms)
            For i = 0 To t.Count - 1
                If i Mod 2 = 0 Then
                    t(i) *= rtnl
                Else
                    t(i) /= rtnl
                End If
            Next
        End If
        Return New CF(t)
    End Operator

    ''' <summary>
    ''' Negates through -(a0 + f) = (-1 - a0) + (1 - f) with f = K_aj(lenA - 1, 2) / K_aj(lenA, 1);
    ''' the new tail is 1/(1 - f) = ta/tb, expanded by getTerms. Example: -[1; 2] gives t0 = -2, ta
    ''' = 2 and tb = 1, so [-2; 2] = -3/2.
    ''' </summary>
    Public Shared Operator -(ByVal a As CF) As CF
        Dim t As New List(Of Rational)
        Dim lenA = a.terms.Count - 1
        If lenA = 0 Then
            t.Add(-a.terms(0))
            Return New CF(t)
        End If
        Dim t0 As Rational = (-1.0 - a.terms(0))
        Dim ta = a.K_aj(lenA, 1)
        Dim tb = a.K_aj(lenA, 1) - a.K_aj(lenA - 1, 2)
        Dim c = New CF(ta.Num * tb.Den, ta.Den * tb.Num) 'invert fraction
        t.Add(t0)
        t.AddRange(c.terms)
        Return New CF(t)
    End Operator

    ''' <summary>
    ''' Subtraction is addition of the negation.
    ''' </summary>
    Public Shared Operator -(ByVal a As CF, ByVal b As CF) As CF
        Return a + (-b)
    End Operator

    ''' <summary>
    ''' Continuant of the n terms starting at index j: K0 = 1, K1 = t(j), Ki = t(j+i-1) * K(i-1) +
    ''' K(i-2), and n &lt; 0 gives 0 so formulas may ask for K(-1). For [1; 2, 3], K_aj(2, 1) = 3*2
    ''' + 1 = 7 and K_aj(3, 0) = 10, the denominator and numerator of 10/7.
    ''' </summary>
    Public Function K_aj(ByVal n As Integer, ByVal j As Integer) As Rational
        If n < 0 Then
            Return New Rational(0.0)
        End If
        Dim re(n) As Rational

        For i = 0 To n
            If i = 0 Then re(0) = New Rational(1.0)
            If i = 1 Then re(1) = terms(j) 'terms empty according definition SelfContinuedFractions  //Zero is here 0.; ;  Then terms continue rather with second term, see kAJ(n, j) and kAJstar(n,j)s
            If i = n AndAlso n < 2 Then
                Return re(n)
            End If
            If i > 1 Then
                re(i) = terms(i + j - 1) * re(i - 1) + re(i - 2)
            End If
        Next i
        Return re(n)
    End Function

    ''' <summary>
    ''' Same recurrence over a plain array, used for the result terms kTerms in + and *; it reads
    ''' c(j) to c(j + n - 1), which must already be filled.
    ''' </summary>
    Public Shared Function K_aj(ByVal n As Integer, ByVal j As Integer, ByVal c() As Rational) As Rational 'also in class CF 'here we have statics and in class private function aber flexibel
        If n < 0 Then
            Return New Rational(0.0)
        End If
        Dim re(n) As Rational

        For i = 0 To n
            If i = 0 Then re(0) = New Rational(1.0)
            If i = 1 Then re(1) = c(j)  'empty terms in K-aj according definition SelfContinuedFractions  //Zero is here 0.; ;  Then terms continue rather with second term, see kAJ(n, j) and kAJStar(n,j)
            If i = n AndAlso n < 2 Then
                Return re(n)
            End If
            If i > 1 Then
                re(i) = c(i + j - 1) * re(i - 1) + re(i - 2)
            End If
        Next i
        Return re(n)
    End Function

    ''' <summary>
    ''' Value = K_aj(m, 0) / K_aj(m - 1, 1), the continuant over all m terms (ExtraCount included)
    ''' divided by the one over terms 1 to m - 1. The terms may be rational, so both Rationals are
    ''' divided by cross-multiplying and the result is reduced by their GCD.
    ''' </summary>
    Public Function ToNumDen() As Rational 'CF -> Rational
        Dim m As Integer = terms.Count + terms.ExtraCount
        Dim xn As Rational = K_aj(m, 0) 'xn = number
        Dim q As Rational = K_aj(m - 1, 1)

        Dim n = xn.Num * q.Den
        Dim d = xn.Den * q.Num
        Dim d1 = BigInteger.GreatestCommonDivisor(n, d) 'to prevent big not need numerator && denominator and make easier

        Return New Rational(n / d1, d / d1)
    End Function

    Public Function ToDouble() As Double 'Double from ToNumDen
        Dim m As Integer = terms.Count + terms.ExtraCount
        Dim xn As Rational = K_aj(m, 0)
        Dim q As Rational = K_aj(m - 1, 1)

        Dim n = xn.Num * q.Den
        Dim d = xn.Den * q.Num
        Dim d1 = BigInteger.GreatestCommonDivisor(n, d) 'to prevent big not need numerator && denominator and make easier

        Return New Rational(n / d1, d / d1).ToDouble

    End Function

    ''' <summary>
    ''' Builds "[a0; a1, ...]" with "(" before the period start, ")" after the last stored term when
    ''' a period exists, and any ExtraCount terms after it. It appends ",..." when IsInfinite, then
    ''' the exact fraction, a whole-plus-remainder form when the denominator is not 1, and the
    ''' double in en-US format.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s = ""
        Dim extraCount As Integer = terms.ExtraCount
        For i = 0 To terms.Count - 1 + extraCount
            If i = StartPeriodicPosition Then
                s += "("
            End If
            s += terms(i).ToString()
            If StartPeriodicPosition > -1 AndAlso i = terms.Count - 1 Then
                s += ")"
            End If
            If i < terms.Count - 1 + extraCount Then
                s += If(i = 0, "; ", ", ")
            End If
        Next
        Dim infinite = If(IsInfinite, ",...", "")
        s = "[" & s & infinite & "] = "
        'numeric
        Dim rtnl = ToNumDen()
        s = s & rtnl.ToStringBigInteger() & " = "
        If Not rtnl.Den.IsOne Then
            Dim remainder As BigInteger
            ' DivRem truncates toward zero, so for negative values this whole part can differ from
            ' the floored first term of getTerms.
            Dim quotient = BigInteger.DivRem(rtnl.Num, rtnl.Den, remainder)
            s = s & quotient.ToString() & " + (" & remainder.ToString() & "/" & rtnl.Den.ToString() & ")"
            s += " = "
        End If
        s += ToDouble().ToString(us)
        Return s
    End Function

End Class
