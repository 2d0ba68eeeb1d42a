' Stand-in for the maker's helper module (not to be had here): the member the program calls.
Namespace Net

    Public Module DranolixHelpers

        ''' <summary>The value when it holds one; the default for Nothing, DBNull or "" ("**" gives 0).</summary>
        Public Function ValNull(ByVal byValor As Object, ByVal byPadrao As Object) As Object
            If byValor Is Nothing OrElse IsDBNull(byValor) OrElse CStr(byValor) = "" Then
                If TypeOf byPadrao Is String AndAlso byPadrao = "**" Then Return 0
                Return byPadrao
            End If
            Return byValor
        End Function

    End Module

End Namespace
