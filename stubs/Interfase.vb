' Stand-in for the Facturak invoicing library's hotel folio import (CLS_GalbedexOnQBAL.ImportXML)
' and its queue of stamped comprobantes waiting to be mailed (CLS_ComprobanteBAL): a folio becomes
' a pre-invoice of its serie's book; the comprobantes are the rows of the table Comprobantes.
Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
    Partial Public Class CLS_GalbedexOnQBAL
        ''' <summary>
        ''' The folio (EFACTURA_HEADER, TRANS) becomes a pre-invoice of the configured serie's book
        ''' (SerieCXC when a line is DIRECT BILL), keyed by NoDeOrden = file-name part 5 &amp;
        ''' confirmation_num &amp; "0" &amp; room_id and Observaciones10 = part 5; each line but the
        ''' payments is one of its lines. A folio that can't be imported goes to the error folder.
        ''' </summary>
        Public Sub ImportXML(File As FileInfo, Config As CLS_GalbedexOnQInfo)
            Try
                Dim folio As New DataSet
                folio.ReadXml(File.FullName, XmlReadMode.InferTypedSchema)
                Dim header = folio.Tables("EFACTURA_HEADER").Rows(0)
                Dim lines = folio.Tables("TRANS").Rows.Cast(Of DataRow).ToList
                Dim parts = File.Name.Split("_"c)
                Dim text = Function(name As String) If(header.Table.Columns.Contains(name), header(name).ToString.Trim, "")
                Dim operacion As New CLS_OperacionInfo With {
                    .FechaFactura = Now, .Moneda = text("Currency_Code"), .Paridad = 1, .UsoCFDI = text("usoCfdi"), .TasaIva = CDec(Config.IVA), .ISHPorciento = CDec(Config.ISH),
                    .NumeroOrden = parts(5) & text("confirmation_num") & "0" & text("room_id"), .Observaciones10 = parts(5), .Observaciones9 = parts(6).Split("."c)(0),
                    .Observaciones2 = (text("guest_lastname") & " " & text("guest_firstname")).Trim, .Observaciones3 = text("room_id"),
                    .Observaciones4 = text("arrival_date"), .Observaciones5 = text("departure_date"), .Sucursal = New CLS_SucursalDAO().GetSucursal(1)}
                operacion.NumeroControl = operacion.NumeroOrden
                operacion.Receptor.Rfc = If(text("RFC") = "", "XAXX010101000", text("RFC"))
                operacion.Receptor.RazonSocial = operacion.Observaciones2
                operacion.Receptor.Email = text("guest_email")
                For Each line In lines.Where(Function(r) r("entry_type").ToString.Trim.ToUpper <> "PAYMNT")
                    Dim amount = CDec(line("ledger_entry_amount"))
                    operacion.Detalle.Add(New CLS_OperacionDetalleInfo With {.Cantidad = 1, .Descripcion = line("trans_desc").ToString.Trim, .ValorUnitario = amount, .Importe = amount, .Observaciones = line("bus_date").ToString})
                    operacion.Subtotal += amount
                Next
                operacion.TotalImporte = operacion.Subtotal
                Dim serie = If(lines.Any(Function(r) r("trans_desc").ToString.Trim = "DIRECT BILL"), Config.SerieCXC, Config.Serie)
                OperacionStore.Save(New CLS_SerieBAL().GetSeriesBySerie(serie).BookId, operacion)
            Catch ex As Exception
                CoreException.CoreException_MoverArchivosImportacion_AError(File.Name, LORVAVEX.PROCNASA.Funciones.mod_path_(Config.DirectorioDeSalida) & "error")
                Throw New CoreException(ex.Message, String.Format("ErrorImportacion: {0}: {1}", File.Name, ex.Message))
            End Try
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_ComprobanteBAL
        ''' <summary>
        ''' The comprobantes not yet sent nor cancelled: num_doc, BookId, FolioSeries, Email.
        ''' </summary>
        Public Function GetComprobantesPendientesEnvioTableSS() As DataTable
            Return BookEngine.Query("SELECT Id AS num_doc, ComprobanteBookId AS BookId, FolioSeries, Email FROM Comprobantes WHERE ifnull(IsSent, 0) = 0 AND ifnull(IsCancelled, 0) = 0 ORDER BY Id")
        End Function

        Public Sub SetStatusEnvio(Comprobante As CLS_ComprobanteInfo)
            BookEngine.Query("UPDATE Comprobantes SET IsSent = @s WHERE Id = @id AND ComprobanteBookId = @b", Params("@s", Comprobante.IsSent, "@id", Comprobante.Id, "@b", Comprobante.ComprobanteBookId))
        End Sub
    End Class
End Namespace
