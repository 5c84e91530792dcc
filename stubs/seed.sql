-- Stand-in data of the hotel invoicing platform, run by the SQL Server stand-in on a new, empty
-- database file: the books registry of the eBook engine, its templates, reports, subsets and
-- buttons, the kept procedures, and the platform's own books with a few rows each.

CREATE TABLE eBooks (cve_bloq INTEGER PRIMARY KEY, des_bloq NVARCHAR(100) COLLATE NOCASE UNIQUE, Description NVARCHAR(200),
    HeaderTableName NVARCHAR(100) COLLATE NOCASE, DetailTableName NVARCHAR(100) COLLATE NOCASE, IsForModule BIT, ModuleName NVARCHAR(100), TemplateId INTEGER);
CREATE TABLE eTemplates (Id INTEGER PRIMARY KEY, Description NVARCHAR(100), TemplateType INTEGER);
CREATE TABLE eTemplateFields (TemplateId INTEGER, FieldName NVARCHAR(100), FieldType NVARCHAR(10), Length INTEGER, SectionType NVARCHAR(1));
CREATE TABLE eReports (Id INTEGER PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE UNIQUE, Description NVARCHAR(200), ReportType INTEGER, SQLStatement NVARCHAR(4000));
CREATE TABLE eReportQuestions (ReportId INTEGER, FilterName NVARCHAR(50), FilterPrompt NVARCHAR(100), FieldType NVARCHAR(10), CompareOperator NVARCHAR(10));
CREATE TABLE eSubsets (Id INTEGER PRIMARY KEY, Code NVARCHAR(100) COLLATE NOCASE UNIQUE, Title NVARCHAR(100), SourceId INTEGER, SourceType INTEGER,
    AllowEdit BIT, AllowNew BIT, DisplayEmailButton BIT, DisplayExcelButton BIT, DisplayPreviewButton BIT, MultiSelect BIT);
CREATE TABLE eButtons (Id INTEGER PRIMARY KEY, IdConfiguracion INTEGER, ProgramName NVARCHAR(50), ProgramSectionName NVARCHAR(50), ProcessType INTEGER,
    Prompt NVARCHAR(100), Description NVARCHAR(200), ExeFullPath NVARCHAR(200), ExeParameters NVARCHAR(200), "Order" INTEGER,
    UpdateAfterExecution BIT, Enabled BIT, ConsoftOptionType INTEGER, MinetraOptionType INTEGER);
CREATE TABLE sys_procedures (name NVARCHAR(100) COLLATE NOCASE PRIMARY KEY, params NVARCHAR(400), body TEXT);

-- Comprobante types: TipoCfd 0 Ingreso, 1 Egreso.
CREATE TABLE TiposComprobante (TipoOperacion INTEGER PRIMARY KEY, Descripcion NVARCHAR(50), TipoCfd INTEGER);
INSERT INTO TiposComprobante VALUES (1, 'Factura', 0), (2, 'Nota de crédito', 1);

