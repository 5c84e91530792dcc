' Stand-in for the Facturak invoicing library's operations and the CFDI stamping (PAC): an
' operation (pre-invoice) is one header row and its detail rows in its serie's book; stamping
' gives it the serie's next folio and a new UUID, with no network, and keeps the comprobante in
' the table Comprobantes. Also the branch, company, addenda and the global settings it reads.
Imports System.Reflection

Namespace LORVAVEX.MINETRA.Satelites.Facturak
    ''' <summary>
    ''' Column names of an operation in a serie's book: the header's mapped names, the detail's
    ''' mapped names, ExtraNumericoN / ObservacionesN of a line as ExtraNumericoDETN /
    ''' ObservacionesDetN, any other field under its own name.
    ''' </summary>
    Public Module OperacionStore
        Private ReadOnly HeaderNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"FechaFactura", "InvoiceDate"}, {"FormaPago", "FormaDePago"}, {"TasaIva", "numIVA"}, {"Observaciones1", "Observaciones"},
            {"NumeroControl", "NoControl"}, {"NumeroOrden", "NoDeOrden"}, {"MetodoPago", "MetodoDePago"}, {"TotalImporte", "TotalAPagar"},
            {"Subtotal", "TOT_Importe"}, {"TotalIva", "IvaCalculado"}, {"IDCliente", "IdCliente"}, {"CfdId", "ComprobanteId"}, {"CfdBookId", "ComprobanteBookId"}}
        Private ReadOnly DetailNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Identificacion", "ClaveProducto"}, {"Observaciones", "ObservacionesDET"}, {"ObjetoImp", "ObjetoImpuesto"},
            {"IvaPorciento", "IvaPorcientoDET"}, {"IvaImporte", "IvaImporteDET"}, {"Unidades", "Medida"}}

        Private Function DetailColumn(Name As String) As String
            If DetailNames.ContainsKey(Name) Then Return DetailNames(Name)
            Return Text.RegularExpressions.Regex.Replace(Name, "^(ExtraNumerico|Observaciones)(\d+)$", Function(m) If(m.Groups(1).Value = "ExtraNumerico", "ExtraNumericoDET", "ObservacionesDet") & m.Groups(2).Value)
        End Function

        Private Function IsSimple(p As PropertyInfo) As Boolean
            Return p.CanWrite AndAlso (p.PropertyType.IsPrimitive OrElse p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Decimal) OrElse p.PropertyType Is GetType(Date))
        End Function

        ''' <summary>
        ''' The (column, property, owner) triples of a header: the receptor and its address, then
        ''' the operation's own fields.
        ''' </summary>
        Private Iterator Function HeaderFields(Operacion As CLS_OperacionInfo) As IEnumerable(Of Tuple(Of String, PropertyInfo, Object))
            For Each owner As Object In {Operacion.Receptor.DomicilioFical, Operacion.Receptor, Operacion}
                For Each p In owner.GetType.GetProperties().Where(AddressOf IsSimple)
                    If owner Is Operacion AndAlso {"Id", "BookId", "BookName", "InvoiceDate"}.Contains(p.Name) Then Continue For
                    Yield Tuple.Create(If(HeaderNames.ContainsKey(p.Name), HeaderNames(p.Name), p.Name), p, owner)
                Next
            Next
        End Function

        ''' <summary>
        ''' Saves the operation as a new document of the book; returns its num_doc. Where the receptor
        ''' and the operation share a column, the operation's value wins unless it is empty.
        ''' </summary>
        Public Function Save(BookId As Integer, Operacion As CLS_OperacionInfo) As Integer
            Dim book = New CLS_Book().GetBook(BookId)
            Dim headerColumns = BookEngine.Columns(book.HeaderTableName), detailColumns = BookEngine.Columns(book.DetailTableName)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each field In HeaderFields(Operacion)
                Dim value = field.Item2.GetValue(field.Item3)
                If headerColumns.Contains(field.Item1) AndAlso (Not String.IsNullOrEmpty(Convert.ToString(value)) OrElse Not values.ContainsKey(field.Item1)) Then values(field.Item1) = value
            Next
            If Operacion.Sucursal IsNot Nothing Then values("IdSucursal") = Operacion.Sucursal.Id
            Dim numDoc = BookEngine.InsertRow(book.HeaderTableName, values)
            For Each line In Operacion.Detalle
                Dim lineValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each p In line.GetType.GetProperties().Where(AddressOf IsSimple)
                    If detailColumns.Contains(DetailColumn(p.Name)) Then lineValues(DetailColumn(p.Name)) = p.GetValue(line)
                Next
                BookEngine.InsertRow(book.DetailTableName, lineValues, numDoc)
            Next
            Return numDoc
        End Function

        Private Function ValueOf(Row As DataRow, Column As String, Type As Type) As Object
            Dim raw As Object = If(Row.Table.Columns.Contains(Column), Row(Column), DBNull.Value)
            If IsDBNull(raw) Then Return If(Type Is GetType(String), "", Nothing)
            Return Convert.ChangeType(raw, Type, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The document num_doc of the book, with its lines; Nothing when there is none.
        ''' </summary>
        Public Function Load(BookId As Integer, NumDoc As Integer) As CLS_OperacionInfo
            Dim book = New CLS_Book().GetBook(BookId)
            Dim header = BookEngine.Query($"SELECT * FROM {book.HeaderTableName} WHERE num_doc = @n", Params("@n", NumDoc))
            If header.Rows.Count = 0 Then Return Nothing
            Dim result As New CLS_OperacionInfo With {.Id = NumDoc, .BookId = BookId, .BookName = book.HeaderTableName}
            For Each field In HeaderFields(result)
                Dim value = ValueOf(header.Rows(0), field.Item1, field.Item2.PropertyType)
                If value IsNot Nothing Then field.Item2.SetValue(field.Item3, value)
            Next
            result.InvoiceDate = result.FechaFactura
            For Each row As DataRow In BookEngine.Query($"SELECT * FROM {book.DetailTableName} WHERE CVE_ENC = @c ORDER BY IdDet", Params("@c", header.Rows(0)("CVE_ENC"))).Rows
                Dim line As New CLS_OperacionDetalleInfo
                For Each p In line.GetType.GetProperties().Where(AddressOf IsSimple)
                    Dim value = ValueOf(row, DetailColumn(p.Name), p.PropertyType)
                    If value IsNot Nothing Then p.SetValue(line, value)
                Next
                result.Detalle.Add(line)
            Next
            Return result
        End Function
    End Module

    Partial Public Class CLS_OperacionBAL
        Public Property ConnectionString As String

        ''' <summary>
        ''' A new operation (Id 0) is added to the serie's book; one with an Id is written again
        ''' there under the same num_doc.
        ''' </summary>
        Public Function Save(Serie As CLS_SerieInfo, Operacion As CLS_OperacionInfo) As Integer
            If Operacion.Id = 0 Then Return OperacionStore.Save(Serie.BookId, Operacion)
            Operacion.BookId = Serie.BookId
            Return Save(Operacion)
        End Function

        ''' <summary>
        ''' Stamping stand-in: the serie's next folio, a new UUID and the time now; the comprobante
        ''' is kept and its operation marked as generated.
        ''' </summary>
        Public Function CreateCfdWithLorvavexLibrary2(Operacion As CLS_OperacionInfo, Addenda As CLS_AddendaInfo) As CLS_ComprobanteInfo
            Dim book = New CLS_Book().GetBook(Operacion.BookId)
            Dim serieTable = New CLS_Book().GetBook(DataLayer.CLS_SerieDAO.BookName).HeaderTableName
            Dim serie = BookEngine.Query($"SELECT Series, rfc, nextFolio FROM {serieTable} WHERE BookId = @b AND num_doc > 0", Params("@b", Operacion.BookId)).Rows(0)
            BookEngine.Query($"UPDATE {serieTable} SET nextFolio = nextFolio + 1 WHERE BookId = @b AND num_doc > 0", Params("@b", Operacion.BookId))
            Dim comprobante As New CLS_ComprobanteInfo With {
                .FolioSeries = serie("Series"), .FolioNumber = CInt(serie("nextFolio")), .UUID = Guid.NewGuid().ToString.ToUpper, .FechaTimbrado = Now,
                .Total = Operacion.TotalImporte, .EmisorRFC = serie("rfc"), .ReceptorRfc = Operacion.Receptor.Rfc, .Email = Operacion.Receptor.Email,
                .Moneda = Operacion.Moneda, .Version = "4.0", .OperationBookId = Operacion.BookId, .OperationId = Operacion.Id,
                .ComprobanteBookId = BusinessLayer.CLS_ComprobanteBAL.ComprobanteBookId}
            comprobante.Id = BookEngine.SaveObject("Comprobantes", comprobante)
            BookEngine.Query($"UPDATE {book.HeaderTableName} SET IsGenerated = 1, FolioSerie = @s, FolioNumber = @f, UUID = @u, ComprobanteId = @c, ComprobanteBookId = @cb WHERE num_doc = @n",
                             Params("@s", comprobante.FolioSeries, "@f", comprobante.FolioNumber, "@u", comprobante.UUID, "@c", comprobante.Id, "@cb", comprobante.ComprobanteBookId, "@n", Operacion.Id))
            Return comprobante
        End Function
    End Class

    Public Class CLS_OperacionDAO
        ''' <summary>
        ''' Reads back the operation Operacion.Id from the serie's book.
        ''' </summary>
        Public Function GetOperacion(Serie As CLS_SerieInfo, Operacion As CLS_OperacionInfo) As CLS_OperacionInfo
            Return OperacionStore.Load(Serie.BookId, Operacion.Id)
        End Function

        ''' <summary>
        ''' Adds to the book's tables the columns of its template that they lack.
        ''' </summary>
        Public Sub CheckFields(BookName As String)
            Dim book = New CLS_Book().GetBook(BookName)
            Using connection = Stubs.SqlServer.Open(BookEngine.ConnectionString)
                BookEngine.CreateTables(connection, book.Id)
            End Using
        End Sub
    End Class

    Public Class CLS_SucursalDAO
        Public Const BookName As String = "Sucursales"
        Public Property ConnectionString As String
        Public Function GetSucursal(idsucursal As Integer) As CLS_SurcursalInfo
            Return FindSucursales("Id = @id", Params("@id", idsucursal)).FirstOrDefault
        End Function
        Friend Shared Function FindSucursales(Where As String, Parameters As Dictionary(Of String, Object)) As List(Of CLS_SurcursalInfo)
            Return BookEngine.Find(Of CLS_SurcursalInfo)($"(SELECT num_doc AS Id, * FROM {New CLS_Book().GetBook(BookName).HeaderTableName})", Where, Parameters)
        End Function
    End Class

    Public Class CLS_CompaniaBAL
        Public Const BookName As String = "Compania"
        Public Property ConnectionString As String
        Public Function GetCompaniaInfo() As CLS_CompaniaInfo
            Dim address = BookEngine.Find(Of CLS_DomicilioInfo)(New CLS_Book().GetBook(BookName).HeaderTableName, "num_doc > 0 ORDER BY num_doc", Nothing).First
            Return New CLS_CompaniaInfo With {.DomicilioFical = address}
        End Function
    End Class

    Public Class CLS_SystemConfigInfo
        Public Property InputDirectory As String
        Public Property ModuleName As String
        Public Property ApplicationDirectory As String = AppDomain.CurrentDomain.BaseDirectory
        Public Property TempDirectory As String = Path.GetTempPath()
    End Class

    Public Module MOD_General
        Public gSystemConfig As New CLS_SystemConfigInfo
    End Module
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_ComprobanteBAL
        ''' <summary>
        ''' The book id that the comprobantes of the stamping stand-in carry.
        ''' </summary>
        Public Const ComprobanteBookId As Integer = 200

        ''' <summary>
        ''' Printing and mailing are efacturas.exe's work: it is started for the comprobante.
        ''' </summary>
        Public Function PrintAndSendByMail(Comprobante As CLS_ComprobanteInfo, printPdf As Boolean, sendMailPdfXml As Boolean) As Integer
            Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "efacturas.exe"),
                          String.Format("{0} {1} VERPDFYENVIARFACTURA {2}", LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Password, Comprobante.UUID))
            Return 1
        End Function
    End Class
End Namespace

Namespace eFacturasWinForms
    Public Class CLS_Addenda
        ''' <summary>
        ''' The addenda configured for the receptor's RFC, if any (table Addendas).
        ''' </summary>
        Public Shared Function SelectAddenda(Rfc As String, TipoOperacion As String, NumeroOrden As String) As CLS_AddendaInfo
            Return If(BookEngine.Query("SELECT Rfc FROM Addendas WHERE Rfc = @r", Params("@r", Rfc)).Rows.Count = 0, Nothing, New CLS_AddendaInfo)
        End Function
    End Class
End Namespace
