Imports System.Threading
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer

''' <summary>
''' PROCESS: the loop of CLS_BoletosBAL.Process (folio XML, parking tickets, global invoices at
''' HoraGeneraFG, mailing of stamped invoices), on a new database after CHK.
''' </summary>
Public Class ProcessTests
    ''' <summary>
    ''' Set by NewInterface for each test. Entrada is created there, but Salida is only a path, so
    ''' its error folder exists only once the loop moves a file into it.
    ''' </summary>
    Private Entrada, Salida As String

    ''' <summary>
    ''' Builds a folio with one charge of 2320.00 and a payment of -2320.00 described by Payment.
    ''' The confirmation and room become the order number, so "12345" and "204" give HTL123450204,
    ''' as the first loop test expects.
    ''' </summary>
    Private Shared Function Folio(Confirmation As String, Optional Room As String = "204", Optional Payment As String = "CASH") As String
        Return $"<?xml version=""1.0"" encoding=""utf-8""?><EFACTURA><EFACTURA_HEADER><confirmation_num>{Confirmation}</confirmation_num><room_id>{Room}</room_id>" &
            "<Currency_Code>MXN</Currency_Code><RFC>XAXX010101000</RFC><guest_email>huesped@example.com</guest_email></EFACTURA_HEADER>" &
            "<TRANS><trans_id>1</trans_id><entry_id>10</entry_id><entry_type>CHARGE</entry_type><trans_desc>ROOM CHARGE</trans_desc><ledger_entry_amount>2320.00</ledger_entry_amount><bus_date>03/15/2024</bus_date></TRANS>" &
            $"<TRANS><trans_id>3</trans_id><entry_id>13</entry_id><entry_type>PAYMNT</entry_type><trans_desc>{Payment}</trans_desc><ledger_entry_amount>-2320.00</ledger_entry_amount><bus_date>03/17/2024</bus_date></TRANS></EFACTURA>"
    End Function

    ''' <summary>
    ''' Depends on NewInterface having set Entrada. It returns the full path so tests can wrap it in
    ''' a FileInfo.
    ''' </summary>
    Private Function PutFolio(Name As String, Content As String) As String
        Dim file = Path.Combine(Entrada, Name)
        IO.File.WriteAllText(file, Content)
        Return file
    End Function

    ''' <summary>
    ''' A new database after CHK, the configuration pointing at new folders, global invoices due
    ''' in half an hour and one reception folio waiting for its global invoice.
    ''' </summary>
    Private Sub NewInterface()
        TestDatabase.Checked()
        ' A unique root per test keeps files from earlier runs out of the input folder.
        Dim root = Path.Combine(Path.GetTempPath(), "garberex-process-" & Guid.NewGuid().ToString("N"))
        Entrada = Directory.CreateDirectory(Path.Combine(root, "Entrada")).FullName
        Salida = Path.Combine(root, "Salida")
        ' HoraGeneraFG is put 30 minutes ahead so the global invoice step stays idle unless a test
        ' sets the current minute. UsuarioTCA receives the Boletos folder path.
        BookEngine.Query("UPDATE dbENC305 SET DirectorioDeEntrada = @e, DirectorioDeSalida = @s, UsuarioTCA = @b, HoraGeneraFG = @h",
                         Params("@e", Entrada, "@s", Salida, "@b", Directory.CreateDirectory(Path.Combine(root, "Boletos")).FullName, "@h", Now.AddMinutes(30).ToString("HH:mm")))
        Dim pending As New CLS_OperacionInfo With {.NumeroOrden = "HTL555550101", .Observaciones10 = "HTL", .Subtotal = 1000, .TasaIva = 16, .TotalImporte = 1160, .FormaPago = "01", .Moneda = "MXN"}
        pending.Receptor.Rfc = "XAXX010101000"
        ' This saved reception operation is what the global invoice test expects to see stamped
        ' with the invoice's num_doc.
        OperacionStore.Save(New CLS_Book().GetBook(CLS_RecepcionBAL.BookName).Id, pending)
        InitMessageLogTable()
    End Sub

    ''' <summary>
    ''' Runs the loop on its thread until Done, then stops it where it sleeps between passes.
    ''' </summary>
    Private Shared Sub RunLoopUntil(Done As Func(Of Boolean))
        ' A background thread cannot keep the test process alive if the loop never ends.
        Dim worker As New Thread(AddressOf New CLS_BoletosBAL(False).Process) With {.IsBackground = True}
        worker.Start()
        ' The wait is capped at 40 seconds, and the closing Assert turns a timeout into a failure
        ' instead of a hang.
        Dim limit = Now.AddSeconds(40)
        While Not Done() AndAlso Now < limit
            Thread.Sleep(200)
        End While
        ' Interrupt throws ThreadInterruptedException into the thread at its next sleep or wait.
        ' Join then waits for the loop to end, so it cannot touch the database after the test
        ' reads it.
        worker.Interrupt()
        worker.Join()
        Assert.True(Done())
    End Sub

    Private Shared Function Logged() As String()
        ' Ordered by CVE_ENC so messages can be searched and counted across passes.
        Return Query("select Mensaje from Garberex_BitacoraENC order by CVE_ENC").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray
    End Function

    <Fact>
    Public Sub TheLoopImportsAFolioAsAPreinvoiceAndDeletesItOnTheNextPass()
        NewInterface()
        ' The space is dropped from the name before the folio is read.
        PutFolio("EFACT_MXHTL_20240315_101500_1_HTL_A 1.xml", Folio("12345"))

        ' The folio is imported on one pass and deleted on the next, so an empty input folder
        ' means both passes ran.
        RunLoopUntil(Function() Directory.GetFiles(Entrada).Length = 0)

        Dim preinvoice = Query("select NoDeOrden, Observaciones10, Observaciones9, ifnull(IsGenerated, 0) from dbENC1").Rows.Cast(Of DataRow).Single
        ' Observaciones10 is the folio part HTL and Observaciones9 is A1, both taken from the file
        ' name. The pre-invoice is not generated.
        Assert.Equal({"HTL123450204", "HTL", "A1", "0"}, preinvoice.ItemArray.Select(Function(v) v.ToString).ToArray)
        Assert.Contains("Archvo EFACT_MXHTL_20240315_101500_1_HTL_A1.xml ya esta en prefacturas.", Logged())
        ' HoraGeneraFG is another minute: no global invoice.
        Assert.Equal(0L, Scalar("select count(*) from dbENC3"))
    End Sub

    <Fact>
    Public Sub AFolioAlreadyInvoicedIsDeletedWithoutImport()
        NewInterface()
        ' An already generated operation with the same order number makes the folio count as
        ' invoiced.
        OperacionStore.Save(1, New CLS_OperacionInfo With {.NumeroOrden = "HTL123450204", .Observaciones10 = "HTL", .IsGenerated = True})
        PutFolio("EFACT_MXHTL_20240315_101500_1_HTL_A1.xml", Folio("12345"))

        RunLoopUntil(Function() Directory.GetFiles(Entrada).Length = 0)

        ' Still only the seeded row, so nothing was imported.
        Assert.Equal(1L, Scalar("select count(*) from dbENC1"))
        Assert.Contains("Archvo EFACT_MXHTL_20240315_101500_1_HTL_A1.xml ya se ha Facturado.", Logged())
    End Sub

    <Fact>
    Public Sub AFolioWithoutAFolioPartInItsNameGoesToTheErrorFolderAndThePassIsLogged()
        NewInterface()
        PutFolio("EFACT_MAL.xml", Folio("12345"))

        ' The name lacks the folio part, so the loop moves the file to Salida's error folder; the
        ' test waits for it there.
        RunLoopUntil(Function() File.Exists(Path.Combine(Salida, "error", "EFACT_MAL.xml")))

        Assert.Empty(Directory.GetFiles(Entrada))
        Assert.Equal(0L, Scalar("select count(*) from dbENC1"))
        Dim log = Logged()
        Assert.Contains("SourceError", log)
        ' The failure is logged with the method's name as prefix.
        Assert.Contains(log, Function(m) m.StartsWith("CLS_BoletosBAL.ProcessBoletos: "))
    End Sub

    <Fact>
    Public Sub GlobalInvoicesAreMadeOnceInTheMinuteOfHoraGeneraFG()
        NewInterface()
        ' Two passes, five seconds apart, fall in the same minute.
        If Now.Second > 45 Then Thread.Sleep((62 - Now.Second) * 1000)
        BookEngine.Query("UPDATE dbENC305 SET HoraGeneraFG = @h", Params("@h", Now.ToString("HH:mm")))
        ' The folio is deleted by the second pass, after which its global invoice step has run.
        PutFolio("EFACT_MXHTL_20240315_101500_1_HTL_A1.xml", Folio("12345"))

        RunLoopUntil(Function() Directory.GetFiles(Entrada).Length = 0)

        ' Two passes fell in the minute, yet the step started only once.
        Assert.Equal(1, Logged().Count(Function(m) m = "Se Inicia proceso de Factura Global de Recepción"))
        Dim invoice = Query("select num_doc, IsGenerated, FolioSerie from dbENC3").Rows.Cast(Of DataRow).Single
        Assert.Equal({"True", "PG"}, {invoice("IsGenerated").ToString, invoice("FolioSerie").ToString})
        Dim fgTable = New CLS_Book().GetBook(CLS_RecepcionBAL.BookName).HeaderTableName
        ' The pending operation saved by NewInterface is stamped with the global invoice's
        ' num_doc.
        Assert.Equal(invoice("num_doc").ToString, Scalar($"select ExtraNumerico10 from {fgTable}").ToString)
    End Sub

    <Fact>
    Public Sub FoliosAreFoundByFolioPartAndStayKeyInTheSeriesBook()
        NewInterface()
        Dim config = New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL().LoadGeneralConfiguracion()
        Dim recepcion As New CLS_RecepcionBAL
        ' The pre-invoice matches the first folio by order number and folio part HTL.
        OperacionStore.Save(1, New CLS_OperacionInfo With {.NumeroOrden = "HTL123450204", .Observaciones10 = "HTL"})
        Dim folioFile = New FileInfo(PutFolio("EFACT_MXHTL_20240315_101500_1_HTL_A1.xml", Folio("12345")))
        ' Another folio part, or a direct-bill folio (looked up in SerieCXC's book), is another folio.
        Dim otherPart = New FileInfo(PutFolio("EFACT_MXHTL_20240315_101500_1_HTX_A1.xml", Folio("12345")))
        Dim directBill = New FileInfo(PutFolio("EFACT_MXHTL_20240315_101500_1_HTL_A2.xml", Folio("12345", Payment:="DIRECT BILL")))

        ' The folio is a pre-invoice that is not yet invoiced. Folio part HTX does not match, and
        ' the direct-bill folio is looked up in SerieCXC's book, where nothing was saved.
        Assert.Equal({True, False, False, False}, {recepcion.IsPrefactura(folioFile, config), recepcion.IsFacturado(folioFile, config),
                                                   recepcion.IsPrefactura(otherPart, config), recepcion.IsPrefactura(directBill, config)})
        ' Generating the pre-invoice flips both answers.
        Query("update dbENC1 set IsGenerated = 1")
        Assert.Equal({False, True}, {recepcion.IsPrefactura(folioFile, config), recepcion.IsFacturado(folioFile, config)})

        ' A folio billed in a global invoice is found by its line: stay key and folio part.
        Dim globalInvoice As New CLS_OperacionInfo With {.NumeroOrden = "FG20240316", .IsGenerated = True}
        globalInvoice.Detalle.Add(New CLS_OperacionDetalleInfo With {.ExtraNumerico10 = 123450777D, .Observaciones10 = "HTL"})
        OperacionStore.Save(1, globalInvoice)
        Dim inGlobal = New FileInfo(PutFolio("EFACT_MXHTL_20240316_101500_1_HTL_A1.xml", Folio("12345", "777")))
        Assert.True(recepcion.IsFacturado(inGlobal, config))
    End Sub

    <Fact>
    Public Sub OnlyInvoicesStampedOverFiveMinutesAgoWithAnEmailAreSentAndMarkedSent()
        NewInterface()
        Dim stamped = Function(minutesAgo As Integer, email As String) New CLS_ComprobanteInfo With {
            .ComprobanteBookId = 200, .FolioSeries = "A", .FechaTimbrado = Now.AddMinutes(-minutesAgo), .Email = email, .UUID = Guid.NewGuid().ToString.ToUpper}
        ' Only the first is stamped over five minutes ago and has an email.
        Dim due = stamped(10, "cliente@example.com"), recent = stamped(1, "cliente@example.com"), noEmail = stamped(10, "")
        For Each comprobante In {due, recent, noEmail}
            comprobante.Id = BookEngine.SaveObject("Comprobantes", comprobante)
        Next

        Call New CLS_RecepcionBAL().SendInvoice()

        ' Only the due comprobante is marked sent.
        Assert.Equal({"1", "0", "0"}, {due, recent, noEmail}.Select(Function(c) Scalar($"select ifnull(IsSent, 0) from Comprobantes where Id = {c.Id}").ToString).ToArray)
        Dim log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "efacturas.log")
        Dim limit = Now.AddSeconds(20)
        ' The log line is polled for up to 20 seconds, since it may be written after SendInvoice
        ' returns.
        While Not (File.Exists(log) AndAlso File.ReadAllText(log).Contains(due.UUID)) AndAlso Now < limit
            Thread.Sleep(200)
        End While
        Assert.Contains($"VERPDFYENVIARFACTURA {due.UUID} 0 1", File.ReadAllText(log))
    End Sub
End Class
