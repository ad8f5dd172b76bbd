''' <summary>
''' Get builds one S1300Mapping from fixed values, attaches two identical union-contribution
''' entries, and returns it in a single-item list. It holds a connection from Connection().banco
''' open while it does this, and any exception turns the result into Nothing instead of a list.
''' </summary>
Public Class S1300Business

    Public Function [Get]() As List(Of S1300Mapping)
        Try
            ' The Using block disposes the connection when Get returns, including when an
            ' exception passes to the Catch.
            Using conn = New Connection().banco

                Dim lista As New List(Of S1300Mapping)

                Dim retorno As New S1300Mapping

                retorno.indRetif = 1
                retorno.nrRecibo = "123456789"
                retorno.indApuracao = 1
                retorno.perApur = "2018-01"
                retorno.tpAmb = 1
                retorno.procEmi = 1
                retorno.verProc = 12
                retorno.tpInsc = 1
                retorno.nrInsc = "11222333000181"

                Dim listaContri As New List(Of S1300ContribSind)
                ' The range 0 To 1 is inclusive, so the loop adds two entries.
                For i As Integer = 0 To 1
                    Dim contri As New S1300ContribSind
                    contri.cnpjSindic = "11222333000181"
                    contri.tpContribSind = 1
                    ' The D suffix makes this a Decimal literal, which keeps the cents exact.
                    contri.vlrContribSind = 1256.36D

                    listaContri.Add(contri)
                Next

                retorno.listaContribSind = listaContri

                lista.Add(retorno)

                Dim sql As String = ""

                Return lista
            End Using

        Catch ex As Exception
            ' The exception is swallowed rather than rethrown, so callers must check for Nothing.
            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(s1300 As S1300Mapping)
        Try

        Catch ex As Exception

        End Try
    End Function

    Public Function Update(s1300 As S1300Mapping)
        Try

        Catch ex As Exception

        End Try
    End Function

    Public Function Insert(s1300 As S1300Mapping)
        Try


        Catch ex As Exception

        End Try
    End Function

    Public Function MaxID()
        Try


        Catch ex As Exception

        End Try
    End Function

End Class
