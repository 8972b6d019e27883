''' <summary>
''' The calculator's uses, run through Program.Main as a user starts it. Main keeps its state in
''' the module and these tests redirect the Console, so they stay in one class, which xunit runs one
''' at a time.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Each run points the Console at fresh reader and writer objects before Main starts. Three
    ''' arguments ask for one calculation. No arguments start the line-by-line session, which reads
    ''' from input until the input ends.
    ''' </summary>
    Private Shared Function Run(input As String, ParamArray args As String()) As String
        Dim output As New StringWriter()
        Console.SetIn(New StringReader(input))
        Console.SetOut(output)
        Program.Main(args)
        Return output.ToString()
    End Function

    ''' <summary> The fraction printed under the result's continued fraction. </summary>
    Private Shared Function ResultFraction(output As String) As String
        ' The search starts at "result:" so that the operands' own "= p/q" lines are skipped. The
        ' match is the first line that begins with "= ". \S+ stops before the trailing space, so
        ' for the calculation below it returns "41/12".
        Return Regex.Match(output.Substring(output.IndexOf("result:")), "\n= (\S+)").Groups(1).Value
    End Function

    <Fact>
    Public Sub OneCalculationFromThreeArguments()
        ' [2;1,2] = 2+1/(1+1/2) = 8/3, and 3/4 = [0;1,3]. Their sum is 32/12+9/12 = 41/12 =
        ' 3+5/12. Then 12/5 = 2+2/5, 5/2 = 2+1/2 and 2 is left, which gives [3;2,2,2].
        Dim output = Run("", "[2;1,2]", "+", "3/4")
        Assert.Contains("operand A:" & vbCrLf & "[2; 1, 2] " & vbCrLf & "= 8/3 " & vbCrLf & "= 2 + (2/3) " & vbCrLf & "= 2.666", output)
        Assert.Contains("operand B:" & vbCrLf & "[0; 1, 3] " & vbCrLf & "= 3/4 ", output)
        Assert.Contains("result:" & vbCrLf & "[3; 2, 2, 2] " & vbCrLf & "= 41/12 " & vbCrLf & "= 3 + (5/12) " & vbCrLf & "= 3.4166666666666665", output)
    End Sub

    <Fact>
    Public Sub InteractiveSessionAnswersEachLineUntilTheEndOfInput()
        ' The empty line ends the session, so the "3 + 4" after it is never answered and no "= 7"
        ' can appear.
        Dim output = Run("[2;1,2] + 3/4" & vbLf & "1+2" & vbLf & "1 % 2" & vbLf & "1  + 2" & vbLf & vbLf & "3 + 4" & vbLf)
        Assert.StartsWith("Inputs for operands A and B may be:", output)
        Assert.Contains("Your input (or 'CR' to exit): operand A:", output)
        Assert.Contains("= 41/12", output)
        Assert.Contains("Remember to leave a space before and after the operator.", output)
        Assert.Contains("n/a Operator should be one of -,+,*,/", output)
        Assert.Contains("Please, select an operator.", output)
        Assert.DoesNotContain("= 7", output)
        ' Even after a valid line, the output ends with a fresh prompt once the input runs out.
        Assert.EndsWith("Your input (or 'CR' to exit): ", Run("1 + 2" & vbLf))
    End Sub

    ''' <summary>
    ''' [3;7,15,1] is 355/113, so dividing by 2 gives 355/226. The decimal 0.9555555555555556 is
    ''' read exactly over 10^16, so subtracting it from 43/45 leaves a tiny nonzero difference
    ''' rather than 0.
    ''' </summary>
    <Theory>
    <InlineData("[1;2,3]", "*", "[0;4,5]", "50/147")>
    <InlineData("43/45", "-", "0.9555555555555556", "-1/22500000000000000")>
    <InlineData("[3;7,15,1]", "/", "2", "355/226")>
    <InlineData("-3/4", "*", "2", "-3/2")>
    <InlineData("3", "+", "4", "7")>
    <InlineData("3/2", "+", "4/3", "17/6")>
    Public Sub OperatorsGiveExactResults(a As String, op As String, b As String, expected As String)
        Assert.Equal(expected, ResultFraction(Run("", a, op, b)))
    End Sub

    <Fact>
    Public Sub PiPlusEIsTheExactSumOfTheOperands()
        Dim output = Run("", "pi", "+", "e")
        ' The first three "= p/q" lines are operand A, operand B and the result, in that order.
        ' Cross-multiplying checks a + b = sum without the test needing to know the fractions
        ' chosen for pi and e.
        Dim values = Regex.Matches(output, "\n= (\d+)/(\d+)").Select(Function(m) (BigInteger.Parse(m.Groups(1).Value), BigInteger.Parse(m.Groups(2).Value))).ToList()
        Dim a = values(0), b = values(1), sum = values(2)
        Assert.Equal((a.Item1 * b.Item2 + b.Item1 * a.Item2) * sum.Item2, sum.Item1 * a.Item2 * b.Item2)
    End Sub

    <Theory>
    <InlineData("[2,1,2]", "[2; 1, 2] ")>
    <InlineData("0.75", "[0; 1, 3] ")>
    <InlineData("-3/4", "[-1; 4] ")>
    <InlineData("[1;0.5,3]", "[1; 1/2, 3] " & vbCrLf & "= 11/5 ")>
    <InlineData("[1;1/2,3]", "[1; 1/2, 3] ")>
    <InlineData("e", "[2; 1, 2, 1, 1, 4, 1, 1, 6,")>
    <InlineData("pi", "[3; 7, 15, 1, 292, 1, 1, 1, 2,")>
    <InlineData("phi", "[1; 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1,...] ")>
    <InlineData("Euler's", "[0; 1, 1, 2, 1, 2, 1, 4, 3, 13, 5, 1, 1, 8, 1, 2, 4, 1, 1, 40,...] ")>
    <InlineData("[1;2,...]", "[1; 2,...] ")>
    <InlineData("[2;(1,2)]", "[2; (1, 2, 1, 2,")>
    Public Sub EveryOperandForm(operand As String, expected As String)
        ' A comma may stand for the semicolon. -3/4 takes the floor -1 and leaves 1/4. A decimal
        ' term prints as a fraction: 1+1/(1/2+1/3) = 11/5. Endless operands are checked only by
        ' their first terms, and the cut-off ones end in ",...]".
        Assert.Contains("operand A:" & vbCrLf & expected, Run("", operand, "+", "0"))
    End Sub

    <Fact>
    Public Sub APeriodicOperandGivesAPeriodicResult()
        ' [2;(1,2)] equals 1+√3. Adding 1/2 gives about 3.232, whose expansion repeats (4, 3).
        Assert.Contains("result:" & vbCrLf & "[3; (4, 3), 4, 3", Run("", "[2;(1,2)]", "+", "2/4"))
    End Sub

    <Theory>
    <InlineData("[]", "+", "1", "n/a: missing operand value.")>
    <InlineData("1", "+", "[1;2,x]", "n/a. Could not parse: x")>
    <InlineData("[1;2/x]", "+", "1", "n/a. Could not parse: 2/x")>
    <InlineData("x/2", "+", "1", "n/a. Could not parse: x")>
    <InlineData("1", "", "2", "Please, select an operator.")>
    <InlineData("[1;2]", "/", "0", "Attempted to divide by zero.")>
    Public Sub InputErrorsAreAnsweredByTheirMessages(a As String, op As String, b As String, message As String)
        ' The whole trimmed output must equal the message, so nothing else may be printed for a
        ' rejected input.
        Assert.Equal(message, Run("", a, op, b).TrimEnd())
    End Sub

    <Fact>
    Public Sub TheResultIsDrawnAsMathML()
        Dim finite = Run("", "[2;1,2]", "+", "3/4")
        Dim math = finite.Substring(finite.IndexOf("<math xmlns='http://www.w3.org/1998/Math/MathML' mode='display'>"))
        Assert.Contains("<mn style='color:blue'>3</mn>", math)
        ' [3;2,2,2] has three terms below the integer part, so three nested <mfrac> elements each
        ' have 1 as numerator. A periodic result ends in "+...", and a single-term result has no
        ' fraction at all.
        Assert.Equal(3, Regex.Matches(math, "<mfrac>" & vbCrLf & "<mn>1</mn>" & vbCrLf & "<mrow>" & vbCrLf & "<mn style='color:blue'> 2</mn>").Count)
        Assert.EndsWith("</mrow></mfrac>" & vbCrLf & "</mrow></mfrac>" & vbCrLf & "</mrow></mfrac>" & vbCrLf & "</math>", math.TrimEnd())
        Assert.Contains("3</mn>" & vbCrLf & "<mo>+...</mo>" & vbCrLf & "</mrow></mfrac>", Run("", "[2;(1,2)]", "+", "2/4"))
        Dim oneTerm = Run("", "3", "+", "4")
        Assert.Contains("<mn style='color:blue'>7</mn>" & vbCrLf & "</math>", oneTerm)
        Assert.DoesNotContain("<mfrac>", oneTerm)
    End Sub
End Class
