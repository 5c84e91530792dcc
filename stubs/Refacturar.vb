' Stand-in for the Facturak members that the re-invoice job calls: the comprobante kept by the
' stamping stand-in, and the SAT status service (no network: it answers from the comprobantes kept
' here).
Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_ComprobanteBAL
        Public Function GetComprobanteByBookIdNum_Doc(ComprobanteId As Integer, ComprobanteBookId As Integer) As CLS_ComprobanteInfo
            Return BookEngine.Find(Of CLS_ComprobanteInfo)("Comprobantes", "Id = @id AND ComprobanteBookId = @b", Params("@id", ComprobanteId, "@b", ComprobanteBookId)).FirstOrDefault
        End Function

        ''' <summary>
        ''' Nothing for a CFDI that was not issued (no comprobante with that UUID, issuer and
        ''' receptor); NoSeCancela while a live document of a serie relates to it
        ''' (UUIDCFDIRelacionado); otherwise cancellable.
        ''' </summary>
        Public Shared Function GetCfdiStatus(EmisorRfc As String, ReceptorRfc As String, Total As Decimal, UUID As String) As CLS_CfdiStatusInfo
            If BookEngine.Query("SELECT Id FROM Comprobantes WHERE UUID = @u AND EmisorRFC = @e AND ReceptorRfc = @r", Params("@u", UUID, "@e", EmisorRfc, "@r", ReceptorRfc)).Rows.Count = 0 Then Return Nothing
            Dim related = New CLS_SerieBAL().GetSeries().Select(Function(s) New CLS_Book().GetBook(s.BookId).HeaderTableName).Distinct.Any(
                Function(t) BookEngine.Query($"SELECT num_doc FROM {t} WHERE UUIDCFDIRelacionado = @u AND IsGenerated = 1 AND ifnull(IsCancelled,0) = 0", Params("@u", UUID)).Rows.Count > 0)
            Return New CLS_CfdiStatusInfo With {.EsCancelable = If(related, CLS_ComprobanteInfo.eEsCancelable.NoSeCancela.ToString, "CancelableSinAceptacion")}
        End Function
    End Class
End Namespace
