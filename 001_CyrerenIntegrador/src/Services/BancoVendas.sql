-- Schema of the sales database (version 5), the file the Integrador writes and 002, 003/006 and 007 read.
-- Run by BancoServices.CriaBancoSeNaoExistir on a new (missing or empty) database file.
-- Tables and columns follow the version-5 rebuilds in 007 DatabaseServices; X_TIPOS.ID equals eTipoColuna.
-- No foreign-key constraints: the import and its clean-up delete parents before their orphans.

CREATE TABLE [X_VERSAO]([Versao] INTEGER NOT NULL, [Ultima_Integracao] DATETIME);
INSERT INTO [X_VERSAO]([Versao]) VALUES(5);

CREATE TABLE [X_Seguranca]([Seguranca_Habilitada] BOOLEAN NOT NULL DEFAULT 0, [Senha_Admin] VARCHAR(255));
INSERT INTO [X_Seguranca]([Seguranca_Habilitada], [Senha_Admin]) VALUES(0, NULL);

CREATE TABLE [X_TIPOS](
  [ID] INTEGER PRIMARY KEY NOT NULL,
  [Nome] VARCHAR(50) NOT NULL UNIQUE,
  [Descricao_Singular] VARCHAR(100),
  [Descricao_Plural] VARCHAR(100),
  [Genero] SMALLINT NOT NULL DEFAULT 0,
  [Habilitado] BOOLEAN NOT NULL DEFAULT 1,
  [Tabela] VARCHAR(255),
  [Categoria] SMALLINT NOT NULL);

INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(1, 'Filial', 'Filial', 'Filiais', 1, 1, 'Filial', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(2, 'Estado', 'Estado', 'Estados', 0, 1, 'Estado', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(3, 'Cidade', 'Cidade', 'Cidades', 1, 1, 'Cidade', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(4, 'Regiao', 'Região', 'Regiões', 1, 1, 'Regiao', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(5, 'Gerente', 'Gerente', 'Gerentes', 0, 1, 'Gerente', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(6, 'Representante', 'Representante', 'Representantes', 0, 1, 'Representante', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(7, 'Canal', 'Canal', 'Canais', 0, 1, 'Canal', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(8, 'Segmento', 'Segmento', 'Segmentos', 0, 1, 'Segmento', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(9, 'Marca', 'Marca', 'Marcas', 1, 1, 'Marca', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(10, 'Linha', 'Linha', 'Linhas', 1, 1, 'Linha', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(11, 'Grupo', 'Grupo', 'Grupos', 0, 1, 'Grupo', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(12, 'Subgrupo', 'Subgrupo', 'Subgrupos', 0, 1, 'Subgrupo', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(13, 'Produto', 'Produto', 'Produtos', 0, 1, 'Produto', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(14, 'Cliente', 'Cliente', 'Clientes', 0, 1, 'Cliente', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(15, 'Coringa', 'Campo adicional', 'Campos adicionais', 0, 1, 'Coringa', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(16, 'Pedido', 'Pedido', 'Pedidos', 0, 1, 'Venda', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(19, 'Quantidade', 'Quantidade', 'Quantidades', 1, 1, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(20, 'Quilo', 'Quilo', 'Quilos', 0, 1, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(21, 'Litro', 'Litro', 'Litros', 0, 1, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(22, 'Metro', 'Metro', 'Metros', 0, 1, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(23, 'Valor1', 'Valor adicional 1', 'Valores adicionais 1', 0, 0, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(24, 'Valor2', 'Valor adicional 2', 'Valores adicionais 2', 0, 0, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(25, 'Valor3', 'Valor adicional 3', 'Valores adicionais 3', 0, 0, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(26, 'Valor4', 'Valor adicional 4', 'Valores adicionais 4', 0, 0, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(27, 'Valor5', 'Valor adicional 5', 'Valores adicionais 5', 0, 0, NULL, 1);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(28, 'VendaCampo1', 'Informação de venda 1', 'Informações de vendas 1', 1, 0, 'VendaCampo1', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(29, 'VendaCampo2', 'Informação de venda 2', 'Informações de vendas 2', 1, 0, 'VendaCampo2', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(30, 'VendaCampo3', 'Informação de venda 3', 'Informações de vendas 3', 1, 0, 'VendaCampo3', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(31, 'VendaCampo4', 'Informação de venda 4', 'Informações de vendas 4', 1, 0, 'VendaCampo4', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(32, 'VendaCampo5', 'Informação de venda 5', 'Informações de vendas 5', 1, 0, 'VendaCampo5', 0);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(33, 'ProdutoCampo1', 'Informação de produto 1', 'Informações de produtos 1', 1, 0, 'ProdutoCampo1', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(34, 'ProdutoCampo2', 'Informação de produto 2', 'Informações de produtos 2', 1, 0, 'ProdutoCampo2', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(35, 'ProdutoCampo3', 'Informação de produto 3', 'Informações de produtos 3', 1, 0, 'ProdutoCampo3', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(36, 'ProdutoCampo4', 'Informação de produto 4', 'Informações de produtos 4', 1, 0, 'ProdutoCampo4', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(37, 'ProdutoCampo5', 'Informação de produto 5', 'Informações de produtos 5', 1, 0, 'ProdutoCampo5', 2);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(38, 'ClienteCampo1', 'Informação de cliente 1', 'Informações de clientes 1', 1, 0, 'ClienteCampo1', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(39, 'ClienteCampo2', 'Informação de cliente 2', 'Informações de clientes 2', 1, 0, 'ClienteCampo2', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(40, 'ClienteCampo3', 'Informação de cliente 3', 'Informações de clientes 3', 1, 0, 'ClienteCampo3', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(41, 'ClienteCampo4', 'Informação de cliente 4', 'Informações de clientes 4', 1, 0, 'ClienteCampo4', 3);
INSERT INTO [X_TIPOS]([ID], [Nome], [Descricao_Singular], [Descricao_Plural], [Genero], [Habilitado], [Tabela], [Categoria]) VALUES(42, 'ClienteCampo5', 'Informação de cliente 5', 'Informações de clientes 5', 1, 0, 'ClienteCampo5', 3);

CREATE TABLE [StatusLocalizacao]([ID] TINYINT PRIMARY KEY NOT NULL, [Nome] VARCHAR(50) NOT NULL);
INSERT INTO [StatusLocalizacao]([ID], [Nome]) VALUES(1, 'NaoPesquisado');
INSERT INTO [StatusLocalizacao]([ID], [Nome]) VALUES(2, 'NaoEncontrado');
INSERT INTO [StatusLocalizacao]([ID], [Nome]) VALUES(3, 'LimiteExcedido');
INSERT INTO [StatusLocalizacao]([ID], [Nome]) VALUES(4, 'Geolocalizado');

CREATE TABLE [PrecisaoLocalizacao]([ID] TINYINT PRIMARY KEY NOT NULL, [Nome] VARCHAR(50) NOT NULL);
INSERT INTO [PrecisaoLocalizacao]([ID], [Nome]) VALUES(1, 'Exata');
INSERT INTO [PrecisaoLocalizacao]([ID], [Nome]) VALUES(2, 'Aproximada');
INSERT INTO [PrecisaoLocalizacao]([ID], [Nome]) VALUES(3, 'Cidade');
INSERT INTO [PrecisaoLocalizacao]([ID], [Nome]) VALUES(4, 'NaoLocalizacao');

CREATE TABLE [Estado]([ID] INTEGER CONSTRAINT [PK_T_Estado] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Filial]([ID] INTEGER CONSTRAINT [PK_T_Filial] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Regiao]([ID] INTEGER CONSTRAINT [PK_T_Regiao] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Gerente]([ID] INTEGER CONSTRAINT [PK_T_Gerente] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Representante]([ID] INTEGER CONSTRAINT [PK_T_Representante] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Canal]([ID] INTEGER CONSTRAINT [PK_T_Canal] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Segmento]([ID] INTEGER CONSTRAINT [PK_T_Segmento] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Coringa]([ID] INTEGER CONSTRAINT [PK_T_Coringa] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Marca]([ID] INTEGER CONSTRAINT [PK_T_Marca] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Linha]([ID] INTEGER CONSTRAINT [PK_T_Linha] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Grupo]([ID] INTEGER CONSTRAINT [PK_T_Grupo] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [Subgrupo]([ID] INTEGER CONSTRAINT [PK_T_Subgrupo] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [VendaCampo1]([ID] INTEGER CONSTRAINT [PK_T_VendaCampo1] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [VendaCampo2]([ID] INTEGER CONSTRAINT [PK_T_VendaCampo2] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [VendaCampo3]([ID] INTEGER CONSTRAINT [PK_T_VendaCampo3] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [VendaCampo4]([ID] INTEGER CONSTRAINT [PK_T_VendaCampo4] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [VendaCampo5]([ID] INTEGER CONSTRAINT [PK_T_VendaCampo5] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ProdutoCampo1]([ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo1] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ProdutoCampo2]([ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo2] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ProdutoCampo3]([ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo3] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ProdutoCampo4]([ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo4] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ProdutoCampo5]([ID] INTEGER CONSTRAINT [PK_T_ProdutoCampo5] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ClienteCampo1]([ID] INTEGER CONSTRAINT [PK_T_ClienteCampo1] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ClienteCampo2]([ID] INTEGER CONSTRAINT [PK_T_ClienteCampo2] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ClienteCampo3]([ID] INTEGER CONSTRAINT [PK_T_ClienteCampo3] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ClienteCampo4]([ID] INTEGER CONSTRAINT [PK_T_ClienteCampo4] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE [ClienteCampo5]([ID] INTEGER CONSTRAINT [PK_T_ClienteCampo5] PRIMARY KEY NOT NULL UNIQUE, [Nome] VARCHAR(50) NOT NULL UNIQUE);

CREATE TABLE [Cidade](
  [ID] INTEGER CONSTRAINT [PK_T_Cidade] PRIMARY KEY NOT NULL UNIQUE,
  [Nome] VARCHAR(50) NOT NULL,
  [EstadoID] INTEGER NOT NULL);
CREATE INDEX [idx_Estado] ON [Cidade]([EstadoID]);

CREATE TABLE [Cliente](
  [ID] INTEGER CONSTRAINT [PK_T_Cliente] PRIMARY KEY NOT NULL UNIQUE,
  [Nome] VARCHAR(100) NOT NULL,
  [CnpjInicio] CHAR(9) NOT NULL,
  [CnpjTotal] CHAR(13) NOT NULL UNIQUE,
  [CidadeID] INTEGER NOT NULL,
  [Endereco] VARCHAR(150),
  [Cep] CHAR(9),
  [Telefone] VARCHAR(100),
  [Email] VARCHAR(100),
  [Observacoes] VARCHAR(500),
  [Campo1ID] INTEGER,
  [Campo2ID] INTEGER,
  [Campo3ID] INTEGER,
  [Campo4ID] INTEGER,
  [Campo5ID] INTEGER,
  [Latitude] VARCHAR(30) DEFAULT 0,
  [Longitude] VARCHAR(30) DEFAULT 0,
  [StatusLocalizacaoID] TINYINT NOT NULL DEFAULT 1,
  [PrecisaoLocalizacaoID] TINYINT,
  [DataUltimaLocalizacao] DATETIME,
  [DataUltimaTentativa] DATETIME,
  [StatusUltimaTentativaID] TINYINT NOT NULL DEFAULT 1,
  [GooglePlaceID] VARCHAR(20),
  [RuaLocalizada] VARCHAR(500),
  [NumeroLocalizado] VARCHAR(30),
  [BairroLocalizado] VARCHAR(500),
  [CepLocalizado] VARCHAR(20),
  [CidadeLocalizadaID] INTEGER);
CREATE UNIQUE INDEX [PK_T_Cliente] ON [Cliente]([ID]);

CREATE TABLE [Produto](
  [ID] INTEGER CONSTRAINT [PK_T_Produto] PRIMARY KEY NOT NULL UNIQUE,
  [Nome] VARCHAR(50) NOT NULL,
  [GrupoID] INTEGER,
  [LinhaID] INTEGER,
  [MarcaID] INTEGER,
  [SubgrupoID] INTEGER,
  [Campo1ID] INTEGER,
  [Campo2ID] INTEGER,
  [Campo3ID] INTEGER,
  [Campo4ID] INTEGER,
  [Campo5ID] INTEGER);
CREATE INDEX [idx_Grupo] ON [Produto]([GrupoID]);
CREATE INDEX [idx_linha] ON [Produto]([LinhaID]);
CREATE INDEX [idc_Subgrupo] ON [Produto]([SubgrupoID]);
CREATE INDEX [idx_Marca] ON [Produto]([MarcaID]);
CREATE UNIQUE INDEX [Id_Produto] ON [Produto]([ID]);

CREATE TABLE [Venda](
  [ID] INTEGER CONSTRAINT [PK_T_Pedido_Venda] PRIMARY KEY NOT NULL UNIQUE,
  [FilialID] INTEGER,
  [RegiaoID] INTEGER,
  [GerenteID] INTEGER,
  [RepresentanteID] INTEGER,
  [CanalID] INTEGER,
  [SegmentoID] INTEGER,
  [ClienteID] INTEGER NOT NULL,
  [CoringaID] INTEGER,
  [Emissao] DATE NOT NULL,
  [Nota] VARCHAR(50),
  [Campo1ID] INTEGER,
  [Campo2ID] INTEGER,
  [Campo3ID] INTEGER,
  [Campo4ID] INTEGER,
  [Campo5ID] INTEGER);
CREATE INDEX [Cliente_p] ON [Venda]([ClienteID]);
CREATE INDEX [Segmento_p] ON [Venda]([SegmentoID]);
CREATE INDEX [Regiao_p] ON [Venda]([RegiaoID]);
CREATE UNIQUE INDEX [Id_Pedido_Venda] ON [Venda]([ID]);
CREATE INDEX [Unidade_p] ON [Venda]([FilialID]);
CREATE INDEX [Coringa_p] ON [Venda]([CoringaID]);
CREATE INDEX [Canal_p] ON [Venda]([CanalID]);
CREATE INDEX [Gerente_p] ON [Venda]([GerenteID]);
CREATE INDEX [Representante_p] ON [Venda]([RepresentanteID]);

CREATE TABLE [VendaProduto](
  [ID] INTEGER CONSTRAINT [PK_T_VendaProduto] PRIMARY KEY NOT NULL UNIQUE,
  [VendaID] INTEGER NOT NULL,
  [ProdutoID] INTEGER NOT NULL,
  [Quantidade] REAL,
  [Litros] REAL,
  [Quilos] REAL,
  [Metros] REAL,
  [Valor] REAL,
  [Rentabilidade] REAL,
  [Valor1] REAL,
  [Valor2] REAL,
  [Valor3] REAL,
  [Valor4] REAL,
  [Valor5] REAL);
CREATE INDEX [Venda_p] ON [VendaProduto]([VendaID]);
CREATE INDEX [Produto_p] ON [VendaProduto]([ProdutoID]);
