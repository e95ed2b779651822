-- GarveTix: SQLite schema of every mapped table, plus the view behind vFacturaContable.

CREATE TABLE IF NOT EXISTS addenda (
    EmpresaID INTEGER,
    AddendaID TEXT,
    Nombre TEXT,
    CertID INTEGER,
    PRIMARY KEY (EmpresaID, AddendaID)
);

CREATE TABLE IF NOT EXISTS certificados (
    EmpresaID INTEGER,
    CertID INTEGER,
    VigenciaInicio DATETIME,
    VigenciaFin DATETIME,
    nStatus INTEGER,
    Certificado BLOB,
    LlavePrivada BLOB,
    LlavePrivadaPwd TEXT,
    PRIMARY KEY (EmpresaID, CertID)
);

CREATE TABLE IF NOT EXISTS cliente (
    EmpresaID INTEGER,
    ClienteID INTEGER,
    Nombre TEXT,
    Apellido TEXT,
    Calle TEXT,
    NoExterior TEXT,
    NoInterior TEXT,
    Colonia TEXT,
    Localidad TEXT,
    Referencias TEXT,
    Municipio TEXT,
    Estado TEXT,
    Pais TEXT,
    CP TEXT,
    RFC TEXT,
    Tel1 TEXT,
    Tel2 TEXT,
    eMail TEXT,
    IsMoral INTEGER,
    EnviaEmail INTEGER,
    CuentaContable TEXT,
    AddendaId INTEGER,
    PRIMARY KEY (EmpresaID, ClienteID)
);

CREATE TABLE IF NOT EXISTS clientedom (
    EmpresaID INTEGER,
    ClienteID INTEGER,
    DomicilioID INTEGER,
    Nombre TEXT,
    Calle TEXT,
    NoExterior TEXT,
    NoInterior TEXT,
    Colonia TEXT,
    Localidad TEXT,
    Referencias TEXT,
    Municipio TEXT,
    Estado TEXT,
    Pais TEXT,
    CP TEXT,
    Activo INTEGER,
    PRIMARY KEY (EmpresaID, ClienteID, DomicilioID)
);

CREATE TABLE IF NOT EXISTS condicionpago (
    EmpresaID INTEGER,
    CondicionID INTEGER,
    Nombre TEXT,
    PRIMARY KEY (EmpresaID, CondicionID)
);

CREATE TABLE IF NOT EXISTS configura (
    EmpresaID INTEGER,
    SucursalID INTEGER,
    Nombre TEXT,
    Valor TEXT,
    PRIMARY KEY (EmpresaID, SucursalID, Nombre)
);

CREATE TABLE IF NOT EXISTS empresa (
    EmpresaID INTEGER,
    Nombre TEXT,
    ModalidadRetenciones INTEGER,
    RFC TEXT,
    Email TEXT,
    Contacto TEXT,
    Status INTEGER,
    Codigo TEXT,
    PRIMARY KEY (EmpresaID)
);

CREATE TABLE IF NOT EXISTS factura (
    FacturaID INTEGER PRIMARY KEY AUTOINCREMENT,
    EmpresaID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    ClienteID INTEGER,
    SucursalID INTEGER,
    FechaHora DATETIME,
    FormaPago INTEGER,
    FormaPagoParcialidad INTEGER,
    FormaPagoParcialidades INTEGER,
    TipoComprobante INTEGER,
    MetodoPago INTEGER,
    MetodoPagoDesc TEXT,
    CondicionesPagoDesc TEXT,
    Suma NUMERIC,
    Descuento NUMERIC,
    MotivoDesc TEXT,
    SubTotal NUMERIC,
    IVA NUMERIC,
    IEPS NUMERIC,
    RetIva NUMERIC,
    RetIsr NUMERIC,
    Total NUMERIC,
    Moneda TEXT,
    TipoCambio NUMERIC,
    NumeroAprobacion NUMERIC,
    AnoAprobacion INTEGER,
    CadenaOriginal TEXT,
    Sello TEXT,
    SerieCertificado TEXT,
    AddendaId INTEGER,
    Addenda TEXT,
    CertID INTEGER,
    Rec_RFC TEXT,
    Rec_Nombre TEXT,
    Rec_Calle TEXT,
    Rec_NumExt TEXT,
    Rec_NumInt TEXT,
    Rec_CP TEXT,
    Rec_Colonia TEXT,
    Rec_Localidad TEXT,
    Rec_Referencias TEXT,
    Rec_Municipio TEXT,
    Rec_Estado TEXT,
    Rec_Pais TEXT,
    PlantillaCLID INTEGER,
    ModalidadComprobante INTEGER,
    cUUID TEXT,
    FechaTimbrado DATETIME,
    noCertificadoSAT TEXT,
    CadenaOriginalSAT TEXT,
    SelloSAT TEXT,
    FechaCancelacion DATETIME,
    CancelacionAck TEXT,
    XML TEXT,
    PreFactura TEXT,
    nStatus INTEGER,
    UNIQUE (EmpresaID, Serie, Folio)
);