-- Template 1 (type SERIE): the columns of an invoice serie's book, header (E) and detail (D).
INSERT INTO eTemplates VALUES (1, 'Comprobante', 0);
INSERT INTO eTemplateFields (TemplateId, FieldName, FieldType, Length, SectionType) VALUES
 (1,'InvoiceDate','FECHA',0,'E'), (1,'FormaDePago','TEXTO',50,'E'), (1,'CondicionesPago','TEXTO',100,'E'), (1,'Moneda','TEXTO',10,'E'),
 (1,'Paridad','NUMERO',0,'E'), (1,'RFC','TEXTO',20,'E'), (1,'Email','TEXTO',200,'E'), (1,'RazonSocial','TEXTO',250,'E'),
 (1,'NombreComercial','TEXTO',250,'E'), (1,'Calle','TEXTO',100,'E'), (1,'NoExterior','TEXTO',50,'E'), (1,'NoInterior','TEXTO',50,'E'),
 (1,'Colonia','TEXTO',100,'E'), (1,'Municipio','TEXTO',100,'E'), (1,'Estado','TEXTO',100,'E'), (1,'Pais','TEXTO',50,'E'),
 (1,'CodigoPostal','TEXTO',10,'E'), (1,'ClaveCliente','TEXTO',50,'E'), (1,'RegimenFiscalReceptor','TEXTO',10,'E'), (1,'UsoCFDI','TEXTO',10,'E'),
 (1,'numIVA','NUMERO',0,'E'), (1,'ISHPorciento','NUMERO',0,'E'), (1,'TOT_Importe','NUMERO',0,'E'), (1,'IvaCalculado','NUMERO',0,'E'),
 (1,'ISHImporte','NUMERO',0,'E'), (1,'IvaRetenido','NUMERO',0,'E'), (1,'TotalAPagar','NUMERO',0,'E'), (1,'GranTotal','NUMERO',0,'E'),
 (1,'MetodoDePago','TEXTO',10,'E'), (1,'NumCtaPago','TEXTO',50,'E'), (1,'NoControl','TEXTO',100,'E'), (1,'NoDeOrden','TEXTO',100,'E'),
 (1,'Observaciones','TEXTO',250,'E'), (1,'Observaciones2','TEXTO',250,'E'), (1,'Observaciones3','TEXTO',250,'E'), (1,'Observaciones4','TEXTO',250,'E'),
 (1,'Observaciones5','TEXTO',250,'E'), (1,'Observaciones9','TEXTO',250,'E'), (1,'Observaciones10','TEXTO',250,'E'),
 (1,'ExtraNumerico1','NUMERO',0,'E'), (1,'ExtraNumerico2','NUMERO',0,'E'), (1,'ExtraNumerico3','NUMERO',0,'E'), (1,'ExtraNumerico7','NUMERO',0,'E'),
 (1,'ExtraNumerico8','NUMERO',0,'E'), (1,'ExtraNumerico9','NUMERO',0,'E'), (1,'ExtraNumerico10','NUMERO',0,'E'),
 (1,'PeriodicidadSAT','TEXTO',10,'E'), (1,'MesesSAT','TEXTO',10,'E'), (1,'AnioSAT','TEXTO',10,'E'), (1,'ExportacionSAT','TEXTO',10,'E'),
 (1,'FacAtrAdquirente','TEXTO',50,'E'), (1,'NumRegIdTrib','TEXTO',50,'E'), (1,'ResidenciaFiscal','TEXTO',10,'E'), (1,'IdCliente','NUMERO',0,'E'),
 (1,'IdSucursal','NUMERO',0,'E'), (1,'TipoRelacionCFDIRelacionado','TEXTO',10,'E'), (1,'UUIDCFDIRelacionado','TEXTO',50,'E'),
 (1,'IsGenerated','SINO',0,'E'), (1,'IsCancelled','SINO',0,'E'), (1,'ComprobanteId','NUMERO',0,'E'), (1,'ComprobanteBookId','NUMERO',0,'E'),
 (1,'FolioSerie','TEXTO',20,'E'), (1,'FolioNumber','NUMERO',0,'E'), (1,'UUID','TEXTO',50,'E'),
 (1,'Cantidad','NUMERO',0,'D'), (1,'ClaveProducto','TEXTO',50,'D'), (1,'Codigo','TEXTO',50,'D'), (1,'Descripcion','TEXTO',1000,'D'),
 (1,'ValorUnitario','NUMERO',0,'D'), (1,'Importe','NUMERO',0,'D'), (1,'IvaPorcientoDET','NUMERO',0,'D'), (1,'IvaImporteDET','NUMERO',0,'D'),
 (1,'Medida','TEXTO',50,'D'), (1,'ObjetoImpuesto','TEXTO',10,'D'), (1,'ClaveProdServ','TEXTO',20,'D'), (1,'ClaveUnidad','TEXTO',10,'D'),
 (1,'ObservacionesDET','TEXTO',250,'D'), (1,'ObservacionesDet2','TEXTO',250,'D'), (1,'ObservacionesDet3','TEXTO',250,'D'),
 (1,'ObservacionesDet4','TEXTO',250,'D'), (1,'ObservacionesDet5','TEXTO',250,'D'), (1,'ObservacionesDet8','TEXTO',250,'D'),
 (1,'ObservacionesDet9','TEXTO',250,'D'), (1,'ObservacionesDet10','TEXTO',250,'D'),
 (1,'ExtraNumericoDET1','NUMERO',0,'D'), (1,'ExtraNumericoDET2','NUMERO',0,'D'), (1,'ExtraNumericoDET3','NUMERO',0,'D'),
 (1,'ExtraNumericoDET4','NUMERO',0,'D'), (1,'ExtraNumericoDET7','NUMERO',0,'D'), (1,'ExtraNumericoDET10','NUMERO',0,'D'),
 (1,'ValorConIVA','NUMERO',0,'D'), (1,'DesglozaIVA','NUMERO',0,'D'), (1,'GeneraISH','NUMERO',0,'D');

