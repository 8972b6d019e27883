Imports System.Text.RegularExpressions

Module Program
    Dim opA As CF
    Dim opB As CF
    Dim cfResult As CF = Nothing
    Dim sResult As String
    Dim sA As String
    Dim sB As String
    Dim sOperator As String
    Dim IsInfinite As Boolean
    Dim us As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
    Dim IsATest As Boolean = False
    Dim posPeriodic As Integer = -1
    ''' <summary>
    ''' Display forms of the constants. Only phi and Eulers are substituted into operands; e and pi
    ''' use the longer literals in ParseAndCheckInput.
    ''' </summary>
    Dim e As String = "[2;1,2,1,1,4,1,1,6,1,1,8, ...]"
    Dim pi As String = "[3;7,15,1,292,1,1,1,2,1,3,1, ...]"
    Dim phi As String = " [1;1,1,1,1,1,1,1,1,1,1,1, ...]"
    Dim Eulers As String = "[0,1,1,2,1,2,1,4,3,13,5,1,1,8,1,2,4,1,1,40, ..." ' Euler's constant

    Sub Main(args As String())
        Try
            ' Three arguments run one calculation. Anything else starts the interactive loop.
            If args.Length = 3 Then
                sA = args(0)
                sOperator = args(1)
                sB = args(2)
                Calculate()
                Console.WriteLine(sResult)
            Else
                Dim intro As String = "Inputs for operands A and B may be:" & vbCrLf & vbCrLf &
                    " 1. a finite continued fraction [0; 1, 2] of integers" & vbCrLf &
                    " 2. a fraction like 43/45 " & vbCrLf &
                    " 3. or a decimal number as 0.9555555555555556" & vbCrLf & vbCrLf
                Console.WriteLine(intro)
                Console.WriteLine("Input syntax: 'operandA' 'operator' 'operandB'")
                While True
                    Console.WriteLine("For exmple: [2,(1,2)] + 2/4")
                    Console.Write("Your input (or 'CR' to exit): ")
                    Dim line = Console.ReadLine()
                    Dim parts As String()
                    If line = "" Then
                        ' Return leaves Main here, so the closing ReadLine wait is skipped.
                        Return
                    End If
                    ' Splitting on single spaces means operands must not contain spaces. '[2;
                    ' 1,2]' would be cut apart, and parts after the third are ignored.
                    parts = Split(line, " ")
                    If parts.Length < 3 Then
                        Console.WriteLine("Remember to leave a space before and after the operator.")
                    Else
                        sA = parts(0)
                        sOperator = parts(1)
                        sB = parts(2)
                        line = Trim(sOperator)
                        ' Only the operators +,-,*,/ are implemented.
                        If (InStr("-+*/", line) = 0) OrElse line.Length > 1 Then
                            Console.WriteLine("n/a Operator should be one of -,+,*,/")
                        Else
                            Calculate()
                            Console.WriteLine(sResult)
                        End If
                    End If
                End While
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Console.ReadLine()
    End Sub
    ''' <summary> Perform the operation indicated by the this.operator.
    ''' DOES: 
    '''  1. Convert 'operand A' string member to CF and check parsing correcness.
    '''  2. Convert 'operand B' string member to CF and check parsing correcness.
    '''  3. Display operands after parsing
    '''  3. If OK, execute this.operator as CF
    '''  4. Output result
    ''' 
    ''' NOTE: 
    '''  Only these operators are implemented:
    '''  +,-,*,/
    ''' </summary>
    Public Sub Calculate()
        Dim dA As Double
        Dim dB As Double
        Dim dResult As Double
        Try
            ' Catches the empty operator that a doubled space in the interactive input lets
            ' through.
            If (sOperator = "") Then
                sResult = "Please, select an operator."
                Exit Sub
            End If
            Dim message As String = ""
            If Not ParseAndCheckInput(sA, message, opA) Then
                sResult = message
                Exit Sub
            End If
            If Not ParseAndCheckInput(sB, message, opB) Then
                sResult = message
                Exit Sub
            End If
            sResult = "operand A:" & vbCrLf
            Display(opA)
            sResult &= "operand B:" & vbCrLf
            Display(opB)
            Select Case sOperator
                Case "+"
                    cfResult = opA + opB
                Case "-"
                    cfResult = opA - opB
                Case "*"
                    cfResult = opA * opB
                Case "/"
                    cfResult = opA / opB
                Case Else
                    sResult = "n/a Operator should be one of -,+,*,/"
                    Exit Sub
            End Select
            cfResult.removeZeros()
            sResult &= "'A' " & sOperator & " 'B' result:" & vbCrLf
            Display(cfResult)
            ' posPeriodic is module state left by parsing B. Clearing it keeps B's period from
            ' carrying into getMathML or the next parse.
            posPeriodic = -1
            sResult &= getMathML(Split(cfResult.ToString(), " = ")(0), cfResult) & vbCrLf
            If IsATest Then
                dA = opA.ToDouble()
                dB = opB.ToDouble()
                Dim test As Double = cfResult.ToDouble()
                Select Case sOperator
                    Case "+"
                        dResult = dA + dB
                    Case "-"
                        dResult = dA - dB
                    Case "*"
                        dResult = dA * dB
                    Case "/"
                        dResult = dA / dB
                End Select
                ' Relative error against the continued-fraction result. 1e-14 leaves about two of
                ' Double's roughly 16 significant digits for rounding.
                Dim err As Double = (dResult - test) / test
                If Math.Abs(err) > 0.00000000000001 Then
                    Throw New Exception("There was an error while executing.")
                End If
            End If
        Catch ex As Exception
            ' This replaces everything accumulated in sResult, so a failure shows only the
            ' message.
            sResult = ex.Message
        End Try
    End Sub
    ''' <summary> Display result of operation.   </summary>
    Public Sub Display(cf As CF)
        ' Each '=' in the CF text starts a new line, so its equivalent forms print one per line.
        sResult &= cf.ToString.Replace("=", vbCrLf & "=") & vbCrLf
        sResult &= "-------------------------------------" & vbCrLf
    End Sub
    ''' <summary> Parse  'A' or 'B' strings into CF or check for valid or invalid input.
    ''' 
    ''' DOES: 
    '''  1. Replace the named constants (e, pi, phi, Euler's) by their terms.
    '''  2. Proceed if the string contains "/", ",", ";" in [] 
    '''  3. IF a fraction p/q => construct CF(p,q)
    '''  4. Change "a;b,c" or "[a;b,c]" = [a;b+1/c] to CF([a,b,c])
    '''  5. Check that every term could be parsed.
    '''  6. Check for invalid operands or output CF(terms.ToArray)
    ''' </summary>
    Public Function ParseAndCheckInput(s As String, ByRef message As String, ByRef cf As CF) As Boolean
        Dim ai As Rational()
        ' --------------------------------------------------------------------------
        ' 1. Replace the named constants by their terms.
        ' --------------------------------------------------------------------------
        s = Regex.Replace(s, "(?i)^(\s*e\s*)$", "2, 1, 2, 1, 1, 4, 1, 1, 6, 1, 1, 8, 1, 1, 10, 1, 1, 12, 1, 1, 14, 1, 1, 16, 1, 1, 18, 1, 1, 20, 1, 1, 22, 1, 1, 24, 1, 1, 26, 1, 1, 28, 1, 1, 30, 1, 1, 32, 1, 1, 34, 1, 1, 36, 1, 1, 38, 1, 1, 40, 1, 1, 42, 1, 1, 44, 1, 1, 46, 1, 1, 48, 1, 1, 50, 1, 1, 52, 1, 1, 54, 1, 1, 56, 1, 1, 58, 1, 1, 60, 1, 1, 62, 1, 1, 64, 1, 1, 66")
        s = Regex.Replace(s, "(?i)pi", "[3; 7, 15, 1, 292, 1, 1, 1, 2, 1, 3, 1, 14, 2, 1, 1, 2, 2, 2, 2, 1, 84, 2, 1, 1, 15, 3, 13, 1, 4, 2, 6, 6, 99, 1, 2, 2, 6, 3, 5, 1, 1, 6, 8, 1, 7, 1, 2, 3, 7, 1, 2, 1, 1, 12, 1, 1, 1, 3, 1, 1, 8, 1, 1, 2, 1, 6, 1, 1, 5, 2, 2, 3, 1, 2, 4, 4, 16, 1, 161, 45, 1, 22, 1, 2, 2, 1, 4, 1, 2, ... ]")
        ' The phi text starts with a space. Spaces are removed on the next lines, so this has no
        ' effect.
        s = Regex.Replace(s, "(?i)phi", phi)
        s = Regex.Replace(s, "(?i)Euler's[ a-zA-Z]*", Eulers)
        ' Parentheses survive this step because they mark the start of the period.
        s = s.Replace("[", "").Replace("]", "").Replace(" ", "") ' Remove square brackets and spaces
        If s = "" Then
            message = "n/a: missing operand value."
            Return False
        Else
            ' The integer part becomes simply the first term.
            s = s.Replace(";", ",")
            ' This must run before the next line, which strips the ', ...' it looks for.
            IsInfinite = s.IndexOf("...") > -1
            s = Regex.Replace(s, ",\s*\.+\s*", "") ' remove ", ..."
            Dim ar = Split(s, ",")
            ReDim ai(ar.Length - 1)
            posPeriodic = -1
            ' --------------------------------------------------------------------
            ' 3. IF a fraction "p/q" => construct CF((p,q)) 
            ' --------------------------------------------------------------------
            For i As Integer = 0 To ar.Length - 1
                ' A '..' without a preceding comma, e.g. '1...', ends the terms here. ai is cut to
                ' the i terms already parsed.
                If InStr(ar(i), "..") Then
                    ' Infinity
                    IsInfinite = True
                    ReDim Preserve ai(i - 1) ' Match the length of ai with the term data entered.
                    Exit For
                End If
                s = ar(i)
                ' Only '(' is recorded and ')' is dropped, so the period always runs to the last
                ' term. With several '(' the last one wins.
                If InStr(s, "(") Then
                    posPeriodic = i
                End If
                s = s.Replace("(", "").Replace(")", "")
                ' With more than one term, 'p/q' becomes one rational term of the list. A lone
                ' 'p/q' takes the Else branch and returns CF(p, q) at once.
                If InStr(s, "/") And (ar.Length > 1) Then
                    Dim pq As String() = Split(s, "/")
                    If pq.Length <> 2 Then
                        message = "n/a. Could not parse: " & s
                        Return False
                    Else
                        ' Insert 'p/q' => ai[i]=Rational.ParseFraction('p/q')
                        ' ----------------------------------------------------
                        ai(i) = Rational.ParseFraction(s)
                    End If
                Else
                    If InStr(s, "/") <> 0 Then
                        ' One term with fraction
                        Dim pq As String() = Split(s, "/")
                        Dim bi(1) As BigInteger
                        For j As Integer = 0 To 1
                            If Not BigInteger.TryParse(pq(j), bi(j)) Then
                                message = "n/a. Could not parse: " & pq(j) : Return False
                            End If
                        Next j
                        cf = New CF(bi(0), bi(1))
                        Return True
                    Else
                        ' Single numeric value: int or decimal
                        ai(i) = Rational.ParseRational(s, Nothing)
                    End If
                End If
                ' A term left as Nothing ends parsing with its text in the message.
                If ai(i) Is Nothing Then
                    message = "n/a. Could not parse: " & s : Return False
                End If
            Next i
            Dim terms = New List(Of Rational)
            terms.AddRange(ai)
            cf = New CF(terms, posPeriodic)
            ' Periodic input counts as infinite even without '...'.
            cf.IsInfinite = IsInfinite OrElse posPeriodic > -1
            If posPeriodic > -1 Then
                ' Add the periodicity to terms.
                ' ----------------------------
                Dim termsPeriodic As New List(Of Rational)
                ' Unrolls the period by ExtraCount more terms through the wrapping indexer. Terms
                ' 3,7,15,292 with the period at 1 give 14 terms: 3, then 7,15,292 four times, then
                ' 7.
                Dim pos As Integer = cf.terms.Count + cf.terms.ExtraCount - 1
                For ii As Integer = 0 To pos
                    termsPeriodic.Add(cf.terms(ii))
                Next
                ' The rebuilt CF carries no period, so the start position is set again below.
                cf = New CF(termsPeriodic)
                cf.IsInfinite = True
            End If
            cf.StartPeriodicPosition = posPeriodic
            Return True
        End If
    End Function
    ''' <summary> Get a continued fraction visualization in MathML </summary>
    ''' <param name="s2"> Input string s2: e.g. [2; 1,2,1,4,1] or [2; 1, 2, 1, ...] or
    '''                           [5; 7, 2, 2, ...]
    ''' </param>
    ''' <returns> The MathML visualization of s2 as a string </returns>
    Function getMathML(s2 As String, cf As CF, Optional a As Rational() = Nothing)
        ' This only ever sets IsInfinite to True. Its False value comes from ParseAndCheckInput.
        If InStr(s2, "...") Then
            IsInfinite = True
        End If
        s2 = s2.Replace(";", ",").Replace("[", "").Replace("]", "")
        s2 = Regex.Replace(s2, ",\s*\.+", "") ' remove ", ..."
        Dim aFrac As String() = New String() {}
        Dim t As String()
        Dim m As String
        ' ---------------------------------------------------------------------
        ' Here we have the 'a' array already as the input value. So, 
        ' fill the t array from 'a' and split the string s2 into the aFrac array.
        ' ---------------------------------------------------------------------
        If Not a Is Nothing Then
            ReDim t(a.Length - 1)
            For i As Integer = 0 To a.Length - 1
                t(i) = a(i).ToString()
            Next i
            aFrac = Split(s2, ",")
        Else
            '----------------------------------------------------------------------
            ' The t array contains the integer part t[0] and the fraction part 
            ' t[1] .. t[n-1].
            ' ---------------------------------------------------------------------
            '    a0    a1     a2     a3     a4
            t = Split(s2, ",") '  0    1      2      3      4  t
        End If
        m = "<math xmlns='http://www.w3.org/1998/Math/MathML' mode='display'>" & vbCrLf
        ' Red marks periodic terms, so the integer part is red only when the period starts at it.
        If cf.StartPeriodicPosition <> 0 Then
            m &= "<mn style='color:blue'>" & t(0) & "</mn>" & vbCrLf
        Else
            m &= "<mn style='color:red'>" & t(0) & "</mn>" & vbCrLf
        End If
        Try
            ' A single non-periodic term is drawn as the integer alone. posPeriodic here is the
            ' module field left by the last parse.
            If Not (t.Length = 1 AndAlso posPeriodic = -1) Then
                m &= "<mo>+</mo>" & vbCrLf
                ' -------------------------------------------------------------------
                ' Now for the fraction part:
                ' Loop the t[] array from left to right.
                ' -------------------------------------------------------------------
                Dim nPeriodic As Integer = 0
                If cf.StartPeriodicPosition > -1 Then IsInfinite = True
                Dim i As Integer
                For i = 1 To t.Length - 1 + nPeriodic  ' i=1..4: p[i]/q[i]:  1/a1, 2/a2, 1/a3, 4/a4, (b=1/∞)
                    ' ------------------------------------------------------------
                    ' High school algorithm: a/b style:
                    ' ' 1/a1
                    ' ------------------------------------------------------------
                    If i < t.Length + nPeriodic - IIf(nPeriodic = 0, 1, 0) OrElse nPeriodic = 0 OrElse (a IsNot Nothing) Then
                        m &= "<mfrac>" & vbCrLf
                        If a Is Nothing Then
                            m &= "<mn>1</mn>" & vbCrLf
                        Else
                            m &= "<mn>" & aFrac(i - 1) & "</mn>" & vbCrLf
                        End If
                        m &= "<mrow>"
                        m &= vbCrLf
                    End If
                    Dim pos As Integer = i
                    ' Maps an index onto the period. Within range it returns the same index, e.g.
                    ' with 4 terms and the period at 1, i = 3 gives 1 + 2 Mod 3 = 3.
                    If pos >= t.Length - 1 AndAlso posPeriodic > -1 Then
                        pos = posPeriodic + (i - posPeriodic) Mod (t.Length - posPeriodic)
                    End If
                    If pos < t.Length Then
                        ' The blue is in contrast with black but both are wrong as positions in actual
                        ' fractions are reversed in the layout.
                        If posPeriodic = -1 OrElse i < posPeriodic Then
                            m &= "<mn style='color:blue'>" & t(pos) & "</mn>" & vbCrLf
                        ElseIf Not i < posPeriodic Then
                            m &= "<mn style='color:red'>" & t(pos) & "</mn>" & vbCrLf
                        Else
                            m &= "<mn style='color:black'>" & t(pos) & "</mn>" & vbCrLf
                        End If
                        ' No '+' after the last term, where the tail or '...' follows.
                        If i < nPeriodic + t.Length - 1 Then
                            m &= "<mo>+</mo>" & vbCrLf
                        End If
                    Else
                        Exit For
                    End If
                Next i
                ' After a completed For, i equals t.Length, so aFrac(i - 1) is the last numerator
                ' string.
                If Not a Is Nothing Then
                    m &= "<mo>+</mo>" & vbCrLf
                    m &= "<mn>" & aFrac(i - 1) & "</mn>" & vbCrLf
                End If
                If IsInfinite Then
                    If a IsNot Nothing Then
                        m &= "<mo>...</mo>" & vbCrLf
                    Else
                        m &= "<mo>+...</mo>" & vbCrLf
                    End If
                End If
                ' One closing pair for each mfrac opened in the loop, i.e. one per term after
                ' t(0).
                For i = 1 To t.Length - 1
                    m &= "</mrow></mfrac>" & vbCrLf
                Next
                ' Cleared so the next drawing starts non-periodic.
                posPeriodic = -1
            End If
        Catch ex As Exception
        End Try
        ' A failure inside the Try is swallowed, so the partial markup is still closed and
        ' returned.
        m &= "</math>"
        Return m
    End Function

End Module
