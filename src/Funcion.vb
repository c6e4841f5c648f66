Namespace Funcion
    Public Class Funcion
        ''' <summary>
        ''' The highest value of column campo in table tabla plus one, or 0 when the table has no
        ''' rows. Both are names, spliced into the SQL; the connection stays open.
        ''' </summary>
        Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlConnection) As Long
            Dim cmd As New SqlCommand("SELECT isnull(MAX(" & campo & ") + 1, 0) FROM " & tabla, cnn)
            Return CLng(cmd.ExecuteScalar())
        End Function
    End Class

    Public Class Cadenas
        ''' <summary>
        ''' Returns texto with every buscar replaced by reemplazo.
        ''' </summary>
        Public Shared Function Reemplazar(ByVal texto As String, ByVal buscar As String, ByVal reemplazo As String) As String
            Return texto.Replace(buscar, reemplazo)
        End Function
    End Class
End Namespace