-- The series' invoice books; their tables are built from template 1 after this script.
INSERT INTO eBooks (cve_bloq, des_bloq, Description, HeaderTableName, DetailTableName, IsForModule, ModuleName, TemplateId) VALUES
 (1, 'Serie A', 'Facturas serie A', 'dbENC1', 'dbDET1', 0, 'Facturak', 1),
 (2, 'Serie CXC', 'Facturas de cuentas por cobrar', 'dbENC2', 'dbDET2', 0, 'Facturak', 1),
 (3, 'Serie PG', 'Facturas al público en general', 'dbENC3', 'dbDET3', 0, 'Facturak', 1),
 (4, 'Serie EST', 'Facturas de estacionamiento', 'dbENC4', 'dbDET4', 0, 'Facturak', 1),
 (5, 'Serie AYB', 'Facturas de alimentos y bebidas', 'dbENC5', 'dbDET5', 0, 'Facturak', 1),
 (6, 'Serie NC', 'Notas de crédito', 'dbENC6', 'dbDET6', 0, 'Facturak', 1);

-- The platform's own books.
INSERT INTO eBooks (cve_bloq, des_bloq, Description, HeaderTableName, DetailTableName, IsForModule, ModuleName) VALUES
 (100, 'Series', 'Series de facturación', 'dbENC100', 'dbDET100', 0, 'Facturak'),
 (101, 'Sucursales', 'Sucursales', 'dbENC101', 'dbDET101', 0, 'Facturak'),
 (102, 'Compania', 'Compañía emisora', 'dbENC102', 'dbDET102', 0, 'Facturak'),
 (170, 'eProduct', 'Catálogo de productos', 'dbENC170', 'dbDET170', 0, 'eBook'),
 (305, 'ConfiguracionInterfaz', 'Configuración de la interfaz Garberex', 'dbENC305', 'dbDET305', 0, 'Facturak');

CREATE TABLE dbENC100 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, Series NVARCHAR(20) COLLATE NOCASE, rfc NVARCHAR(20),
    operationtype INTEGER, active BIT, nextFolio INTEGER, BookId INTEGER, IsRetencion BIT, TimbraFactura NVARCHAR(10), OmitirFactura BIT);
CREATE TABLE dbDET100 (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER);
INSERT INTO dbENC100 (num_doc, Series, rfc, operationtype, active, nextFolio, BookId, IsRetencion, TimbraFactura, OmitirFactura) VALUES
 (1, 'A', 'HGA010101AB1', 1, 1, 1, 1, 0, 'SI', 0),
 (2, 'CXC', 'HGA010101AB1', 1, 1, 1, 2, 0, 'SI', 0),
 (3, 'PG', 'HGA010101AB1', 1, 1, 1, 3, 0, 'SI', 0),
 (4, 'EST', 'HGA010101AB1', 1, 1, 1, 4, 0, 'SI', 0),
 (5, 'AYB', 'HGA010101AB1', 1, 1, 1, 5, 0, 'SI', 0),
 (6, 'NC', 'HGA010101AB1', 2, 1, 1, 6, 0, 'SI', 0);

CREATE TABLE dbENC101 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, Nombre NVARCHAR(100), Rfc NVARCHAR(20), Calle NVARCHAR(100),
    NoExterior NVARCHAR(20), NoInterior NVARCHAR(20), Colonia NVARCHAR(100), Referencia NVARCHAR(100), Localidad NVARCHAR(100), Municipio NVARCHAR(100),
    Estado NVARCHAR(100), Pais NVARCHAR(50), CodigoPostal NVARCHAR(10), Telefono NVARCHAR(30), LugarExpedicion NVARCHAR(10), ZonaHoraria NVARCHAR(50));
