-- Tabelas da base de dados da empresa usadas pelo SeriesAT (ClsGerirSeries).

-- Tipos de documento e estado da série de cada um junto da AT.
CREATE TABLE TipoDocumento (
    IdTipoDoc        INT           NOT NULL PRIMARY KEY,
    DesTipoDoc       NVARCHAR(60)  NOT NULL DEFAULT '',
    SAFTTipoDoc      INT           NOT NULL,              -- 1 FT, 4 NC, 9 RG, 12 GR, ...
    UseSaftDoc       INT           NOT NULL DEFAULT 0,    -- tipo de série: 0 normal, 1 e 2 regularização
    SerieTipoDoc     NVARCHAR(35)  NOT NULL,              -- código da série
    NumUltDoc        INT           NULL,                  -- número do último documento emitido
    CtrSerieTipoDoc  NVARCHAR(20)  NULL,
    ATSerieTipoDoc   NVARCHAR(50)  NULL,                  -- código de validação devolvido pela AT
    DtSerieTipoDoc   NVARCHAR(10)  NULL,                  -- data prevista de início (yyyy-MM-dd)
    IniSerieTipoDoc  INT           NULL,                  -- início da numeração registado
    StSerieTipoDoc   INT           NOT NULL DEFAULT 0,    -- 0 aberta, 1 ativa, 2 anulada, 3 finalizada
    DtStSerieTipoDoc NVARCHAR(10)  NULL,                  -- data do último estado
    ChaveTipoDoc     NVARCHAR(100) NULL                   -- chave de segurança do estado
);

-- Histórico das operações feitas junto da AT.
CREATE TABLE TipoDocAT (
    IdTipoDoc    INT            NOT NULL,
    Ordem        NVARCHAR(20)   NULL,                     -- código do programa que chamou
    Operacao     INT            NOT NULL,                 -- 0 registo, 1 anulação, 2 finalização
    DataHora     NVARCHAR(19)   NOT NULL,
    Resultado    INT            NOT NULL,
    Resposta     NVARCHAR(4000) NULL,                     -- resposta XML da AT
    ControloUser NVARCHAR(50)   NULL                      -- utilizador da aplicação
);
