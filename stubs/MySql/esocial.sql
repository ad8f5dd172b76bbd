-- Stand-in for the maker's central MySQL database `esocial` (Connection.bancoMysql, src/Shared.vb):
-- only the tables the program uses, in their plainest form, for MariaDB started with
-- lower_case_table_names=1 (the code writes SincronizacoesEsocialDados and reads sincronizacoesesocialdados).
-- Loaded by ./up; safe to load again.
CREATE DATABASE IF NOT EXISTS esocial;
USE esocial;

-- XSD version list read at startup by XSDVersaoBusiness.Get() into [Shared].VersaoXSD;
-- Utils.RetornaVersaoXSD looks a row up by Schema (event root name) and Versao (folder token).
CREATE TABLE IF NOT EXISTS xsdversao (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  `Schema` VARCHAR(60) NOT NULL,
  Versao VARCHAR(20) NOT NULL,
  UNIQUE (`Schema`, Versao)
);

-- Sync GUIDs (Utils.GravaSincronizacaoBancoEsocialMysql, RetornaGuidMysql, EnviarPrimeiraVezMysql,
-- VerificaAntesEnviarEsocial).
CREATE TABLE IF NOT EXISTS sincronizacoesesocialdados (
  Empresa VARCHAR(255), Firma VARCHAR(255), CodigoGuid VARCHAR(36), DataHora DATETIME,
  Usuario VARCHAR(255), Maquina VARCHAR(255), VersaoEsocial VARCHAR(255), tpAmb INT,
  IpInternet VARCHAR(255), IpLocal VARCHAR(255), cnpj VARCHAR(255), mac VARCHAR(255)
);

-- Protocols of accepted lots (Utils.GravaHistoricosProtocoloEnviadosEsocial).
CREATE TABLE IF NOT EXISTS historicosnumerosprotocolos (
  Empresa VARCHAR(255), Firma VARCHAR(255), Evento VARCHAR(255), Protocolo VARCHAR(255),
  Usuario VARCHAR(255), Maquina VARCHAR(255), VersaoEsocial VARCHAR(255), tpAmb INT,
  IpLocal VARCHAR(255), IpInternet VARCHAR(255), DataHora DATETIME, cnpj VARCHAR(255), mac VARCHAR(255)
);

-- One row per event root name of Utils.eventoXml and per version token of Utils.RetornaVersaoXSD.
CREATE TEMPORARY TABLE evt (n VARCHAR(60));
INSERT INTO evt VALUES
('evtInfoEmpregador'), ('evtTabEstab'), ('evtTabRubrica'), ('evtTabLotacao'), ('evtTabCargo'),
('evtTabCarreira'), ('evtTabFuncao'), ('evtTabHorTur'), ('evtTabAmbiente'), ('evtTabProcesso'),
('evtTabOperPort'), ('evtRemun'), ('evtAdmPrelim'), ('evtAdmissao'), ('evtAltCadastral'),
('evtAltContratual'), ('evtCAT'), ('evtMonit'), ('evtToxic'), ('evtAfastTemp'), ('evtCessao'),
('evtExpRisco'), ('evtTreiCap'), ('evtAvPrevio'), ('evtConvInterm'), ('evtReintegr'), ('evtDeslig'),
('evtTSVInicio'), ('evtTSVAltContr'), ('evtTSVTermino'), ('evtCdBenefIn'), ('evtCdBenefAlt'), ('evtCdBenIn'),
('evtCdBenAlt'), ('evtReativBen'), ('evtCdBenTerm'), ('evtExclusao'), ('evtBasesTrab'), ('evtIrrfBenef'),
('evtBasesFGTS'), ('evtCS'), ('evtIrrf'), ('evtFGTS'), ('evtRmnRPPS'), ('evtBenPrRP'), ('evtPgtos'),
('evtAqProd'), ('evtComProd'), ('evtContratAvNP'), ('evtInfoComplPer'), ('evtTotConting'),
('evtReabreEvPer'), ('evtFechaEvPer'), ('evtContrSindPatr');
CREATE TEMPORARY TABLE ver (n VARCHAR(20));
INSERT INTO ver VALUES ('v02_05_00'), ('v_S_01_00_00'), ('v_S_01_01_00'), ('v_S_01_02_00'), ('v_S_01_03_00');
INSERT IGNORE INTO xsdversao (`Schema`, Versao) SELECT evt.n, ver.n FROM evt CROSS JOIN ver ORDER BY ver.n, evt.n;