CREATE TABLE dbDET101 (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER);
INSERT INTO dbENC101 (num_doc, Nombre, Rfc, Calle, NoExterior, NoInterior, Colonia, Referencia, Localidad, Municipio, Estado, Pais, CodigoPostal, Telefono, LugarExpedicion, ZonaHoraria) VALUES
 (1, 'Hotel Garberex Centro', 'HGA010101AB1', 'Av. Juárez', '100', '', 'Centro', '', 'Ciudad de México', 'Cuauhtémoc', 'Ciudad de México', 'México', '06000', '5555555555', '06000', 'America/Mexico_City');

CREATE TABLE dbENC102 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, RazonSocial NVARCHAR(250), Rfc NVARCHAR(20), RegimenFiscal NVARCHAR(10),
    Calle NVARCHAR(100), noExterior NVARCHAR(20), noInterior NVARCHAR(20), Colonia NVARCHAR(100), Municipio NVARCHAR(100), Estado NVARCHAR(100),
    Pais NVARCHAR(50), CodigoPostal NVARCHAR(10));
CREATE TABLE dbDET102 (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER);
INSERT INTO dbENC102 (num_doc, RazonSocial, Rfc, RegimenFiscal, Calle, noExterior, noInterior, Colonia, Municipio, Estado, Pais, CodigoPostal) VALUES
 (1, 'Hotelera Garberex SA de CV', 'HGA010101AB1', '601', 'Av. Juárez', '100', '', 'Centro', 'Cuauhtémoc', 'Ciudad de México', 'México', '06000');

CREATE TABLE dbENC170 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, clave NVARCHAR(50) COLLATE NOCASE, Descripcion NVARCHAR(250),
    ayuda INTEGER, desglozaiva INTEGER, GeneraISH INTEGER, ClaveProdServ NVARCHAR(20), ClaveUnidad NVARCHAR(10), CodigoProducto NVARCHAR(50) COLLATE NOCASE, TipoCuenta INTEGER);
CREATE TABLE dbDET170 (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER);
INSERT INTO dbENC170 (num_doc, clave, Descripcion, ayuda, desglozaiva, GeneraISH, ClaveProdServ, ClaveUnidad, CodigoProducto, TipoCuenta) VALUES
 (1, 'HOSP', 'Hospedaje', 1, 1, 1, '90111800', 'E48', 'ROOM', 0),
 (2, 'AYB', 'Consumo de alimentos y bebidas', 1, 1, 0, '90101501', 'E48', 'REST', 0),
 (3, 'EST', 'Servicio de estacionamiento', 1, 1, 0, '78111807', 'E48', 'PARK', 0),
 (4, 'PROP', 'Propina', 1, 0, 0, '90101501', 'E48', 'TIP', 2),
 (5, 'PAGO', 'Pago con tarjeta', 1, 0, 0, '84111506', 'ACT', 'PAY', 3);

CREATE TABLE dbENC305 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, DirectorioDeEntrada NVARCHAR(250), DirectorioDeSalida NVARCHAR(250),
    IVAPorcentaje NUMERIC, ISHPorcentaje NUMERIC, Serie NVARCHAR(20), PreFactPorUser NUMERIC, TipoInterfaz NUMERIC, FacturaMasDeUnaRazon NUMERIC,
    TipoBusqueda NUMERIC, RFCPublicoGral NVARCHAR(250), SeriePublicoGral NVARCHAR(20), SerieCXC NVARCHAR(20), SerieBoletos NVARCHAR(20),
    SerieConsumos NVARCHAR(250), HoraGeneraFG NVARCHAR(10), CorreoFG NVARCHAR(250), ServidorTCA NVARCHAR(250), UsuarioTCA NVARCHAR(250),
    PassTCA NVARCHAR(100), dbTCA NVARCHAR(100), AgruparDetalle NUMERIC, EditarDetalle NUMERIC, ImprimirFactura NUMERIC);
