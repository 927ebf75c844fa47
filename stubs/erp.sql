-- Stand-in ERP database (SQLite) for the service and its tests: the tables and columns that
-- RtlHlpDb and the ServiceController stand-in use, and the few rows a user needs to try the service.
-- Types are written as SQL Server's, so that BIT and DATETIME columns read back as Boolean and DateTime.

CREATE TABLE [Country] ([CountryID] NVARCHAR(3) PRIMARY KEY, [Description] NVARCHAR(255));
CREATE TABLE [Salesman] ([SalesmanID] NVARCHAR(10) PRIMARY KEY, [Name] NVARCHAR(100));
CREATE TABLE [Zone] ([ZoneID] NVARCHAR(10) PRIMARY KEY, [Description] NVARCHAR(100));

CREATE TABLE [Customer] (
    [CustomerID] INTEGER PRIMARY KEY,
    [OrganizationName] NVARCHAR(100), [FederalTaxID] NVARCHAR(20),
    [AddressLine1] NVARCHAR(100), [City] NVARCHAR(50), [PostalCode] NVARCHAR(20), [CountryID] NVARCHAR(3),
    [Telephone1] NVARCHAR(20), [MobileTelephone1] NVARCHAR(20), [Fax] NVARCHAR(20),
    [EmailAddress] NVARCHAR(100), [WebAddress] NVARCHAR(100), [CustomerLevel] NVARCHAR(10),
    [ActiveParty] BIT NOT NULL DEFAULT 1, [PriceLineID] INT NOT NULL DEFAULT 1,
    [GlobalDiscount] FLOAT DEFAULT 0, [LimitPurchaseValue] FLOAT DEFAULT 0,
    [CarrierID] NVARCHAR(10), [TenderID] NVARCHAR(10), [PaymentID] NVARCHAR(10),
    [SalesmanID] NVARCHAR(10), [ZoneID] NVARCHAR(10), [Comments] NVARCHAR(500),
    [IntranetUsername] NVARCHAR(50), [IntranetPassword] NVARCHAR(50));

