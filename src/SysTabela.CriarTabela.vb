' Creates the tables of a SQL Server database one name at a time and, for seven of the names, also
' writes their starting rows. CriarTabela matches the name it is given to a Case. It runs that
' Case's CREATE TABLE through Dapper's Execute on the connection from New
' Connection().bancoESocial, then runs any seeding INSERTs on the same connection, and returns the
' CREATE's result as a Boolean. Operacao, tiposRetorno and TiposAmbientes receive small numbered
' lists that match by column name, not by any foreign key, the IDOperacao, idTipoRetorno and tpAmb
' columns of other tables. Statements run in order with no transaction, so an error leaves
' whatever already ran in place. The error is shown in a message box and the call returns False,
' as it also does for a name with no Case.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class SysTabela
    ''' <summary>
    ''' Tabela picks one Case. The return value is the Integer that Dapper's Execute gives for the
    ''' CREATE TABLE, narrowed to Boolean, so any nonzero count becomes True and 0 becomes False.
    ''' ADO.NET reports -1 affected rows for a statement that is not an INSERT, UPDATE or DELETE, so
    ''' a CREATE that succeeds comes back as True. The seeding INSERTs that some cases run
    ''' afterwards change the result only by throwing. A name with no Case returns the Boolean
    ''' default, False.
    ''' </summary>
    Function CriarTabela(Tabela As String) As Boolean
        ' The Try covers getting the connection as well as every statement. A failed connection, a
        ' CREATE for a table that already exists and a failing seed INSERT therefore all end in
        ' the same Catch. Nothing here opens a transaction, so each Execute commits on its own
        ' under SQL Server's default autocommit, and statements that ran before a failure stay in
        ' effect.
        Try
            ' The connection comes from the bancoESocial member of a new Connection object. It is
            ' disposed when the Using block is left, whether by a Return inside a Case, by falling
            ' out of Case Else, or by an exception on its way to the Catch. Every statement of a
            ' case runs on this one connection; if the connection arrives closed, Dapper opens it
            ' for each Execute and closes it again afterwards.
            Using conn As SqlConnection = New Connection().bancoESocial
                ' The Case labels are the names callers pass, and they are not always the names
                ' the DDL creates. LogXml creates logXML, SincronizacoesEsocialDados creates
                ' sincronizacoesesocialdados, S2240AcNoc creates S2240ACNoc and S5002InfoIR
                ' creates S5002InfoIr. A new table needs its own Case with a CREATE and a Return;
                ' any label not listed here sends the call to Case Else.
                Select Case Tabela
                    Case "LogXml"
                        ' Only evento and id are required. id is an nvarchar(40) primary key
                        ' without IDENTITY, so each insert must bring its own text key, and the
                        ' key's unique index rejects a repeated one. xml_envio and xml_retorno use
                        ' SQL Server's xml type, which parses what is stored and refuses text that
                        ' is not well-formed XML. protocolo is the one column declared without
                        ' brackets or COLLATE, so it takes the database default collation.
                        Dim ddl = "CREATE TABLE logXML( [evento] varchar(20) COLLATE Latin1_General_CI_AS NOT NULL, [xml_envio] xml NULL, [xml_retorno] xml NULL, [id] nvarchar(40) PRIMARY KEY, [dataHora] datetime NULL, [usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTipoAmbiente] int NULL, [idTipoRetorno] int NULL, protocolo nvarchar(50))"
                        Return conn.Execute(ddl)
                    Case "Operacao"
                        ' ID is IDENTITY with the default seed 1 and increment 1. On a freshly
                        ' created table the four INSERTs below therefore receive IDs 1 to 4 in the
                        ' order they run: Inclusão gets 1 and Exclusão gets 4. No foreign key ties
                        ' these IDs to the IDOperacao columns of the other tables, so values
                        ' stored there are not checked against this list.
                        Dim sql = "CREATE TABLE Operacao (ID INT PRIMARY KEY IDENTITY, Tipo VARCHAR (255) NULL)"
                        ' The CREATE runs on its own before any INSERT. A second call for Operacao
                        ' throws at this line because the table exists, so the rows below are not
                        ' inserted a second time.
                        Dim iRet = conn.Execute(sql)
                        ' Tipo is VARCHAR without COLLATE and the literal has no N prefix, so the
                        ' accented text is stored in the code page of the database default
                        ' collation. A Latin1_General default keeps letters such as ç and ã; a
                        ' code page without them stores substitutes. Moving these lines renumbers
                        ' the rows: swapping the first two gives Alteração ID 1 and Inclusão ID 2.
                        conn.Execute("INSERT INTO Operacao (Tipo) VALUES ('Inclusão')")
                        conn.Execute("INSERT INTO Operacao (Tipo) VALUES ('Alteração')")
                        conn.Execute("INSERT INTO Operacao (Tipo) VALUES ('Retifição')")
                        conn.Execute("INSERT INTO Operacao (Tipo) VALUES ('Exclusão')")
                        ' Returns the CREATE's result; the four INSERT counts are dropped. If one
                        ' INSERT fails, the exception skips this Return and the table keeps only
                        ' the rows inserted before it.
                        Return iRet

                    Case "tiposRetorno"
                        ' Same identity pattern as Operacao. A new table numbers its rows 1 to 4
                        ' in insert order: Enviado com Sucesso 1, Rejeitado 2, Aguardando
                        ' Processamento 3 and Aguardando Envio 4. The idTipoRetorno columns of
                        ' logXML and the event tables share the name but have no constraint
                        ' pointing here, so any int is accepted there.
                        Dim sql = "CREATE TABLE tiposRetorno ( [ID] INT PRIMARY KEY IDENTITY, [Descricao] VARCHAR (255) NULL )"
                        Dim iRet = conn.Execute(sql)
                        ' The INSERTs name the table [dbo].[tiposRetorno] while the CREATE above
                        ' leaves it unqualified. Both therefore reach the same table when the
                        ' connecting login's default schema is dbo.
                        conn.Execute("INSERT INTO [dbo].[tiposRetorno] ([Descricao]) VALUES ('Enviado com Sucesso')")
                        conn.Execute("INSERT INTO [dbo].[tiposRetorno] ([Descricao]) VALUES ('Rejeitado')")
                        conn.Execute("INSERT INTO [dbo].[tiposRetorno] ([Descricao]) VALUES ('Aguardando Processamento')")
                        conn.Execute("INSERT INTO [dbo].[tiposRetorno] ([Descricao]) VALUES ('Aguardando Envio')")
                        Return iRet

                    Case "TiposAmbientes"
                        ' ID is IDENTITY, but each row also carries an explicit Codigo of 1 or 2,
                        ' and on a new table the insert order makes ID and Codigo equal for both
                        ' rows. Codigo has no UNIQUE constraint. A later insert may repeat 1 or 2,
                        ' and a lookup by Codigo would then return two rows.
                        Dim sql = "CREATE Table TiposAmbientes( ID int PRIMARY KEY IDENTITY, Codigo int, Descricao nvarchar(255));"
                        Dim iRet = conn.Execute(sql)
                        ' Descricao is nvarchar, but the literal has no N prefix. It is first read
                        ' as non-Unicode text in the database default collation and then
                        ' converted, so the ç and ã in these descriptions come through only if
                        ' that code page has them.
                        conn.Execute("Insert into TiposAmbientes(Codigo, descricao) values (1,'Produção')")
                        conn.Execute("Insert into TiposAmbientes(Codigo, descricao) values (2,'Produção restrita')")
                        Return iRet

                    Case "tiposArquivosEsocial"
                        ' Codigo and Descricao are NOT NULL, so every seed row has to supply both.
                        ' All 40 INSERTs below leave DataTermino NULL, and only DataInicio varies
                        ' between them. Neither Codigo nor Descricao is unique, so a code inserted
                        ' twice is accepted. The IDENTITY ID numbers the rows 1 to 40 in the order
                        ' of the lines, S-1000 first and S-5013 last.
                        Dim sql = "CREATE TABLE tiposArquivosEsocial (ID INT PRIMARY KEY identity,Codigo VARCHAR (255) NOT NULL,Descricao VARCHAR (255) NOT NULL,DataInicio datetime,DataTermino dateTime);"
                        ' iRet keeps the CREATE's result. Each row below is then its own Execute
                        ' call and its own round trip to the server, and its count is thrown away.
                        Dim iRet = conn.Execute(sql)

                        'enventos do esocial 1.0
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1000','Informações do Empregador/Contribuinte/Órgão Público','2014-01-01') " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab)
                        ' The spaces after the closing parenthesis, like the tabs appended to the
                        ' first INSERT, lie outside the VALUES list. SQL Server ignores that
                        ' trailing whitespace, so it only aligns the source. '2014-01-01' reads
                        ' the same under every DATEFORMAT because its day and month are both 01:
                        ' year-month-day and year-day-month both give 1 January 2014.
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1005','Tabela de Estabelecimentos, Obras ou Unidades de Órgãos Públicos','2014-01-01')           ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1010','Tabela de Rubricas','2014-01-01')                                                         ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1020','Tabela de Lotações Tributárias','2014-01-01')                                             ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1070','Tabela de Processos Administrativos/Judiciais','2014-01-01')                              ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1200','Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social','2014-01-01')     ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1202','Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social','2014-01-01')      ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1207','Benefícios - Entes Públicos','2014-01-01')                                                ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1210','Pagamentos de Rendimentos do Trabalho','2014-01-01')                                      ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1260','Comercialização da Produção Rural Pessoa Física','2014-01-01')                            ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1270','Contratação de Trabalhadores Avulsos Não Portuários','2014-01-01')                        ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1280','Informações Complementares aos Eventos Periódicos','2014-01-01')                          ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1298','Reabertura dos Eventos Periódicos','2014-01-01')                                          ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-1299','Fechamento dos Eventos Periódicos','2014-01-01')                                          ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2190','Registro Preliminar de Trabalhador','2014-01-01')                                         ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2200','Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador','2014-01-01')        ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2205','Alteração de Dados Cadastrais do Trabalhador','2014-01-01')                               ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2206','Alteração de Contrato de Trabalho/Relação Estatutária','2014-01-01')                      ")
                        ' DataInicio is datetime, which reads a 'yyyy-mm-dd' literal by the session's
                        ' DATEFORMAT and language, so the dates whose day and month differ are
                        ' written 'yyyymmdd', which reads the same under any setting.
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2210','Comunicação de Acidente de Trabalho','20210608')                                        ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2220','Monitoramento da Saúde do Trabalhador','20210608')                                      ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2230','Afastamento Temporário','2014-01-01')                                                     ")
                        ' '20210510' is 10 May 2021 under any language. Written as '2021-05-10' in
                        ' a session with DATEFORMAT dmy, a datetime would read it as year 2021,
                        ' day 05, month 10, that is 5 October 2021.
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2231','Cessão/Exercício em Outro Órgão','20210510')                                            ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2240','Condições Ambientais do Trabalho - Agentes Nocivos','20210608')                         ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2298','Reintegração/Outros Provimentos','2014-01-01')                                            ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2299','Desligamento','2014-01-01')                                                               ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2300','Trabalhador Sem Vínculo de Emprego/Estatutário - Início','2014-01-01')                    ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2306','Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual','2014-01-01')      ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2399','Trabalhador Sem Vínculo de Emprego/Estatutário - Término','2014-01-01')                   ")
                        ' S-2400 to S-2420 share DataInicio '20211108', 8 November 2021, the
                        ' latest start date in the list. S-2210, S-2220 and S-2240 share 8 June
                        ' 2021, and S-2231 has 10 May 2021.
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2400','Cadastro de Beneficiário - Entes Públicos - Início','20211108')                         ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2405','Cadastro de Beneficiário - Entes Públicos - Alteração','20211108')                      ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2410','Cadastro de Benefício - Entes Públicos - Início','20211108')                            ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2416','Cadastro de Benefício - Entes Públicos - Alteração','20211108')                         ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2418','Reativação de Benefício - Entes Públicos','20211108')                                   ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-2420','Cadastro de Benefício - Entes Públicos - Término','20211108')                           ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-3000','Exclusão de Eventos','2014-01-01')                                                        ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-5001','Informações das Contribuições Sociais por Trabalhador','2014-01-01')                      ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-5002','Imposto de Renda Retido na Fonte por Trabalhador','2014-01-01')                           ")
                        ' S-5003 here and S-5013 below are the only rows starting on 1 January
                        ' 2019. As with the 2014 rows, the equal day and month keep the hyphenated
                        ' form unambiguous.
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-5003','Informações do FGTS por Trabalhador','2019-01-01')                                        ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-5011','Informações das Contribuições Sociais Consolidadas por Contribuinte','2014-01-01')        ")
                        conn.Execute("INSERT INTO tiposArquivosEsocial(Codigo,Descricao,DataInicio) VALUES ('S-5013','Informações do FGTS Consolidadas por Contribuinte','2019-01-01')                          ")

                        ' Only the CREATE's result is returned. If one of the 40 INSERTs throws,
                        ' the rows before it remain and the rest are skipped. A later call for the
                        ' same name then stops at the CREATE, so calling again does not complete
                        ' the list.
                        Return iRet

                    Case "nomeEventosEsocial"
                        ' Tipo and Grupo are int, but the seed passes them as N'1', N'2' and N'3'.
                        ' SQL Server converts each literal to int on insert, so S-1200 is stored
                        ' with Tipo 2 and Grupo 3. Evento holds the code without its hyphen, the
                        ' spelling the event cases of this Select Case use as labels, for example
                        ' 'S1000' beside Case "S1000". The text columns are pinned to
                        ' Latin1_General_CI_AS, so lookups by code ignore letter case.
                        Dim sql = "CREATE TABLE nomeEventosEsocial( ID int PRIMARY KEY IDENTITY, Codigo nvarchar(255) COLLATE Latin1_General_CI_AS NULL, Evento nvarchar(255) COLLATE Latin1_General_CI_AS NULL, Descricao nvarchar(255) COLLATE Latin1_General_CI_AS NULL, Tipo int NULL, Grupo int NULL);"
                        ' sql holds the CREATE until this line has run; after that it is reused
                        ' for the seed batch.
                        Dim iRet = conn.Execute(sql)

                        'enventos do esocial 1.0
                        sql = "INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1000','S1000','Informações do Empregador/Contribuinte/Órgão Público', N'1', N'1');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1005','S1005','Tabela de Estabelecimentos, Obras ou Unidades de Órgãos Públicos', N'1', N'1');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1010','S1010','Tabela de Rubricas', N'1', N'1');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1020','S1020','Tabela de Lotações Tributárias', N'1', N'1');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1070','S1070','Tabela de Processos Administrativos/Judiciais', N'1', N'1');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1200','S1200','Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1202','S1202','Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1207','S1207','Benefícios - Entes Públicos', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1210','S1210','Pagamentos de Rendimentos do Trabalho', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1260','S1260','Comercialização da Produção Rural Pessoa Física', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1270','S1270','Contratação de Trabalhadores Avulsos Não Portuários', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1280','S1280','Informações Complementares aos Eventos Periódicos', N'2', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1298','S1298','Reabertura dos Eventos Periódicos', N'1', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-1299','S1299','Fechamento dos Eventos Periódicos', N'1', N'3');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2190','S2190','Registro Preliminar de Trabalhador', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2200','S2200','Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2205','S2205','Alteração de Dados Cadastrais do Trabalhador', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2206','S2206','Alteração de Contrato de Trabalho/Relação Estatutária', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2210','S2210','Comunicação de Acidente de Trabalho', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2220','S2220','Monitoramento da Saúde do Trabalhador', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2230','S2230','Afastamento Temporário', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2231','S2231','Cessão/Exercício em Outro Órgão', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2240','S2240','Condições Ambientais do Trabalho - Agentes Nocivos', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2298','S2298','Reintegração/Outros Provimentos', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2299','S2299','Desligamento', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2300','S2300','Trabalhador Sem Vínculo de Emprego/Estatutário - Início', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2306','S2306','Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2399','S2399','Trabalhador Sem Vínculo de Emprego/Estatutário - Término', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2400','S2400','Cadastro de Beneficiário - Entes Públicos - Início', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2405','S2405','Cadastro de Beneficiário - Entes Públicos - Alteração', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2410','S2410','Cadastro de Benefício - Entes Públicos - Início', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2416','S2416','Cadastro de Benefício - Entes Públicos - Alteração', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2418','S2418','Reativação de Benefício - Entes Públicos', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-2420','S2420','Cadastro de Benefício - Entes Públicos - Término', N'2', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-3000','S3000','Exclusão de Eventos', N'1', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-5001','S5001','Informações das Contribuições Sociais por Trabalhador', N'1', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-5002','S5002','Imposto de Renda Retido na Fonte por Trabalhador', N'1', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-5003','S5003','Informações do FGTS por Trabalhador', N'1', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-5011','S5011','Informações das Contribuições Sociais Consolidadas por Contribuinte', N'1', N'2');" & vbCrLf &
