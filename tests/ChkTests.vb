Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects

''' <summary>
''' Each test first resets the database through TestDatabase (Fresh or Checked), so none relies on
''' rows left by another test.
''' </summary>
Public Class ChkTests
    ''' <summary>
    ''' A snapshot of the catalogue as one string: the row counts of six tables in the listed order,
    ''' then the number of SQLite triggers, joined by commas, so two snapshots compare with a single
    ''' Equal.
    ''' </summary>
    Private Shared Function Counts() As String
        Return String.Join(",", {"eBooks", "eReports", "eReportQuestions", "eSubsets", "eButtons", "sys_procedures"}.Select(Function(t) Scalar($"select count(*) from {t}").ToString)) &
            "," & Scalar("select count(*) from sqlite_master where type = 'trigger'").ToString
    End Function

    Private Shared Function ColumnTypes(Table As String) As Dictionary(Of String, String)
        Return Query($"PRAGMA table_info({Table})").Rows.Cast(Of DataRow).ToDictionary(Function(r) r("name").ToString, Function(r) r("type").ToString, StringComparer.OrdinalIgnoreCase)
    End Function

    <Fact>
    Public Sub CheckCreatesTheBooksReportsSubsetsAndTriggersOnceOnly()
        TestDatabase.Fresh()
        Dim chk As New CLS_Chk_InterfaseGarberexBAL
        chk.ExecuteAssemblyBookStructure()

        For Each book In {"Garberex_Boletos", "Garberex_Consumos", "Garberex_Bitacora", "Garberex_FGRecepcion"}
            Assert.Equal(1L, Scalar($"select count(*) from eBooks where des_bloq = '{book}'"))
        Next
        Assert.Equal(3, chk.ProgressTable.Rows.Count)
        ' Template field types give the column types: NUMERO, FECHA, TEXTO.
        Dim boletos = ColumnTypes("Garberex_BoletosENC")
        ' Each template field type maps to a column type, in the order NUMERO, FECHA, TEXTO.
        Assert.Equal({"NUMERIC", "DATETIME", "NVARCHAR(50)"}, {boletos("IdBoleto"), boletos("FechaEntrada"), boletos("Placas")})
        Assert.Contains("num_doc", ColumnTypes("Garberex_BitacoraENC").Keys)
        ' The FG reception book has the layout of a serie's book.
        Dim fgTable = Scalar("select HeaderTableName from eBooks where des_bloq = 'Garberex_FGRecepcion'").ToString
        Assert.Contains("ExtraNumerico10", ColumnTypes(fgTable).Keys)
        Assert.Equal({"Garberex_Refacturar", "Garberex_rptBitacora", "Garberex_rptFacturasBoletos", "Garberex_rptFacturasConsumos", "Garberex_rptFacturasEmitidasTXT", "Garberex_rptFacturasPG"},
                     Query("select Name from eReports where Name like 'Garberex%' order by Name").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("Garberex_spFacturasEmitidasTXT", New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL().GetReport("Garberex_rptFacturasEmitidasTXT").StoredProcedure)
        ' The procedure behind the boletos report runs, and it returns no rows because no ticket
        ' has been imported yet.
        Assert.Equal(0, Query("EXEC Garberex_spFacturasBoletos").Rows.Count)
        Assert.Equal(2L, Scalar("select count(*) from eButtons b join eSubsets s on b.IdConfiguracion = s.Id where s.Code = 'SubSet-Garberex_Boletos'"))
        Dim first = Counts()
        ' The seven numbers follow Counts' order: eBooks, eReports, eReportQuestions, eSubsets,
        ' eButtons, sys_procedures, then triggers. Any book, report, button or trigger that the
        ' check adds changes this string.
        Assert.Equal("17,9,3,8,9,6,14", first)

        ' A second run finds every book, report, subset and button and adds nothing.
        chk.ExecuteAssemblyBookStructure()
        Assert.Equal(first, Counts())
    End Sub

    <Fact>
    Public Sub CheckAddsTheColumnsThatAnExistingBookTableLacks()
        TestDatabase.Fresh()
        ' The book is registered with a header table that has only three columns. The check must
        ' extend that table in place rather than create the book again.
        Query("insert into eBooks (des_bloq, HeaderTableName, DetailTableName) values ('Garberex_Consumos', 'Garberex_ConsumosENC', 'Garberex_ConsumosDET');" &
              "create table Garberex_ConsumosENC (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER, IdCheque NUMERIC)")
        Query("insert into Garberex_ConsumosENC (num_doc, IdCheque) values (1, 77)")
        Call New CLS_Chk_InterfaseGarberexBAL().ExecuteAssemblyBookStructure()
        Assert.Contains("CentroConsumo", ColumnTypes("Garberex_ConsumosENC").Keys)
        ' The row inserted before the check is still there with 77. The NUMERIC column returns a
        ' Decimal, so the expected value is 77D rather than an Integer.
        Assert.Equal(77D, Scalar("select IdCheque from Garberex_ConsumosENC"))
    End Sub

    <Fact>
    Public Sub LogMessagesAreKeptInTheLogBook()
        TestDatabase.Checked()
        InitMessageLogTable()
        SetNewMensaje("Factura global generada", CLS_BitacoraINFO.eTipoMensaje.FacturaGlobal)
        ' With these two extra flags the message is not stored, so the log procedure returns only
        ' the first message.
        SetNewMensaje("solo en pantalla", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, False)
        Dim log = Query("EXEC Garberex_spBitacora")
        Assert.Equal(1, log.Rows.Count)
        ' The FacturaGlobal message type is stored in Tipo as 1.
        Assert.Equal({"1", "Factura global generada"}, {log.Rows(0)("Tipo").ToString, log.Rows(0)("Mensaje").ToString})
    End Sub
End Class
