' Stand-in for the number helper of atcUtility that this project calls, an outside library that can't be had here.
Namespace atcUtility
    Public Module modMath
        ''' <summary>Not-a-number, the value that marks a missing value.</summary>
        Public Function GetNaN() As Double
            Return Double.NaN
        End Function
    End Module
End Namespace
