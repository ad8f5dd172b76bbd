Partial Public Class S2210Business

    ''' <summary>
    ''' Date of the payroll accident (CAT) whose codigo is IDAcidente, the same value ListFolha
    ''' returns as dtAcid. Nothing when no CAT row matches or the query fails.
    ''' </summary>
    Public Function GetdtacidByIdAcidente(IDAcidente As Integer?) As Date?
        Try
            Using db As SqlClient.SqlConnection = New Connection().banco
                Dim sqlQuery As String = "SELECT DataAcidente FROM cat WHERE codigo = @IDAcidente AND CODEMP = @codemp AND CODFIRMA = @codfirma"
                Return db.Query(Of Date?)(sqlQuery, New With {IDAcidente, .codemp = [Shared].Empresa, .codfirma = [Shared].Firma}).SingleOrDefault()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
        Return Nothing
    End Function

End Class