"INSERT INTO [nomeEventosEsocial] ( [Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-5013','S5013','Informações do FGTS Consolidadas por Contribuinte', N'1', N'2');"

                        ' The 40 INSERTs, one per event code and joined with vbCrLf, go to SQL
                        ' Server as one batch in a single Execute, unlike the one call per row
                        ' used for tiposArquivosEsocial. The rows get IDs 1 to 40 in their listed
                        ' order. Tipo is 1 for S-1000 to S-1070, S-1298, S-1299, S-3000 and the
                        ' S-5001 to S-5013 codes, and 2 for the rest. Grupo is 1 for S-1000 to
                        ' S-1070, 3 for S-1200 to S-1299, and 2 from S-2190 onward. An error in
                        ' the batch surfaces as an exception from this call.
                        conn.Execute(sql)

                        Return iRet

                    Case "RelatoriosErrosDescricoes"
                        ' ID is a primary key without IDENTITY, so the seed SQL must give every
                        ' row an explicit ID, and no two rows may share one. A clash makes that
                        ' Execute throw after the table already exists. descricaoTagErro allows
                        ' 4000 characters, the largest fixed nvarchar length. Deletado and ativo
                        ' are nullable bits, so a row may carry neither flag.
                        Dim sql = "CREATE TABLE [RelatoriosErrosDescricoes]( [ID] int PRIMARY KEY, [evento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tagErro] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [descricaoTagErro] nvarchar(4000) COLLATE Latin1_General_CI_AS NULL, [Deletado] bit NULL, [ativo] bit NULL)"
                        Dim iRet = conn.Execute(sql)

                        ' InsereDadosRelatoriosErrosDescricoes is called only after the CREATE has
                        ' succeeded. A repeated call for this name fails at the CREATE and never
                        ' builds or runs the insert text.
                        Dim sqlInsercao = InsereDadosRelatoriosErrosDescricoes()

                        ' The returned text runs as one command, in the same way as the
                        ' nomeEventosEsocial batch. Its row count is ignored, and only an
                        ' exception changes the outcome.
                        conn.Execute(sqlInsercao)

                        Return iRet

                    Case "ValoresParametros"

                        ' ID is an explicit primary key and tpAmb is UNIQUE, so the table holds at
                        ' most one row per tpAmb value. The two seed rows take tpAmb 1 and 2, a
                        ' third row for either value is rejected, and SQL Server lets one row have
                        ' a NULL tpAmb. The four dataObrigatoriedade columns are date, a type for
                        ' which the 'yyyy-mm-dd' literals below read the same under any DATEFORMAT
                        ' or language.
                        Dim ddl = "CREATE Table ValoresParametros(ID int PRIMARY KEY, dataObrigatoriedade1 date, dataObrigatoriedade2 date, dataObrigatoriedade3 date, dataObrigatoriedade4 date, grupo int, tpAmb int unique, [geraPeriodoAquisitivoInicial] bit NULL ,[geraPeriodoAquisitivoFinal] bit NULL )"
                        Dim iRet1 = conn.Execute(ddl)

                        ' Row ID 1 gets tpAmb 1 and grupo 4, with the dates 2021-01-01,
                        ' 2021-11-21, 2022-04-01 and 2022-06-01 in columns 1 to 4. The two
                        ' geraPeriodoAquisitivo bits are missing from the column list, so they
                        ' start as NULL, not 0.
                        Dim prodRestrita = "insert into ValoresParametros(ID,dataObrigatoriedade1,dataObrigatoriedade2, dataObrigatoriedade3, dataObrigatoriedade4, grupo, tpAmb) VALUES (1,'2021-01-01','2021-11-21','2022-04-01','2022-06-01',4,1);"
                        conn.Execute(prodRestrita)

                        ' Row ID 2 gets tpAmb 2 and grupo 4. dataObrigatoriedade1 is 2017-01-01,
                        ' and columns 2 to 4 all hold 2017-08-01. Because ID has no IDENTITY,
                        ' these literal IDs are the only numbering the rows get.
                        Dim homo = "insert into ValoresParametros(ID,dataObrigatoriedade1,dataObrigatoriedade2, dataObrigatoriedade3, dataObrigatoriedade4, grupo, tpAmb) VALUES (2,'2017-01-01','2017-08-01','2017-08-01','2017-08-01',4,2);"
                        conn.Execute(homo)

                        ' iRet1 carries the CREATE's result. A failure in either insert never
                        ' reaches this line, because it throws into the Catch.
                        Return iRet1

                    Case "LimpezaBaseEsocial"
                        ' Created with no rows. It has an IDENTITY ID, so its first insert gets ID
                        ' 1, plus dataHora, Usuario, Maquina, VersaoEsocial and verProc declared
                        ' without NOT NULL. The name is not schema-qualified, so the table goes
                        ' into the connecting login's default schema.
                        Dim ddl = "CREATE TABLE LimpezaBaseEsocial (ID int PRIMARY KEY IDENTITY, dataHora datetime, Usuario nvarchar(255), Maquina nvarchar(255), VersaoEsocial nvarchar(255), verProc nvarchar(255));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "SincronizacoesEsocialDados"

                        ' The DDL writes the table name in lower case. cnpj takes 14 characters,
                        ' which holds the digits of a CNPJ only without its punctuation, since the
                        ' masked form is 18 characters. CodigoGuid takes 40 characters, more than
                        ' the 36 of a hyphenated GUID. Only ID carries a key; Empresa and Firma
                        ' are nullable ints.
                        Dim ddl = "CREATE TABLE sincronizacoesesocialdados( ID int PRIMARY KEY IDENTITY, Empresa int NULL, Firma int NULL, CodigoGuid nvarchar(40), DataHora datetime, Usuario nvarchar(255), Maquina nvarchar(255), VersaoEsocial nvarchar(255), tpAmb int, IPLocal nvarchar(255), IPInternet nvarchar(255), cnpj nvarchar(14), mac nvarchar(255));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "DeparaMatriculas"

                        ' IDENTITY(1,1) states the same seed and step that the other identity
                        ' columns get by default. IDMatriculaAnterior is text and IDMatriculaBW an
                        ' int. Neither is unique, so a value on either side can appear in several
                        ' rows, and a lookup may return more than one match.
                        Dim ddl = "CREATE TABLE [dbo].[DeparaMatriculas]( [ID] int PRIMARY KEY IDENTITY(1,1) , [IDMatriculaAnterior] nvarchar(255) NULL , [IDMatriculaBW] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1000"

                        ' The main event tables share one pattern. idESocial nvarchar(36) is the
                        ' primary key, 36 being the length of a GUID in hyphenated text form.
                        ' Tracking columns follow: protocolo, retornoProcessamento,
                        ' mensagemProcessamento as nvarchar(max), dataHora, usuario, maquina,
                        ' idTipoRetorno, numeroRecibo, IDOperacao and tpAmb. Then come the event's
                        ' own fields. Here only idESocial and iniValid are NOT NULL. iniValid and
                        ' fimValid take seven characters, and vrSubteto is decimal(14,2), up to
                        ' 999999999999.99.
                        Dim ddl = "CREATE TABLE [dbo].[S1000]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [alterado] bit NULL, [excluido] bit NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] varchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [CNPJ] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [iniValid] nvarchar(7) COLLATE Latin1_General_CI_AS NOT NULL, [fimValid] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [classTrib] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [indCoop] int NULL, [indConstr] int NULL, [indDesFolha] int NULL, [indOptRegEletron] int NULL, [cnpjEFR] varchar(14) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [natJurid] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indEntEd] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indEtt] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRegEtt] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmCtt] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cpfCtt] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [email] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [foneFixo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [foneCel] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrSiafi] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [ideEFR] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmEnte] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [uf] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [codMunic] int NULL, [indRPPS] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [subteto] int NULL, [vrSubteto] decimal(14,2) NULL, [indSitPJ] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1005"

                        ' CNPJ and iniValid are NOT NULL beside the key. fap and aliqRatAjust are
                        ' decimal(18,4), which keeps four decimal places: 1.2345 is stored exactly
                        ' and 1.23456 is rounded to 1.2346. usuario and maquina take 25
                        ' characters, so a longer user or machine name does not fit.
                        Dim ddl = "CREATE TABLE [dbo].[S1005]( [idESocial] nvarchar(36) PRIMARY KEY, [CNPJ] nvarchar(14) COLLATE Latin1_General_CI_AS NOT NULL, [iniValid] nvarchar(7) COLLATE Latin1_General_CI_AS NOT NULL, [fimValid] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [cnaePrep] int NULL, [aliqRat] int NULL, [fap] decimal(18,4) NULL, [aliqRatAjust] decimal(18,4) NULL, [tpProc] int NULL, [nrProc] nvarchar(21) COLLATE Latin1_General_CI_AS NULL, [codSusp] int NULL, [tpCaepf] int NULL, [indSubstPatrObra] int NULL, [regPt] int NULL, [contApr] int NULL, [nrProcJudApr] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [contEntEd] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [nrInsc] nvarchar(15) COLLATE Latin1_General_CI_AS NULL, [contPCD] int NULL, [nrProcJudPCD] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [alterado] bit NULL, [excluido] bit NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] varchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [nomeFirma] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1010"

                        ' codRubr (30 characters) and iniValid are required, and the codInc
                        ' columns are two-character codes. The flat nrProcCP, nrProcIRRF,
                        ' nrProcFGTS and nrProcSIND columns hold one process number of each kind
                        ' on the row. The S1010ideProcesso tables below can hold several rows for
                        ' one idESocial value.
                        Dim ddl = "CREATE TABLE [dbo].[S1010]( [idESocial] nvarchar(36) PRIMARY KEY, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NOT NULL, [iniValid] nvarchar(7) COLLATE Latin1_General_CI_AS NOT NULL, [fimValid] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [dscRubr] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [natRubr] int NULL, [tpRubr] int NULL, [codIncCP] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [codIncIRRF] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [codIncFGTS] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [codIncSIND] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpProcCP] int NULL, [nrProcCP] nvarchar(21) COLLATE Latin1_General_CI_AS NULL, [extDecisaoCP] int NULL, [codSuspCP] int NULL, [nrProcIRRF] nvarchar(21) COLLATE Latin1_General_CI_AS NULL, [codSuspIRRF] int NULL, [nrProcFGTS] nvarchar(21) COLLATE Latin1_General_CI_AS NULL, [nrProcSIND] nvarchar(21) COLLATE Latin1_General_CI_AS NULL, [tetoRemun] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [alterado] bit NULL, [excluido] bit NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [codIncCPRP] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDVersaoSistema] int NULL) "
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1010ideProcessoCP"

                        ' A child table with no primary key and no foreign key. Many rows may
                        ' share one IDesocial, nothing checks that a matching S1010 row exists,
                        ' and deleting that row leaves these rows behind. codSusp is nvarchar(14)
                        ' here while S1010's codSuspCP is int, so moving a value between them
                        ' converts between text and number.
                        Dim ddl = "CREATE TABLE [dbo].[S1010ideProcessoCP] ( [IDesocial ] nvarchar (36) NOT NULL, [tpProc] INT NULL, [nrProc] nvarchar (21) NULL, [extDecisao] INT NULL, [codSusp] nvarchar (14) NULL )"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1010ideProcessoFGTS"

                        ' Holds just the link and a 21-character nrProc. nrProc is nullable, so a
                        ' row may carry the link alone.
                        Dim ddl = "CREATE TABLE [dbo].[S1010ideProcessoFGTS] ( [IDesocial] nvarchar(36)  NOT NULL, [nrProc] nvarchar(21) NULL )"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1010ideProcessoIRRF"

                        ' Same shape as the FGTS child plus codSusp, stored as text of up to 21
                        ' characters. As in the sibling tables, only the link column is required.
                        Dim ddl = "CREATE TABLE [dbo].[S1010ideProcessoIRRF] ( [IDEsocial] nvarchar (36)  NOT NULL, [nrProc] nvarchar (21) NULL, [codSusp] nvarchar(21) NULL )"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1020"

                        ' codLotacao (30 characters) and iniValid are required. tpLotacao is a
                        ' two-character code, fpas is an int and the codTerc columns take four
                        ' characters each. nrInscContrat and neInscProp take 14 characters, room
                        ' for a CNPJ only as bare digits.
                        Dim ddl = "CREATE TABLE [dbo].[S1020]( [idESocial] nvarchar(36) PRIMARY KEY, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NOT NULL, [iniValid] nvarchar(7) COLLATE Latin1_General_CI_AS NOT NULL, [fimValid] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [tpLotacao] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [fpas] int NULL, [codTercs] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [codTercsSusp] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [codTerc] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [codSusp] int NULL, [tpInscContrat] int NULL, [nrInscContrat] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpInscProp] int NULL, [neInscProp] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [alterado] bit NULL, [excluido] bit NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] varchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1070"

                        ' tpProc and nrProc are NOT NULL together with iniValid, so a row cannot
                        ' be stored without its process type and number. nrProc takes 21
                        ' characters and ufVara two.
                        Dim ddl = "CREATE TABLE [dbo].[S1070]( [idESocial] nvarchar(36) PRIMARY KEY, [tpProc] int NOT NULL, [nrProc] nvarchar(21) COLLATE Latin1_General_CI_AS NOT NULL, [iniValid] nvarchar(7) COLLATE Latin1_General_CI_AS NOT NULL, [fimValid] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [indAutoria] int NULL, [indMatProc] int NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [ufVara] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [codMunic] int NULL, [idVara] int NULL, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [alterado] bit NULL, [excluido] bit NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] varchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL) "
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1070InfoSusp"

                        ' There is no key, but tpProc, nrProc, codSusp and IdEsocial are all NOT
                        ' NULL, so each row names its process and its parent event. dtDecisao is a
                        ' date and stores no time of day; indDeposito is a single character.
                        Dim ddl = "CREATE TABLE [dbo].[S1070InfoSusp] ( [tpProc] INT NOT NULL, [nrProc] nvarchar (21) NOT NULL, [codSusp] nvarchar (14) NOT NULL, [indSusp] nvarchar (2) NULL, [dtDecisao] DATE NULL, [indDeposito] nvarchar (1) NULL, [IdEsocial] nvarchar (36) NOT NULL )"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2190"

                        ' Written without a schema prefix, so it is created in the connecting
                        ' login's default schema, like the other unqualified tables here. Cpf
                        ' takes 11 characters: the digits of a CPF without its dots and hyphen,
                        ' which would make 14. nrRecibo allows 23 characters and numeroRecibo 255.
                        ' dtNascto, dtAdm and dtTerm are date columns.
                        Dim ddl = "CREATE TABLE [S2190]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [procEmi] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [excluido] bit NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [dtAdm] date NULL, [Matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [natAtividade] int NULL, [CBOCargo] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [vrSalFx] decimal(14,2) NULL, [undSalFixo] int NULL, [tpContr] int NULL, [dtTerm] date NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2200"

                        ' Optional blocks are flattened into suffixed column groups. _brasil and
                        ' _LocalTempDom hold two address sets, and _sucessaoVinc, _TransfDom,
                        ' _mudancaCPF and _afastamento hold the rest, so a missing block is just a
                        ' run of NULLs. Dates in this table are datetime, not date. qtdHrsSem is
                        ' decimal(4,2) and tops out at 99.99: 44.00 fits, while 100 overflows and
                        ' makes the INSERT fail.
                        Dim ddl = " CREATE TABLE [S2200]( [IdESocial] nvarchar(36) PRIMARY KEY, [Protocolo] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [indRetif] int NULL, [procEmi] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [sexo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [racaCor] int NULL, [estCiv] int NULL, [grauInstr] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmSoc] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto_Trab] datetime NULL, [paisNascto_Trab] nvarchar(3) COLLATE Latin1_General_CI_AS NULL, [paisNac_Trab] nvarchar(3) COLLATE Latin1_General_CI_AS NULL, [tpLograd_brasil] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [dscLograd_brasil] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_brasil] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [complemento_brasil] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [bairro_brasil] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_brasil] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_brasil] int NULL, [uf_brasil] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [defFisica] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defVisual] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defAuditiva] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defMental] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defIntelectual] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [reabReadap] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [infoCota] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [fonePrinc] nvarchar(13) COLLATE Latin1_General_CI_AS NULL, [emailPrinc] nvarchar(60) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [tpRegTrab] int NULL, [tpRegPrev] int NULL, [cadIni] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtAdm] datetime NULL, [tpAdmissao] int NULL, [indAdmissao] int NULL, [nrProcTrab] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [tpRegJor] int NULL, [natAtividade] int NULL, [dtBase] int NULL, [cnpjSindCategProf] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [dtOpcFGTS] datetime NULL, [hipLeg] int NULL, [justContr] nvarchar(999) COLLATE Latin1_General_CI_AS NULL, [tpInsc_ideEstabVinc] int NULL, [nrInsc_ideEstabVinc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpInsc_aprend] int NULL, [nrInsc_aprend] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpProv] int NULL, [dtExercicio] datetime NULL, [tpPlanRP] int NULL, [indTetoRGPS] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [indAbonoPerm] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtIniAbono] datetime NULL, [nmCargo] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [CBOCargo] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [dtIngrCargo] datetime NULL, [nmFuncao] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [CBOFuncao] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [acumCargo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [vrSalFx] decimal(14,2) NULL, [undSalFixo] int NULL, [dscSalVar] nvarchar(999) COLLATE Latin1_General_CI_AS NULL, [tpContr] int NULL, [dtTerm] datetime NULL, [clauAssec] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [objDet] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc_localTrabGeral] int NULL, [nrInsc_localTrabGeral] nvarchar(80) COLLATE Latin1_General_CI_AS NULL, [descComp] nvarchar(80) COLLATE Latin1_General_CI_AS NULL, [tpLograd_LocalTempDom] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [dscLograd_LocalTempDom] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_LocalTempDom] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [complemento_LocalTempDom] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [bairro_LocalTempDom] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_LocalTempDom] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_LocalTempDom] int NULL, [uf_LocalTempDom] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [qtdHrsSem] decimal(4,2) NULL, [tpJornada] int NULL, [tmpParc] int NULL, [horNoturno] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dscJorn] nvarchar(999) COLLATE Latin1_General_CI_AS NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [tpInsc_sucessaoVinc] int NULL, [nrInsc_sucessaoVinc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [matricAnt_sucessaoVinc] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtTransf_sucessaoVinc] datetime NULL, [observacao_sucessaoVinc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cpfSubstituido_TransfDom] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricAnt_TransfDom] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtTransf_TransfDom] datetime NULL, [cpfAnt_mudancaCPF] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricAnt_mudancaCPF] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtAltCPF_mudancaCPF] datetime NULL, [observacao_mudancaCPF] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dtIniAfast_afastamento] datetime NULL, [codMotAfast_afastamento] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [dtDeslig] datetime NULL, [dtIniCessao] datetime NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2200Dependentes"

                        ' One row per dependent. idesocial, IDTrabalhador and IDDependente are all
                        ' NOT NULL but no key covers them, so the same dependent can be stored
                        ' twice. tpDep takes two characters, and depIRRF, depSF and incTrab one
                        ' each.
                        Dim ddl = "CREATE TABLE S2200Dependentes ( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [IDTrabalhador] int NOT NULL, [IDDependente] int NOT NULL, [tpDep] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmDep] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [cpfDep] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [sexoDep] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depIRRF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depSF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [incTrab] nvarchar(1) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2200IdeTrabSubstituido"

                        ' idESocial and IDTrabalhador are required; cpfTrabSubst is optional and
                        ' takes 11 characters. With no key, several substituted CPFs may hang off
                        ' one event.
                        Dim ddl = "CREATE TABLE S2200IdeTrabSubstituido( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [IDTrabalhador] int NOT NULL, [cpfTrabSubst] nvarchar(11) COLLATE Latin1_General_CI_AS NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2200Observacoes"

                        ' Holds any number of observation rows for one idESocial, each up to 255
                        ' characters. The link is required, but the text itself may be NULL.
                        Dim ddl = "CREATE TABLE [S2200Observacoes]( [idESocial] nvarchar(36) not null, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL) "
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2200TreiCap"

                        ' codTreiCap is an int here, whereas S2206TreiCap declares a column of the
                        ' same name as nvarchar(255).
                        Dim ddl = "CREATE TABLE [S2200TreiCap]( [idESocial] nvarchar(36) not null, [codTreiCap] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2205"

                        ' Repeats S2200's personal and _brasil address columns and adds
                        ' dtAlteracao as a date and tmpResid and condIng as ints. nrInsc takes up
                        ' to 255 characters here, where most tables give it 14.
                        Dim ddl = "CREATE TABLE S2205( [idesocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [dtAlteracao] date NULL, [nmTrab] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [sexo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [racaCor] int NULL, [estCiv] int NULL, [grauInstr] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmSoc] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [paisNac] nvarchar(3) COLLATE Latin1_General_CI_AS NULL, [tpLograd_brasil] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [dscLograd_brasil] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_brasil] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [complemento_brasil] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [bairro_brasil] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_brasil] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_brasil] int NULL, [uf_brasil] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tmpResid] int NULL, [condIng] int NULL, [defFisica] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defVisual] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defAuditiva] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defMental] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defIntelectual] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [reabReadap] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [infoCota] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [fonePrinc] nvarchar(13) COLLATE Latin1_General_CI_AS NULL, [emailPrinc] nvarchar(60) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [excluido] bit NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2205Dependentes"

                        ' Same columns as S2200Dependentes but in a different order. An INSERT
                        ' without a column list, or an INSERT ... SELECT * between the two tables,
                        ' would put values into the wrong columns; naming the columns avoids that.
                        Dim ddl = "CREATE TABLE S2205Dependentes ( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpDep] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmDep] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [cpfDep] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [sexoDep] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depIRRF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depSf] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [incTrab] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NOT NULL, [IDDependente] int NOT NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2206"

                        ' Most text columns here are nvarchar(255) where S2200 uses narrower
                        ' lengths. A value copied from this table into S2200 can therefore exceed
                        ' S2200's limit, for example a CBOCargo longer than six characters. The
                        ' final nrRecibo has no brackets or COLLATE and takes the database default
                        ' collation.
                        Dim ddl = "CREATE TABLE [S2206]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dtAlteracao] datetime NULL, [dtEf] datetime NULL, [dscAlt] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpRegPrev] int NULL, [tpRegTrab] int NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpRegJor] int NULL, [natAtividade] int NULL, [dtBase] int NULL, [cnpjSindCategProf] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [justProrr] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc_aprend] int NULL, [nrInsc_aprend] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpPlanRp] int NULL, [indTetoRGPS] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indAbonoPerm] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmCargo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [CBOCargo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmFuncao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [CBOFuncao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [acumCargo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [vrSalFx] decimal(14,2) NULL, [undSalFixo] int NULL, [dscSalVar] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpContr] int NULL, [dtTerm] datetime NULL, [objDet] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [hipLeg] int NULL, [tpInsc_localTrabGeral] int NULL, [nrInsc_localTrabGeral] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [descComp_localTabGeral] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpLograd_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dscLograd_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrLograd_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [complemento_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [bairro_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cep_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [codMunic_LocalTempDom] int NULL, [uf_LocalTempDom] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [qtdHrsSem] decimal(4,2) NULL, [tpJornada] int NULL, [tmpParc] int NULL, [dscTpJorn] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [horNoturno] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dscJorn] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrProcJud] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cnpjSindTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, nrRecibo nvarchar(23))"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2206Observacoes"

                        ' Same shape as S2200Observacoes: a required idESocial and an optional
                        ' observation of up to 255 characters, with no key.
                        Dim ddl = "CREATE TABLE [S2206Observacoes]([idESocial] nvarchar(36) not null, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2206TreiCap"

                        ' codTreiCap is text of up to 255 characters here, pinned to
                        ' Latin1_General_CI_AS so comparisons ignore letter case.
                        Dim ddl = "CREATE TABLE [S2206TreiCap]( [idESocial] nvarchar(36) not NULL, [codTreiCap] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2230"

                        ' One row holds the start fields dtIniAfast and codMotAfast, the end date
                        ' dtTermAfast and a dtInicio to dtFim range, all as date. IDAfastamento
                        ' and IDFerias are nullable ints with no constraint behind them. nrProc is
                        ' declared without COLLATE, so it follows the database default collation.
                        Dim ddl = "CREATE TABLE [dbo].[S2230]( [idESocial] nvarchar(36) PRIMARY KEY, [indRetif] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [procEmi] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [excluido] bit NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDAfastamento] int NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [dtIniAfast] date NULL, [codMotAfast] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [infoMesmoMtv] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpAcidTransito] int NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dtInicio] date NULL, [dtFim] date NULL, [cnpjCess] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [infOnus] int NULL, [cnpjSind] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [infOnusRemun] int NULL, [cnpjMandElet] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRemunCargo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [origRetif] int NULL, [tpProc] int NULL, [nrProc] nvarchar(21) NULL, [dtTermAfast] date NULL, [IDFerias] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2231"

                        ' dtIniCessao and dtTermCessao are date columns on the same row, and
                        ' cnpjCess takes 14 characters. IDLotacao and IDSituacao are nullable ints
                        ' that no constraint ties to another table.
                        Dim ddl = "CREATE TABLE [S2231]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtIniCessao] date NULL, [cnpjCess] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [respRemun] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtTermCessao] date NULL, [IDTrabalhador] int NULL, [nmtrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [IDLotacao] int NULL, [IDSituacao] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2298"

                        ' versaoEsocial is NOT NULL here, the only table created by this method
                        ' where that column is required, so every insert into S2298 must supply
                        ' it. nrLeiAnistia takes 13 characters, and dtEfetRetorno and dtEfeito are
                        ' dates.
                        Dim ddl = "CREATE TABLE [S2298]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [tpReint] int NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [nrLeiAnistia] nvarchar(13) COLLATE Latin1_General_CI_AS NULL, [dtEfetRetorno] date NULL, [dtEfeito] date NULL, [IDTrabalhador] int NULL, [tpAmb] int NULL, [excluido] bit NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2299"

                        ' percAliment is decimal(5,2), so 33.33 fits and 1000 overflows; vrAlim is
                        ' decimal(14,2). dtDeslig, dtAvPrv, dtProjFimAPI and dtFimQuar are dates.
                        ' The child tables below link back through idESocial without any key.
                        Dim ddl = "CREATE TABLE [S2299]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [mtvDeslig] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [dtDeslig] date NULL, [dtAvPrv] date NULL, [indPagtoAPI] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtProjFimAPI] date NULL, [pensAlim] int NULL, [percAliment] decimal(5,2) NULL, [vrAlim] decimal(14,2) NULL, [nrProcTrab] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [tpInsc_vinc] int NULL, [nrInsc_vinc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cpfSubstituto] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [novoCPF] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtFimQuar] date NULL, [IDTrabalhador] int NULL, [tpAmb] int NULL, [excluido] bit NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2299DmDev"

                        ' idESocial is required; ideDmDev and IDTrabalhador are optional. Nothing
                        ' stops the same ideDmDev appearing twice for one event. The detail tables
                        ' below also carry ideDmDev, as a plain column.
                        Dim ddl = "CREATE TABLE [S2299DmDev] ( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2299InfoPerApurDetVerbas"

                        ' Here ideDmDev is NOT NULL together with idESocial and IDTrabalhador.
                        ' qtdRubr is decimal(12,2), fatorRubr is decimal(5,2) and capped at
                        ' 999.99, and vrRubr is decimal(14,2).
                        Dim ddl = "CREATE TABLE [S2299InfoPerApurDetVerbas]( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [IDTrabalhador] int NOT NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NOT NULL, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [qtdRubr] decimal(12,2) NULL, [fatorRubr] decimal(5,2) NULL, [vrRubr] decimal(14,2) NULL, [indApurIR] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2299InfoPerApurIdeEstabLot"

                        ' ideDmDev is the only column declared NOT NULL; idESocial and
                        ' IDTrabalhador carry no nullability clause of their own.
                        Dim ddl = "CREATE TABLE [S2299InfoPerApurIdeEstabLot]( [idESocial] nvarchar(36), [IDTrabalhador] int, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [grauExp] int NULL, [indSimples] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2299RemunOutrEmpr"

                        ' vlrRemunOE is decimal(14,2), so cents are kept. idesocial and
                        ' IDTrabalhador are both NOT NULL.
                        Dim ddl = "CREATE TABLE [S2299RemunOutrEmpr]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [IDTrabalhador] int NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [vlrRemunOE] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2300"

                        ' Flattened like S2200: optional blocks become the suffixed column groups
                        ' _infoDirigenteSindical, _infoTrabCedido, _infoMandElet, _instEnsino and
                        ' _ageIntegracao, so an absent block is a set of NULLs. dscSalVar takes
                        ' 999 characters. IDAutonomo closes the list as a nullable int.
                        Dim ddl = "CREATE TABLE [S2300]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [sexo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [racaCor] int NULL, [estCiv] int NULL, [grauInstr] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmSoc] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [paisNascto] nvarchar(3) COLLATE Latin1_General_CI_AS NULL, [paisNac] nvarchar(3) COLLATE Latin1_General_CI_AS NULL, [tpLograd_brasil] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [dscLograd_brasil] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_brasil] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [complemento_brasil] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [bairro_brasil] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_brasil] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_brasil] int NULL, [uf_brasil] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tmpResid] int NULL, [condIng] int NULL, [defFisica] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defVisual] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defAuditiva] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defMental] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [defIntelectual] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [reabReadap] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [fonePrinc] nvarchar(13) COLLATE Latin1_General_CI_AS NULL, [emailPrinc] nvarchar(60) COLLATE Latin1_General_CI_AS NULL, [cadIni] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [dtInicio] date NULL, [nrProcTrab] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [natAtividade] int NULL, [nmCargo] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [CBOCargo] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [nmFuncao] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [CBOFuncao] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [vrSalFx] decimal(14,2) NULL, [undSalFixo] int NULL, [dscSalVar] nvarchar(999) COLLATE Latin1_General_CI_AS NULL, [dtOpcFGTS] date NULL, [categOrig_infoDirigenteSindical] int NULL, [tpInsc_infoDirigenteSindical] int NULL, [nrInsc_infoDirigenteSindical] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [dtAdmOrig_infoDirigenteSindical] date NULL, [matricOrig_infoDirigenteSindical] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [tpRegTrab_infoDirigenteSindical] int NULL, [tpRegPrev_infoDirigenteSindical] int NULL, [categOrig_infoTrabCedido] int NULL, [cnpjCednt_infoTrabCedido] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [matricCed_infoTrabCedido] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtAdmCed_infoTrabCedido] date NULL, [tpRegTrab_infoTrabCedido] int NULL, [tpRegPrev_infoTrabCedido] int NULL, [indRemunCargo_infoMandElet] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpRegTrab_infoMandElet] int NULL, [tpRegPrev_infoMandElet] int NULL, [natEstagio] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [nivEstagio] int NULL, [areaAtuacao] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrApol] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtPrevTerm] date NULL, [cnpjInstEnsino_instEnsino] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [nmRazao_instEnsino] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [dscLograd_instEnsino] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_instEnsino] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [bairro_instEnsino] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_instEnsino] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_instEnsino] int NULL, [uf_instEnsino] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [cnpjAgntInteg_ageIntegracao] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cpfSupervisor] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [cpfAnt] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricAnt] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtAltCPF] date NULL, [observacao_mudancaCPF] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dtIniAfast] date NULL, [codMotAfast] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [dtTerm] date NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL, [IDAutonomo] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2300Dependentes"

                        ' idesocial, IDTrabalhador and IDDependente are NOT NULL, and
                        ' IDTrabalhador is declared nvarchar(255) in this table.
                        Dim ddl = "CREATE TABLE [S2300Dependentes] ( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [IDTrabalhador] nvarchar(255) COLLATE Latin1_General_CI_AS NOT NULL, [IDDependente] int NOT NULL, [tpDep] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmDep] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [cpfDep] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [sexoDep] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depIRRF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depSF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [incTrab] nvarchar(1) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2306"

                        ' Keeps S2300's contract columns with dtAlteracao: nmCargo, CBOCargo,
                        ' nmFuncao, CBOFuncao, vrSalFx, undSalFixo, dscSalVar and the _instEnsino
                        ' and _ageIntegracao groups. None of S2300's personal or address columns
                        ' are included.
                        Dim ddl = "CREATE TABLE [S2306]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [dtAlteracao] date NULL, [natAtividade] int NULL, [nmCargo] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [CBOCargo] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [nmFuncao] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [CBOFuncao] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [vrSalFx] decimal(14,2) NULL, [undSalFixo] int NULL, [dscSalVar] nvarchar(999) COLLATE Latin1_General_CI_AS NULL, [tpRegPrev_infoDirigenteSindical] int NULL, [tpRegPrev_infoTrabCedido] int NULL, [indRemunCargo_infoMandElet] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpRegPrev_infoMandElet] int NULL, [natEstagio] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [nivEstagio] int NULL, [areaAtuacao] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrApol] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtPrevTerm] date NULL, [cnpjInstEnsino_instEnsino] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [nmRazao_instEnsino] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [dscLograd_instEnsino] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_instEnsino] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [bairro_instEnsino] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_instEnsino] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_instEnsino] int NULL, [uf_instEnsino] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [cnpjAgntInteg_ageIntegracao] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cpfSupervisor] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    ' The five child tables below, S2399DetVerbas to S2399RemunoutEmpr, each carry
                    ' idesocial as a required column, with no key or constraint tying it to this
                    ' table.
                    Case "S2399"

                        ' percAliment and vrAlim are decimal, as in S2299, so they keep their cents.
                        Dim ddl = "CREATE TABLE [S2399]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [dtTerm] date NULL, [mtvDesligTSV] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [pensAlim] int NULL, [percAliment] decimal(5,2) NULL, [vrAlim] decimal(14,2) NULL, [nrProcTrab] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [novoCPF] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [indMV] int NULL, [dtFimQuar] date NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2399DetVerbas"

                        ' codRubr and ideTabRubr are nvarchar(36) here, wider than the 30 and 8
                        ' characters that S2299InfoPerApurDetVerbas gives them. The numeric
                        ' columns match S2299's.
                        Dim ddl = "CREATE TABLE [S2399DetVerbas]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [codRubr] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [qtdRubr] decimal(12,2) NULL, [fatorRubr] decimal(5,2) NULL, [vrRubr] decimal(14,2) NULL, [indApurIR] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2399DmDev"

                        ' No column has COLLATE, so ideDmDev follows the database default
                        ' collation. dtPgto is a date.
                        Dim ddl = "CREATE TABLE [dbo].[S2399DmDev]( [idESocial] nvarchar(36) NOT NULL , [ideDmDev] nvarchar(30) NULL , [IDTrabalhador] int NULL , [dtPgto] date NULL)"
                        Dim iRet = conn.Execute(ddl)

                        Return iRet

                    Case "S2399IdeEsatbLot"

                        ' codLotacao takes 30 characters, as in S1020, and indSimples is an int.
                        ' Only idESocial is required.
                        Dim ddl = "CREATE TABLE [S2399IdeEsatbLot]( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS not NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [indSimples] int NULL)"
                        Dim iRet = conn.Execute(ddl)

                        Return iRet

                    Case "S2399ProcJudTrab"

                        ' codSusp is bigint here, so it takes values past int's 2147483647.
                        ' S5001ProcJudTrab stores its codSusp as 14-character text.
                        Dim ddl = "CREATE TABLE [S2399ProcJudTrab]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpTrib] int NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [codSusp] bigint NULL)"
                        Dim iRet = conn.Execute(ddl)

                        Return iRet

                    Case "S2399RemunoutEmpr"

                        ' Same columns as S2299RemunOutrEmpr, without IDTrabalhador.
                        Dim ddl = "CREATE TABLE [S2399RemunoutEmpr]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [vlrRemunOE] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)

                        Return iRet

                    Case "S2400"

                        ' incFisMen is one character and dtIncFisMen a date. The _brasil address
                        ' group uses the same lengths as S2200: tpLograd 4, dscLograd 100,
                        ' nrLograd 10, complemento 30, bairro 90, cep 8 and uf 2.
                        Dim ddl = "CREATE TABLE [S2400]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nmBenefic] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [dtInicio] date NULL, [sexo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [racaCor] int NULL, [estCiv] int NULL, [incFisMen] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtIncFisMen] date NULL, [tpLograd_brasil] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [dscLograd_brasil] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_brasil] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [complemento_brasil] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [bairro_brasil] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_brasil] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_brasil] int NULL, [uf_brasil] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [tpAmb] int NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2400Dependentes"

                        ' Only idEsocial is required. IDTrabalhador and IDDependente are nullable
                        ' here, unlike in S2200Dependentes, and cpf is added last without COLLATE.
                        Dim ddl = "CREATE TABLE [S2400Dependentes] ( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpDep] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmDep] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [cpfDep] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [sexoDep] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depIRRF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [incFisMen] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int  NULL, [IDDependente] int  NULL, cpf nvarchar(11))"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2405"

                        ' dtAlteracao is a date. The beneficiary and address columns mirror S2400
                        ' without dtNascto, dtInicio and dtIncFisMen.
                        Dim ddl = "CREATE TABLE [S2405]( [idesocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [dtAlteracao] date NULL, [nmBenefic] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [sexo] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [racaCor] int NULL, [estCiv] int NULL, [incFisMen] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpLograd_brasil] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [dscLograd_brasil] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [nrLograd_brasil] nvarchar(10) COLLATE Latin1_General_CI_AS NULL, [complemento_brasil] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [bairro_brasil] nvarchar(90) COLLATE Latin1_General_CI_AS NULL, [cep_brasil] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [codMunic_brasil] int NULL, [uf_brasil] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2405Dependentes"

                        ' Same columns in the same order as S2400Dependentes, so rows move between
                        ' the two with a plain column-for-column copy.
                        Dim ddl = "CREATE TABLE [S2405Dependentes]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpDep] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nmDep] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [cpfDep] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [sexoDep] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [depIRRF] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [incFisMen] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [IDDependente] int NULL, cpf nvarchar(11))"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2410"

                        ' Sub-blocks are flattened into the _sucessaoBenef and _mudancaCPF groups.
                        ' dtTermBeneficio and mtvTermino sit on the same row, nrBeneficio takes 20
                        ' characters, and both nmBeneficiario and nmTrab are present.
                        Dim ddl = "CREATE TABLE [S2410]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [cnpjOrigem] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cadIni] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [indSitBenef] int NULL, [nrBeneficio] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtIniBeneficio] date NULL, [dtPublic] date NULL, [tpBeneficio] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [tpPlanRP] int NULL, [dsc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indDecJud] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpPenMorte] int NULL, [cpfInst] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [dtInst] date NULL, [cnpjOrgaoAnt_sucessaoBenef] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [nrBeneficioAnt_sucessaoBenef] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtTransf_sucessaoBenef] date NULL, [observacao_sucessaoBenef] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cpfAnt_mudancaCPF] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nrBeneficioAnt_mudancaCPF] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtAltCPF_mudancaCPF] date NULL, [observacao_mudancaCPF] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dtTermBeneficio] date NULL, [mtvTermino] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, [nmBeneficiario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2416"

                        ' indSuspensao takes one character, mtvSuspensao two and tpBeneficio four.
                        ' dtAltBeneficio is a date.
                        Dim ddl = "CREATE TABLE [S2416]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nrBeneficio] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtAltBeneficio] date NULL, [tpBeneficio] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [tpPlanRP] int NULL, [dsc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indSuspensao] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpPenMorte] int NULL, [mtvSuspensao] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [dscSuspensao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDTrabalhador] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [nmBeneficiario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2418"

                        ' Besides dtEfetReativ and dtEfeito, it repeats S2416's columns from
                        ' dtAltBeneficio to dscSuspensao, all nullable. nrRecibo here takes 255
                        ' characters instead of 23.
                        Dim ddl = "CREATE TABLE [S2418]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [nrRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nrBeneficio] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtEfetReativ] date NULL, [dtEfeito] date NULL, [IDTrabalhador] int NULL, [tpAmb] int NULL, [procEmi] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmBeneficiario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [dtAltBeneficio] date NULL, [tpBeneficio] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [tpPlanRP] int NULL, [dsc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indSuspensao] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [tpPenMorte] int NULL, [mtvSuspensao] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [dscSuspensao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2420"

                        ' cnpjOrgaoSuc and novoCPF sit next to dtTermBeneficio and mtvTermino, and
                        ' the last two are declared as in S2410.
                        Dim ddl = "CREATE TABLE [S2420]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nrBeneficio] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [dtTermBeneficio] date NULL, [mtvTermino] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [cnpjOrgaoSuc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [novoCPF] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nmBeneficiario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S3000"

                        ' tpEvento, nrRecEvt, Cpf, perApur and IDEsocialEvento are nvarchar(255),
                        ' so perApur here is not limited to the seven characters the periodic
                        ' tables allow. nome also takes 255 characters.
                        Dim ddl = "CREATE TABLE [S3000]( [idesocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecEvt] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [procEmi] int NULL, [IDTrabalhador] int NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1200"

                        ' procEmi is nvarchar(255) here, as in S1202 and S1207, while S2200 and
                        ' most other tables store it as int. matricAnt takes 14 characters and
                        ' perApur seven.
                        Dim ddl = "CREATE TABLE [S1200]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [indGuia] int NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [indMV] int NULL, [nmTrab] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [tpInsc_sucessaoVinc] int NULL, [nrInsc_sucessaoVinc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [matricAnt] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [dtAdm] date NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [procEmi] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1200Dmdev"

                        ' SQL Server ignores the space at the start of the text. The child row
                        ' repeats cpf and adds qtdDiasTrab as an int. Only idEsocial is required.
                        Dim ddl = " CREATE TABLE [S1200Dmdev]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [codCBO] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [natAtividade] int NULL, [qtdDiasTrab] int NULL, [cpf] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1200InfoPerApurIdeEstabLot"

                        ' qtdDiasAv is an int, and cpf is repeated on the row. The dbo prefix
                        ' creates the table in that schema whatever the login's default schema is.
                        Dim ddl = "CREATE TABLE [dbo].[S1200InfoPerApurIdeEstabLot]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [qtdDiasAv] int NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1200InfoPerApurItensRemun"

                        ' qtdRubr is decimal(12,2), fatorRubr decimal(5,2) and vrRubr
                        ' decimal(14,2), as in the S2299 detail table. ideDmDev here takes 255
                        ' characters and is optional.
                        Dim ddl = "CREATE TABLE [dbo].[S1200InfoPerApurItensRemun]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [qtdRubr] decimal(12,2) NULL, [fatorRubr] decimal(5,2) NULL, [vrRubr] decimal(14,2) NULL, [indApurIR] int NULL, [IDTrabalhador] int NULL, [ideDmDev] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1200RemunOutrEmpr"

                        ' vlrRemunOE keeps cents as decimal(14,2). Only idEsocial is required.
                        Dim ddl = "CREATE TABLE [dbo].[S1200RemunOutrEmpr]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [vlrRemunOE] decimal(14,2) NULL, [IDTrabalhador] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1200RemunPerApur"

                        ' matricula, indSimples and grauExp sit beside IDTrabalhador and ideDmDev.
                        ' Only idesocial is required.
                        Dim ddl = "CREATE TABLE [dbo].[S1200RemunPerApur]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [indSimples] int NULL, [grauExp] int NULL, [IDTrabalhador] int NULL, [ideDmDev] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1202"

                        ' Adds cnpjOrgaoAnt, dtExercicio and matricAnt; matricAnt takes 30
                        ' characters here against 14 in S1200.
                        Dim ddl = "CREATE TABLE [dbo].[S1202]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nmTrab] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [dtNascto] date NULL, [cnpjOrgaoAnt] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [matricAnt] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtExercicio] date NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [procEmi] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1202DmDev"

                        ' In this and every other S1202 child table the link column itself is
                        ' nullable, so a row may be stored with no idEsocial at all.
                        Dim ddl = "CREATE TABLE [dbo].[S1202DmDev]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [remunOrgSuc] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1202InfoPerApurItensRemun"

                        ' Same numeric columns as S1200InfoPerApurItensRemun, with ideDmDev
                        ' limited to 30 characters.
                        Dim ddl = "CREATE TABLE [dbo].[S1202InfoPerApurItensRemun]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [qtdRubr] decimal(12,2) NULL, [fatorRubr] decimal(5,2) NULL, [vrRubr] decimal(14,2) NULL, [indApurIR] int NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1202InfoPerApurRenumPerApur"

                        ' Holds matricula, IDTrabalhador and a 255-character ideDmDev beside the
                        ' link.
                        Dim ddl = "CREATE TABLE [dbo].[S1202InfoPerApurRenumPerApur]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [ideDmDev] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1202InfoPerIdeEstab"

                        ' Holds tpInsc, nrInsc and cpf beside the link, with IdeDmDev taking 255
                        ' characters.
                        Dim ddl = "CREATE TABLE [dbo].[S1202InfoPerIdeEstab]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [IdeDmDev] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1207"

                        ' nrRecibo takes 255 characters here, and procEmi is text, as in S1200 and
                        ' S1202.
                        Dim ddl = "CREATE TABLE [S1207]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [nrRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [procEmi] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [excluido] bit NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1207DmDev"

                        ' nrBeneficio takes 20 characters, the same as in S2410. The leading space
                        ' in the SQL text is ignored.
                        Dim ddl = " CREATE TABLE [dbo].[S1207DmDev]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [nrBeneficio] nvarchar(20) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1207InfoPerApurIdeEstab"
                        ' Holds tpInsc and nrInsc with a 30-character ideDmDev. Every column is
                        ' nullable, the link included.
                        Dim ddl = "CREATE TABLE [dbo].[S1207InfoPerApurIdeEstab]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1207InfoPerApurItensRemun"
                        ' The rubric amounts use the same decimal shapes as the S1200 and S1202
                        ' item tables, and ideDmDev is an int here.
                        Dim ddl = "CREATE TABLE [S1207InfoPerApurItensRemun]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [qtdRubr] decimal(12,2) NULL, [fatorRubr] decimal(5,2) NULL, [vrRubr] decimal(14,2) NULL, [indApurIR] int NULL, [IDTrabalhador] int NULL, [ideDmDev] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1210"
                        ' Holds little beyond the tracking columns: perApur, Cpf, nome, tpAmb and
                        ' excluido. The S1210 tables that follow store further rows under the same
                        ' idESocial value.
                        Dim ddl = "CREATE TABLE [dbo].[S1210]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1210InfoPgto"
                        ' vrLiq is decimal(14,2), perRef takes seven characters and dtPgto is a
                        ' date. Every column is nullable, the link included.
                        Dim ddl = "CREATE TABLE [dbo].[S1210InfoPgto]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [dtPgto] date NULL, [tpPgto] int NULL, [perRef] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [vrLiq] decimal(14,2) NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1210penAlim"
                        ' Written without brackets, schema or COLLATE, so the text columns use the
                        ' database default collation. If that default differs from
                        ' Latin1_General_CI_AS, comparing them with the pinned columns elsewhere
                        ' needs an explicit COLLATE. vlrDedPenAlim is DECIMAL(14,2).
                        Dim ddl = "CREATE TABLE S1210penAlim( idEsocial nvarchar(36), tpRend int, cpfDep nvarchar(11), vlrDedPenAlim DECIMAL(14,2));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1210PlanSaude"
                        ' cnpjOper takes 14 characters and regANS 255; vlrSaudeTit is
                        ' DECIMAL(14,2).
                        Dim ddl = "CREATE TABLE S1210PlanSaude( idEsocial nvarchar(36), cnpjOper nvarchar(14), regANS nvarchar(255), vlrSaudeTit DECIMAL(14,2));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1210InfoIRCR"
                        ' tpCR takes six characters here, while S5002InfoIRCR gives it 255.
                        Dim ddl = "CREATE Table S1210InfoIRCR( idESocial nvarchar(36), tpCR nvarchar(6))"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1210DedDepen"
                        ' vlrDedDep is DECIMAL(18,2), up to 9999999999999999.99, wider than the
                        ' 14,2 that most value columns use. S5002DedDepen has the same four
                        ' columns.
                        Dim ddl = "CREATE Table S1210DedDepen( idESocial nvarchar(36), tpRend int, cpfDep nvarchar(11), vlrDedDep DECIMAL(18,2))"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1298"
                        ' Holds indApuracao, perApur and indGuia plus a 255-character
                        ' IDEsocialEvento. procEmi is an int here.
                        Dim ddl = "CREATE TABLE [dbo].[S1298]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [indGuia] int NULL, [tpAmb] int NULL, [procEmi] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S1299"
                        ' evtRemun, evtComProd, evtContratAvNP and evtInfoComplPer are single
                        ' characters beside perApur and indGuia.
                        Dim ddl = "CREATE TABLE [S1299]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [indGuia] int NULL, [tpAmb] int NULL, [procEmi] int NULL, [verProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [evtRemun] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [evtComProd] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [evtContratAvNP] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [evtInfoComplPer] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2210"
                        ' hrAcid, hrsTrabAntesAcid and hrAtendimento are four-character text, not
                        ' time values, so they compare and sort as strings. dtAcid, dtObito and
                        ' dtAtendimento are dates. obsCAT takes 999 characters, codCID four, and
                        ' the location columns from tpLograd to cep 255 each.
                        Dim ddl = "CREATE TABLE [dbo].[S2210]( [IdESocial] nvarchar(36) PRIMARY KEY, [Protocolo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDAcidente] int NULL, [IDTrabalhador] int NULL, [indRetif] int NULL, [procEmi] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [dtAcid] date NULL, [tpAcid] int NULL, [hrAcid] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [hrsTrabAntesAcid] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [tpCat] int NULL, [indCatObito] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtObito] date NULL, [indComunPolicia] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [codSitGeradora] nvarchar(9) COLLATE Latin1_General_CI_AS NULL, [iniciatCAT] int NULL, [obsCAT] nvarchar(999) COLLATE Latin1_General_CI_AS NULL, [tpLocal] int NULL, [dscLocal] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpLograd] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [dscLograd] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrLograd] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [complemento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [bairro] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [cep] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [codMunic] int NULL, [uf] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [pais] nvarchar(3) COLLATE Latin1_General_CI_AS NULL, [codPostal] nvarchar(12) COLLATE Latin1_General_CI_AS NULL, [tpInsc_ideLocalAcid] int NULL, [nrInsc_ideLocalAcid] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codParteAting] int NULL, [lateralidade] int NULL, [codAgntCausador] int NULL, [dtAtendimento] date NULL, [hrAtendimento] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [indInternacao] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [durTrat] int NULL, [indAfast] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dscLesao] int NULL, [dscCompLesao] nvarchar(200) COLLATE Latin1_General_CI_AS NULL, [diagProvavel] nvarchar(100) COLLATE Latin1_General_CI_AS NULL, [codCID] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [observacao] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nmEmit] nvarchar(70) COLLATE Latin1_General_CI_AS NULL, [ideOC] int NULL, [nrOC] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [ufOC] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [nrRecCatOrig] nvarchar(23) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2220"
                        ' The columns after nrRecibo are declared without brackets or COLLATE and
                        ' follow the database default collation. nrCRM_medico and nrCRM_respMonit
                        ' take eight characters, and the ufCRM columns two.
                        Dim ddl = "CREATE TABLE S2220( [IdESocial] nvarchar(36) PRIMARY KEY, [Protocolo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, IDTrabalhador int, IDExame int, nome nvarchar(255), Cpf nvarchar(11), matricula nvarchar(30), codCateg int, tpExameOcup int, dtAso date, resAso int, nmMed nvarchar(70), nrCRM_medico nvarchar(8), ufCRM_medico nvarchar(2), cpfResp nvarchar(11), nmResp nvarchar(70), nrCRM_respMonit nvarchar(8), ufCRM_respMonit nvarchar(2));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2220Exame"
                        ' Rows link through IDesocial, IDTrabalhador and IDExame, none of them a
                        ' key. obsProc takes 999 characters, and ordExame and indResult are ints.
                        Dim ddl = "CREATE TABLE S2220Exame( IDesocial NVARCHAR(36), IDTrabalhador int, IDExame int, IDExameComplementar int, dtExm date, procRealizado int, obsProc NVARCHAR(999), ordExame int, indResult int);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2240"
                        ' dscAtivDes and obsCompl take 999 characters and dscSetor 100;
                        ' infoAmb_tpInsc and infoAmb_nrInsc flatten one sub-block. IDRisco is also
                        ' a column of the three S2240 child tables below.
                        Dim ddl = "CREATE TABLE S2240( [IdESocial] nvarchar(36) PRIMARY KEY, [Protocolo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indRetif] int NULL, [procEmi] int NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [nrRecibo] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [IDTrabalhador] int NULL, IDRisco int, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, nmTrab nvarchar(255), dtIniCondicao DATE, localAmb int, dscSetor nvarchar(100), infoAmb_tpInsc int, infoAmb_nrInsc nvarchar(14), dscAtivDes nvarchar(999), obsCompl NVARCHAR(999));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2240AcNoc"
                        ' intConc and limTol are DECIMAL(10,4): four decimals, up to 999999.9999.
                        ' codAgNoc takes nine characters. eficEpc, medProtecao, condFuncto,
                        ' usoInint, przValid, periodicTroca and higienizacao take one character
                        ' each.
                        Dim ddl = "CREATE TABLE S2240ACNoc( IdEsocial NVARCHAR(36), IDTrabalhador int, IDRisco int, IDAgNoc int, codAgNoc NVARCHAR(9), dscAgNoc NVARCHAR(999), tpAval int, intConc DECIMAL(10,4), limTol DECIMAL(10,4), unMed int, tecMedicao NVARCHAR(40), utilizEPC int, eficEpc NVARCHAR(1), utilizEPI int, eficEpi NVARCHAR(1), medProtecao NVARCHAR(1), condFuncto NVARCHAR(1), usoInint NVARCHAR(1), przValid NVARCHAR(1), periodicTroca NVARCHAR(1), higienizacao NVARCHAR(1));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2240EpcEpi"
                        ' dscEPI takes at most nine characters and docAval 255. IDEpi sits beside
                        ' IDAgNoc, IDRisco and IDTrabalhador as a plain column.
                        Dim ddl = "CREATE TABLE S2240EpcEpi( IdEsocial NVARCHAR(36), IDTrabalhador int, IDRisco int, IDAgNoc int, IDEpi int, docAval NVARCHAR(255), dscEPI NVARCHAR(9));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S2240RespReg"
                        ' cpfResp takes 11 characters, dscOC 20, nrOC 14 and ufOC 2; ideOC is an
                        ' int.
                        Dim ddl = "CREATE TABLE S2240RespReg( IdEsocial NVARCHAR(36), IDTrabalhador int, IDRisco int, cpfResp NVARCHAR(11), ideOC int, dscOC NVARCHAR(20), nrOC NVARCHAR(14), ufOC NVARCHAR(2));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001"
                        ' Beyond the tracking columns it stores IDEvento, nrRecArqBase (23
                        ' characters), perApur and the _sucessaoVinc pair. IDEsocialEvento takes
                        ' 255 characters.
                        Dim ddl = "CREATE TABLE [S5001]( [idESocial] nvarchar(36) PRIMARY KEY, [IDEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecArqBase] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [tpInsc_sucessaoVinc] int NULL, [nrInsc_sucessaoVinc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [matricAnt] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtAdm] date NULL, [Protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001CalcTerc"
                        ' Holds tpCR as an int with two decimal(14,2) amounts.
                        Dim ddl = "CREATE TABLE [dbo].[S5001CalcTerc]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpCR] int NULL, [vrCsSegTerc] decimal(14,2) NULL, [vrDescTerc] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001DetInfoPerRef"
                        ' ind13 and tpVrPerRef are ints, vrPerRef is decimal(14,2) and matricula
                        ' takes 255 characters.
                        Dim ddl = "CREATE TABLE [dbo].[S5001DetInfoPerRef]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [ind13] int NULL, [tpVrPerRef] int NULL, [vrPerRef] decimal(14,2) NULL, [matricula] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001IdeADC"
                        ' dtAcConv is a date; tpAcConv and remunSuc take one character each.
                        Dim ddl = "CREATE TABLE [dbo].[S5001IdeADC]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [dtAcConv] date NULL, [tpAcConv] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dsc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [remunSuc] nvarchar(1) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001IdeEstabLot"
                        ' Holds tpInsc, nrInsc and a 30-character codLotacao, all nullable.
                        Dim ddl = "CREATE TABLE [dbo].[S5001IdeEstabLot]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001InfoBaseCS"
                        ' ind13 and tpValor are ints, and valor is decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5001InfoBaseCS]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [ind13] int NULL, [tpValor] int NULL, [valor] decimal(14,2) NULL, [matricula] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001InfoCategIncid"
                        ' matricula takes 30 characters; codCateg and indSimples are ints. The
                        ' leading space in the SQL text is ignored.
                        Dim ddl = " CREATE TABLE [dbo].[S5001InfoCategIncid]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [indSimples] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001InfoComplCont"
                        ' codCBO takes six characters; natAtividade and qtdDiasTrab are ints.
                        Dim ddl = "CREATE TABLE [dbo].[S5001InfoComplCont]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codCBO] nvarchar(6) COLLATE Latin1_General_CI_AS NULL, [natAtividade] int NULL, [qtdDiasTrab] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001InfoCpCalc"
                        ' tpCR is an int; vrCpSeg and vrDescSeg are decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5001InfoCpCalc]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpCR] int NULL, [vrCpSeg] decimal(14,2) NULL, [vrDescSeg] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001InfoInterm"
                        ' Holds only the link and an int dia.
                        Dim ddl = "CREATE TABLE [dbo].[S5001InfoInterm]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [dia] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001InfoPerRef"
                        ' perRef takes seven characters and matricula 255.
                        Dim ddl = "CREATE TABLE [dbo].[S5001InfoPerRef]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [perRef] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5001ProcJudTrab"
                        ' codSusp is 14-character text here and nrProcJud takes 20 characters.
                        Dim ddl = "CREATE TABLE [dbo].[S5001ProcJudTrab]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [codSusp] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002"
                        ' Same tracking columns as S5001, without the _sucessaoVinc pair,
                        ' matricAnt and dtAdm.
                        Dim ddl = "CREATE TABLE [dbo].[S5002]( [idESocial] nvarchar(36) PRIMARY KEY, [IDEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecArqBase] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [Cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [Protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002DmDev"
                        ' IDEsocial takes 255 characters here instead of 36. dtPgto is a date and
                        ' perRef takes seven characters.
                        Dim ddl = "CREATE TABLE [dbo].[S5002DmDev]( [IDEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [perRef] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [ideDmDev] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [tpPgto] int NULL, [dtPgto] date NULL, [codCateg] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002TotApurMen"
                        ' No COLLATE, so CRMen and ideDmDev follow the database default collation.
                        ' vlrCRMen and vlrCRMenSusp are decimal(18,2).
                        Dim ddl = "CREATE TABLE [S5002TotApurMen]( [IDEsocial] nvarchar(36) NULL , [CRMen] nvarchar(255) NULL , [vlrCRMen] decimal(18,2) NULL , [vlrCRMenSusp] decimal(18,2) NULL , [ideDmDev] nvarchar(255) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002TotApurDia"
                        ' perApurDia is an int; vlrCRDia and vlrCRDiaSusp are decimal(18,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5002TotApurDia]( [idESocial] nvarchar(36) NULL , [perApurDia] int NULL , [CRDia] nvarchar(255) NULL , [vlrCRDia] decimal(18,2) NULL , [vlrCRDiaSusp] decimal(18,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002InfoIRComplem"
                        ' dtLaudo is a date; the DDL has no brackets, schema or COLLATE.
                        Dim ddl = "CREATE TABLE S5002InfoIRComplem( idEsocial nvarchar(36), dtLaudo DATE);"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002InfoIR"
                        ' tpInfoIR is an int and valor decimal(14,2); IDEsocial and ideDmDev take
                        ' 255 characters.
                        Dim ddl = "CREATE TABLE [dbo].[S5002InfoIr]( [IDEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [ideDmDev] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInfoIR] int NULL, [valor] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002IdeDep"
                        ' cpfDep takes 11 characters, nome 70 and descrDep 100; dtNascto is a
                        ' date.
                        Dim ddl = "CREATE TABLE S5002IdeDep( idEsocial nvarchar(36), cpfDep nvarchar(11), depIRRF nvarchar(1), dtNascto DATE, nome nvarchar(70), tpDep nvarchar(2), descrDep nvarchar(100));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002InfoIRCR"
                        ' tpCR takes up to 255 characters and uses the database default collation.
                        Dim ddl = "CREATE TABLE S5002InfoIRCR( idEsocial nvarchar(36), tpCR nvarchar(255));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5002DedDepen"
                        ' Same four columns and types as S1210DedDepen.
                        Dim ddl = "CREATE TABLE S5002DedDepen( idEsocial nvarchar(36), tpRend int, cpfDep nvarchar(11), vlrDedDep DECIMAL(18,2));"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003"
                        ' dtVenc is a date and nrRecArqBase takes 23 characters.
                        Dim ddl = "CREATE TABLE [S5003]( [idESocial] nvarchar(36) PRIMARY KEY, [protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [dataHora] datetime NULL, [usuario] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [maquina] nvarchar(25) COLLATE Latin1_General_CI_AS NULL, [IDTipoRetorno] int NULL, [IDOperacao] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [nrRecArqBase] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [cpf] nvarchar(11) COLLATE Latin1_General_CI_AS NULL, [dtVenc] date NULL, [nome] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003BasePerAntE"
                        ' The E-suffixed columns tpValorE, indIncidE, remFGTSE and dpsFGTSE mirror
                        ' the unsuffixed columns of S5003BasePerApur.
                        Dim ddl = "CREATE TABLE [dbo].[S5003BasePerAntE]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpValorE] int NULL, [indIncidE] int NULL, [remFGTSE] decimal(14,2) NULL, [dpsFGTSE] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003BasePerApur"
                        ' remFGTS and dpsFGTS are decimal(14,2), and infoBaseFgts_id takes a
                        ' single character.
                        Dim ddl = "CREATE TABLE [dbo].[S5003BasePerApur]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpValor] int NULL, [indIncid] int NULL, [remFGTS] decimal(14,2) NULL, [dpsFGTS] decimal(14,2) NULL, [infoBaseFgts_id] nvarchar(1) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003DetRubrSusp"
                        ' detRubrSusp_id and basePerApur_Id are 255-character text columns beside
                        ' the rubric, and vrRubr is decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5003DetRubrSusp]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [vrRubr] decimal(14,2) NULL, [detRubrSusp_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [basePerApur_Id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003DetRubrSuspBasePerAntE"
                        ' codRubr takes 30 characters, ideTabRubr 8, and vrRubr is decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5003DetRubrSuspBasePerAntE]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codRubr] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [ideTabRubr] nvarchar(8) COLLATE Latin1_General_CI_AS NULL, [vrRubr] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003IdeEstab"
                        ' ideEstab_id and infoFgts_id are 255-character text columns, not keys.
                        Dim ddl = "CREATE TABLE [dbo].[S5003IdeEstab]( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [ideEstab_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [infoFgts_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003IdeLotacao"
                        ' ideEstab_id and ideLotacao_id appear again as text; codLotacao takes 30
                        ' characters and tpLotacao two.
                        Dim ddl = "CREATE TABLE [dbo].[S5003IdeLotacao]( [idESocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [tpLotacao] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [ideEstab_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [ideLotacao_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003IdeProcessoFGTS"
                        ' nrProc takes 20 characters here, against 21 in the S1010 child tables.
                        Dim ddl = "CREATE TABLE [dbo].[S5003IdeProcessoFGTS]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [nrProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003IdeProcessoFGTSBasePerAntE"
                        ' Same shape as S5003IdeProcessoFGTS.
                        Dim ddl = "CREATE TABLE [dbo].[S5003IdeProcessoFGTSBasePerAntE]( [idEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [nrProc] nvarchar(20) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003InfoBasePerAntE"
                        ' perRef takes seven characters beside the link.
                        Dim ddl = "CREATE TABLE [dbo].[S5003InfoBasePerAntE]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [perRef] nvarchar(7) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5003InfoTrabFGTS"
                        ' Carries both mtvDeslig with dtDeslig and mtvDesligTSV with dtTerm, plus
                        ' infoTrabFGTS_id and ideLotacao_id as 255-character text.
                        Dim ddl = "CREATE TABLE [dbo].[S5003InfoTrabFGTS]( [idesocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [matricula] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [codCateg] int NULL, [categOrig] int NULL, [tpRegTrab] int NULL, [remunSuc] nvarchar(1) COLLATE Latin1_General_CI_AS NULL, [dtDeslig] date NULL, [mtvDeslig] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [dtTerm] date NULL, [mtvDesligTSV] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [matricAnt] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [dtAdm] date NULL, [nrProcJud] nvarchar(20) COLLATE Latin1_General_CI_AS NULL, [infoTrabFGTS_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [ideLotacao_id] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011"
                        ' percRedContrib, fatorMes and fator13 are decimal(5,2), capped at 999.99;
                        ' vrDescCP and vrCpSeg are decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5011]( [IdESocial] nvarchar(36) PRIMARY KEY, [Protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [IdEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [nrRecArqBase] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indExistInfo] int NULL, [vrDescCP] decimal(14,2) NULL, [vrCpSeg] decimal(14,2) NULL, [classTrib] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [indCoop] int NULL, [indConstr] int NULL, [indSubstPatr] int NULL, [percRedContrib] decimal(5,2) NULL, [fatorMes] decimal(5,2) NULL, [fator13] decimal(5,2) NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011BasesComerc"
                        ' indComerc is an int with four decimal(14,2) amounts.
                        Dim ddl = "CREATE TABLE [dbo].[S5011BasesComerc]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indComerc] int NULL, [vrBcComPR] decimal(14,2) NULL, [vrCPSusp] decimal(14,2) NULL, [vrRatSusp] decimal(14,2) NULL, [vrSenarSusp] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011BasesRemun"
                        ' No key covers nrInsc, indIncid and codCateg, so the same combination may
                        ' repeat. The base columns come in suffix families 00, 15, 20 and 25, plus
                        ' 13 for vrBcCp, with Susp and VA variants, all decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5011BasesRemun]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [indIncid] int NULL, [codCateg] int NULL, [vrBcCp00] decimal(14,2) NULL, [vrBcCp15] decimal(14,2) NULL, [vrBcCp20] decimal(14,2) NULL, [vrBcCp25] decimal(14,2) NULL, [vrBcCp13] decimal(14,2) NULL, [vrDescCP] decimal(14,2) NULL, [vrSuspBcCp00] decimal(14,2) NULL, [vrSuspBcCp15] decimal(14,2) NULL, [vrSuspBcCp20] decimal(14,2) NULL, [vrSuspBcCp25] decimal(14,2) NULL, [vrBcCp00VA] decimal(14,2) NULL, [vrBcCp15VA] decimal(14,2) NULL, [vrBcCp20VA] decimal(14,2) NULL, [vrBcCp25VA] decimal(14,2) NULL, [vrSuspBcCp00VA] decimal(14,2) NULL, [vrSuspBcCp15VA] decimal(14,2) NULL, [vrSuspBcCp20VA] decimal(14,2) NULL, [vrSuspBcCp25VA] decimal(14,2) NULL, [vrDescSest] decimal(14,2) NULL, [vrCalcSest] decimal(14,2) NULL, [vrDescSenat] decimal(14,2) NULL, [vrCalcSenat] decimal(14,2) NULL, [vrSalFam] decimal(14,2) NULL, [vrSalMat] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011IdeEstab"
                        ' IDEsocial is NOT NULL and takes 255 characters. fap and aliqRatAjust are
                        ' decimal(5,4): 1.0000 fits, 10 does not.
                        Dim ddl = "CREATE TABLE [dbo].[S5011IdeEstab]( [IDEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NOT NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cnaePrep] int NULL, [aliqRat] int NULL, [fap] decimal(5,4) NULL, [aliqRatAjust] decimal(5,4) NULL, [indSubstPatrObra] int NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011IdeLotacao"
                        ' cnoObra takes 12 characters and nrInsc 36. fap and aliqRatAjust are
                        ' decimal(5,4), as in S5011IdeEstab.
                        Dim ddl = " CREATE TABLE [dbo].[S5011IdeLotacao]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NOT NULL, [nrInsc] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [fpas] int NULL, [codTercs] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [codTercsSusp] nvarchar(4) COLLATE Latin1_General_CI_AS NULL, [tpInscContrat] int NULL, [nrInscContrat] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpInscProp] int NULL, [nrInscProp] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [cnoObra] nvarchar(12) COLLATE Latin1_General_CI_AS NULL, [cnpjOpPortuarioDadosOpPort] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [aliqRat] int NULL, [fap] decimal(5,4) NULL, [aliqRatAjust] decimal(5,4) NULL, [vrBcCp00] decimal(14,2) NULL, [vrBcCp15] decimal(14,2) NULL, [vrBcCp20] decimal(14,2) NULL, [vrBcCp25] decimal(14,2) NULL, [vrBcCp13] decimal(14,2) NULL, [vrDescCP] decimal(14,2) NULL, [cnpjOpPortuarioInfoSubstPatrOpPort] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011InfoCRContrib"
                        ' tpCR is an int; vrCR and vrCRSusp are decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5011InfoCRContrib]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpCR] int NULL, [vrCR] decimal(14,2) NULL, [vrCRSusp] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5011InfoCREstab"
                        ' Holds nrInsc, tpCR, vrCR and vrSuspCR per event.
                        Dim ddl = "CREATE TABLE [dbo].[S5011InfoCREstab]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [tpCR] int NULL, [vrCR] decimal(14,2) NULL, [vrSuspCR] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5012"
                        ' No column has COLLATE, so all its text follows the database default
                        ' collation. Its columns match the tracking part of S5011, ending at
                        ' indExistInfo and verProc.
                        Dim ddl = "CREATE TABLE [dbo].[S5012]( [IdESocial] nvarchar(36)PRIMARY KEY, [Protocolo] nvarchar(50) NULL , [retornoProcessamento] bit NULL , [mensagemProcessamento] nvarchar(MAX) NULL , [idTipoRetorno] int NULL , [numeroRecibo] nvarchar(255) NULL , [IDOperacao] int NULL , [dataHora] datetime NULL , [Usuario] nvarchar(255) NULL , [Maquina] nvarchar(255) NULL , [excluido] bit NULL , [versaoEsocial] nvarchar(255) NULL , [IDEsocialEvento] nvarchar(255) NULL , [tpAmb] int NULL , [IdEvento] nvarchar(255) NULL , [indApuracao] int NULL , [perApur] nvarchar(7) NULL , [tpInsc] int NULL , [nrInsc] nvarchar(14) NULL , [nrRecArqBase] nvarchar(23) NULL , [indExistInfo] int NULL , [verProc] nvarchar(255) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5012InfoCRDia"
                        ' CRDia takes six characters; vrCRDia and vrCRDiaSusp are decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5012InfoCRDia]( [idEsocial] nvarchar(36) NULL , [perApurDia] int NULL , [CRDia] nvarchar(6) NULL , [vrCRDia] decimal(14,2) NULL , [vrCRDiaSusp] decimal(14,2) NULL) "
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5012InfoCRMen"
                        ' CRMen takes six characters; vrCRMen and vrCRMenSusp are decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5012InfoCRMen]( [idEsocial] nvarchar(36) NULL , [CRMen] nvarchar(6) NULL , [vrCRMen] decimal(14,2) NULL , [vrCRMenSusp] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5013"
                        ' Same columns as S5012, with Latin1_General_CI_AS on the text columns.
                        Dim ddl = "CREATE TABLE [dbo].[S5013]( [IdESocial] nvarchar(36) PRIMARY KEY, [Protocolo] nvarchar(50) COLLATE Latin1_General_CI_AS NULL, [retornoProcessamento] bit NULL, [mensagemProcessamento] nvarchar(max) COLLATE Latin1_General_CI_AS NULL, [idTipoRetorno] int NULL, [numeroRecibo] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDOperacao] int NULL, [dataHora] datetime NULL, [Usuario] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [Maquina] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [excluido] bit NULL, [versaoEsocial] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [IDEsocialEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [tpAmb] int NULL, [IdEvento] nvarchar(255) COLLATE Latin1_General_CI_AS NULL, [indApuracao] int NULL, [perApur] nvarchar(7) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL, [nrRecArqBase] nvarchar(23) COLLATE Latin1_General_CI_AS NULL, [indExistInfo] int NULL, [verProc] nvarchar(255) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5013BasePerApur"
                        ' baseFGTS and vrFGTS are decimal(14,2).
                        Dim ddl = "CREATE TABLE [dbo].[S5013BasePerApur]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpValor] int NULL, [indIncid] int NULL, [baseFGTS] decimal(14,2) NULL, [vrFGTS] decimal(14,2) NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5013IdeEstab"
                        ' Holds tpInsc and nrInsc beside the link, all nullable.
                        Dim ddl = "CREATE TABLE [dbo].[S5013IdeEstab]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet

                    Case "S5013IdeLotacao"
                        ' codLotacao takes 30 characters and tpLotacao two, beside tpInsc and
                        ' nrInsc.
                        Dim ddl = "CREATE TABLE [dbo].[S5013IdeLotacao]( [IDEsocial] nvarchar(36) COLLATE Latin1_General_CI_AS NULL, [codLotacao] nvarchar(30) COLLATE Latin1_General_CI_AS NULL, [tpLotacao] nvarchar(2) COLLATE Latin1_General_CI_AS NULL, [tpInsc] int NULL, [nrInsc] nvarchar(14) COLLATE Latin1_General_CI_AS NULL)"
                        Dim iRet = conn.Execute(ddl)
                        Return iRet


                    ' No statement runs, the Using disposes the connection, and control reaches
                    ' End Function without a Return. The call therefore yields False, the Boolean
                    ' default, with no message, so from the result alone a caller cannot tell an
                    ' unknown name from a failed create.
                    Case Else
                End Select
            End Using

        Catch ex As Exception
            ' Shows ex.ToString(), which includes the exception type, message and stack trace, in
            ' a modal box that waits for the user. A SqlException from a second call for a table
            ' that already exists arrives here too.
            MsgBox(ex.ToString)
            ' False means the case did not finish. The CREATE and any seed rows that ran before
            ' the error stay in the database.
            Return False
        End Try

    End Function

End Class
