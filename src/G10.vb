''' <summary>
''' Holds process-wide settings and constants as public shared mutable fields, so any change made
''' anywhere is seen by all code reading them.
''' </summary>
Public Class G10
    ''' <summary>
    ''' Fixed to en-US, so it does not depend on the machine's locale.
    ''' </summary>
    Public Shared us As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
    Public Shared nDec As Integer = 15
    Public Shared sImg As String = "i"
    Public Shared frac As Boolean = True
    Public Shared eng As Boolean = True
    Public Shared bCancel As Boolean = False
    Public Shared currentBase As Rational.Base = Rational.Base.Decimal
    Public Shared phi As Double = 1.618033988749895
End Class