CREATE TABLE dbDET305 (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER);
INSERT INTO dbENC305 (num_doc, DirectorioDeEntrada, DirectorioDeSalida, IVAPorcentaje, ISHPorcentaje, Serie, PreFactPorUser, TipoInterfaz,
    FacturaMasDeUnaRazon, TipoBusqueda, RFCPublicoGral, SeriePublicoGral, SerieCXC, SerieBoletos, SerieConsumos, HoraGeneraFG, CorreoFG,
    ServidorTCA, UsuarioTCA, PassTCA, dbTCA, AgruparDetalle, EditarDetalle, ImprimirFactura) VALUES
 (1, 'Interfaz/Entrada', 'Interfaz/Salida', 16, 3, 'A', 0, 4, 0, 0, 'XAXX010101000', 'PG', 'CXC', 'EST', 'REST-AYB,BAR-AYB', '23:30',
  'facturacion@hotel.example', 'Interfaz/Consumos', 'Interfaz/Boletos', '', 'POS', 0, 0, 0);

-- Comprobantes kept by the stamping stand-in (book id 200 in ComprobanteBookId), and addenda by RFC.
CREATE TABLE Comprobantes (Id INTEGER PRIMARY KEY, ComprobanteBookId INTEGER, FolioSeries NVARCHAR(20), FolioNumber INTEGER, FechaTimbrado DATETIME,
    UUID NVARCHAR(50) COLLATE NOCASE, IsSent BIT, CFDXML TEXT, TotalEnLetras NVARCHAR(250), Total NUMERIC, CertificadoSAT NVARCHAR(50), TimbreDigital TEXT,
    Email NVARCHAR(250), IsCancelled BIT, isCancelledSAT BIT, IsCancelledInGuardata BIT, Version NVARCHAR(10), ReceptorRfc NVARCHAR(20), EmisorRFC NVARCHAR(20),
    OperationBookId INTEGER, OperationId INTEGER, Moneda NVARCHAR(10));
CREATE TABLE Addendas (Rfc NVARCHAR(20) COLLATE NOCASE, Descripcion NVARCHAR(100));

-- BACKEND: what the platform's web back end serves to the hotel folio import.
-- The customers book (BackEndCore.EntityTypes.Customer = 103), with the columns the import reads.
INSERT INTO eBooks (cve_bloq, des_bloq, Description, HeaderTableName, DetailTableName, IsForModule, ModuleName) VALUES
 (103, 'Clientes', 'Clientes', 'dbENC103', 'dbDET103', 0, 'Facturak');
CREATE TABLE dbENC103 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, RFC NVARCHAR(20) COLLATE NOCASE, ClaveCliente NVARCHAR(50),
    RazonSocial NVARCHAR(250), NombreComercial NVARCHAR(250), Calle NVARCHAR(100), NoExterior NVARCHAR(50), Colonia NVARCHAR(100), Municipio NVARCHAR(100),
    Estado NVARCHAR(100), Pais NVARCHAR(50), CodigoPostal NVARCHAR(10), Email NVARCHAR(200), RegimenFiscalReceptor NVARCHAR(10), UsoCFDI NVARCHAR(10));
CREATE TABLE dbDET103 (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER);
INSERT INTO dbENC103 (num_doc, RFC, ClaveCliente, RazonSocial, NombreComercial, Calle, NoExterior, Colonia, Municipio, Estado, Pais, CodigoPostal, Email, RegimenFiscalReceptor, UsoCFDI) VALUES
 (1, 'EDE010101AB1', 'C0001', 'Empresa Demo SA de CV', 'Empresa Demo', 'Reforma', '222', 'Juárez', 'Cuauhtémoc', 'Ciudad de México', 'México', '06600', 'facturas@empresa.example', '601', 'G03');
-- Book 170's codes for the folio's charges: CodigoProducto is matched against the start of trans_desc;
-- TipoCuenta 0 no VAT, 1 VAT included, 2 VAT and ExtraNumerico2 included, 3 VAT added; ISH and IVA are taxes.
INSERT INTO dbENC170 (num_doc, clave, Descripcion, ayuda, desglozaiva, GeneraISH, ClaveProdServ, ClaveUnidad, CodigoProducto, TipoCuenta) VALUES
 (6, 'HAB', 'Hospedaje', 1, 1, 1, '90111800', 'E48', 'ROOM CHARGE', 1),
 (7, 'MINI', 'Minibar', 0, 1, 0, '90101501', 'H87', 'MINIBAR', 1),
 (8, 'SPA', 'Servicios de spa', 0, 1, 0, '85121800', 'E48', 'SPA', 2),
 (9, 'LAV', 'Lavandería', 0, 0, 0, '91111502', 'E48', 'LAUNDRY', 3),
 (10, 'TAXI', 'Transportación', 0, 0, 0, '78111804', 'E48', 'TAXI', 0),
 (11, 'ISH', 'Impuesto sobre hospedaje', 0, 0, 0, NULL, NULL, 'ISH', 0),
 (12, 'IVA', 'Impuesto al valor agregado', 0, 0, 0, NULL, NULL, 'IVA', 0);