CREATE TABLE IF NOT EXISTS factura_cl (
    EmpresaID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    CampoID INTEGER,
    Valor TEXT,
    PRIMARY KEY (EmpresaID, Serie, Folio, CampoID)
);

CREATE TABLE IF NOT EXISTS facturadet (
    FacturaDetID INTEGER PRIMARY KEY AUTOINCREMENT,
    FacturaID INTEGER,
    EmpresaID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    Renglon INTEGER,
    ProductoID TEXT,
    CuentaPredial TEXT,
    Unidad TEXT,
    Descripcion TEXT,
    PrecioU NUMERIC,
    Cantidad NUMERIC,
    Descuento NUMERIC,
    Importe NUMERIC,
    PorcentajeIEPS NUMERIC,
    ImporteFijoIEPS NUMERIC,
    ImporteIEPS NUMERIC,
    CalculoIVA INTEGER,
    TasaIVA NUMERIC,
    ImporteIVA NUMERIC,
    PedimentoNumero TEXT,
    PedimentoFecha DATETIME,
    PedimentoAduana TEXT,
    RetencionIVA4Porciento INTEGER,
    Acumulable INTEGER,
    UNIQUE (EmpresaID, Serie, Folio, Renglon)
);

-- A line takes the ID of its invoice, found by the invoice key.
CREATE TRIGGER IF NOT EXISTS facturadet_facturaid AFTER INSERT ON facturadet
BEGIN
    UPDATE facturadet SET FacturaID = (SELECT f.FacturaID FROM factura f
        WHERE f.EmpresaID = NEW.EmpresaID AND f.Serie = NEW.Serie AND f.Folio = NEW.Folio)
    WHERE FacturaDetID = NEW.FacturaDetID;
END;

CREATE TABLE IF NOT EXISTS facturadetaduanera (
    FacturaDetAduaneraID INTEGER PRIMARY KEY AUTOINCREMENT,
    FacturaDetID INTEGER,
    EmpresaID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    Renglon INTEGER,
    Pedimento TEXT,
    Aduana INTEGER,
    Seccion INTEGER,
    Patente INTEGER,
    Fecha DATETIME,
    AduanaNombre TEXT,
    UNIQUE (EmpresaID, Serie, Folio, Renglon, Pedimento, Aduana, Seccion, Patente)
);

-- A customs record takes the ID of its invoice line, found by the line key.
CREATE TRIGGER IF NOT EXISTS facturadetaduanera_facturadetid AFTER INSERT ON facturadetaduanera
BEGIN
    UPDATE facturadetaduanera SET FacturaDetID = (SELECT d.FacturaDetID FROM facturadet d
        WHERE d.EmpresaID = NEW.EmpresaID AND d.Serie = NEW.Serie AND d.Folio = NEW.Folio AND d.Renglon = NEW.Renglon)
    WHERE FacturaDetAduaneraID = NEW.FacturaDetAduaneraID;
END;

CREATE TABLE IF NOT EXISTS facturadetparte (
    EmpresaID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    Renglon INTEGER,
    RenglonParte INTEGER,
    ParteID TEXT,
    Unidad TEXT,
    Descripcion TEXT,
    PrecioU NUMERIC,
    Cantidad NUMERIC,
    Importe NUMERIC,
    PedimentoNumero TEXT,
    PedimentoFecha DATETIME,
    PedimentoAduana TEXT,
    PRIMARY KEY (EmpresaID, Serie, Folio, Renglon, RenglonParte)
);

CREATE TABLE IF NOT EXISTS factura_addenda (
    EmpresaID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    CampoID TEXT,
    Orden INTEGER,
    Valor TEXT,
    PRIMARY KEY (EmpresaID, Serie, Folio, CampoID)
);

