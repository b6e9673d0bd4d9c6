' Stand-in for the VB6 support module of Microsoft.VisualBasic.Compatibility: the two members the
' program calls, handed on to Visual Basic's Format and an array copy.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(If(TypeOf Expression Is String AndAlso IsNumeric(Expression), Val(Expression), Expression), Style)
        End Function

        Public Function CopyArray(ByVal Source As Array) As Array
            Return If(Source Is Nothing, Nothing, CType(Source.Clone(), Array))
        End Function

    End Module

End Namespace