-- The folio's payment descriptions and their SAT payment form.
CREATE TABLE FormasPagoPMS (Descripcion NVARCHAR(100) COLLATE NOCASE PRIMARY KEY, ClaveSAT NVARCHAR(2));
INSERT INTO FormasPagoPMS VALUES ('CASH', '01'), ('CHECK', '02'), ('TRANSFER', '03'), ('CREDIT CARD', '04'), ('VISA', '04'), ('MASTERCARD', '04'),
 ('AMEX', '04'), ('DEBIT CARD', '28'), ('DIRECT BILL', '99');
-- The header rows of the series' invoice books with their book id (the tables are built after this script).
CREATE VIEW vFacturasSeries AS
 SELECT 1 AS BookId, num_doc, NoDeOrden, Observaciones10, IsGenerated, IsCancelled FROM dbENC1 UNION ALL
 SELECT 2, num_doc, NoDeOrden, Observaciones10, IsGenerated, IsCancelled FROM dbENC2 UNION ALL
 SELECT 3, num_doc, NoDeOrden, Observaciones10, IsGenerated, IsCancelled FROM dbENC3 UNION ALL
 SELECT 4, num_doc, NoDeOrden, Observaciones10, IsGenerated, IsCancelled FROM dbENC4 UNION ALL
 SELECT 5, num_doc, NoDeOrden, Observaciones10, IsGenerated, IsCancelled FROM dbENC5 UNION ALL
 SELECT 6, num_doc, NoDeOrden, Observaciones10, IsGenerated, IsCancelled FROM dbENC6;
-- The back end's reports: a folio (@FOLIO, the file's folio; @NODEORDEN, confirmation 0 room) invoiced
-- or pre-invoiced in the serie @SERIE, or posted to the FG reception book (built by CHK) and put in a
-- global invoice (ExtraNumerico10) or not yet; the SAT payment form of a payment description @CLAVE.
INSERT INTO eReports (Id, Name, Description, ReportType, SQLStatement) VALUES
 (66, 'ISFACTURADO', 'Folio del PMS ya facturado', 0, 'SELECT (SELECT count(*) FROM vFacturasSeries f JOIN dbENC100 s ON s.BookId = f.BookId
   WHERE s.num_doc > 0 AND s.Series = @SERIE AND f.num_doc > 0 AND ifnull(f.IsGenerated, 0) = 1 AND ifnull(f.IsCancelled, 0) = 0
   AND f.NoDeOrden = @FOLIO || @NODEORDEN AND f.Observaciones10 = @FOLIO)
   + (SELECT count(*) FROM Garberex_FGRecepcionENC WHERE num_doc > 0 AND ifnull(ExtraNumerico10, 0) <> 0
   AND NoDeOrden = @FOLIO || @NODEORDEN AND Observaciones10 = @FOLIO) AS ISFACTURADO'),
 (67, 'ISPREFACTURA', 'Folio del PMS ya en prefacturas', 0, 'SELECT (SELECT count(*) FROM vFacturasSeries f JOIN dbENC100 s ON s.BookId = f.BookId
   WHERE s.num_doc > 0 AND s.Series = @SERIE AND f.num_doc > 0 AND ifnull(f.IsGenerated, 0) = 0 AND ifnull(f.IsCancelled, 0) = 0
   AND f.NoDeOrden = @FOLIO || @NODEORDEN AND f.Observaciones10 = @FOLIO)
   + (SELECT count(*) FROM Garberex_FGRecepcionENC WHERE num_doc > 0 AND ifnull(ExtraNumerico10, 0) = 0
   AND NoDeOrden = @FOLIO || @NODEORDEN AND Observaciones10 = @FOLIO) AS ISPREFACTURA'),
 (10066, 'CLAVESAT', 'Clave SAT de la forma de pago', 0, 'SELECT ClaveSAT AS CLAVESAT FROM FormasPagoPMS WHERE Descripcion = @CLAVE');