CREATE TABLE IF NOT EXISTS folios (
    EmpresaID INTEGER,
    Serie TEXT,
    FolioInicial NUMERIC,
    FolioFinal NUMERIC,
    NumeroAprobacion NUMERIC,
    AnoAprobacion INTEGER,
    SiguienteFolio NUMERIC,
    PlantillaCLID INTEGER,
    ModalidadComprobante INTEGER,
    TimbradoProvID INTEGER,
    TimbradoUsuario TEXT,
    TimbradoContrasena TEXT,
    TimbradoTestMode INTEGER,
    nStatus INTEGER,
    PRIMARY KEY (EmpresaID, Serie, FolioInicial)
);

CREATE TABLE IF NOT EXISTS folios_sinfolio (
    EmpresaID INTEGER,
    Serie TEXT,
    FolioInicial NUMERIC,
    FolioFinal NUMERIC,
    NumeroAprobacion NUMERIC,
    AnoAprobacion INTEGER,
    PlantillaCLID INTEGER,
    ModalidadComprobante INTEGER,
    TimbradoProvID INTEGER,
    TimbradoUsuario TEXT,
    TimbradoContrasena TEXT,
    TimbradoTestMode INTEGER,
    nStatus INTEGER,
    PRIMARY KEY (EmpresaID, Serie, FolioInicial)
);

CREATE TABLE IF NOT EXISTS impuesto (
    ImpuestoID INTEGER,
    EmpresaID INTEGER,
    SucursalID INTEGER,
    Tipo INTEGER,
    Nombre TEXT,
    Tasa NUMERIC,
    TipoAplicacion INTEGER,
    PRIMARY KEY (EmpresaID, SucursalID, ImpuestoID)
);

CREATE TABLE IF NOT EXISTS licencias (
    EmpresaID INTEGER,
    LicenciaID INTEGER,
    Token TEXT,
    RFC TEXT,
    Serie TEXT,
    FolioInicial NUMERIC,
    Folios INTEGER,
    FechaEmision DATETIME,
    PRIMARY KEY (EmpresaID, LicenciaID)
);

CREATE TABLE IF NOT EXISTS logtimbrado (
    Descripcion TEXT,
    LogId INTEGER,
    EmpresaID INTEGER,
    Serie TEXT,
    Folio NUMERIC,
    ProvTimbrado INTEGER,
    FechaHora DATETIME,
    Operacion TEXT,
    Enviado TEXT,
    Resultado TEXT,
    TipoResultado INTEGER,
    PRIMARY KEY (LogId)
);

CREATE TABLE IF NOT EXISTS metodopago (
    EmpresaID INTEGER,
    MetodoID INTEGER,
    Nombre TEXT,
    PRIMARY KEY (EmpresaID, MetodoID)
);

CREATE TABLE IF NOT EXISTS pfactura (
    FechaAlta DATETIME,
    FechaMod DATETIME,
    Usuario INTEGER,
    Serie TEXT,
    FechaEmision DATETIME,
    Observaciones TEXT,
    Descripcion6 TEXT,
    Descripcion7 TEXT,
    Descripcion8 TEXT,
    Retencion1 REAL,
    Retencion2 REAL,
    Retencion3 REAL,
    Retencion4 REAL,
    Condiciones TEXT,
    NumCtaPago TEXT,
    ImpTotal1 REAL,
    ImpTot1Imp REAL,
    ImpTot2Imp REAL,
    Impuesto1 REAL,
    Impuesto2 REAL,
    ImpTotalD1 REAL,
    ImpTotalD2 REAL,
    ImpTotal2 REAL,
    Importe REAL,
    GUID TEXT,
    ValeTraslado INTEGER,
    Proyecto INTEGER,
    EmpresaID INTEGER,
    Folio NUMERIC,
    SucursalID INTEGER,
    Nombre TEXT,
    ClienteID INTEGER,
    FormaPago INTEGER,
    FormaPagoParcialidad INTEGER,
    FormaPagoParcialidades INTEGER,
    TipoComprobante INTEGER,
    MetodoPago INTEGER,
    Suma NUMERIC,
    Descuento NUMERIC,
    MotivoDesc TEXT,
    SubTotal NUMERIC,
    IVA NUMERIC,
    IEPS NUMERIC,
    RetIva NUMERIC,
    RetIsr NUMERIC,
    Total NUMERIC,
    Moneda TEXT,
    TipoCambio NUMERIC,
    Rec_RFC TEXT,
    Rec_Nombre TEXT,
    Rec_Calle TEXT,
    Rec_NumExt TEXT,
    Rec_NumInt TEXT,
    Rec_CP TEXT,
    Rec_Colonia TEXT,
    Rec_Localidad TEXT,
    Rec_Referencias TEXT,
    Rec_Municipio TEXT,
    Rec_Estado TEXT,
    Rec_Pais TEXT,
    nStatus INTEGER,
    PRIMARY KEY (EmpresaID, SucursalID, Folio)
);

