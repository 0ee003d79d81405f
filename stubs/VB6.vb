' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility): VB6.Format only.
Namespace Microsoft.VisualBasic.Compatibility
    Public Module VB6
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function
    End Module
End Namespace
