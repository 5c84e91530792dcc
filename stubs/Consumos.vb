' Stand-in for what the point-of-sale TXT imports use of the eBook engine and the Facturak invoicing
' library: the clients book (Clientes), operations found by control number or comprobante and written
' again, comprobantes found and cancelled (the cancellation at the PAC and the SAT is a plain stand-in
' with no network), payment complements (serie PAG, tables Pagos and PagosDocumentos), the currency
' and unit catalogues, and Facturak's general configuration (table ConfiguracionGeneral).
Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
    ''' <summary>
    ''' The clients book: a client is a header row, and its num_doc is its ClaveCliente.
    ''' </summary>
    Public Class Client
        Public Const BookName As String = "Clientes"

        Private Shared Function Find(Where As String, Parameters As Dictionary(Of String, Object)) As List(Of CLS_ClientInfo)
            Return BookEngine.Find(Of CLS_ClientInfo)($"(SELECT num_doc AS ClaveCliente, * FROM {New CLS_Book().GetBook(BookName).HeaderTableName})", $"num_doc > 0 AND {Where} ORDER BY num_doc", Parameters)
        End Function

        Public Function GetClient(Rfc As String) As CLS_ClientInfo
            Return Find("RFC = @r", Params("@r", Rfc)).FirstOrDefault
        End Function
        Public Function GetClient(Rfc As String, IdCliente As Integer) As CLS_ClientInfo
            Return Find("RFC = @r AND num_doc = @id", Params("@r", Rfc, "@id", IdCliente)).FirstOrDefault
        End Function

        ''' <summary>
        ''' The clients that have every text that the criteria gives.
        ''' </summary>
        Public Function FindBy(Criteria As CLS_ClientInfo) As List(Of CLS_ClientInfo)
            Dim given = GetType(CLS_ClientInfo).GetProperties().Where(Function(p) p.Name <> "ClaveCliente" AndAlso Not String.IsNullOrEmpty(CStr(p.GetValue(Criteria)))).ToList
            Return Find(String.Join(" AND ", given.Select(Function(p) $"{p.Name} = @{p.Name}").DefaultIfEmpty("1 = 1")), given.ToDictionary(Function(p) "@" & p.Name, Function(p) p.GetValue(Criteria)))
        End Function

        ''' <summary>
        ''' Adds the client, or rewrites the one that its ClaveCliente names; returns the ClaveCliente.
        ''' </summary>
        Public Function Save(Client As CLS_ClientInfo) As Integer
            Dim fields = GetType(CLS_ClientInfo).GetProperties().Where(Function(p) p.Name <> "ClaveCliente").
                Select(Function(p) New CLS_FieldValues(p.Name, p.GetValue(Client), ModEnums.FieldType.TextualVariableLength)).ToList
            If Val(Client.ClaveCliente) > 0 Then Return UpdateinBook(BookName, fields, Nothing, CInt(Client.ClaveCliente), BookEngine.ConnectionString)
            Return InsertinBook(BookName, fields, Nothing, BookEngine.ConnectionString)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Partial Public Class CLS_OperacionBAL
        ''' <summary>
        ''' A new operation (Id 0) is added to its book; one with an Id is written again under the
        ''' same num_doc. Returns the num_doc.
        ''' </summary>
        Public Function Save(Operacion As CLS_OperacionInfo) As Integer
            If Operacion.BookId = 0 Then Operacion.BookId = Operacion.Serie.BookId
            If Operacion.Id = 0 Then Return OperacionStore.Save(Operacion.BookId, Operacion)
            Dim book = New CLS_Book().GetBook(Operacion.BookId)
            BookEngine.Query($"DELETE FROM {book.DetailTableName} WHERE num_doc = @n; DELETE FROM {book.HeaderTableName} WHERE num_doc = @n", Params("@n", Operacion.Id))
            Dim saved = OperacionStore.Save(Operacion.BookId, Operacion)
            BookEngine.Query($"UPDATE {book.HeaderTableName} SET num_doc = @n WHERE num_doc = @s; UPDATE {book.DetailTableName} SET num_doc = @n WHERE num_doc = @s", Params("@n", Operacion.Id, "@s", saved))
            Return Operacion.Id
        End Function

        ''' <summary>
        ''' The newest live operation of the serie's book with the operation's control number.
        ''' </summary>
        Public Function GetOperacionByNumeroControl(Serie As CLS_SerieInfo, Operacion As CLS_OperacionInfo) As CLS_OperacionInfo
            Dim found = BookEngine.Query($"SELECT num_doc FROM {New CLS_Book().GetBook(Serie.BookId).HeaderTableName} WHERE NoControl = @c AND num_doc > 0 ORDER BY num_doc DESC", Params("@c", Operacion.NumeroControl))
            Return If(found.Rows.Count = 0, Nothing, OperacionStore.Load(Serie.BookId, CInt(found.Rows(0)(0))))
        End Function

        Public Function GetOperacionByComprobante(Serie As CLS_SerieInfo, BookId As Integer, Id As Integer) As CLS_OperacionInfo
            Return OperacionStore.Load(BookId, Id)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_ComprobanteBAL
        Public Function GetComprobante(Comprobante As CLS_ComprobanteInfo) As CLS_ComprobanteInfo
            Return BookEngine.Find(Of CLS_ComprobanteInfo)("Comprobantes", "Id = @id", Params("@id", Comprobante.Id)).FirstOrDefault
        End Function

        ''' <summary>
        ''' The comprobante of the newest live, stamped and not cancelled operation of the serie with
        ''' that control number; Nothing when there is none.
        ''' </summary>
        Public Function GetComprobanteByNoControl(Serie As String, NoControl As String) As CLS_ComprobanteInfo
            Dim serieInfo = New DataLayer.CLS_SerieDAO().GetSerieBySerie(Serie)
            If serieInfo Is Nothing Then Return Nothing
            Dim found = BookEngine.Query($"SELECT ComprobanteId FROM {New CLS_Book().GetBook(serieInfo.BookId).HeaderTableName} WHERE NoControl = @c AND num_doc > 0 AND IsGenerated = 1 AND ifnull(IsCancelled, 0) = 0 ORDER BY num_doc DESC", Params("@c", NoControl))
            Return If(found.Rows.Count = 0, Nothing, GetComprobante(New CLS_ComprobanteInfo With {.Id = CInt(found.Rows(0)(0))}))
        End Function

        ''' <summary>
        ''' Cancels in the system and, through the stand-in of the PAC, at the SAT: the comprobante and
        ''' its operation are marked cancelled. 1 when done, -1 when there is no comprobante.
        ''' </summary>
        Public Function CancelaComprobante(comprobante As CLS_ComprobanteInfo, cancelReason As String) As Integer
            If comprobante Is Nothing Then Return -1
            comprobante.IsCancelled = True
            comprobante.isCancelledSAT = True
            SetStatusCancelled(comprobante)
            BookEngine.Query($"UPDATE {New CLS_Book().GetBook(comprobante.OperationBookId).HeaderTableName} SET IsCancelled = 1 WHERE num_doc = @n", Params("@n", comprobante.OperationId))
            Return 1
        End Function
        Public Function CancelaComprobante(comprobante As CLS_ComprobanteInfo, p2 As Boolean, p3 As Object, p4 As Boolean) As Integer
            Return CancelaComprobante(comprobante, "02")
        End Function

        ''' <summary>
        ''' Sends again to the SAT (stand-in) a comprobante already cancelled in the system.
        ''' </summary>
        Public Function CancelaCFDIRetry(comprobante As CLS_ComprobanteInfo, cancelReason As String, replaceId As String, retrieveCFDI As Boolean) As Integer
            comprobante.isCancelledSAT = True
            SetStatusCancelled(comprobante)
            Return 1
        End Function

        Public Sub SetStatusCancelled(Comprobante As CLS_ComprobanteInfo)
            BookEngine.Query("UPDATE Comprobantes SET IsCancelled = @c, isCancelledSAT = @s, IsCancelledInGuardata = @g WHERE Id = @id",
                             Params("@c", Comprobante.IsCancelled, "@s", Comprobante.isCancelledSAT, "@g", Comprobante.IsCancelledInGuardata, "@id", Comprobante.Id))
        End Sub
    End Class

    Public Class CLS_GeneralConfigBAL
        Public Function LoadGeneralConfiguracion() As CLS_GeneralConfigInfo
            Return BookEngine.Find(Of CLS_GeneralConfigInfo)("ConfiguracionGeneral", "1 = 1", Nothing).FirstOrDefault
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.Business
    Public Class CLS_CFDIClaveUnidadBAL
        Public Function GetNombre(ClaveUnidad As String) As String
            Return BookEngine.Query("SELECT Nombre FROM CFDIClaveUnidad WHERE Clave = @c", Params("@c", ClaveUnidad)).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).FirstOrDefault
        End Function
    End Class

    Public Class CLS_CFDIMonedaBAL
        Public Function GetMonedas() As List(Of CLS_CFDIMonedaInfo)
            Return BookEngine.Find(Of CLS_CFDIMonedaInfo)("Monedas", "1 = 1", Nothing)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Complementos
    ''' <summary>
    ''' A payment complement is an operation of the serie PAG, stamped as any other, and a row of
    ''' Pagos with its related documents in PagosDocumentos.
    ''' </summary>
    Public Class CLS_RecepcionPagosBAL
        Public Const SeriePagos As String = "PAG"

        ''' <summary>
        ''' A new, unsaved operation of the serie PAG for the receptor, as a payment CFDI is: control
        ''' number NumOperacion, currency XXX and one line "Pago" of value 0.
        ''' </summary>
        Public Function CreateOperacionPago(CodigoPostal As String, Rfc As String, RazonSocial As String, ResidenciaFiscal As String, NumRegIdTrib As String, p6 As String, NumOperacion As String) As CLS_OperacionInfo
            Dim serie = New DataLayer.CLS_SerieDAO().GetSerieBySerie(SeriePagos)
            Dim operacion As New CLS_OperacionInfo With {.Serie = serie, .BookId = serie.BookId, .FechaFactura = Now, .InvoiceDate = Now, .Moneda = "XXX", .Paridad = 1,
                .UsoCFDI = "CP01", .NumeroControl = NumOperacion, .NumeroOrden = NumOperacion, .ResidenciaFiscal = ResidenciaFiscal, .NumRegIdTrib = NumRegIdTrib,
                .TipoComprobante = New CLS_TipoComprobanteBAL().GetTipoComprobante(serie.OperationType)}
            operacion.Receptor.Rfc = Rfc
            operacion.Receptor.RazonSocial = RazonSocial
            operacion.Receptor.NombreComercial = RazonSocial
            operacion.ExpedidoEn.CodigoPostal = CodigoPostal
            operacion.Detalle.Add(New CLS_OperacionDetalleInfo With {.Cantidad = 1, .Descripcion = "Pago", .ClaveProdServ = "84111506", .ClaveUnidad = "ACT", .ObjetoImp = "01"})
            Return operacion
        End Function

        ''' <summary>
        ''' The complement that the stamping adds; the stand-in stamps no XML, so it is the payments.
        ''' </summary>
        Public Function ConvertPagotoCFDPago(Pagos As List(Of CLS_Pago)) As Object
            Return Pagos
        End Function

        ''' <summary>
        ''' Saves the payment operation when it is new and stamps it; the operation takes its folio,
        ''' UUID and comprobante.
        ''' </summary>
        Public Function CreateCfdWithLorvavexLibrary2(Operacion As CLS_OperacionInfo, Pago As Object) As CLS_ComprobanteInfo
            Dim operacionBAL As New CLS_OperacionBAL
            If Operacion.Id = 0 Then Operacion.Id = operacionBAL.Save(Operacion)
            Dim comprobante = operacionBAL.CreateCfdWithLorvavexLibrary2(Operacion, Nothing)
            With Operacion
                .IsGenerated = True
                .FolioSerie = comprobante.FolioSeries
                .FolioNumber = comprobante.FolioNumber
                .UUID = comprobante.UUID
                .CfdId = comprobante.Id
                .CfdBookId = comprobante.ComprobanteBookId
            End With
            Return comprobante
        End Function

        ''' <summary>
        ''' Keeps the payments and their related documents; returns the first payment's Id.
        ''' </summary>
        Public Function Save(Pagos As List(Of CLS_Pago)) As Integer
            For Each pago In Pagos
                pago.Id = BookEngine.SaveObject("Pagos", pago)
                For Each docto In pago.Documentos
                    docto.Id = BookEngine.SaveObject("PagosDocumentos", docto)
                    BookEngine.Query("UPDATE PagosDocumentos SET PagoId = @p WHERE Id = @d", Params("@p", pago.Id, "@d", docto.Id))
                Next
            Next
            Return Pagos(0).Id
        End Function

        Public Sub UpdatePagoGen(PagoId As Integer, ComprobanteId As Integer, ComprobanteBookId As Integer, opId As Integer)
            BookEngine.Query("UPDATE Pagos SET ComprobanteId = @c, ComprobanteBookId = @b, OperacionId = @o WHERE Id = @id", Params("@c", ComprobanteId, "@b", ComprobanteBookId, "@o", opId, "@id", PagoId))
        End Sub

        ''' <summary>
        ''' Mails the payment's comprobante: efacturas.exe prints and sends it.
        ''' </summary>
        Public Sub EnvioCorreoPago(PagoId As Integer, Email As String, p3 As Boolean, p4 As Boolean, p5 As Boolean)
            Dim comprobanteBAL As New CLS_ComprobanteBAL
            Dim comprobante = comprobanteBAL.GetComprobante(New CLS_ComprobanteInfo With {.Id = CInt(BookEngine.Query("SELECT ComprobanteId FROM Pagos WHERE Id = @id", Params("@id", PagoId)).Rows(0)(0))})
            comprobante.Email = Email
            comprobanteBAL.PrintAndSendByMail(comprobante, True, True)
        End Sub
    End Class
End Namespace
