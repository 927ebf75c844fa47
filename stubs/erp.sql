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
