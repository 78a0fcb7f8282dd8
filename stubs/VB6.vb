' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility): only Format, which src/Matrix.vb calls.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6
    Public Module Formatting
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function
    End Module
End Namespace
