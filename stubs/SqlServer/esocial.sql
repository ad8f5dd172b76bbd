-- Stands in for tables of the eSocial database that the program updates (S1260Business, S1270Business,
-- S1280Business, S2221Business) but that its SysTabela never creates: the columns those UPDATEs touch.
CREATE TABLE S1260 (IdESocial nvarchar(36) PRIMARY KEY, retornoProcessamento bit NULL, mensagemProcessamento nvarchar(max) NULL, idTipoRetorno int NULL, numeroRecibo nvarchar(255) NULL)
CREATE TABLE S1270 (IdESocial nvarchar(36) PRIMARY KEY, retornoProcessamento bit NULL, mensagemProcessamento nvarchar(max) NULL, idTipoRetorno int NULL, numeroRecibo nvarchar(255) NULL)
CREATE TABLE S1280 (IdESocial nvarchar(36) PRIMARY KEY, retornoProcessamento bit NULL, mensagemProcessamento nvarchar(max) NULL, idTipoRetorno int NULL, numeroRecibo nvarchar(255) NULL)
CREATE TABLE S2221 (IdESocial nvarchar(36) PRIMARY KEY, retornoProcessamento bit NULL, mensagemProcessamento nvarchar(max) NULL, idTipoRetorno int NULL, numeroRecibo nvarchar(255) NULL)