CREATE TABLE IF NOT EXISTS pfacturadet (
    Serie TEXT,
    FechaMod DATETIME,
    Usuario INTEGER,
    PorcDescuento1 REAL,
    PorcDescuento2 REAL,
    PorcDescuento3 REAL,
    PorcDescuento4 REAL,
    PorcDescuento5 REAL,
    Precio REAL,
    IvaTotal REAL,
    CostoTot REAL,
    Moneda TEXT,
    TipoCambio REAL,
    ClaveSAT TEXT,
    Comentario TEXT,
    EmpresaID INTEGER,
    Folio NUMERIC,
    SucursalID INTEGER,
    Renglon INTEGER,
    ProductoID TEXT,
    CuentaPredial TEXT,
    Unidad TEXT,
    Descripcion TEXT,
    PrecioU NUMERIC,
    Cantidad NUMERIC,
    Descuento NUMERIC,
    Importe NUMERIC,
    PorcentajeIEPS NUMERIC,
    ImporteFijoIEPS NUMERIC,
    ImporteIEPS NUMERIC,
    CalculoIVA INTEGER,
    TasaIVA NUMERIC,
    ImporteIVA NUMERIC,
    RetencionIVA4Porciento INTEGER,
    Acumulable INTEGER,
    PRIMARY KEY (EmpresaID, SucursalID, Folio, Renglon)
);

CREATE TABLE IF NOT EXISTS pfacturadetparte (
    Serie TEXT,
    UnidadId TEXT,
    EmpresaID INTEGER,
    Folio NUMERIC,
    SucursalID INTEGER,
    Renglon INTEGER,
    RenglonParte INTEGER,
    ParteID TEXT,
    Unidad TEXT,
    Descripcion TEXT,
    PrecioU NUMERIC,
    Cantidad NUMERIC,
    Importe NUMERIC,
    PRIMARY KEY (EmpresaID, SucursalID, Folio, Renglon, RenglonParte)
);

CREATE TABLE IF NOT EXISTS plantillagenpoliza (
    Poliza TEXT,
    CuentaContable TEXT,
    Observacion1 TEXT,
    DiaUltimoCorte REAL,
    Tipo REAL,
    FechaMod DATETIME,
    Usuario INTEGER,
    Campo0 TEXT,
    Campo1 TEXT,
    Campo2 TEXT,
    Campo3 TEXT,
    Campo4 TEXT,
    Campo5 TEXT,
    Campo6 TEXT,
    Campo7 TEXT,
    Campo8 TEXT,
    Campo9 TEXT,
    Campo10 TEXT,
    EmpresaID INTEGER,
    PlantillaGenPolizaID TEXT,
    Nombre TEXT,
    Contenido TEXT,
    Notas TEXT,
    PRIMARY KEY (EmpresaID, PlantillaGenPolizaID)
);

CREATE TABLE IF NOT EXISTS plantillascl (
    FechaMod DATETIME,
    Usuario INTEGER,
    EmpresaID INTEGER,
    PlantillaID INTEGER,
    Nombre TEXT,
    Descripcion TEXT,
    ModalidadRetenciones INTEGER,
    Activo INTEGER,
    PRIMARY KEY (EmpresaID, PlantillaID)
);

CREATE TABLE IF NOT EXISTS plantillascl_det (
    EmpresaID INTEGER,
    PlantillaID INTEGER,
    CampoID INTEGER,
    Nombre TEXT,
    Etiqueta TEXT,
    Formula TEXT,
    TipoDato TEXT,
    Longitud INTEGER,
    Decimales INTEGER,
    Obligatorio INTEGER,
    Multilinea INTEGER,
    Activo INTEGER,
    PRIMARY KEY (EmpresaID, PlantillaID, CampoID)
);

CREATE TABLE IF NOT EXISTS producto (
    EmpresaID INTEGER,
    ProductoID TEXT,
    Unidad TEXT,
    Descripcion TEXT,
    PrecioU NUMERIC,
    CalculoIVA INTEGER,
    TasaIVA NUMERIC,
    PorcentajeIEPS NUMERIC,
    ImporteFijoIEPS NUMERIC,
    RetencionIVA4Porciento INTEGER,
    CuentaPredial TEXT,
    Acumulable INTEGER,
    CuentaContable TEXT,
    IgnorarCuentaMayor INTEGER,
    PRIMARY KEY (EmpresaID, ProductoID)
);

