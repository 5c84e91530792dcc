Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Garberex.DataLayer

''' <summary>
''' PROCESS CONSUMO: the point-of-sale TXT files (invoices, notes, cancellations, payments).
''' </summary>
Public Class ConsumosTests
    ''' <summary>
    ''' The program folder the tests run from; the inbox and every Salida folder are resolved under
    ''' it.
    ''' </summary>
    Private ReadOnly Folder As String = TestDatabase.ProgramFolder()
    Private ReadOnly Inbox As String = Path.Combine(Folder, "Interfaz", "Consumos")
    ''' <summary>
    ''' One data-layer instance shared by the tests that call ImportTXT and ImportPagoTXT directly,
    ''' without the business layer choosing which files to read.
    ''' </summary>
    Private ReadOnly Dal As New CLS_ConsumosAYBDAL

    ''' <summary>
    ''' A new database after CHK, run from the program's folder; the POS files come from the seed's
    ''' relative folders, Interfaz/Consumos, are filed under Interfaz/Salida, and centres 01, 02 and
    ''' CXC bill in the series A, AYB and CXC.
    ''' </summary>
    Public Sub New()
        TestDatabase.Checked()
        ' The log table is prepared here so that tests can count logged messages, such as the
        ' licence message in the cancellation test.
        InitMessageLogTable()
        Directory.CreateDirectory(Inbox)
        ' Centres map to series as comma-separated "centre-serie" pairs. In these tests series A
        ' lands in dbENC1, AYB in dbENC5 and CXC in dbENC2. For example, a file of centre 02 is
        ' billed in AYB and is found in dbENC5.
        BookEngine.Query("UPDATE dbENC305 SET SerieConsumos = @s", BookEngine.Params("@s", "01-A,02-AYB,CXC-CXC"))
    End Sub

    Private Function Write(Name As String, ParamArray Lines() As String) As FileInfo
        Dim file = Path.Combine(Inbox, Name)
        ' Each array element becomes one line of the file, either a "KEY:value" line or a
        ' pipe-separated detail row.
        IO.File.WriteAllLines(file, Lines)
        Return New FileInfo(file)
    End Function

    ''' <summary>
    ''' The file was moved to its month's subfolder, and no folder name holds a backslash.
    ''' </summary>
    Private Function Filed(Subfolder As String, File As FileInfo) As Boolean
        Return IO.File.Exists(Path.Combine(Folder, "Interfaz", "Salida", Now.ToString("yyyyMM"), Subfolder, File.Name)) AndAlso Not IO.File.Exists(File.FullName) AndAlso
            Not Directory.GetDirectories(Folder, "*", SearchOption.AllDirectories).Any(Function(d) d.Contains("\"))
    End Function

    Private Shared Function Invoice(Cheque As String, Centro As String, Rfc As String) As String()
        ' The totals agree with the two item lines: 200.00 + 32.00 = 232.00 subtotal, IVA 37.12 is
        ' 16% of 232, and the total is 232 + 37.12 = 269.12.
        Return {"FACTURA:" & Cheque, "RAZON SOCIAL:EMPRESA DEMO SA DE CV", "RFC:" & Rfc, "DIRECCION:AV REFORMA 100", "# EXTERIOR:918", "CP:28000",
                "MAIL:cliente@example.com", "REGIMENFISCAL:601", "USOCFDI:G03", "METODO DE PAGO:PUE", "FORMAPAGO:01", "CENTRO DE CONSUMO:" & Centro, "CHEQUE:" & Cheque,
                "1|2|HAMBURGUESA|100.00|200.00|0|0", "1|1|REFRESCO|32.00|32.00|0|0", "SUBTOTAL:232.00", "IVA:37.12", "TOTAL:269.12"}
    End Function

    Private Shared Function Payment(FolioInterno As String) As String()
        ' A payment of series CXC: the first instalment pays the whole previous balance of 269.12,
        ' leaving 0.00. FolioInterno is the control number of the invoice being paid.
        Return {"{", "  ""FechaPago"": ""2024-03-20T12:00:00"",", "  ""FormaPago"": ""03"",", "  ""MonedaPago"": ""MXN"",", "  ""MontoPago"": ""269.12"",", "  ""NumOperacion"": ""1"",",
                "  ""RFCReceptor"": ""EDE010101AB1"",", "  ""UsoCFDI"": ""CP01"",", "  ""DocumentosRelacionados"": [", "    {", "      ""Serie"": ""CXC"",",
                $"      ""FolioInterno"": ""{FolioInterno}"",", "      ""Parcialidad"": ""1"",", "      ""ImpSaldoAnt"": ""269.12"",", "      ""ImpPagado"": ""269.12"",",
                "      ""ImpSaldoInsoluto"": ""0.00""", "    }", "  ]", "}"}
    End Function

    ''' <summary>
    ''' The newest document of the book's header table with that control number.
    ''' </summary>
    Private Shared Function Header(Table As String, NoControl As String) As DataRow
        ' Sorting by num_doc descending puts the newest document first. Rows(0) throws when no
        ' document has that control number, and the test then fails.
        Return BookEngine.Query($"SELECT * FROM {Table} WHERE NoControl = @c ORDER BY num_doc DESC", BookEngine.Params("@c", NoControl)).Rows(0)
    End Function

    Private Shared Function Values(Row As DataRow, ParamArray Columns() As String) As String()
        Return Columns.Select(Function(c) Row(c).ToString).ToArray
    End Function

    <Fact>
    Public Sub ImportTxtSavesTheClientAndStampsTheInvoiceInTheCentresSerie()
        Dim file = Write("PDV_01_5192.txt", Invoice("5192", "01", "EDE010101AB1"))
        Call New CLS_ConsumosAYBBAL().ImportTXT(file)

        ' Centre 01 maps to series A, so the invoice is found in dbENC1.
        Dim row = Header("dbENC1", "5192")
        ' Values are compared as strings, so amounts show without trailing zeros (232, not 232.00)
        ' and flags show as "True".
        Assert.Equal({"True", "A", "EDE010101AB1", "918", "232", "37.12", "269.12"}, Values(row, "IsGenerated", "FolioSerie", "RFC", "NoExterior", "TOT_Importe", "IvaCalculado", "TotalAPagar"))
        Assert.Equal({"HAMBURGUESA", "REFRESCO"}, Query($"select Descripcion from dbDET1 where num_doc = {row("num_doc")} order by IdDet").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        ' The invoice's ClaveCliente is the num_doc of the customer row that the import saved in
        ' dbENC103 for this RFC.
        Assert.Equal(row("ClaveCliente").ToString, Scalar("select num_doc from dbENC103 where RFC = 'EDE010101AB1'").ToString)
        Assert.True(Filed("A", file))
    End Sub

    <Fact>
    Public Sub ImportPagoTxtCreatesThePaymentComplementOfTheInvoice()
        ' The invoice must exist before its payment; a payment whose FolioInterno matches no
        ' invoice is refused, as the last test shows.
        Dal.ImportTXT(Write("FACT_CXC_9001.txt", Invoice("9001", "", "EDE010101AB1")))
        Dim file = Write("PAGO_CXC_9001.txt", Payment("9001"))
        Dal.ImportPagoTXT(file)

        Assert.Equal({"True", "PAG", "1"}, Values(Header("dbENC7", "9001"), "IsGenerated", "FolioSerie", "FolioNumber"))
        Assert.Equal(269.12, CDbl(Scalar("select Monto from Pagos where ComprobanteId > 0")))
        ' The payment's related document is the stamped CXC invoice, identified by its UUID.
        Assert.Equal(Header("dbENC2", "9001")("UUID"), Scalar("select IdDocumento from PagosDocumentos"))
        Assert.True(Filed("PAGOS", file))
    End Sub

    <Fact>
    Public Sub TheCentreComesFromTheFileNameAndOnlyListedCentresAndKindsAreImported()
        Write("PDV_01_1001.txt", Invoice("1001", "01", "EDE010101AB1"))
        Write("GLOBAL_X_01_1002.txt", Invoice("1002", "01", "EDE010101AB1"))
        Write("PDV_02_1003.txt", Invoice("1003", "02", "EDE010101AB1"))
        Write("FACT_CXC_1004.txt", Invoice("1004", "", "EDE010101AB1"))
        Write("PAGO_01_1005.txt", Payment("1001"))
        Write("LEEME.txt", "Sin centro")
        ' Only centre 01, only invoices and no payments. Of the six files, PDV_01 and GLOBAL_X_01
        ' are imported. PDV_02 and FACT_CXC have other centres, PAGO_01 is a payment, and LEEME
        ' names no centre, so those four stay in the inbox.
        Dim bal As New CLS_BoletosBAL With {.OnlyConsumos = True, .Centros = "01", .Facturas = True, .Pagos = False}
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' The private configuration field is filled with the general configuration before the
        ' private method is invoked by reflection. Renaming either member breaks this test only
        ' when it runs.
        GetType(CLS_BoletosBAL).GetField("RenvovikOnQConfigInfo", flags).SetValue(bal, New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL().LoadGeneralConfiguracion())
        GetType(CLS_BoletosBAL).GetMethod("ProcessConsumosAYB_TXT", flags).Invoke(bal, Nothing)

        Assert.Equal({"FACT_CXC_1004.txt", "LEEME.txt", "PAGO_01_1005.txt", "PDV_02_1003.txt"}, Directory.GetFiles(Inbox).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
        ' The GLOBAL file's cheque is saved with an F prefix, so 1002 becomes F1002.
        Assert.Equal({"1001", "F1002"}, Query("select NoControl from dbENC1 order by num_doc").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
    End Sub

    <Fact>
    Public Sub AGeneralPublicRfcGivesAPreInvoiceThatALaterInvoiceOfTheChequeStamps()
        Dal.ImportTXT(Write("PDV_02_7.txt", Invoice("7", "02", "XAXX010101000")))
        ' A general-public RFC gives an unstamped pre-invoice, with no row in Comprobantes.
        Assert.Equal("False", Header("dbENC5", "7")("IsGenerated").ToString)
        Assert.Equal(0L, Scalar("select count(*) from Comprobantes"))

        ' The same cheque arrives again with a real customer RFC, and the existing pre-invoice is
        ' stamped.
        Dal.ImportTXT(Write("PDV_02_7.txt", Invoice("7", "02", "EDE010101AB1")))
        Assert.Equal({"True", "AYB", "EDE010101AB1"}, Values(Header("dbENC5", "7"), "IsGenerated", "FolioSerie", "RFC"))
        ' The pre-invoice itself is stamped, not a copy of it.
        Assert.Equal(1L, Scalar("select count(*) from dbENC5 where NoControl = '7'"))
    End Sub

    <Fact>
    Public Sub TipLinesAreSummedOutOfTheTotals()
        ' A free line (unit price 0) adds nothing.
        Dal.ImportTXT(Write("FACT_CXC_9002.txt", "FACTURA:9002", "RFC:EDE010101AB1", "RAZON SOCIAL:EMPRESA DEMO SA DE CV",
                            "1|1|X|CONSUMO RESTAURANTE|4001|X|01|2024-03-15|9002|200.00|200.00", "1|1|X|PROPINA MESERO|4001|X|01|2024-03-15|9002|20.00|20.00",
                            "90101501|X|1|E48|X|CORTESIA|4001|X|01|2024-03-15|9002|0|0|0|X|X|0",
                            "SUBTOTAL:220.00", "IVA:32.00", "TOTAL:252.00"))

        Dim row = Header("dbENC2", "9002")
        ' Worked through: the 20.00 tip and the free courtesy line are dropped, so TOT_Importe is
        ' 200 and TotalAPagar is 200 + 32 IVA = 232 instead of the file's 252. The payment method
        ' is PPD.
        Assert.Equal({"200", "232", "PPD"}, Values(row, "TOT_Importe", "TotalAPagar", "MetodoDePago"))
        Assert.Equal("CONSUMO RESTAURANTE", Scalar($"select group_concat(Descripcion) from dbDET2 where num_doc = {row("num_doc")}"))
    End Sub

    <Fact>
    Public Sub ACancellationFileCancelsTheInvoiceItNamesAndGuardataStaysBehindTheLicence()
        Dal.ImportTXT(Write("PDV_01_5192.txt", Invoice("5192", "01", "EDE010101AB1")))
        ' Automatic sending to Guardata is switched on, so the cancellation tries to reach
        ' Guardata. Without a licence it logs a message that mentions licencias.
        Query("update ConfiguracionGeneral set IdGuardataProject = 1, IsAutomaticSending2Guardata = 1")
        Dal.ImportTXT(Write("CANCELACION_FACT_5192.txt", "CFACTURA:5192", "CENTRO DE CONSUMO:01"))

        Assert.Equal("True", Header("dbENC1", "5192")("IsCancelled").ToString)
        ' The invoice is cancelled locally and at SAT, but not in Guardata.
        Assert.Equal({"True", "True", "False"}, Values(Query("select * from Comprobantes").Rows(0), "IsCancelled", "isCancelledSAT", "IsCancelledInGuardata"))
        Assert.Equal(1L, Scalar("select count(*) from Garberex_BitacoraENC where Mensaje like '%licencias%'"))
    End Sub

    <Fact>
    Public Sub ANoteFileIsFiledUnderNotasWithoutAnInvoice()
        ' A note file holds only its NOTA and RFC lines.
        Dim file = Write("NOTA_CXC_9100.txt", "NOTA:9100", "RFC:EDE010101AB1")
        Dal.ImportTXT(file)

        Assert.True(Filed("NOTAS", file))
        ' No CXC document is created from a note.
        Assert.Equal(0L, Scalar("select count(*) from dbENC2"))
    End Sub

    <Fact>
    Public Sub APaymentOfAnUnknownInvoiceIsRefusedAndStillFiled()
        Dim file = Write("PAGO_CXC_9003.txt", Payment("9003"))

        ' The refusal's message contains "no existe". The file is still moved to PAGOS, and no
        ' Pagos row is written.
        Assert.Contains("no existe", Assert.Throws(Of Exception)(Sub() Dal.ImportPagoTXT(file)).Message)
        Assert.True(Filed("PAGOS", file))
        Assert.Equal(0L, Scalar("select count(*) from Pagos"))
    End Sub
End Class