-- Re-invoice job: the SAT unit keys (c_ClaveUnidad) with their names (CLS_CFDIClaveUnidadBAL), and the
-- product ALI that it gives to "VENTA" lines (HAB is above).
CREATE TABLE CFDIClaveUnidad (Clave NVARCHAR(10) COLLATE NOCASE PRIMARY KEY, Nombre NVARCHAR(100));
INSERT INTO CFDIClaveUnidad VALUES ('E48', 'Unidad de servicio'), ('ACT', 'Actividad'), ('H87', 'Pieza'), ('DAY', 'Día');
INSERT INTO dbENC170 (num_doc, clave, Descripcion, ayuda, desglozaiva, GeneraISH, ClaveProdServ, ClaveUnidad, TipoCuenta) VALUES
 (13, 'ALI', 'Consumo de alimentos', 1, 1, 0, '90101501', 'E48', 0);

-- Point-of-sale TXT imports (PROCESS CONSUMO): the payments serie PAG and its book, payments and their
-- related documents, the currency catalogue, and Facturak's general configuration (CFDVersion 3 =
-- CFDI 4.0, no Guardata). Its clients are those of the book Clientes above (num_doc is the client's key).
INSERT INTO eBooks (cve_bloq, des_bloq, Description, HeaderTableName, DetailTableName, IsForModule, ModuleName, TemplateId) VALUES
 (7, 'Serie PAG', 'Complementos de pago', 'dbENC7', 'dbDET7', 0, 'Facturak', 1);
INSERT INTO dbENC100 (num_doc, Series, rfc, operationtype, active, nextFolio, BookId, IsRetencion, TimbraFactura, OmitirFactura) VALUES
 (7, 'PAG', 'HGA010101AB1', 3, 1, 1, 7, 0, 'SI', 0);
INSERT INTO TiposComprobante VALUES (3, 'Pago', 2);
CREATE TABLE Pagos (Id INTEGER PRIMARY KEY, OperacionId INTEGER, FechaPago DATETIME, FormaDePagoP NVARCHAR(10), MonedaP NVARCHAR(10), Monto NUMERIC,
    NumOperacion NVARCHAR(100), TipoCambioP NVARCHAR(20), RFC NVARCHAR(20), RfcEmisorCtaOrd NVARCHAR(20), NomBancoOrdExt NVARCHAR(250), CtaOrdenante NVARCHAR(50),
    RfcEmisorCtaBen NVARCHAR(20), CtaBeneficiario NVARCHAR(50), TipoCadPago NVARCHAR(10), CertPago TEXT, CadPago TEXT, SelloPago TEXT,
    ComprobanteId INTEGER, ComprobanteBookId INTEGER);
CREATE TABLE PagosDocumentos (Id INTEGER PRIMARY KEY, PagoId INTEGER, IdDocumento NVARCHAR(50), Serie NVARCHAR(20), Folio NVARCHAR(20), NoControl NVARCHAR(100),
    NumParcialidad INTEGER, ImpSaldoAnt NUMERIC, ImpPagado NUMERIC, ImpSaldoInsoluto NUMERIC, MonedaDR NVARCHAR(10), TipoCambioDR NUMERIC,
    MetodoDePagoDR NVARCHAR(10), ResidenciaFiscal NVARCHAR(10));
CREATE TABLE Monedas (Clave NVARCHAR(3) PRIMARY KEY, Descripcion NVARCHAR(50), Decimales INTEGER);
INSERT INTO Monedas VALUES ('MXN', 'Peso mexicano', 2), ('USD', 'Dólar americano', 2), ('EUR', 'Euro', 2);
CREATE TABLE ConfiguracionGeneral (CFDVersion INTEGER, IdGuardataProject INTEGER, IsAutomaticSending2Guardata BIT);
INSERT INTO ConfiguracionGeneral VALUES (3, 0, 0);

-- PROCESS: the platform's activity log (Estuder CLS_Bitacora).
CREATE TABLE Bitacora (Id INTEGER PRIMARY KEY, IdUsuario INTEGER, Tipo INTEGER, Mensaje TEXT, Fecha DATETIME);
