''' <summary>
''' List of continued-fraction terms. posPeriodic is the index where the repeating block starts, or
''' -1 when there is none.
''' </summary>
Public Class TermsList
    Inherits List(Of Rational)
    Public posPeriodic As Integer
    Public Sub New()
        posPeriodic = -1
    End Sub
    Public Sub New(terms As List(Of Rational))
        posPeriodic = -1
        AddRange(terms)
    End Sub
    Public Sub New(terms As List(Of Rational), startPeriodicPosition As Integer)
        posPeriodic = -1
        AddRange(terms)
        posPeriodic = startPeriodicPosition
    End Sub
    Default Public Property Items(index As Integer) As Object
        Get
            If index < Me.Count Then
                Return (MyBase.Item(index))
            Else
                Dim newIndex = index
                ' The index value could be an infinite value like termsList[300]
                ' In this case any modulus calculation shall not be subtracted by 1.
                ' Examples:
                ' cf=[3;(14)]: cf.terms[1] = 14: pos.=1=0+(1-0) % 2=0+1 % 2 => [14]
                ' cf=[3;(7,15,292)]: cf.terms[2] = 15: pos.= 2=0+(2-0) % 3=0+2 % 3 => [15]
                ' cf=[3;(7,15,292)]: cf.terms[5] = 7: pos.=5=0+(5-0) % 3=0+ 5 % 3 => [7]
                ' cf=[3;(7,15,292)]: cf.terms[6] = 15: pos.=6=0+(6-0) % 3=0+ 6 % 3 => [15]
                ' cf=[3;(4,(7,15,292),5)] cf.terms[6] = 292: pos.=6=2+(6-2) % 3=2+4 % 3 => 4%3 = 1 => [292]
                If newIndex >= Me.Count - 1 Then
                    ' Past the stored terms, the index wraps into the block from posPeriodic to
                    ' the last term. With terms 3,7,15,292 and posPeriodic 1, index 4 gives 1 + 3
                    ' Mod 3 = 1, i.e. 7.
                    newIndex = posPeriodic + (index - posPeriodic) Mod (Me.Count - posPeriodic)
                End If
                Return (MyBase.Item(newIndex))
            End If
        End Get
        Set(value As Object)
            ' Writes are not wrapped, so index must be below Count.
            MyBase.Item(index) = value
        End Set
    End Property
    ''' <summary> Add 10 for the period. E.g: [3;(7,15,292)] = [3;7,15,292,7,15,292,7,15,292...]
    ''' 
    ''' In order to access the appropriate elements when the CF is periodic, we 
    ''' use formula: cf.terms[idx]=x[5+(idx-3)%3] % operation yields cycle of 0..2. E.g
    ''' => 5+0, 5+1, 5+2 for idx=3,4,5 then repeats cycle for idx 6..8 etc.
    ''' </summary>
    Public ReadOnly Property ExtraCount As Object
        Get
            Dim result = 0
            ' Only periodic lists get ten unrolled extra terms. Finite ones get 0.
            If posPeriodic > -1 Then
                result += 10
            End If
            Return result
        End Get
    End Property
End Class
