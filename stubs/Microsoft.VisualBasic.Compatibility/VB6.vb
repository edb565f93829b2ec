' Stand-in for the VB6 compatibility library's Format, which is not to be had here. It hands on
' to Microsoft.VisualBasic's Format; as VB6 did, a numeric string is formatted as its number.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If TypeOf Expression Is String AndAlso IsNumeric(Expression) Then Expression = CDbl(Expression)
            Return Strings.Format(Expression, Style)
        End Function
    End Module
End Namespace
