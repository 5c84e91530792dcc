Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Garberex.DataLayer

''' <summary>
''' REFACTURAR, below the BAL's dialogs: issued documents 5 (three lines) and 6 (one line) of the
''' serie NC (book 6), each with its comprobante.
''' </summary>
Public Class RefacturarTests
    ''' <summary>
    ''' Order ORD'6 has its quote doubled inside the SQL literal, and the grouped test expects it
    ''' back as ORD'6.
    ''' </summary>
    Private Shared Sub IssuedDocuments()
        TestDatabase.Checked()
        Query("INSERT INTO Comprobantes (Id, ComprobanteBookId, UUID, Total, EmisorRFC, ReceptorRfc) VALUES (1, 200, 'U5', 1340, 'HGA010101AB1', 'CLI010101AAA'), (2, 200, 'U6', 580, 'HGA010101AB1', 'CLI010101AAA');" &
              "INSERT INTO dbENC6 (CVE_ENC, num_doc, Moneda, RFC, numIVA, NoControl, NoDeOrden, IsGenerated, FolioSerie, FolioNumber, ComprobanteId, ComprobanteBookId, ExtraNumerico10) VALUES " &
              "(5, 5, 'PESOS', 'CLI010101AAA', 16, 'ORD5', 'ORD5', 1, 'NC', 10, 1, 200, 0), (6, 6, 'PESOS', 'CLI010101AAA', 16, 'ORD''6', 'ORD''6', 1, 'NC', 11, 2, 200, 0);" &
              "INSERT INTO dbDET6 (IdDet, CVE_ENC, num_doc, ClaveProducto, Codigo, Descripcion, ValorUnitario, Importe, ClaveProdServ, ClaveUnidad, ExtraNumericoDET2, ExtraNumericoDET3, ExtraNumericoDET10) VALUES " &
              "(11, 5, 5, 'HOSP', 'HOSP', 'Hospedaje', 800, 800, '90111800', 'E48', 0, 30, 1001), (12, 5, 5, 'EST', 'EST', 'Estacionamiento', 200, 200, '78111807', 'H87', 100, 0, 1002)," &
              "(13, 5, 5, '3344', '3344', 'Venta', 50, 50, '01010101', 'H87', 0, 0, 1003), (14, 6, 6, 'AYB', 'AYB', 'Cena', 500, 500, '90101501', 'ACT', 0, 0, 2001)")
    End Sub

    Private Shared Function Rows(Sql As String) As String()
        ' Joins each row's values with "|" so whole rows compare as strings.
        Return Query(Sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray
    End Function

    ''' <summary>
    ''' What the re-invoice report offers: num_doc|iddetalle.
    ''' </summary>
    Private Shared Function Offered() As String()
        ' The report lists a whole document as iddetalle 0 and each line by its IdDet.
        Return Query("EXEC Garberex_Refacturar ''").Rows.Cast(Of DataRow).Select(Function(r) $"{r("num_doc")}|{r("iddetalle")}").ToArray
    End Function

    <Fact>
    Public Sub ADocumentIsCopiedIntoAPreInvoiceAndMarked()
        IssuedDocuments()
        ' The arguments are document 5, book 6 and line "0", meaning the whole document.
        Dim doc = New CLS_BasicReportsDAL().GeneraRefactura("5", "6", "0")

        Assert.Equal(7, doc)
        Assert.Equal({"ORD5|-5|1050|168|30|100|1348|RFacturacion|MXN|False|G03"},
                     Rows("select NoDeOrden, ExtraNumerico8, TOT_Importe, IvaCalculado, ISHImporte, ExtraNumerico1, TotalAPagar, Observaciones9, Moneda, IsGenerated, UsoCFDI from dbENC6 where num_doc = 7"))
        ' Each line keeps its own keys; a "VENTA" line of a serie without a label becomes CONSUMO (ALI, keys from the catalogue).
        Assert.Equal({"HOSP|Hospedaje|90111800|E48|Unidad de servicio|928", "EST|Estacionamiento|78111807|H87|Pieza|232", "ALI|CONSUMO - 3344|90101501|E48|Unidad de servicio|58"},
                     Rows("select Codigo, Descripcion, ClaveProdServ, ClaveUnidad, Medida, ValorConIVA from dbDET6 where num_doc = 7 order by IdDet"))
        ' The source gets an X before NoControl and NoDeOrden, and points at document 7 in
        ' ExtraNumerico7.
        Assert.Equal({"XORD5|XORD5|7"}, Rows("select NoControl, NoDeOrden, ExtraNumerico7 from dbENC6 where num_doc = 5"))
        ' The re-invoice report no longer offers document 5 nor its lines.
        Assert.Equal({"6|0", "6|14"}, Offered())
    End Sub

    <Fact>
    Public Sub GroupedDocumentsShareOneOrderAndLabelEachLineWithItsOrder()
        IssuedDocuments()
        Dim doc = New CLS_BasicReportsDAL().GeneraRefactura("5,6", "6,6", "0,0")

        ' The shared order is Grupo, 14 digits and the serie NC. The total is 1050 + 500 = 1550.
        Assert.Matches("^Grupo\d{14}NC\|5\|1550$", Rows($"select NoDeOrden, ExtraNumerico8, TOT_Importe from dbENC6 where num_doc = {doc}").Single)
        Assert.Equal({"ORD5 - Hospedaje", "ORD5 - Servicio de estacionamiento", "ORD5 - ", "ORD'6 - Consumo de alimentos y bebidas"}, Rows($"select Descripcion from dbDET6 where num_doc = {doc} order by IdDet"))
        ' Both sources are marked with the one new document.
        Assert.Equal({$"XORD5|{doc}", $"XORD'6|{doc}"}, Rows("select NoDeOrden, ExtraNumerico7 from dbENC6 where num_doc in (5, 6) order by num_doc"))
    End Sub

    <Fact>
    Public Sub ASingleLineIsCopiedAloneAndMarkedOnItsLine()
        IssuedDocuments()
        Dim doc = New CLS_BasicReportsDAL().GeneraRefactura("5", "6", "12")

        ' A single line takes its ExtraNumericoDET10, 1002, as order and control, and its own 200
        ' as the total.
        Assert.Equal({"1002|1002|5|200"}, Rows($"select NoDeOrden, NoControl, ExtraNumerico8, TOT_Importe from dbENC6 where num_doc = {doc}"))
        Assert.Equal({"EST"}, Rows($"select Codigo from dbDET6 where num_doc = {doc}"))
        ' The copied line is marked on the line itself: DET7 gets the new document, and DET10 goes
        ' from 1002 to 991002.
        Assert.Equal({$"{doc}|991002"}, Rows("select ExtraNumericoDET7, ExtraNumericoDET10 from dbDET6 where IdDet = 12"))
        ' The source header stays unmarked.
        Assert.Equal({"ORD5|"}, Rows("select NoDeOrden, ExtraNumerico7 from dbENC6 where num_doc = 5"))
        ' The report offers neither the line nor its whole document again.
        Assert.Equal({"5|11", "5|13", "6|0", "6|14"}, Offered())
    End Sub

    <Fact>
    Public Sub TheCancelCheckTakesSeveralDocuments()
        IssuedDocuments()
        ' With the fourth argument True, the two-document call still yields document 7.
        Assert.Equal(7, New CLS_BasicReportsDAL().GeneraRefactura("5,6", "6,6", "0,0", True))
    End Sub
End Class
