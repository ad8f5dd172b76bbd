' Maps numeric codes from S5001 records to readable labels and runs two operations on the S5001
' table through Dapper. The three lookup functions turn a nullable integer code into a "code -
' description" string and return Nothing for null or unlisted codes. One query fetches the
' IDEvento stored for a given idEsocial, and one statement deletes every row whose tpAmb is 2.
' Both database methods open their own connection from Connection().bancoESocial and dispose it on
' exit. They show any exception in a message box instead of rethrowing it, so callers only ever
' see Nothing or False on failure.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S5001Business

    ''' <summary>
    ''' Comparing an Integer? with a literal gives a nullable Boolean, and If treats a null result
    ''' as False. So a Nothing argument fails every branch and falls through to Return Nothing. The
    ''' accepted codes are 11 to 19, 21 to 23, 31 and 32, 41 to 49, 81 to 88, and 91 to 98. Codes in
    ''' the gaps, such as 20, 50 or 90, also get Nothing.
    ''' </summary>
    Public Function tpValorDescricao(tpValor As Integer?) As String

        ' Codes are tested in ascending order until one matches, and each label begins with its
        ' own code. For example, 42 fails every test from 11 through 41 and returns the label that
        ' starts with "42 - ".
        If (tpValor = 11) Then
            Return "11 - Base de cálculo da contribuição previdenciária normal"
        ElseIf (tpValor = 12) Then
            Return "12 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 15 anos de contribuição"
        ElseIf (tpValor = 13) Then
            Return "13 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 20 anos de contribuição"
        ElseIf (tpValor = 14) Then
            Return "14 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 25 anos de contribuição"
        ElseIf (tpValor = 15) Then
            Return "15 - Base de cálculo da contribuição previdenciária adicional normal - Exclusiva do empregador"
        ElseIf (tpValor = 16) Then
            Return "16 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 15 anos de contribuição - Exclusiva do empregador"
        ElseIf (tpValor = 17) Then
            Return "17 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 20 anos de contribuição - Exclusiva do empregador"
        ElseIf (tpValor = 18) Then
            Return "18 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 25 anos de contribuição - Exclusiva do empregador"
        ElseIf (tpValor = 19) Then
            Return "19 - Base de cálculo da contribuição previdenciária exclusiva do empregado"
        ElseIf (tpValor = 21) Then
            Return "21 - Valor total descontado do trabalhador para recolhimento à Previdência Social"
        ElseIf (tpValor = 22) Then
            Return "22 - Valor descontado do trabalhador para recolhimento ao SEST"
        ElseIf (tpValor = 23) Then
            Return "23 - Valor descontado do trabalhador para recolhimento ao SENAT"
        ElseIf (tpValor = 31) Then
            Return "31 - Valor pago ao trabalhador a título de salário-família"
        ElseIf (tpValor = 32) Then
            Return "32 - Valor pago ao trabalhador a título de salário- maternidade"
        ElseIf (tpValor = 41) Then
            Return "41 - Base de cálculo da contribuição previdenciária normal - Categorias 107 e 108"
        ElseIf (tpValor = 42) Then
            Return "42 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 15 anos de contribuição - Categorias 107 e 108"
        ElseIf (tpValor = 43) Then
            Return "43 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 20 anos de contribuição - Categorias 107 e 108"
        ElseIf (tpValor = 44) Then
            Return "44 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 25 anos de contribuição - Categorias 107 e 108"
        ElseIf (tpValor = 45) Then
            Return "45 - Base de cálculo da contribuição previdenciária adicional normal - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 46) Then
            Return "46 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 15 anos de contribuição - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 47) Then
            Return "47 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de aposentadoria especial após 20 anos de contribuição - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 48) Then
            Return "48 - Base de cálculo da contribuição previdenciária adicional para o financiamento dos benefícios de Página 172 de 204 aposentadoria especial após 25 anos de contribuição - Exclusiva do empregador - Categoria s107 e 108"
        ElseIf (tpValor = 49) Then
            Return "49 - Base de cálculo da contribuição previdenciária exclusiva do empregado - Categorias 107 e 108"
        ElseIf (tpValor = 81) Then
            Return "81 - Incidência suspensa em decorrência de decisão judicial - Base de cálculo - BC da Contribuição Previdenciária - CP normal - Categorias 107 e 108"
        ElseIf (tpValor = 82) Then
            Return "82 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 15 anos de trabalho - Categorias 107 e 108"
        ElseIf (tpValor = 83) Then
            Return "83 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 20 a nos de trabalho - Categorias 107 e 108"
        ElseIf (tpValor = 84) Then
            Return "84 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 25 anos de trabalho - Categorias 107 e 108"
        ElseIf (tpValor = 85) Then
            Return "85 - Incidência suspensa em decorrência de decisão judicial - BC CP normal - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 86) Then
            Return "86 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 15 anos de trabalho - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 87) Then
            Return "87 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 20 anos de trabalho - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 88) Then
            Return "88 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 25 anos de trabalho - Exclusiva do empregador - Categorias 107 e 108"
        ElseIf (tpValor = 91) Then
            Return "91 - Incidência suspensa em decorrência de decisão judicial - BC CP normal"
        ElseIf (tpValor = 92) Then
            Return "92 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 15 anos de trabalho"
        ElseIf (tpValor = 93) Then
            Return "93 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 20 anos de trabalho"
        ElseIf (tpValor = 94) Then
            Return "94 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 25 anos de trabalho"
        ElseIf (tpValor = 95) Then
            Return "95 - Incidência suspensa em decorrência de decisão judicial - BC CP normal - Exclusiva do empregador"
        ElseIf (tpValor = 96) Then
            Return "96 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 15 anos de trabalho - Exclusiva do empregador"
        ElseIf (tpValor = 97) Then
            Return "97 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 20 anos de trabalho - Exclusiva do empregador"
        ElseIf (tpValor = 98) Then
            Return "98 - Incidência suspensa em decorrência de decisão judicial - BC CP aposentadoria especial aos 25 anos de trabalho - Exclusiva do empregador"
        End If

        ' This line is reached for Nothing and for every code not listed above, for example 20 or
        ' 99. Callers that display the result must therefore expect a Nothing value.
        Return Nothing
    End Function

    ''' <summary>
    ''' Only 1, 2 and 3 produce a label. Any other value, including 0 and Nothing, returns Nothing
    ''' through the same nullable-comparison fall-through used in tpValorDescricao.
    ''' </summary>
    Public Function indSimplesDescricao(indSimples As Integer?) As String

        If (indSimples = 1) Then
            Return "1 - Contribuição substituída integralmente"
        ElseIf (indSimples = 2) Then
            Return "2 - Contribuição não substituída"
        ElseIf (indSimples = 3) Then
            Return "3 - Contribuição não substituída concomitante com contribuição substituída"
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Here 0 is a real code and maps to "0 - Mensal". A Nothing argument still does not match 0,
    ''' because the lifted comparison yields null rather than True, so Nothing is returned instead
    ''' of the monthly label.
    ''' </summary>
    Public Function ind13Descricao(ind13 As Integer?) As String

        If (ind13 = 0) Then
            Return "0 - Mensal"
        ElseIf (ind13 = 1) Then
            Return "1 - 13° Salario"
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the IDEvento column of the S5001 row whose idEsocial equals the argument. The
    ''' result is Nothing when no row matches, when the stored value is null, or when the query
    ''' fails.
    ''' </summary>
    Public Function BuscaIDEsocialReferenciaEvento(idEsocial As String) As String

        Try

            ' The Using block disposes the connection even when Return runs inside it. An
            ' exception raised while creating or opening the connection is handled by the Catch
            ' below.
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "Select S5001.IDEvento from S5001 where idEsocial = @idEsocial"

                ' Dapper binds the anonymous object's property name idEsocial to the @idEsocial
                ' parameter. SingleOrDefault gives Nothing when there are zero rows. If two or
                ' more rows share the same idEsocial, it throws InvalidOperationException, which
                ' the Catch turns into a message box and a Nothing result.
                Dim resultado As String = banco.Query(Of String)(sql, New With {
                                                                     idEsocial
                                                                    }).SingleOrDefault
                Return resultado
            End Using

        Catch ex As Exception
            ' MsgBox blocks the calling thread until the user closes it, and it shows the full
            ' exception text, including the stack trace.
            MsgBox(ex.ToString)
            ' Because a lookup that finds no row also returns Nothing, callers cannot tell a
            ' failed query from a missing record.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes every S5001 row whose tpAmb is 2, with no other filter. The result reports whether
    ''' anything was removed.
    ''' </summary>
    Public Function LimpaBase() As Boolean

        Try

            Using banco As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "delete from S5001 where tpAmb = 2"

                ' Execute returns the number of affected rows. For example, deleting 3 rows gives
                ' 3 <> 0, which is True, while a table with no tpAmb = 2 rows gives 0 and
                ' therefore False.
                Dim resultado As Boolean = (banco.Execute(sql) <> 0)

                Return resultado
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' This False is the same value returned when the delete succeeds but matches no rows,
            ' so a caller checking only the Boolean cannot tell an error from an already empty
            ' set.
            Return False
        End Try

    End Function

End Class
