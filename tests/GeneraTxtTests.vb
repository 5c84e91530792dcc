Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer

Public Class GeneraTxtTests
    ''' <summary>
    ''' An invoice as the platform leaves it in a serie's book once it is issued.
    ''' </summary>
    Private Shared Sub Invoice(Table As String, Folio As Integer, Issued As Date, Subtotal As Decimal, Optional Generated As Integer = 1)
        Query($"insert into {Table} (num_doc, IsGenerated, FolioSerie, FolioNumber, InvoiceDate, IdSucursal, Moneda, TOT_Importe, IvaCalculado, TotalAPagar, RazonSocial, ClaveCliente, UUID, RFC) " &
              $"values ({Folio}, {Generated}, 'NC', {Folio}, '{Issued:yyyy-MM-dd HH:mm:ss}', 1, 'MXN', {Subtotal.ToString(Globalization.CultureInfo.InvariantCulture)}, 16, 116, 'Cliente {Folio}', 'C{Folio}', '{Guid.NewGuid()}', 'XAXX010101000')")
    End Sub

    Private Shared Function Folios(Table As DataTable) As Integer()
        Return Table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Folio"))).ToArray
    End Function

    <Fact>
    Public Sub GeneraTxtListsTheIssuedInvoicesOfTheRangeInTheExportLayout()
        TestDatabase.Checked()
        Dim first = Date.Today.AddDays(-3)
        Invoice("dbENC6", 1, first.AddHours(9), 100)
        Invoice("dbENC6", 2, Date.Today.AddHours(23).AddMinutes(59), 100.55D)
        Invoice("dbENC6", 3, first.AddMinutes(-1), 100)
        Invoice("dbENC6", 4, first.AddHours(10), 100, Generated:=0)
        ' Serie A's type is Ingreso: only Egreso series are exported.
        Invoice("dbENC1", 5, first.AddHours(11), 100)

        Dim bal As New CLS_BasicReportsBAL
        Dim dt = bal.GeneraTXT(first, Date.Now)
        Assert.Equal({1, 2}, Folios(dt))
        Assert.Equal(22, dt.Columns.Count)
        Assert.Equal({"Sucursal", "Folio", "Serie", "Fecha"}, dt.Columns.Cast(Of DataColumn).Take(4).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal({GetType(Date), GetType(Date)}, {dt.Columns(3).DataType, dt.Columns(4).DataType})
        ' The export rounds columns 7 to 17 with Math.Round, which takes only numbers; cents stay
        ' even when the first row's amount is whole.
        Assert.All(Enumerable.Range(7, 11), Sub(i) Assert.Contains(dt.Columns(i).DataType, {GetType(Double), GetType(Decimal)}))
        Assert.Equal(100.55, CDbl(dt.Rows(1)("Subtotal")))
        Assert.Equal({"NC", "V", "Cliente 2", "XAXX010101000"}, {dt.Rows(1)(2), dt.Rows(1)(5), dt.Rows(1)(18), dt.Rows(1)(21)})
        ' The window opens on today to today: the end day counts whole, though it reaches the
        ' procedure without its time.
        Assert.Equal({2}, Folios(bal.GeneraTXT(Date.Now, Date.Now)))
    End Sub

    <Fact>
    Public Sub WithoutAnEgresoSerieTheProcedureListsNothing()
        TestDatabase.Fresh()
        Query("update dbENC100 set operationtype = 1")
        Call New CLS_Chk_InterfaseGarberexBAL().ExecuteAssemblyBookStructure()
        Invoice("dbENC6", 1, Date.Now, 100)
        Dim dt = New CLS_BasicReportsBAL().GeneraTXT(Date.Today, Date.Today)
        Assert.Equal(0, dt.Rows.Count)
        Assert.Equal(22, dt.Columns.Count)
    End Sub
End Class