CREATE TABLE IF NOT EXISTS proveedor (
    EmpresaID INTEGER,
    ProvID INTEGER,
    Nombre TEXT,
    Apellido TEXT,
    Calle TEXT,
    NoExterior TEXT,
    NoInterior TEXT,
    Colonia TEXT,
    Localidad TEXT,
    Referencias TEXT,
    Municipio TEXT,
    Estado TEXT,
    Pais TEXT,
    CP TEXT,
    RFC TEXT,
    Tel1 TEXT,
    Tel2 TEXT,
    eMail TEXT,
    IsMoral INTEGER,
    PRIMARY KEY (EmpresaID, ProvID)
);

CREATE TABLE IF NOT EXISTS sucursal (
    EmpresaID INTEGER,
    SucursalID INTEGER,
    Nombre TEXT,
    Calle TEXT,
    NoExterior TEXT,
    NoInterior TEXT,
    CP TEXT,
    Colonia TEXT,
    Localidad TEXT,
    Referencias TEXT,
    Municipio TEXT,
    Estado TEXT,
    Pais TEXT,
    Telefono1 TEXT,
    Telefono2 TEXT,
    Email TEXT,
    Contacto TEXT,
    Status INTEGER,
    IVAZonaFrontera INTEGER,
    CertID INTEGER,
    SerieFactura TEXT,
    SerieNotaCredito TEXT,
    SerieNotaDebito TEXT,
    PRIMARY KEY (EmpresaID, SucursalID)
);

CREATE TABLE IF NOT EXISTS usuario (
    UserID INTEGER,
    EmpresaID INTEGER,
    SucursalID INTEGER,
    UserName TEXT,
    Password TEXT,
    Nombre TEXT,
    Apellidos TEXT,
    eMail TEXT,
    Activo INTEGER,
    RoleID INTEGER,
    PRIMARY KEY (EmpresaID, UserID)
);
-- Customs records of pre-invoice lines: PFacturaDet_DAL.CotieneDetalles joins this table; no class maps it.
CREATE TABLE IF NOT EXISTS pfacturadetaduanera (
    EmpresaID INTEGER,
    SucursalID INTEGER,
    Folio NUMERIC,
    Serie TEXT,
    Renglon INTEGER,
    Pedimento TEXT,
    Aduana INTEGER,
    Seccion INTEGER,
    Patente INTEGER,
    Fecha DATETIME,
    AduanaNombre TEXT,
    PRIMARY KEY (EmpresaID, Serie, Folio, Renglon, Pedimento, Aduana, Seccion, Patente)
);

-- Invoice lines joined with their invoice, customer and product (read by vFacturaContable).
CREATE VIEW IF NOT EXISTS vfacturacontable AS
SELECT d.EmpresaID, d.Serie, d.Folio, d.Renglon, f.TipoComprobante, f.ClienteID, f.SucursalID,
    c.CuentaContable AS CteCuentaContable, f.FechaHora, f.Suma AS tot_Suma, f.Descuento AS tot_Descuento,
    f.SubTotal AS tot_SubTotal, f.IVA AS tot_IVA, f.IEPS AS tot_IEPS, f.RetIva AS tot_RetIva,
    f.RetIsr AS tot_RetIsr, f.Total AS tot_Total, f.Moneda, f.TipoCambio, f.FechaCancelacion, f.nStatus,
    d.ProductoID AS ProductoId, d.Descripcion, d.PrecioU, d.Importe, d.Descuento, d.TasaIVA, d.ImporteIVA,
    d.PorcentajeIEPS, d.ImporteIEPS, d.Acumulable, p.IgnorarCuentaMayor AS ProdIgnorarCuentaMayor,
    p.CuentaContable AS ProdCuentaContable
FROM facturadet d
    INNER JOIN factura f ON f.EmpresaID = d.EmpresaID AND f.Serie = d.Serie AND f.Folio = d.Folio
    LEFT JOIN cliente c ON c.EmpresaID = f.EmpresaID AND c.ClienteID = f.ClienteID
    LEFT JOIN producto p ON p.EmpresaID = d.EmpresaID AND p.ProductoID = d.ProductoID;
