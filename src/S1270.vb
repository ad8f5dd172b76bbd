''' <summary>
''' Calls S1270Business.Get but writes no XML; Gera returns an empty list, or Nothing when that call
''' throws.
''' </summary>
Public Class S1270

    Function Gera(eventoList As List(Of Evento)) As List(Of S1270Mapping)

        Try
            Dim retorno As New List(Of S1270Mapping)

            Dim listaS1270 As List(Of S1270Mapping) = New S1270Business().Get()

            Return retorno

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
