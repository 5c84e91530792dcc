Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Garberex.DataLayer

''' <summary>
''' Tests the global invoices built from unbilled source rows: parking tickets through
''' CLS_BoletosDAL, reception folios through CLS_RecepcionDAL, and food and beverage checks through
''' CLS_ConsumosAYBDAL. Each test starts on a new database on which CHK has run, and seeds source
''' rows with raw SQL through Query. It then calls GeneraFacturaGlobal and reads the new header and
''' its lines back. The returned id is the header's num_doc, and each billed source row is stamped
''' with that id. A second "ALL" call is expected to return 0 once nothing unbilled is left. The BAL
''' test checks that a failed pre-invoice surfaces as an exception.
''' </summary>
Public Class FacturaGlobalTests
    ''' <summary>
    ''' Inserts one ticket that is not yet billed (IsFacturado 0). Only num_doc, IdBoleto and
    ''' ImporteaPagar vary; the other columns get fixed filler so the row satisfies the table.
    ''' </summary>
    Private Shared Sub AddTicket(NumDoc As Integer, IdBoleto As Integer, Importe As Decimal)
        Query($"insert into Garberex_BoletosENC (num_doc, IdBoleto, IdPensionado, FechaEntrada, Placas, FechaSalida, HorasEstancia, HorasPagadas, HorasPorCobrar, IdSello, Tarifa, Descuento, ImporteaPagar, IdBoletoStatus, ImportePorCobrar, IdBoletoTipo, FechaSalidaReal, IsFacturado)
               values ({NumDoc}, {IdBoleto}, 1, '2026-12-15', 'ABC', '2026-12-15', 1, 1, 0, 0, 0, 0, {Importe}, 0, 0, 0, '2026-12-15', 0)")
    End Sub

    <Fact>
    Public Sub FgbSavesOnePreInvoiceForTheListedTicketsAndMarksThem()
        TestDatabase.Checked()
        AddTicket(1, 501, 116)
        AddTicket(2, 502, 58)
        AddTicket(3, 503, 232)
        ' Ticket 3 gets a nonzero IsFacturado, so it counts as billed. It must keep 99 and get no
        ' line, even though "3" is in the list.
        Query("update Garberex_BoletosENC set IsFacturado = 99 where num_doc = 3")
        ' The list is cleaned: only items that are numbers count. Ticket 3 is already billed.
        Dim id = New CLS_BoletosDAL().GeneraFacturaGlobal("1, x3,2 ,abc,3")
        Dim header = Query($"select * from dbENC4 where num_doc = {id}").Rows(0)
        ' ImporteaPagar carries the IVA: 116 at 16% is 100 + 16.
        Assert.Equal({150D, 24D, 174D}, {CDec(header("TOT_Importe")), CDec(header("IvaCalculado")), CDec(header("TotalAPagar"))})
        Assert.Equal("XAXX010101000", header("RFC"))
        ' One line per billed ticket, in list order, with the amount net of IVA and the ticket's
        ' IdBoleto in ExtraNumericoDET10. The entries "x3" and "abc" yield nothing, and "2 " with
        ' its space still counts.
        Assert.Equal({"100|16|501", "50|8|502"}, Query($"select Importe || '|' || IvaImporteDET || '|' || ExtraNumericoDET10 from dbDET4 where num_doc = {id} order by IdDet").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        ' Billed tickets carry the header's num_doc in IsFacturado, while the already billed
        ' ticket keeps its 99.
        Assert.Equal({CDec(id), CDec(id), 99D}, Query("select IsFacturado from Garberex_BoletosENC order by num_doc").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray)
    End Sub

    <Fact>
    Public Sub FgbAllStampsTheUnbilledTicketsOnceAndThenFindsNothing()
        TestDatabase.Checked()
        AddTicket(1, 501, 116)
        ' IsFacturado is left out of this insert, so "ALL" must also pick up a ticket whose flag
        ' is empty.
        Query("insert into Garberex_BoletosENC (num_doc, IdBoleto, ImporteaPagar, IdPensionado, FechaEntrada, FechaSalida, HorasEstancia, HorasPagadas, HorasPorCobrar, IdSello, Tarifa, Descuento, IdBoletoStatus, ImportePorCobrar, IdBoletoTipo, FechaSalidaReal)
               values (2, 502, 116, 1, '2026-12-15', '2026-12-15', 1, 1, 0, 0, 0, 0, 0, 0, 0, '2026-12-15')")
        Dim dal As New CLS_BoletosDAL
        Dim id = dal.GeneraFacturaGlobal("ALL")
        Dim header = Query($"select IsGenerated, FolioSerie, FolioNumber, UUID from dbENC4 where num_doc = {id}").Rows(0)
        ' The header is stamped on serie EST as folio 1. Scalar reads the first row, so the UUID
        ' check relies on this being the only comprobante.
        Assert.Equal({"True", "EST", "1"}, {header(0).ToString, header(1).ToString, header(2).ToString})
        Assert.Equal(header("UUID"), Scalar("select UUID from Comprobantes"))
        ' A ticket whose IsFacturado is empty is billed and marked like the others.
        Assert.Equal(0L, Scalar("select count(*) from Garberex_BoletosENC where ifnull(IsFacturado,0) = 0"))
        ' Using folio 1 leaves the serie's next folio at 2.
        Assert.Equal(2L, Scalar("select nextFolio from dbENC100 where Series = 'EST'"))
        Assert.Contains("Se genero la factura Global de Estacionamiento: EST-1", Query("select Mensaje from Garberex_BitacoraENC").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ' Every ticket is now stamped, so a second "ALL" finds nothing and returns 0.
        Assert.Equal(0, dal.GeneraFacturaGlobal("ALL"))
    End Sub

    <Fact>
    Public Sub DelbHidesTheListedTicketsAndRefusesAListWithNoNumber()
        TestDatabase.Checked()
        AddTicket(3, 503, 116)
        Dim dal As New CLS_BoletosDAL
        ' Deleting hides the listed ticket by negating its num_doc, so 3 becomes -3.
        dal.EliminarFacturaGlobal("3")
        Assert.Equal(-3L, Scalar("select num_doc from Garberex_BoletosENC"))
        ' A list in which no entry is a number is refused with an exception rather than ignored.
        Assert.ThrowsAny(Of Exception)(Function() dal.EliminarFacturaGlobal("abc"))
    End Sub

    <Fact>
    Public Sub FgrMakesOneInvoicePerRfcFromItsFolios()
        TestDatabase.Checked()
        ' The folio table is looked up from the book named Garberex_FGRecepcion rather than
        ' written in.
        Dim fg = Scalar("select HeaderTableName from eBooks where des_bloq = 'Garberex_FGRecepcion'").ToString
        ' Two folios share one RFC and a third has another, so the RFC filter can be seen to
        ' exclude folio 3.
        Query($"insert into {fg} (num_doc, NoDeOrden, RFC, TOT_Importe, IvaCalculado, ISHImporte, TotalAPagar, FormaDePago, Moneda, numIVA) values
               (1, 'H1001', 'XAXX010101000', 1000, 160, 30, 1190, '04', 'MXN', 16), (2, 'H1002', 'XAXX010101000', 500, 80, 15, 595, '01', 'MXN', 16),
               (3, 'H2001', 'XEXX010101000', 200, 32, 6, 238, '01', 'MXN', 16)")
        Dim dal As New CLS_RecepcionDAL
        Dim id = dal.GeneraFacturaGlobal("ALL", False, "XAXX010101000")
        Dim header = Query($"select TOT_Importe, IvaCalculado, ISHImporte, TotalAPagar, FormaDePago from dbENC3 where num_doc = {id}").Rows(0)
        ' Folios 1 and 2 are summed: 1000 + 500 = 1500, 160 + 80 = 240, 30 + 15 = 45 and 1190 +
        ' 595 = 1785. FormaDePago is folio 1's "04", although folio 2 has "01".
        Assert.Equal({"1500", "240", "45", "1785", "04"}, header.ItemArray.Select(Function(v) v.ToString).ToArray)
        Assert.Equal({CDec(id), CDec(id)}, Query($"select ExtraNumerico10 from {fg} where RFC = 'XAXX010101000'").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray)
        ' The folio with the other RFC is left unstamped (NULL).
        Assert.True(IsDBNull(Scalar($"select ExtraNumerico10 from {fg} where RFC = 'XEXX010101000'")))
        Assert.Equal(0, dal.GeneraFacturaGlobal("ALL", False, "XAXX010101000"))

        ' A list keeps the invoice of a folio already billed; an order number with no digits gives
        ' the line 0, and a numeric one stays whole.
        Query($"insert into {fg} (num_doc, NoDeOrden, RFC, TOT_Importe, TotalAPagar, FormaDePago, Moneda, numIVA) values (4, '', 'XAXX010101000', 100, 116, '01', 'MXN', 16), (5, '2002', 'XAXX010101000', 100, 116, '01', 'MXN', 16)")
        ' A list with an empty RFC: folio 1, already billed, is listed again with new folios 4 and
        ' 5.
        Dim listed = dal.GeneraFacturaGlobal("1,4,5", False, "")
        Assert.Equal({CDec(id), CDec(listed), CDec(listed)}, Query($"select ExtraNumerico10 from {fg} where num_doc in (1, 4, 5) order by num_doc").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray)
        ' One line per new folio: order '' becomes 0 and '2002' becomes 2002. Folio 1 adds no
        ' line.
        Assert.Equal({0D, 2002D}, Query($"select ExtraNumericoDET10 from dbDET3 where num_doc = {listed} order by IdDet").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray)
        ' The general-public report marks a folio whose order number stands on a line of the stamped invoice, and leaves it out.
        Query($"insert into {fg} (num_doc, NoDeOrden, RFC, TOT_Importe, TotalAPagar) values (6, 'H1002', 'XAXX010101000', 500, 595)")
        ' Folios 1, 2, 4 and 5 are billed, so folio 3 is the only row left once folio 6 is
        ' excluded.
        Assert.Equal({"3"}, Query("EXEC Garberex_spFacturasPG").Rows.Cast(Of DataRow).Select(Function(r) r("num_doc").ToString).ToArray)
        ' Running the report itself writes the stamped invoice's id into folio 6.
        Assert.Equal(CDec(id), CDec(Scalar($"select ExtraNumerico10 from {fg} where num_doc = 6")))
    End Sub

    <Fact>
    Public Sub FgcBillsOnlyTheChecksOfTheEntrysCentre()
        TestDatabase.Checked()
        ' Two unbilled checks at different centres, REST and BAR, so the centre filter can be
        ' seen.
        Query("insert into Garberex_ConsumosENC (num_doc, IdCheque, CentroConsumo, Turno, Sub_Total, Impuesto, ImporteaPagar, Propina, Fecha, IsFacturado, BookID) values
               (1, 9001, 'REST', '1', 232, 32, 252, 20, '2026-12-15', 0, 0), (2, 9002, 'BAR', '1', 116, 16, 116, 0, '2026-12-15', 0, 0)")
        Dim config = New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL().LoadGeneralConfiguracion()
        ' The centre "REST-AYB" selects only the REST check.
        Dim id = New CLS_ConsumosAYBDAL().GeneraFacturaGlobal("ALL", config, "REST-AYB")
        ' The header takes check 1's figures alone, and its tip of 20 lands in ExtraNumerico1.
        Assert.Equal({"200", "32", "20"}, Query($"select TOT_Importe, IvaCalculado, ExtraNumerico1 from dbENC5 where num_doc = {id}").Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray)
        ' The billed check is stamped with the header's num_doc and book 5, matching the dbENC5
        ' header. The BAR check keeps 0|0.
        Assert.Equal({$"{id}|5", "0|0"}, Query("select IsFacturado || '|' || BookID from Garberex_ConsumosENC order by num_doc").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        ' A list keeps the invoice of a check already billed.
        Query("insert into Garberex_ConsumosENC (num_doc, IdCheque, CentroConsumo, Turno, Sub_Total, Impuesto, ImporteaPagar, Propina, Fecha, IsFacturado, BookID) values (3, 9003, 'REST', '1', 116, 16, 116, 0, '2026-12-15', 0, 0)")
        ' Check 1 is already billed and is listed again with the new check 3.
        Dim listed = New CLS_ConsumosAYBDAL().GeneraFacturaGlobal("1,3", config, "REST-AYB")
        Assert.Equal({CDec(id), CDec(listed)}, Query("select IsFacturado from Garberex_ConsumosENC where num_doc in (1, 3) order by num_doc").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray)
    End Sub

    <Fact>
    Public Sub FgbAndFgcReportAPreInvoiceThatFails()
        TestDatabase.Checked()
        ' A list with no number makes the BAL throw instead of returning quietly.
        Assert.ThrowsAny(Of Exception)(Sub() Call New CLS_BoletosBAL(False).GeneraFacturaGlobal("abc"))
        ' Without SerieConsumos, the consumos pre-invoice cannot be made and the BAL must throw.
        Query("update dbENC305 set SerieConsumos = NULL")
        Assert.ThrowsAny(Of Exception)(Sub() Call New CLS_ConsumosAYBBAL().GeneraFacturaGlobal("ALL", True))
    End Sub
End Class
