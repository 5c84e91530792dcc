Imports System.Threading
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Garberex.DataLayer

''' <summary>
''' BACKEND: hotel folio XML files become pre-invoices through the platform's web back end.
''' </summary>
Public Class BackEndTests
    Private ReadOnly Folder As String = TestDatabase.ProgramFolder()
    Private ReadOnly Entrada As String = Path.Combine(Folder, "Interfaz", "Entrada")

    ''' <summary>
    ''' A new database; the program runs from its folder, and the folios come from the seed's
    ''' relative folder Interfaz/Entrada.
    ''' </summary>
    Public Sub New()
        TestDatabase.Fresh()
        Directory.CreateDirectory(Entrada)
    End Sub

    ''' <summary>
    ''' Writes a folio file of the hotel's system; each transaction is trans_id, entry_id,
    ''' entry_type, trans_desc, amount. Its folio (file name part 5) is HTL.
    ''' </summary>
    Private Function Folio(Tag As String, Rfc As String, Confirmation As String, Room As String, ParamArray Trans()() As Object) As FileInfo
        Dim rows = String.Join("", Trans.Select(Function(t) $"<TRANS><trans_id>{t(0)}</trans_id><entry_id>{t(1)}</entry_id><entry_type>{t(2)}</entry_type><trans_desc>{t(3)}</trans_desc>" &
            $"<accounting_id_desc>{t(3)}</accounting_id_desc><ledger_entry_amount>{t(4)}</ledger_entry_amount><bus_date>03/15/2024</bus_date><credit_card_id>0</credit_card_id></TRANS>"))
        Dim file = Path.Combine(Entrada, $"EFACT_MXHTL_20240315_101500_1_HTL_{Tag}.xml")
        IO.File.WriteAllText(file, $"<?xml version=""1.0"" encoding=""utf-8""?><EFACTURA><EFACTURA_HEADER><confirmation_num>{Confirmation}</confirmation_num><room_id>{Room}</room_id>" &
            $"<Currency_Code>MXN</Currency_Code><RFC>{Rfc}</RFC><guest_lastname>PEREZ</guest_lastname><guest_firstname>JUAN</guest_firstname><usoCfdi>G03</usoCfdi></EFACTURA_HEADER>{rows}</EFACTURA>")
        Return New FileInfo(file)
    End Function

    Private Shared ReadOnly Cash As Object() = {9, 90, "PAYMNT", "CASH", "-1.00"}

    ''' <summary>
    ''' One pass of the window's processing thread in back-end mode, after CHK: it ends when the
    ''' thread has slept for a second of its five-second pause before the next pass (a shorter wait,
    ''' on a lock, is still the pass), and the thread has stopped before the test goes on.
    ''' </summary>
    Private Shared Sub RunOnePass()
        Call New CLS_Chk_InterfaseGarberexBAL().ExecuteAssemblyBookStructure()
        Dim bal As New CLS_BoletosBAL(True) With {.BackEnd = True}
        Dim worker As New Thread(AddressOf bal.Process) With {.IsBackground = True}
        worker.Start()
        Dim deadline = Now.AddSeconds(30), asleep = 0
        Do
            Thread.Sleep(100)
            asleep = If((worker.ThreadState And ThreadState.WaitSleepJoin) <> 0, asleep + 1, 0)
        Loop Until asleep = 10 OrElse Now > deadline
        worker.Abort()
        worker.Join()
    End Sub

    Private Shared Function ImportOne(File As FileInfo, Optional Configure As Action(Of LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo) = Nothing) As Boolean
        Dim config = New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL().LoadGeneralConfiguracion()
        If Configure IsNot Nothing Then Configure(config)
        Return New CLS_BoletosBAL(True).ImportXML(File, config).Result
    End Function

    Private Shared Function Lines(Book As Integer) As String()
        Return Query($"select ClaveProducto, Importe, IvaImporteDET from dbDET{Book} order by IdDet").Rows.Cast(Of DataRow).
            Select(Function(r) $"{r(0)} {Math.Round(CDbl(r(1)), 2)} {Math.Round(CDbl(r(2)), 2)}").ToArray
    End Function

    <Fact>
    Public Sub AFolioBecomesAPreInvoiceOfTheSerieWithTheCustomersData()
        Folio("A1", "EDE010101AB1", "12345", "204", {1, 10, "CHARGE", "ROOM CHARGE", "2320.00"}, Cash)
        RunOnePass()

        Dim header = Query("select * from dbENC1").Rows.Cast(Of DataRow).Single
        Assert.Equal({"EDE010101AB1", "Empresa Demo SA de CV", "C0001", "HTL123450204", "HTL", "A1", "01", "PUE", "Reforma", "222", "Cuauhtémoc", "Ciudad de México", "México", "06600"},
                     {"RFC", "RazonSocial", "ClaveCliente", "NoDeOrden", "Observaciones10", "Observaciones9", "FormaDePago", "MetodoDePago", "Calle", "NoExterior", "Municipio", "Estado", "Pais", "CodigoPostal"}.
                     Select(Function(c) header(c).ToString))
        Assert.Equal({2000.0, 320.0, 2320.0, 0}, {"TOT_Importe", "IvaCalculado", "TotalAPagar", "IsGenerated"}.Select(Function(c) CDbl(header(c))))
        Assert.Equal({"HAB 2000 320"}, Lines(1))
    End Sub

    <Fact>
    Public Sub AnInvoicedFolioIsDeletedAndAPreInvoicedOneLeftAsItIs()
        ' An invoice (IsGenerated 1) of folio HTL 11111 0 101 and a pre-invoice of HTL 22222 0 202.
        For Each generated In {1, 0}
            BookEngine.Query("insert into dbENC1 (num_doc, NoDeOrden, Observaciones10, IsGenerated) values (@n, @o, 'HTL', @g)",
                             BookEngine.Params("@n", 2 - generated, "@o", If(generated = 1, "HTL111110101", "HTL222220202"), "@g", generated))
        Next
        Dim invoiced = Folio("B1", "EDE010101AB1", "11111", "101", {1, 10, "CHARGE", "ROOM CHARGE", "100.00"})
        Dim preInvoiced = Folio("B2", "EDE010101AB1", "22222", "202", {1, 10, "CHARGE", "ROOM CHARGE", "100.00"})
        RunOnePass()

        Assert.False(invoiced.Exists)
        Assert.True(New FileInfo(preInvoiced.FullName).Exists)
        Assert.Equal(2L, Scalar("select count(*) from dbENC1"))
    End Sub

    ''' <summary>
    ''' A general-public folio goes to the FG reception book once, and stays in the folder until a
    ''' global invoice (FGR) takes it; the next pass then deletes it.
    ''' </summary>
    <Fact>
    Public Sub AGeneralPublicFolioWaitsInTheReceptionBookForItsGlobalInvoice()
        Dim file = Folio("P1", "XAXX010101000", "55555", "101", {1, 10, "CHARGE", "ROOM CHARGE", "2320.00"}, Cash)
        RunOnePass()
        RunOnePass()
        Dim reception = $"select count(*) from {New BusinessLayer.CLS_Book().GetBook(CLS_RecepcionBAL.BookName).HeaderTableName}"
        Assert.Equal(1L, Scalar(reception))
        Assert.True(IO.File.Exists(file.FullName))

        Assert.NotEqual(0, New CLS_RecepcionDAL().GeneraFacturaGlobal("ALL", False, "XAXX010101000"))
        RunOnePass()
        Assert.False(IO.File.Exists(file.FullName))
        Assert.Equal(1L, Scalar(reception))
    End Sub

    <Fact>
    Public Sub ABadlyNamedFileIsMovedToTheErrorFolder()
        Folio("Q1", "EDE010101AB1", "1", "1", {1, 10, "CHARGE", "ROOM CHARGE", "116.00"}).MoveTo(Path.Combine(Entrada, "BAD.xml"))
        RunOnePass()

        Assert.True(IO.File.Exists(Path.Combine(Folder, "Interfaz", "Salida", "error", "BAD.xml")))
        Assert.Empty(Directory.GetFiles(Entrada))
        Assert.DoesNotContain(Directory.GetDirectories(Folder, "*", SearchOption.AllDirectories), Function(d) d.Contains("\"))
    End Sub

    <Fact>
    Public Sub AnUnknownRfcIsSavedWithoutCustomerData()
        Assert.True(ImportOne(Folio("C1", "ABC010101XY9", "1", "1", {1, 10, "CHARGE", "ROOM CHARGE", "116.00"}, Cash)))
        Assert.Equal({"ABC010101XY9", "", "No existe cliente."}, Query("select RFC, ifnull(RazonSocial, ''), NombreComercial from dbENC1").Rows(0).ItemArray.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub AChargeAndItsReversalAreBothLeftOff()
        ImportOne(Folio("D1", "EDE010101AB1", "1", "1", {1, 10, "CHARGE", "ROOM CHARGE", "116.00"}, {2, 11, "CHARGE", "MINIBAR", "150.00"}, {2, 12, "CHARGE", "MINIBAR", "-150.00"}, Cash))
        Assert.Equal({"HAB 100 16"}, Lines(1))
        Assert.Equal(116.0, CDbl(Scalar("select TotalAPagar from dbENC1")))
    End Sub

    <Fact>
    Public Sub AgruparDetalleMergesTheLinesOfOneDescription()
        ImportOne(Folio("E1", "EDE010101AB1", "1", "1", {1, 10, "CHARGE", "ROOM CHARGE", "116.00"}, {2, 11, "CHARGE", "MINIBAR", "58.00"}, {3, 12, "CHARGE", "ROOM CHARGE", "232.00"}, Cash),
                  Sub(c) c.AgruparDetalle = 1)
        Assert.Equal({"HAB 300 48", "MINI 50 8"}, Lines(1))
    End Sub

    <Fact>
    Public Sub DirectBillGoesToSerieCXCAsPaidInInstalments()
        ImportOne(Folio("F1", "EDE010101AB1", "1", "1", {1, 10, "CHARGE", "ROOM CHARGE", "116.00"}, {9, 90, "PAYMNT", "DIRECT BILL", "-116.00"}))
        Assert.Equal(0L, Scalar("select count(*) from dbENC1"))
        Assert.Equal({"PPD", "99"}, Query("select MetodoDePago, FormaDePago from dbENC2").Rows(0).ItemArray.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub AnEmptyNumberIsPostedAsZero()
        Assert.Equal("0", New CLS_BoletosBAL(True).AddField("ExtraNumerico1", "NUMERO", "").Value)
    End Sub

    ''' <summary>
    ''' TipoCuenta 1 takes the VAT out of the amount, 2 the VAT and ExtraNumerico2 (the
    ''' configuration's TipoCuenta), 3 adds the VAT, 0 has none; ISH adds to the header's ISH and IVA
    ''' lines are dropped.
    ''' </summary>
    <Fact>
    Public Sub TipoCuentaSplitsTheTaxesOfEachLine()
        ImportOne(Folio("G1", "EDE010101AB1", "1", "1", {1, 10, "CHARGE", "ROOM CHARGE", "1160.00"}, {2, 11, "CHARGE", "SPA", "119.00"}, {3, 12, "CHARGE", "LAUNDRY", "100.00"},
                        {4, 13, "CHARGE", "TAXI", "50.00"}, {5, 14, "CHARGE", "ISH", "30.00"}, {6, 15, "CHARGE", "IVA", "192.00"}, Cash), Sub(c) c.TipoCuenta = 3)
        Assert.Equal({"HAB 1000 160", "SPA 100 16", "LAV 100 16", "TAXI 50 0"}, Lines(1))
        Dim header = Query("select TOT_Importe, IvaCalculado, ISHImporte, ExtraNumerico1, TotalAPagar from dbENC1").Rows(0).ItemArray
        Assert.Equal({1250.0, 192.0, 30.0, 3.0, 1472.0}, header.Select(Function(v) Math.Round(CDbl(v), 2)))
    End Sub
End Class
