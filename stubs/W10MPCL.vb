' Stand-in for W10MPCL, the maker's own class library, which no registry serves: only the two
' members that the program calls, unqualified through its imports of the two types.
Namespace W10MPCL
    Public Class MyClsRegex
        ''' <summary>True when the text holds a digit.</summary>
        Public Shared Function ContainNumber(text As String) As Boolean
            Return text.Any(Function(c) Char.IsDigit(c))
        End Function
    End Class
    Public Class MathClass
        Public Shared Function IsEven(number As Long) As Boolean
            Return number Mod 2 = 0
        End Function
    End Class
End Namespace
