' Creates and maintains the eSocial database schema at runtime through Dapper. It checks the
' catalog views, then creates or drops the database, creates the VersaoSistema table and missing
' columns, makes a column nullable, and refills RelatoriosErrosDescricoes. Each method opens its
' own connection from Connection: banco for database create and drop, bancoESocial for everything
' else. Exceptions are shown in a message box instead of being rethrown. Catalog lookups pass
' names as Dapper parameters, but the DDL statements concatenate table, column and type text
' directly.
Imports Dapper

Partial Public Class SysTabela

    ''' <summary>
    ''' Has no declared return type, so it returns Object. Execute yields ExecuteNonQuery's count,
    ''' which SQL Server normally reports as -1 for DDL, so success gives True. An exception gives
    ''' Nothing.
    ''' </summary>
    Public Function CriarColuna(ByVal nome_coluna As String, ByVal tipo As String, ByVal tamanho As String, ByVal escala As Integer, ByVal nulo As Boolean, ByVal primarykey As Boolean, ByVal identity As Boolean, ByVal nome_tabela As String)

        Try
            Using conn As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim query As String = ""

                ' Only INT honours both primarykey and identity, and NVARCHAR honours only
                ' primarykey. Trim removes the trailing blanks left by false flags, so INT with
                ' nulo True and both flags False becomes "ADD c INT NULL".
                If tipo.ToUpper = "INT" Then
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + " " & IIf(nulo, "NULL", "NOT NULL") & " " & IIf(primarykey, "PRIMARY KEY", "") & " " & IIf(identity, "IDENTITY(1,1)", ""))
                ElseIf tipo.ToUpper() = "DECIMAL" Then
                    ' tamanho is the precision and escala the scale, so "10" and 2 with nulo False
                    ' give "DECIMAL(10,2) NOT NULL".
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + "(" + (tamanho) + "," + CStr(escala) + ") " & IIf(nulo, "NULL", "NOT NULL"))
                ElseIf tipo.ToUpper() = "VARCHAR" Then
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + "(" + (tamanho) + ") " & IIf(nulo, "NULL", "NOT NULL"))
                ElseIf tipo.ToUpper() = "NVARCHAR" Then
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + "(" + (tamanho) + ") " & IIf(nulo, "NULL", "NOT NULL") & " " & IIf(primarykey, "PRIMARY KEY", ""))
                ElseIf tipo.ToUpper() = "BIT" Then
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + " " & IIf(nulo, "NULL", "NOT NULL"))
                ElseIf tipo.ToUpper() = "DATETIME" Then
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + " " & IIf(nulo, "NULL", "NOT NULL"))
                Else
                    ' Any other type, including BIT and DATETIME above, is written as given, and
                    ' tamanho is ignored.
                    query = Trim("ALTER TABLE " + (nome_tabela) + " ADD " + (nome_coluna) + " " + (tipo) + " " & IIf(nulo, "NULL", "NOT NULL"))
                End If

                Return conn.Execute(query) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the count found before any creation, and CriarColuna's result is discarded. So 0 can
    ''' mean the column was just attempted, and an exception also yields 0, since Nothing converts
    ''' to 0 for Integer.
    ''' </summary>
    Public Function VerificaCriarColuna(ByVal nome_coluna As String, ByVal tipo As String, ByVal tamanho As String, ByVal escala As Integer, ByVal nulo As Boolean, ByVal primarykey As Boolean, ByVal identity As Boolean, ByVal nome_tabela As String) As Integer

        Try
            Using conn As SqlClient.SqlConnection = New Connection().bancoESocial
                ' Matches on table and column names only, not schema, so same-named tables in
                ' other schemas also add to the count.
                Dim query As String = "SELECT COUNT (*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_name = @nome_tabela AND COLUMN_name = @nome_coluna"
                Dim resultado As Integer = conn.Query(Of Integer)(query, New With {.nome_tabela = nome_tabela, .nome_coluna = nome_coluna}).SingleOrDefault()

                If resultado = 0 Then
                    CriarColuna(nome_coluna, tipo, tamanho, escala, nulo, primarykey, identity, nome_tabela)
                End If

                Return resultado
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Creates VersaoSistema with an identity ID, a version string and a timestamp if no table of
    ''' that name exists.
    ''' </summary>
    Public Sub VerificaCriaTabelaVersao()
        Try
            Using conn As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim query = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_name = 'VersaoSistema'"
                Dim resultado As Integer = conn.Query(Of Integer)(query).SingleOrDefault()

                If resultado = 0 Then
                    query = "CREATE TABLE VersaoSistema ( [ID] INT PRIMARY KEY IDENTITY, [versao] VARCHAR (255) NOT NULL, [dataHora] datetime NOT NULL )"
                    conn.Execute(query)
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    Public Sub VerificaCriarBancoDeDados()
        Try
            Using conn As SqlClient.SqlConnection = New Connection().banco
                Dim query As String = "select count(*) from sys.databases where NAME =  @nome"
                ' Runs against the banco connection, because the target database may not exist
                ' yet.
                Dim resultado As Integer = conn.Query(Of Integer)(query, New With {.nome = [Shared].BancoDeDadoESocial}).SingleOrDefault()

                If resultado = 0 Then
                    query = "Create database " + [Shared].BancoDeDadoESocial & ""
                    conn.Execute(query)
                End If

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    Public Sub VerificaApagarBancoDeDados()
        Try
            Using conn As SqlClient.SqlConnection = New Connection().banco
                Dim query As String = "select count(*) from sys.databases where NAME =  @nome"
                Dim resultado As Integer = conn.Query(Of Integer)(query, New With {.nome = [Shared].BancoDeDadoESocial}).SingleOrDefault()

                ' Drops only when exactly one database of that name is found.
                If resultado = 1 Then
                    ' Switching to single_user with rollback immediate ends other sessions and
                    ' rolls back their work, so DROP is not blocked by open connections.
                    query = "alter database [" + [Shared].BancoDeDadoESocial + "] Set single_user With rollback immediate;DROP DATABASE [" + [Shared].BancoDeDadoESocial + "]"
                    ' The fourth argument is the command timeout in seconds.
                    conn.Execute(query, Nothing, Nothing, 999999999, Nothing)
                End If

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    Public Function AlterarTabelaNulo(ByVal tabela As String, ByVal coluna As String, ByVal tipo As String) As Boolean

        Try
            Using conn As SqlClient.SqlConnection = New Connection().bancoESocial
                ' ALTER COLUMN redefines the whole column, so tipo must repeat the full type with
                ' its length, for example "VARCHAR(50)".
                Dim query As String = "ALTER TABLE " + tabela + " ALTER column " + (coluna) + " " + (tipo) + " null"
                Return conn.Execute(query) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try

    End Function

    Public Function ComparaDadosRelatoriosErrosDescricoes() As Boolean
        Try
            Using conn As SqlClient.SqlConnection = New Connection().bancoESocial

                ' The delete and insert share one transaction, so a failed insert rolls back the
                ' delete and returns False.
                Dim queryInsert As String = InsereDadosRelatoriosErrosDescricoes()
                ' BeginTransaction needs an open connection, and Dapper's own auto-open would not
                ' apply here.
                If conn.State <> System.Data.ConnectionState.Open Then conn.Open()
                Using tran As SqlClient.SqlTransaction = conn.BeginTransaction()
                    Dim queryDel As String = "Delete from RelatoriosErrosDescricoes"
                    conn.Execute(queryDel, Nothing, tran)

                    ' queryInsert is built before the transaction starts and runs as one batch
                    ' after the full-table delete.
                    conn.Execute(queryInsert, Nothing, tran)
                    tran.Commit()
                End Using

            End Using
            ' Returns True once the commit succeeds, regardless of how many rows were inserted.
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try

    End Function

End Class
