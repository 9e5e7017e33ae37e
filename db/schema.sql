-- The ERP tables and columns that LorvoLio reads and writes, as SQL Server holds them.
-- Dates that the export copies into the XML as text are yyyy-mm-dd text.

CREATE TABLE TipoDocumento (
    IdTipoDoc INT PRIMARY KEY,
    SaftTipoDoc INT NOT NULL,
    CodTipoDoc NVARCHAR(10) NOT NULL,
    SerieTipoDoc NVARCHAR(20) NOT NULL,
    IdTipoContacto INT NOT NULL
);

CREATE TABLE Cliente (
    IdEntidade INT PRIMARY KEY,
    ExtIdEntidade NVARCHAR(20),
    EmailEntidade NVARCHAR(100)
);

CREATE TABLE ClienteContacto (
    IdEntidade INT NOT NULL,
    IdTipoContacto INT NOT NULL,
    EmailContacto NVARCHAR(100)
);

CREATE TABLE Paises (
    CodPais NVARCHAR(10) PRIMARY KEY,
    IsoPais NVARCHAR(2)
);

CREATE TABLE TipoIvaIsencao (
    CodIIva NVARCHAR(10) PRIMARY KEY,
    CodATIIva NVARCHAR(10),
    DescIIva NVARCHAR(200)
);

CREATE TABLE Documento (
    IdDocumento INT PRIMARY KEY,
    IdTipoDoc INT NOT NULL,
    IdEntidade INT NOT NULL,
    NumDocumento INT NOT NULL,
    TxtNumDocumento NVARCHAR(50) NOT NULL,
    SAFT_TxtNo NVARCHAR(50) NOT NULL,
    SAFT_Assinatura NVARCHAR(200) NOT NULL,
    ATCUD NVARCHAR(100) NOT NULL,
    Facturado INT NOT NULL,
    DataEmiDocumento NVARCHAR(10) NOT NULL,
    DataVencDocumento NVARCHAR(10) NOT NULL,
    DataDescarga NVARCHAR(10),
    RefExtDocumento NVARCHAR(50) NOT NULL,
    ObsDoc NVARCHAR(MAX),
    DescPagDocumento NVARCHAR(100) NOT NULL,
    NomeCliente NVARCHAR(100) NOT NULL,
    MoradaCliente NVARCHAR(200),
    LocalidadeCliente NVARCHAR(100),
    CPostalCliente NVARCHAR(20),
    NContribuinteCliente NVARCHAR(20),
    CodPaisDocumento NVARCHAR(10),
    LocalDescarga NVARCHAR(100),
    TipoDestDocumento INT NOT NULL,
    CodIIvaDocumento NVARCHAR(10),
    TotDoc DECIMAL(18,2) NOT NULL,
    TotIva DECIMAL(18,2) NOT NULL,
    -- Four VAT slots: a negative rate marks a slot that is not used.
    Iva1 DECIMAL(5,2) NOT NULL, IncIva1 DECIMAL(18,2) NOT NULL, ValIva1 DECIMAL(18,2) NOT NULL,
    Iva2 DECIMAL(5,2) NOT NULL, IncIva2 DECIMAL(18,2) NOT NULL, ValIva2 DECIMAL(18,2) NOT NULL,
    Iva3 DECIMAL(5,2) NOT NULL, IncIva3 DECIMAL(18,2) NOT NULL, ValIva3 DECIMAL(18,2) NOT NULL,
    Iva4 DECIMAL(5,2) NOT NULL, IncIva4 DECIMAL(18,2) NOT NULL, ValIva4 DECIMAL(18,2) NOT NULL
);

CREATE TABLE DocumentoCarga (
    IdDocumento INT NOT NULL,
    Tipo INT NOT NULL,
    Morada NVARCHAR(200),
    Localidade NVARCHAR(100),
    CPostal NVARCHAR(20),
    Pais NVARCHAR(10)
);

CREATE TABLE LocalEntrega (
    IdEntrega INT PRIMARY KEY,
    IdEntidade INT NOT NULL,
    TipoEntEntrega INT NOT NULL,
    ActivoEntrega INT NOT NULL,
    NomeEntrega NVARCHAR(100),
    EANEntrega NVARCHAR(20),
    CPostalEntrega NVARCHAR(20)
);

CREATE TABLE Produto (
    IdProduto INT PRIMARY KEY,
    RefProduto NVARCHAR(50),
    DescProduto NVARCHAR(200),
    CodBarraProduto NVARCHAR(20),
    UnidProduto NVARCHAR(10)
);

CREATE TABLE ProdutoLote (
    IdLote INT PRIMARY KEY
);

CREATE TABLE ProdutoCliente (
    IdProduto INT NOT NULL,
    IdCliente INT NOT NULL,
    RefProdCliente NVARCHAR(50)
);

-- IdProduto 0 marks a text-only line.
CREATE TABLE LinhaDocumento (
    IdDocumento INT NOT NULL,
    NumLinhaDoc INT NOT NULL,
    IdProduto INT NOT NULL,
    RefProduto NVARCHAR(50),
    DesProduto NVARCHAR(MAX),
    QuantLinhaDoc DECIMAL(18,3),
    UnidLinhaDoc NVARCHAR(10),
    PvpLinhaDoc DECIMAL(18,4),
    LiquidoLinhaDoc DECIMAL(18,2),
    IvaLinhaDoc DECIMAL(5,2),
    CodIIvaLinhaDoc NVARCHAR(10),
    IdLote INT,
    IdDocOrigem INT
);

CREATE TABLE ConfigDoc (
    CodKey NVARCHAR(10) PRIMARY KEY,
    InfoKey NVARCHAR(MAX)
);

CREATE TABLE DocumentoSign (
    IdDoc INT NOT NULL,
    Tipo INT NOT NULL,
    AuthSign NVARCHAR(100),
    FileSign NVARCHAR(260),
    DocSign INT NOT NULL,
    DtHrSign NVARCHAR(19),
    OpSign INT NOT NULL,
    DocEmail INT NOT NULL,
    DtHrEmail NVARCHAR(19),
    ToEmail NVARCHAR(200),
    ArqFile INT NOT NULL,
    DataFile IMAGE,
    PRIMARY KEY (IdDoc, Tipo)
);