CREATE TABLE [Family] ([FamilyID] NVARCHAR(6) PRIMARY KEY, [Description] NVARCHAR(255), [Level] INT, [ParentID] NVARCHAR(6), [LastChanged] DATETIME);
CREATE TABLE [Item] ([ItemID] NVARCHAR(20) PRIMARY KEY, [Description] NVARCHAR(255), [FamilyID] NVARCHAR(6), [LastChanged] DATETIME);
CREATE TABLE [Size] ([SizeID] INT PRIMARY KEY, [Description] NVARCHAR(50));
CREATE TABLE [Color] ([ColorID] INT PRIMARY KEY, [Description] NVARCHAR(50));
-- The sizes and colours each article is made in.
CREATE TABLE [ItemCombination] ([ItemID] NVARCHAR(20), [SizeID] INT, [ColorID] INT, PRIMARY KEY ([ItemID], [SizeID], [ColorID]));
CREATE TABLE [Barcode] ([Barcode] NVARCHAR(50) PRIMARY KEY, [ItemID] NVARCHAR(20), [SizeID] INT, [ColorID] INT);
CREATE TABLE [Stock] ([ItemID] NVARCHAR(20), [SizeID] INT, [ColorID] INT, [WarehouseID] NVARCHAR(10), [Quantity] FLOAT);
-- Price of each article on each price line (a customer's PriceLineID).
CREATE TABLE [Price] ([ItemID] NVARCHAR(20), [PriceLineID] INT, [UnitPrice] FLOAT);

-- Documents and receipts, kept by the integration service (stubs/ServiceController*.vb); their
-- columns are named as the keys of its requests and answers.
CREATE TABLE [Documento] (
    [Tipo] NVARCHAR(10), [Serie] NVARCHAR(10), [Ano] INT, [Numero] INT, [DataCriacao] DATETIME, [Terceiro] NVARCHAR(20),
    [Anulado] BIT NOT NULL DEFAULT 0, [Sector] NVARCHAR(10), [Vendedor] NVARCHAR(10), [Processo] NVARCHAR(50),
    [Observacoes] NVARCHAR(500), [DocOrigem] NVARCHAR(50), [IvaIncluido] BIT, [DescargaMorada] NVARCHAR(100),
    [DescargaLocalidade] NVARCHAR(50), [DescargaCodPostal] NVARCHAR(20), [DescargaPais] NVARCHAR(3), [DescargaData] NVARCHAR(20),
    [DescargaHora] NVARCHAR(20), [TotalPortes] FLOAT, [TotalMercadoria] FLOAT, [TotalDescontosCab] FLOAT, [TotalIVA] FLOAT,
    [TotalPagar] FLOAT, PRIMARY KEY ([Tipo], [Serie], [Ano], [Numero]));
CREATE TABLE [DocumentoLinha] (
    [Tipo] NVARCHAR(10), [Serie] NVARCHAR(10), [Ano] INT, [Numero] INT, [Linha] INT, [ArtigoId] NVARCHAR(20),
    [ArtigoDescricao] NVARCHAR(1000), [Armazem] NVARCHAR(10), [ColorId] NVARCHAR(10), [SizeId] NVARCHAR(10), [Quantidade] FLOAT,
    [PrecoUnitario] FLOAT, [TaxaDesconto] FLOAT, [PrecoUnitarioComDesconto] FLOAT, [TotalSemDesconto] FLOAT, [ValorDesconto] FLOAT,
    [TotalComDesconto] FLOAT, [ValorIva] FLOAT);
CREATE TABLE [Recibo] (
    [Tipo] NVARCHAR(10), [Serie] NVARCHAR(10), [Numero] INT, [Terceiro] NVARCHAR(20), [Data] NVARCHAR(30), [MeioPagamento] INT,
    [Obs] NVARCHAR(500), PRIMARY KEY ([Tipo], [Serie], [Numero]));
CREATE TABLE [ReciboLinha] (
    [Tipo] NVARCHAR(10), [Serie] NVARCHAR(10), [Numero] INT, [DocTipo] NVARCHAR(10), [DocSerie] NVARCHAR(10), [DocNumero] INT, [Valor] FLOAT);

-- Request table of the integration service (columns of SysOperation).
CREATE TABLE [UX_velvovoRTLOperations] (
    [Id] INTEGER PRIMARY KEY AUTOINCREMENT, [ComandoId] INT, [ComandoTxt] NVARCHAR(4000), [ComandoRes] NVARCHAR(4000),
    [ComandoStatus] INT, [DataCriacao] DATETIME, [DataOpercao] DATETIME, [CallerId] NVARCHAR(50));

-- Log table of SbsLogger (columns of SysLog).
CREATE TABLE [UX_velvovoRTLLog] (
    [Id] INTEGER PRIMARY KEY AUTOINCREMENT, [DataCriacao] DATETIME, [Tipo] INT, [Message] NVARCHAR(4000),
    [Identificador] BIGINT, [Origem] NVARCHAR(100), [Utilizador] NVARCHAR(100));

INSERT INTO [Country] VALUES ('PT', 'Portugal'), ('ES', 'Espanha'), ('FR', 'França');
INSERT INTO [Salesman] VALUES ('01', 'Loja Central');
INSERT INTO [Zone] VALUES ('N', 'Norte'), ('S', 'Sul');

-- Customer 1 is the default customer (setting DefaultCliente).
INSERT INTO [Customer] ([CustomerID], [OrganizationName], [FederalTaxID], [AddressLine1], [City], [PostalCode], [CountryID],
    [Telephone1], [MobileTelephone1], [EmailAddress], [CustomerLevel], [ActiveParty], [PriceLineID], [TenderID], [PaymentID],
    [SalesmanID], [ZoneID], [IntranetUsername], [IntranetPassword]) VALUES
    (1, 'Consumidor Final', '999999990', '', '', '', 'PT', '', '', '', 'C', 1, 1, 'NUM', 'PP', '01', 'N', NULL, NULL),
    (2, 'Maria Fernandes', '123456789', 'Rua das Flores 10', 'Porto', '4000-100', 'PT',
     '220000001', '910000001', 'maria@exemplo.pt', 'C', 1, 2, 'NUM', 'PP', '01', 'N', 'maria', 'segredo');

INSERT INTO [Family] VALUES ('ROUPA', 'Vestuário', 1, NULL, '2026-01-10 00:00:00'), ('CAMIS', 'Camisolas', 2, 'ROUPA', '2026-06-01 00:00:00'),
    ('CALC', 'Calçado', 1, NULL, '2026-11-20 00:00:00');
INSERT INTO [Item] VALUES ('CAM001', 'Camisola de lã', 'CAMIS', '2026-03-01 00:00:00'), ('CAM002', 'Camisola de algodão', 'CAMIS', '2026-09-15 00:00:00'),
    ('SAP001', 'Sapatilha de corrida', 'CALC', '2026-11-30 00:00:00');
INSERT INTO [Size] VALUES (1, 'S'), (2, 'M'), (3, 'L'), (40, '40');
INSERT INTO [Color] VALUES (1, 'Branco'), (2, 'Preto'), (3, 'Azul');
INSERT INTO [ItemCombination] VALUES ('CAM001', 1, 1), ('CAM001', 2, 1), ('CAM001', 1, 2), ('CAM002', 2, 3), ('CAM002', 3, 3), ('SAP001', 40, 1);
INSERT INTO [Barcode] VALUES ('5600000000011', 'CAM001', 1, 1), ('5600000000021', 'CAM001', 2, 1), ('5600000000012', 'CAM001', 1, 2),
    ('5600000000023', 'CAM002', 2, 3), ('5600000000033', 'CAM002', 3, 3), ('5600000000401', 'SAP001', 40, 1);
INSERT INTO [Stock] VALUES ('CAM001', 1, 1, '1', 10), ('CAM001', 1, 1, '2', 4), ('CAM001', 2, 1, '1', 3),
    ('CAM002', 2, 3, '1', 7), ('SAP001', 40, 1, '1', 2);
INSERT INTO [Price] VALUES ('CAM001', 1, 29.9), ('CAM001', 2, 25), ('CAM002', 1, 19.9), ('CAM002', 2, 17.5), ('SAP001', 1, 59.9), ('SAP001', 2, 55);
