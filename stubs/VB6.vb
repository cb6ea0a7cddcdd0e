' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library, not on this
' machine): only VB6.Format, which formats a numeric string as the number it holds, as VB6 did.
Namespace Microsoft.VisualBasic.Compatibility
    Public Module VB6
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If TypeOf Expression Is String AndAlso IsNumeric(Expression) Then Expression = CDbl(Expression)
            Return Strings.Format(Expression, Style)
        End Function
    End Module
End Namespace
