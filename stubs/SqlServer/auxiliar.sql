-- Stands in for the payroll program's FolhaAuxiliar database: the lookup tables this program reads
-- (bancoBW, and FolhaAuxiliar.dbo.x through the payroll connection), with the columns it reads.
CREATE TABLE CidadeIBGE (codigoIbgeCidade int NULL, Estado nvarchar(2) NULL)
CREATE TABLE Tabela17 (codigo int NULL, descricao nvarchar(255) NULL)
CREATE TABLE eSocialPrazoEvento (ID int NULL, Evento nvarchar(10) NULL, Descricao nvarchar(255) NULL, Prazo nvarchar(255) NULL)
CREATE TABLE tabela1 (codigo int NULL, descricao nvarchar(255) NULL)
CREATE TABLE Tabela10 (Codigo int NULL, Descricao nvarchar(255) NULL)
