' Stand-in for the Facturak invoicing library (operations, series, branches, CFDI comprobantes,
' payments, the hotel folio interface configuration): compile-level members that the jobs make do
' their work.
Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Public Class CLS_AddendaInfo
    End Class
    Public Class CLS_CompaniaInfo
        Public Property DomicilioFical As CLS_DomicilioInfo = New CLS_DomicilioInfo
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_ComprobanteInfo
        Public Property Id As Integer
        Public Property ComprobanteBookId As Integer
        Public Property FolioSeries As String
        Public Property FolioNumber As Integer
        Public Property FechaTimbrado As Date
        Public Property UUID As String
        Public Property IsSent As Boolean
        Public Property CFDXML As String
        Public Property TotalEnLetras As String
        Public Property Total As Decimal
        Public Property CertificadoSAT As String
        Public Property TimbreDigital As String
        Public Property Email As String
        Public Property IsCancelled As Boolean
        Public Property isCancelledSAT As Boolean
        Public Property IsCancelledInGuardata As Boolean
        Public Property Version As String
        Public Property ReceptorRfc As String
        Public Property EmisorRFC As String
        Public Property OperationBookId As Integer
        Public Property OperationId As Integer
        Public Property Moneda As String
        Public Sub New()
        End Sub
        Public Enum eEsCancelable
            NoSeCancela
        End Enum
    End Class
    Public Class CLS_DomicilioInfo
        Public Property Calle As String
        Public Property noExterior As String
        Public Property noInterior As String
        Public Property Colonia As String
        Public Property Municipio As String
        Public Property Estado As String
        Public Property Pais As String
        Public Property CodigoPostal As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_OperacionDetalleInfo
        Public Property Codigo As String
        Public Property Cantidad As Decimal
        Public Property Identificacion As String
        Public Property ValorUnitario As Decimal
        Public Property Descripcion As String
        Public Property Observaciones As String
        Public Property Observaciones2 As String
        Public Property Observaciones3 As String
        Public Property Observaciones4 As String
        Public Property Observaciones5 As String
        Public Property Observaciones8 As String
        Public Property Observaciones9 As String
        Public Property Observaciones10 As String
        Public Property ExtraNumerico1 As Decimal
        Public Property ExtraNumerico2 As Decimal
        Public Property ExtraNumerico3 As Decimal
        Public Property ExtraNumerico4 As Decimal
        Public Property ExtraNumerico10 As Decimal
        Public Property ObjetoImp As String
        Public Property ClaveProdServ As String
        Public Property ClaveUnidad As String
        Public Property Importe As Decimal
        Public Property IvaPorciento As Decimal
        Public Property IvaImporte As Decimal
        Public Property Unidades As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_OperacionInfo
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property BookName As String
        Public Property FechaFactura As Date
        Public Property InvoiceDate As Date
        Public Property FormaPago As String = ""
        Public Property CondicionesPago As String
        Public Property MetodoPago As String = ""
        Public Property Moneda As String
        Public Property Paridad As Decimal
        Public Property UsoCFDI As String
        Public Property Receptor As CLS_ReceptorInfo = New CLS_ReceptorInfo
        Public Property Serie As CLS_SerieInfo = New CLS_SerieInfo
        Public Property Sucursal As CLS_SurcursalInfo = New CLS_SurcursalInfo
        Public Property ExpedidoEn As CLS_SurcursalInfo = New CLS_SurcursalInfo
        Public Property TipoComprobante As CLS_TipoComprobanteInfo = New CLS_TipoComprobanteInfo
        Public Property Detalle As List(Of CLS_OperacionDetalleInfo) = New List(Of CLS_OperacionDetalleInfo)
        Public Property TasaIva As Decimal
        Public Property ISHPorciento As Decimal
        Public Property ISHImporte As Decimal
        Public Property TotalIva As Decimal
        Public Property Subtotal As Decimal
        Public Property TotalImporte As Decimal
        Public Property IvaRetenido As Decimal
        Public Property ExtraNumerico1 As Decimal
        Public Property ExtraNumerico2 As Decimal
        Public Property ExtraNumerico3 As Decimal
        Public Property ExtraNumerico8 As Decimal
        Public Property ExtraNumerico9 As Decimal
        Public Property ExtraNumerico10 As Decimal
        Public Property NumeroControl As String
        Public Property NumeroOrden As String
        Public Property NumCtaPago As String
        Public Property Observaciones1 As String
        Public Property Observaciones2 As String
        Public Property Observaciones3 As String
        Public Property Observaciones4 As String
        Public Property Observaciones5 As String
        Public Property Observaciones9 As String
        Public Property Observaciones10 As String
        Public Property PeriodicidadSAT As String
        Public Property MesesSAT As String
        Public Property AnioSAT As String
        Public Property ExportacionSAT As String
        Public Property FacAtrAdquirente As String
        Public Property IDCliente As Integer
        Public Property CfdId As Integer
        Public Property CfdBookId As Integer
        Public Property UUID As String
        Public Property FolioSerie As String
        Public Property FolioNumber As Integer
        Public Property IsGenerated As Boolean
        Public Property IsCancelled As Boolean
        Public Property NumRegIdTrib As String
        Public Property ResidenciaFiscal As String
        Public Property TipoRelacionCFDIRelacionado As String
        Public Property UUIDCFDIRelacionado As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_ReceptorInfo
        Public Property Rfc As String = ""
        Public Property Email As String
        Public Property RazonSocial As String
        Public Property NombreComercial As String
        Public Property ClaveCliente As String
        Public Property RegimenFiscalReceptor As String
        Public Property UsoCFDI As String
        Public Property DomicilioFical As CLS_DomicilioInfo = New CLS_DomicilioInfo
        Public ReadOnly Property Calle As String
            Get
                Return DomicilioFical.Calle
            End Get
        End Property
        Public ReadOnly Property NoExterior As String
            Get
                Return DomicilioFical.noExterior
            End Get
        End Property
        Public ReadOnly Property Municipio As String
            Get
                Return DomicilioFical.Municipio
            End Get
        End Property
        Public ReadOnly Property Estado As String
            Get
                Return DomicilioFical.Estado
            End Get
        End Property
        Public ReadOnly Property Pais As String
            Get
                Return DomicilioFical.Pais
            End Get
        End Property
        Public ReadOnly Property CodigoPostal As String
            Get
                Return DomicilioFical.CodigoPostal
            End Get
        End Property
    End Class
    Public Class CLS_SerieInfo
        Public Property Id As Integer
        Public Property Rfc As String
        Public Property OperationType As Integer
        Public Property Serie As String
        Public Property Active As Boolean
        Public Property NextFolio As Integer
        Public Property BookId As Integer
        Public Property IsRetencion As Boolean
        Public Property TimbraFactura As String
        Public Property OmitirFactura As Boolean
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_SurcursalInfo
        Public Property Id As Integer
        Public Property Nombre As String
        Public Property Rfc As String
        Public Property Calle As String
        Public Property NoExterior As String
        Public Property NoInterior As String
        Public Property Colonia As String
        Public Property Referencia As String
        Public Property Localidad As String
        Public Property Municipio As String
        Public Property Estado As String
        Public Property Pais As String
        Public Property CodigoPostal As String
        Public Property Telefono As String
        Public Property LugarExpedicion As String
        Public Property ZonaHoraria As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_TipoComprobanteBAL
        Public Function GetTipoComprobante(OperationType As Integer) As CLS_TipoComprobanteInfo
            Return BookEngine.Find(Of CLS_TipoComprobanteInfo)("TiposComprobante", "TipoOperacion = @t", Params("@t", OperationType)).FirstOrDefault
        End Function
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_TipoComprobanteInfo
        Public Property TipoOperacion As Integer
        Public Property TipoCfd As TypeCFD
        Public Sub New()
        End Sub
    End Class
    Public Class CachedRpt_Fctrk_CFDsListado
        Public Sub New()
        End Sub
    End Class
    Public Class CoreException
        Inherits Exception
        Public Sub New(message As String, info As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' Moves a file of the import folder (gSystemConfig.InputDirectory) that failed to the
        ''' error folder, replacing an earlier copy there.
        ''' </summary>
        Public Shared Sub CoreException_MoverArchivosImportacion_AError(FileName As String, ErrorDirectory As String)
            Dim source = LORVAVEX.PROCNASA.Funciones.mod_path_(MOD_General.gSystemConfig.InputDirectory) & FileName
            If Not File.Exists(source) Then Return
            ErrorDirectory = LORVAVEX.PROCNASA.Funciones.mod_path_(ErrorDirectory)
            Directory.CreateDirectory(ErrorDirectory)
            Dim target = ErrorDirectory & FileName
            If File.Exists(target) Then File.Delete(target)
            File.Move(source, target)
        End Sub
    End Class
    Public Enum TypeCFD
        Ingreso
        Egreso
    End Enum
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.Business
    Public Class CLS_IoXMLBAL
        Public Class CLS_Interface2GuardataCore
            Public Sub New()
            End Sub
        End Class
    End Class
    Public Class CLS_gMaestraBAL
        Public Function GetEntityObjectsByUUID(UUID As String) As CLS_gMaestraInfo
            Throw New NotImplementedException()
        End Function
        Public Function Save(info As CLS_gMaestraInfo, sMsg As String, cmd As Object) As Integer
            Throw New NotImplementedException()
        End Function
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_ComprobanteBAL
        Public Function SendReciboNomina(Comprobante As CLS_ComprobanteInfo, p2 As Object, p3 As Object, p4 As Object) As Integer
            Throw New NotImplementedException()
        End Function
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_SerieBAL
        Public Property ConnectionString As String
        Public Function GetSeriesBySerie(Serie As String) As CLS_SerieInfo
            Return New DataLayer.CLS_SerieDAO().GetSerieBySerie(Serie)
        End Function
        Public Function GetSerie(IdSerie As Integer) As CLS_SerieInfo
            Return DataLayer.CLS_SerieDAO.FindSeries("Id = @id", Params("@id", IdSerie)).FirstOrDefault
        End Function
        Public Function GetSeries() As List(Of CLS_SerieInfo)
            Return DataLayer.CLS_SerieDAO.FindSeries("num_doc > 0", Nothing)
        End Function
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_SucursalBAL
        Public Function GetSucursales() As List(Of CLS_SurcursalInfo)
            Return CLS_SucursalDAO.FindSucursales("Id > 0 ORDER BY Id", Nothing)
        End Function
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_CfdiStatusInfo
        Public Property EsCancelable As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
    Partial Public Class CLS_GalbedexOnQBAL
        Public Const ConfigurationBookId As Integer = 305

        ''' <summary>
        ''' The interface configuration: the first live row of its book.
        ''' </summary>
        Public Function LoadGeneralConfiguracion() As CLS_GalbedexOnQInfo
            Dim table = New CLS_Book().GetBook(ConfigurationBookId).HeaderTableName
            Return BookEngine.Find(Of CLS_GalbedexOnQInfo)($"(SELECT IVAPorcentaje AS IVA, ISHPorcentaje AS ISH, FacturaMasDeUnaRazon AS FacturaMasDeUnaRazonSocial, * FROM {table})", "num_doc > 0 ORDER BY num_doc", Nothing).First
        End Function
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.DataLayer
    ''' <summary>
    ''' Series are the rows of the book Series (column Series holds the serie's name).
    ''' </summary>
    Public Class CLS_SerieDAO
        Public Const BookName As String = "Series"
        ''' <summary>
        ''' The templates of type SERIE; the first column is the template's id.
        ''' </summary>
        Public Function GetSimpleSeriesTemplateTable() As DataTable
            Return BookEngine.Query("SELECT Id, Description FROM eTemplates WHERE TemplateType = @t", Params("@t", CInt(CLS_TemplateInfo.eType.SERIE)))
        End Function
        Public Function GetSerieBySerie(Serie As String) As CLS_SerieInfo
            Return FindSeries("Serie = @s AND num_doc > 0", Params("@s", Serie)).FirstOrDefault
        End Function
        Friend Shared Function FindSeries(Where As String, Parameters As Dictionary(Of String, Object)) As List(Of CLS_SerieInfo)
            Dim table = New CLS_Book().GetBook(BookName).HeaderTableName
            Return BookEngine.Find(Of CLS_SerieInfo)($"(SELECT num_doc AS Id, Series AS Serie, * FROM {table})", Where, Parameters)
        End Function
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.DataLayer.Interfaces
    Public Class CLS_GalbedexOnQDAO
        Public Function GetClaveMetododePago(DescMetodoPago As String) As String
            Throw New NotImplementedException()
        End Function
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.Entity
    Public Class CLS_gMaestraInfo
        Public Property IsValid As Boolean
        Public Property Cancelado As Boolean
        Public Property Informacion As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
    Public Class CLS_CFDIMonedaInfo
        Public Property Clave As String
        Public Property Decimales As Integer
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Complementos
    Public Class CLS_DoctoRelacionado
        Public Property Id As Integer
        Public Property IdDocumento As String
        Public Property Serie As String
        Public Property Folio As String
        Public Property NoControl As String
        Public Property NumParcialidad As Integer
        Public Property ImpSaldoAnt As Decimal
        Public Property ImpPagado As Decimal
        Public Property ImpSaldoInsoluto As Decimal
        Public Property MonedaDR As String
        Public Property TipoCambioDR As Decimal
        Public Property MetodoDePagoDR As String
        Public Property ResidenciaFiscal As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_Pago
        Public Property Id As Integer
        Public Property OperacionId As Integer
        Public Property FechaPago As Date
        Public Property FormaDePagoP As String
        Public Property MonedaP As String
        Public Property Monto As Decimal
        Public Property NumOperacion As String
        Public Property TipoCambioP As String
        Public Property RFC As String
        Public Property RfcEmisorCtaOrd As String
        Public Property NomBancoOrdExt As String
        Public Property CtaOrdenante As String
        Public Property RfcEmisorCtaBen As String
        Public Property CtaBeneficiario As String
        Public Property TipoCadPago As String
        Public Property CertPago As String
        Public Property CadPago As String
        Public Property SelloPago As String
        Public Property Documentos As List(Of CLS_DoctoRelacionado) = New List(Of CLS_DoctoRelacionado)
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
    Public Class CLS_GalbedexOnQInfo
        Public Property DirectorioDeEntrada As String
        Public Property DirectorioDeSalida As String
        Public Property IVA As Double
        Public Property ISH As Double
        Public Property Serie As String
        Public Property PreFactPorUser As Boolean
        Public Property TipoInterfaz As Integer
        Public Property FacturaMasDeUnaRazonSocial As Boolean
        Public Property TipoBusqueda As Integer
        Public Property TipoCuenta As Integer
        Public Property RFCPublicoGral As String
        Public Property SeriePublicoGral As String
        Public Property SerieCXC As String
        Public Property SerieBoletos As String
        Public Property SerieConsumos As String
        Public Property HoraGeneraFG As String
        Public Property CorreoFG As String
        Public Property ServidorTCA As String
        Public Property UsuarioTCA As String
        Public Property PassTCA As String
        Public Property dbTCA As String
        Public Property AgruparDetalle As Integer
        Public Property EditarDetalle As Integer
        Public Property ImprimirFactura As Integer
        Public Sub New()
        End Sub
    End Class
End Namespace
