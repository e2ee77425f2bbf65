Namespace Extensions
Module StringExtensions
    ''' <summary>
    ''' Returns True if the expression is a valid Guid.  
    ''' </summary>
    ''' <param name="expression"></param>
    ''' <returns>True if the expression is a valid Guid; otherwise, False. Also returns False
    ''' if the parameter is Nothing</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function IsGuid(ByVal expression As Object) As Boolean

        ' Takes Object so that Guid values return True directly. Strings are parsed, and every
        ' other type returns False.
        If expression Is Nothing Then
            Return False
        End If

        If TypeOf expression Is Guid Then
            Return True
        End If

        Dim str As String = TryCast(expression, String)

        If str Is Nothing Then
            Return False
        Else
            Try
                ' The Guid constructor throws on a bad format, so each invalid string costs one
                ' caught exception.
                Dim tm As New Guid(str)
                Return True
            Catch ex As Exception
                ' Format of guid was invalid...return false.
            End Try

            Return False
        End If

    End Function

End Module
End Namespace
