' Moves parking-ticket records between outside sources and the ticket book, and turns unbilled
' tickets into a single invoice. GetEntityObject, Insert and Update read and write one ticket as a
' header-only row of the book named by BookName. GetBoletosParadox, GetBoletosCSV and
' GetDatatableFromCsv load raw ticket rows from a Paradox folder or a CSV file and hand them back
' as a DataSet or DataTable. GeneraFacturaGlobal picks tickets whose isfacturado is null or zero,
' builds one operation with a line per ticket, saves it, and stamps those rows with the saved id
' so later runs skip them. EliminarFacturaGlobal negates num_doc, which hides rows from the
' queries here that filter on num_doc > 0. Most methods catch errors, write a prefixed message to
' the console and throw a new Exception carrying that text.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces

Imports LORVAVEX.PROCNASA

Namespace DataLayer
    ''' <summary>
    ''' Reads and writes parking tickets in the Garberex_Boletos book, imports them from Paradox and
    ''' CSV sources, and issues the global invoice for unbilled tickets.
    ''' </summary>
    Public Class CLS_BoletosDAL
        ''' <summary>
        ''' Book name that the header table name and the book metadata are resolved from, through
        ''' GetHeaderTableName in GetEntityObject and CLS_Book.GetBook in GeneraFacturaGlobal and
        ''' EliminarFacturaGlobal.
        ''' </summary>
        Public Const BookName As String = "Garberex_Boletos"
        Public Const SubSetName As String = "SubSet-Garberex_Boletos"
        Public Const HeaderTableName As String = "Garberex_BoletosENC"
        Public Const DetailTableName As String = "Garberex_BoletosDET"

        ''' <summary>
        ''' Obtiene el boleto con el IdBoleto dado.
        ''' </summary>
        ''' <param name="IdBoleto">IdBoleto de tipo Integer que identifica al boleto</param>
        ''' <returns></returns>
        Public Function GetEntityObject(ByVal IdBoleto As Integer) As CLS_BoletosInfo
            ' Looks up one ticket by its IdBoleto. If no row matches, it returns a new, unfilled
            ' CLS_BoletosInfo and never returns Nothing, so callers must check the returned Id (0
            ' when unfilled) to detect a miss.
            Try
                ' The physical table name is resolved at run time from the book name, so the query
                ' follows whatever table the book is mapped to.
                Dim TableName As String = GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                ' The NUM_DOC > 0 filter skips rows that EliminarFacturaGlobal has negated, so a
                ' ticket removed that way is reported as not found.
                Dim Select_CMD As String = String.Format("Select * from {0} where NUM_DOC > 0 AND  IdBoleto = {1}", TableName, IdBoleto)
                Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(Select_CMD, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim FIL As New CLS_BoletosInfo
                ' Only the first row is read. If IdBoleto were duplicated among positive num_doc
                ' rows, the other rows would be ignored.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Each IIf swaps DBNull for a default: 0 for the id and an empty string for
                    ' every other column. The property's type then converts that value on
                    ' assignment. IIf evaluates both branches before choosing, but both branches
                    ' here only index the same row.
                    FIL.Id = IIf(IsDBNull(dt.Rows(0)("num_doc")), 0, dt.Rows(0)("num_doc"))
                    FIL.IdBoleto = IIf(IsDBNull(dt.Rows(0)("IdBoleto")), "", dt.Rows(0)("IdBoleto"))
                    FIL.IdPensionado = IIf(IsDBNull(dt.Rows(0)("IdPensionado")), "", dt.Rows(0)("IdPensionado"))
                    FIL.FechaEntrada = IIf(IsDBNull(dt.Rows(0)("FechaEntrada")), "", dt.Rows(0)("FechaEntrada"))
                    FIL.Placas = IIf(IsDBNull(dt.Rows(0)("Placas")), "", dt.Rows(0)("Placas"))
                    FIL.FechaSalida = IIf(IsDBNull(dt.Rows(0)("FechaSalida")), "", dt.Rows(0)("FechaSalida"))
                    FIL.HorasEstancia = IIf(IsDBNull(dt.Rows(0)("HorasEstancia")), "", dt.Rows(0)("HorasEstancia"))
                    FIL.HorasPagadas = IIf(IsDBNull(dt.Rows(0)("HorasPagadas")), "", dt.Rows(0)("HorasPagadas"))
                    FIL.HorasPorCobrar = IIf(IsDBNull(dt.Rows(0)("HorasPorCobrar")), "", dt.Rows(0)("HorasPorCobrar"))
                    FIL.IdSello = IIf(IsDBNull(dt.Rows(0)("IdSello")), "", dt.Rows(0)("IdSello"))
                    FIL.Tarifa = IIf(IsDBNull(dt.Rows(0)("Tarifa")), "", dt.Rows(0)("Tarifa"))
                    FIL.Descuento = IIf(IsDBNull(dt.Rows(0)("Descuento")), "", dt.Rows(0)("Descuento"))
                    FIL.ImporteaPagar = IIf(IsDBNull(dt.Rows(0)("ImporteaPagar")), "", dt.Rows(0)("ImporteaPagar"))
                    FIL.IdBoletoStatus = IIf(IsDBNull(dt.Rows(0)("IdBoletoStatus")), "", dt.Rows(0)("IdBoletoStatus"))
                    FIL.ImportePorCobrar = IIf(IsDBNull(dt.Rows(0)("ImportePorCobrar")), "", dt.Rows(0)("ImportePorCobrar"))
                    FIL.IdBoletoTipo = IIf(IsDBNull(dt.Rows(0)("IdBoletoTipo")), "", dt.Rows(0)("IdBoletoTipo"))
                    FIL.FechaSalidaReal = IIf(IsDBNull(dt.Rows(0)("FechaSalidaReal")), "", dt.Rows(0)("FechaSalidaReal"))
                    FIL.IsFacturado = IIf(IsDBNull(dt.Rows(0)("IsFacturado")), "", dt.Rows(0)("IsFacturado"))
                End If
                Return FIL
            Catch ex As Exception
                ' The original exception is not attached as an inner exception. Only its message
                ' survives in the text of the new exception.
                Dim msgError As String = String.Format("CLS_DepartamentoDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Adds a ticket to the book as a header row. The caller gets back whatever InsertinBook
        ''' returns.
        ''' </summary>
        Public Function Insert(ByVal EntityObject As CLS_BoletosInfo) As Integer
            Try
                If EntityObject IsNot Nothing Then
                    ' Each entry pairs a column name with its value and a field type, which tells
                    ' the book layer how to format that value. The names must match the header
                    ' table's columns exactly.
                    Dim ListFieldValuesHeader As New List(Of CLS_FieldValues)
                    With EntityObject
                        ' num_doc is deliberately left out here, unlike in Update, so the book
                        ' layer decides the document number of the new row.
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdBoleto", .IdBoleto, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdPensionado", .IdPensionado, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("FechaEntrada", .FechaEntrada, ModEnums.FieldType.DateType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("Placas", .Placas, ModEnums.FieldType.CharType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("FechaSalida", .FechaSalida, ModEnums.FieldType.DateType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("HorasEstancia", .HorasEstancia, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("HorasPagadas", .HorasPagadas, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("HorasPorCobrar", .HorasPorCobrar, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdSello", .IdSello, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("Tarifa", .Tarifa, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("Descuento", .Descuento, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("ImporteaPagar", .ImporteaPagar, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdBoletoStatus", .IdBoletoStatus, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("ImportePorCobrar", .ImportePorCobrar, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdBoletoTipo", .IdBoletoTipo, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("FechaSalidaReal", .FechaSalidaReal, ModEnums.FieldType.DateType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IsFacturado", .IsFacturado, ModEnums.FieldType.NumericType))
                    End With
                    ' Passing Nothing as the detail list writes a header with no detail rows.
                    Return InsertinBook(BookName, ListFieldValuesHeader, Nothing, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Else
                    ' A null argument ends up in the Catch below, so the caller sees this message
                    ' with the method prefix added.
                    Throw New Exception("No recibí el parámetro de Departamento.")
                End If
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_BoletosDAL.Insert: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Rewrites an existing ticket row with every field taken from EntityObject. Fields left
        ''' empty in the object are written as such, not skipped.
        ''' </summary>
        Public Function Update(ByVal EntityObject As CLS_BoletosInfo) As Integer
            Try
                If EntityObject IsNot Nothing Then
                    Dim ListFieldValuesHeader As New List(Of CLS_FieldValues)
                    With EntityObject
                        ' Unlike Insert, num_doc is sent from EntityObject.Id. Id is also passed
                        ' to UpdateinBook to pick the row, so an object loaded by GetEntityObject
                        ' keeps its identity.
                        ListFieldValuesHeader.Add(New CLS_FieldValues("num_doc", .Id, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdBoleto", .IdBoleto, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdPensionado", .IdPensionado, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("FechaEntrada", .FechaEntrada, ModEnums.FieldType.DateType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("Placas", .Placas, ModEnums.FieldType.CharType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("FechaSalida", .FechaSalida, ModEnums.FieldType.DateType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("HorasEstancia", .HorasEstancia, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("HorasPagadas", .HorasPagadas, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("HorasPorCobrar", .HorasPorCobrar, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdSello", .IdSello, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("Tarifa", .Tarifa, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("Descuento", .Descuento, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("ImporteaPagar", .ImporteaPagar, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdBoletoStatus", .IdBoletoStatus, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("ImportePorCobrar", .ImportePorCobrar, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IdBoletoTipo", .IdBoletoTipo, ModEnums.FieldType.NumericType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("FechaSalidaReal", .FechaSalidaReal, ModEnums.FieldType.DateType))
                        ListFieldValuesHeader.Add(New CLS_FieldValues("IsFacturado", .IsFacturado, ModEnums.FieldType.NumericType))
                    End With
                    Return UpdateinBook(BookName, ListFieldValuesHeader, Nothing, EntityObject.Id, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Else
                    Throw New Exception("No recibí el parámetro de Departamento.")
                End If
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_DepartamentoDAL.Update: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Reads tickets straight from a Paradox database folder through the Jet OLE DB provider.
        ''' It has no Catch, so connection and query errors reach the caller unchanged.
        ''' </summary>
        Function GetBoletosParadox(ByVal Path As String) As DataSet
            Using ObjConnection As New OleDb.OleDbConnection
                Dim ConnectionString As New StringBuilder("")
                ' Without a folder from the caller, the tickets are read from the default one.
                If String.IsNullOrEmpty(Path) Then Path = "M:\pasce\datos\"
                ' The Data Source is a folder, not a file. Paradox tables are files inside it, and
                ' the SELECT names the Boleto table within that folder.
                ConnectionString.Append("Provider=Microsoft.Jet.OLEDB.4.0;")
                ConnectionString.Append("Extended Properties=Paradox 5.x;")
                ConnectionString.Append("Data Source=" & Path & ";")
                ObjConnection.ConnectionString = ConnectionString.ToString
                ObjConnection.Open()

                Dim ObjCommand As New OleDb.OleDbCommand
                ObjCommand.Connection = ObjConnection
                ' Only rows matching all three filters are returned: idpensionado equal to 0,
                ' idboletostatus equal to 4, and a positive ImportePorCobrar.
                ObjCommand.CommandText = "SELECT * FROM Boleto where idpensionado = 0 and idboletostatus = 4 and ImportePorCobrar > 0;"

                Dim daControl As New OleDb.OleDbDataAdapter(ObjCommand)
                Dim ds As New DataSet()

                ' Fill loads every row into memory before the Using block disposes the connection,
                ' so the returned DataSet stays usable after the connection closes.
                daControl.Fill(ds)
                Return ds
            End Using
        End Function

        ''' <summary>
        ''' Writes the schema.ini that the text driver reads for the given CSV. The file is created
        ''' in the CSV's own folder, under a section named after the file.
        ''' </summary>
        Private Shared Sub WriteCSVSchema(ByVal CSVFilePath As String)
            Try
                Dim FInfo As New FileInfo(CSVFilePath)
                ' FileMode.Create overwrites any existing schema.ini in that folder, so settings
                ' for other files in the same folder are lost.
                Using fs As New FileStream(Path.Combine(FInfo.Directory.FullName, "schema.ini"), FileMode.Create, FileAccess.Write)
                    Using sw As New StreamWriter(fs)
                        sw.WriteLine(String.Format("[{0}]", FInfo.Name))
                        ' With ColNameHeader = False, the first line of the CSV is read as data,
                        ' and the driver assigns its own column names.
                        sw.WriteLine("ColNameHeader = False")
                        sw.WriteLine("Format = CSVDelimited")
                        ' MaxScanRows limits how many rows the driver samples to infer each
                        ' column's type. Values that differ after the first 25 rows may not fit
                        ' the inferred type.
                        sw.WriteLine("MaxScanRows = 25")
                        sw.WriteLine("CharacterSet=OEM")
                        sw.Close()
                    End Using
                    fs.Close()
                End Using
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_Excel.WriteCSVSchema: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Sub

#Region "CSV"
        ''' <summary>
        ''' Lee el CSV desde el Path dado asumiento que los valores están separados por comas y lo devuelve como un DataTable
        ''' </summary>
        Public Function GetBoletosCSV(ByVal FileInfo As System.IO.FileInfo) As DataTable
            ' Reads a CSV through the ODBC text driver after writing its schema.ini. The
            ' connection and adapter are released in Finally on both success and failure.
            Dim CSVFilePath As String = FileInfo.FullName
            Dim cn As Odbc.OdbcConnection = Nothing
            Dim da As Odbc.OdbcDataAdapter = Nothing
            Try
                ' The schema has to exist before the connection opens, because the driver reads
                ' schema.ini when it opens the file.
                WriteCSVSchema(CSVFilePath)
                Dim FInfo As New FileInfo(CSVFilePath)
                Dim dTable As New DataTable
                ' Dbq points at the folder. The file itself is the table named in the SELECT
                ' below.
                cn = New Odbc.OdbcConnection("Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=" + FInfo.Directory.FullName + ";Extensions=asc,csv,tab,txt;")
                cn.Open()
                da = New Odbc.OdbcDataAdapter(String.Format("select * from {0}", FInfo.Name), cn)
                ' The table is named after the file without its extension: a file named
                ' boletos.csv yields a table named boletos.
                dTable = New DataTable(FInfo.Name.Replace(FInfo.Extension, ""))
                da.Fill(dTable)
                cn.Close()
                Return dTable
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_Excel.GetCSVFileData: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            Finally
                If cn IsNot Nothing AndAlso cn.State = ConnectionState.Open Then cn.Close()
                If cn IsNot Nothing Then cn.Dispose()
                If da IsNot Nothing Then da.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Lee el CSV desde el Path dado asumiento que los valores están separados por comas y lo devuelve como un DataTable
        ''' Usa la libreria System.Data.OleDb y Microsoft.Jet.OLEDB.4.
        ''' </summary>
        ''' <param name="FileInfo"></param>
        Public Function GetDatatableFromCsv(ByVal FileInfo As FileInfo) As DataTable

            ' FileInfo must not be Nothing. A null reference fails on this line before the
            ' ArgumentException check is reached.
            If String.IsNullOrEmpty(FileInfo.Name) Then
                Throw New ArgumentException("No se ha especificado la ruta del archivo.")
            End If

            ' Aquí definimos la cadena de conexión. En su estructura se puede determinar el formato de los datos.  
            Dim constr As String = "Provider=Microsoft.Jet.OLEDB.4.0;Extended Properties='TEXT';Data Source=" & FileInfo.DirectoryName

            ' Unlike GetBoletosCSV, this method writes no schema.ini. Any schema.ini already in
            ' the folder, such as one left by WriteCSVSchema, controls how the Jet text provider
            ' parses the file.
            Dim dTable As New DataTable

            ' Usamos el objeto de conexión para crear el comando  
            ' Asignamos la consulta al comando estableciendo el objeto de conexión  
            Using conn As New OleDb.OleDbConnection(constr)

                Dim cmd As OleDb.OleDbCommand = conn.CreateCommand()
                ' The square brackets let file names containing dots or spaces be used as the
                ' table name.
                cmd.CommandText = String.Format("SELECT * FROM [{0}]", FileInfo.Name)

                ' Utilizamos el OleDbDataAdapter para llenar el DataTable.  
                Dim adaptador As New OleDb.OleDbDataAdapter(cmd)

                ' Fill opens the closed connection itself and closes it again when done, so no
                ' explicit Open call is needed.
                adaptador.Fill(dTable)

            End Using

            Return dTable
        End Function

#End Region

        ''' <summary>
        ''' Deja en la lista de folios solo los valores numéricos.
        ''' </summary>
        Private Shared Function LimpiaFolios(ByVal Folios As String) As String
            ' Rebuilds a comma-separated list from only the parts that parse as Long. For example,
            ' "12, 3a, 45" becomes "12,45", and Nothing or a list with no valid parts becomes an
            ' empty string.
            Dim Lista As New List(Of String)
            If Folios IsNot Nothing Then
                For Each Parte As String In Folios.Split(","c)
                    Dim Valor As Long
                    ' Long.TryParse accepts a leading sign, so negative values such as "-7" are
                    ' kept.
                    If Long.TryParse(Parte.Trim, Valor) Then
                        Lista.Add(Valor.ToString)
                    End If
                Next
            End If
            Return String.Join(",", Lista)
        End Function

        ''' <summary>
        ''' Builds and saves one invoice operation covering unbilled tickets. Folios is either the
        ''' literal "ALL" or a comma list of num_doc values. It returns the saved operation's id, or
        ''' 0 when no series is configured or no ticket qualifies.
        ''' </summary>
        Function GeneraFacturaGlobal(ByVal Folios As String, Optional ByVal Interfase As Boolean = False) As Integer
            Try


                Dim IOnQ As CLS_GalbedexOnQInfo
                Dim IOnQBAL As New CLS_GalbedexOnQBAL
                IOnQ = IOnQBAL.LoadGeneralConfiguracion
                ' Without a ticket series in the configuration, it returns at once. The Finally
                ' block still logs the end message, even though no start message was logged.
                If String.IsNullOrEmpty(IOnQ.SerieBoletos) Then
                    Return 0
                End If

                SetNewMensaje("Se Inicia proceso de Factura Global de Estacionamiento", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)


                'Obtenemos la Serie de los Boletos
                Dim BookTicket As New CLS_Book
                Dim Serie As New CLS_SerieInfo
                Dim SerieBAL As New CLS_SerieBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ' IsDBNull on a String is always False, so this IIf always resolves to
                ' SerieBoletos. IIf still evaluates every argument first, including
                ' IOnQ.Serie.ToString and SerieBAL.GetSerie(1).
                Serie = SerieBAL.GetSeriesBySerie(IIf(Not IsDBNull(IOnQ.SerieBoletos.ToString), IOnQ.SerieBoletos.ToString, IIf(Not IsDBNull(IOnQ.Serie.ToString), IOnQ.Serie.ToString, SerieBAL.GetSerie(1))))

                'Obtenemos los Datos de la Sucursal (1)
                Dim Surcursal As New CLS_SurcursalInfo
                Dim SucursalDAO As New CLS_SucursalDAO With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ' The invoice is always issued for the branch with id 1.
                Surcursal = SucursalDAO.GetSucursal(1)


                'Obtenemos los datos del Emisor
                Dim Compania As New CLS_CompaniaInfo
                Dim CompaniaBAL As New CLS_CompaniaBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                Compania = CompaniaBAL.GetCompaniaInfo()

                Dim Libro As CLS_BookInfo = BookTicket.GetBook(BookName)

                Dim Select_Cmd As String
                'Obtenemos los boletos que se van a hacer la factura global.
                If Folios = "ALL" Then
                    Select_Cmd = String.Format(My.Resources.spFoliosFacturadosEstacionamiento, Libro.HeaderTableName, BookTicket.GetBook(Serie.BookId).HeaderTableName, Serie.BookId)
                    Select_Cmd = Select_Cmd.Replace("BOLETOS", Libro.HeaderTableName)
                    Select_Cmd = Select_Cmd.Replace("DB_ENC", BookTicket.GetBook(Serie.BookId).HeaderTableName)
                    Select_Cmd = Select_Cmd.Replace("DB_DET", BookTicket.GetBook(Serie.BookId).DetailTableName)
                    PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(Select_Cmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 300)
                    Select_Cmd = String.Format("Select * from {0} where num_doc > 0 and isnull(isfacturado,0) = 0", Libro.HeaderTableName)
                Else
                    ' Outside "ALL" mode, tickets are matched by num_doc, not by IdBoleto.
                    ' Already-invoiced rows in the list are silently excluded.
                    Select_Cmd = String.Format("Select * from {0} where num_doc in ({1}) and isnull(isfacturado,0) = 0", Libro.HeaderTableName, LimpiaFolios(Folios))
                End If
                Dim Boletos As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(Select_Cmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 300)

                ' With no qualifying tickets, no operation is created and 0 is returned.
                If Boletos.Rows.Count = 0 Then Return 0

                'Generamos la Operación 
                Dim Operation As New CLS_OperacionInfo
                Dim i As Integer = 0
                SetNewMensaje("Procesando Registro.", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)
                For Each Boleto As DataRow In Boletos.Rows
                    i = i + 1
                    ' Header data is filled only on the first row. Every later row only adds a
                    ' detail line and adds to the running totals.
                    If i = 1 Then
                        Operation.FechaFactura = Now
                        ' The payment, usage, currency and fiscal-regime codes on the header are
                        ' fixed literals, not values read from configuration.
                        Operation.FormaPago = "01"
                        Operation.MetodoPago = "PUE"
                        Operation.UsoCFDI = "S01"
                        Operation.Moneda = "MXN"
                        Operation.Paridad = 1
                        'Datos del Receptor (Cliente)
                        Operation.Receptor.Rfc = IOnQ.RFCPublicoGral
                        Operation.Receptor.NombreComercial = "PUBLICO EN GENERAL"
                        Operation.Receptor.RazonSocial = "PUBLICO EN GENERAL"
                        Operation.Receptor.DomicilioFical.Calle = Compania.DomicilioFical.Calle
                        Operation.Receptor.DomicilioFical.noExterior = Compania.DomicilioFical.noExterior
                        Operation.Receptor.DomicilioFical.noInterior = Compania.DomicilioFical.noInterior
                        Operation.Receptor.DomicilioFical.Colonia = Compania.DomicilioFical.Colonia
                        Operation.Receptor.DomicilioFical.Municipio = Compania.DomicilioFical.Municipio
                        Operation.Receptor.DomicilioFical.Estado = Compania.DomicilioFical.Estado
                        Operation.Receptor.DomicilioFical.Pais = Compania.DomicilioFical.Pais
                        Operation.Receptor.DomicilioFical.CodigoPostal = Compania.DomicilioFical.CodigoPostal
                        Operation.Receptor.RegimenFiscalReceptor = "616"

                        Operation.TasaIva = IOnQ.IVA
                        Operation.Observaciones1 = ""
                        Operation.Observaciones3 = ""
                        Operation.Observaciones4 = ""
                        Operation.Observaciones5 = ""
                        Operation.ExtraNumerico9 = Libro.Id
                        ' With several tickets, the order number is a prefix ("FG" for "ALL",
                        ' "Grupo" otherwise), then a four-digit year, two-digit month, day, hour,
                        ' minute and second, then the series code. With one ticket, it is that
                        ' ticket's IdBoleto.
                        If Boletos.Rows.Count > 1 Then
                            Dim FechaActual As Date = Now
                            If Folios = "ALL" Then
                                Operation.NumeroOrden = String.Format("FG{0}{1}{2}{3}{4}{5}{6}", FechaActual.Year.ToString("0000"), FechaActual.Month.ToString("00"), FechaActual.Day.ToString("00"), FechaActual.Hour.ToString("00"), FechaActual.Minute.ToString("00"), FechaActual.Second.ToString("00"), Serie.Serie)
                            Else
                                Operation.NumeroOrden = String.Format("Grupo{0}{1}{2}{3}{4}{5}{6}", FechaActual.Year.ToString("0000"), FechaActual.Month.ToString("00"), FechaActual.Day.ToString("00"), FechaActual.Hour.ToString("00"), FechaActual.Minute.ToString("00"), FechaActual.Second.ToString("00"), Serie.Serie)
                            End If
                        Else
                            Operation.NumeroOrden = Boleto("IdBoleto")
                        End If
                        Operation.NumeroControl = Operation.NumeroOrden
                        Operation.NumCtaPago = ""
                        Operation.Serie = Serie
                        Operation.BookId = Serie.BookId
                        Operation.BookName = BookTicket.GetBook(Serie.BookId).HeaderTableName
                        Operation.Sucursal = Surcursal
                        ' The global-invoice email is set on the receptor only in "ALL" mode.
                        If Folios = "ALL" Then
                            Operation.Receptor.Email = IOnQ.CorreoFG
                        End If
                    End If

                    ' ImporteaPagar already includes VAT, so the net amount is derived by removing
                    ' the VAT and rounding to four decimals. Example: 116 with TasaIva 16 gives
                    ' 116 / 1.16 = 100, with VAT of 16.
                    Dim importe As Double = Boleto("ImporteaPagar")
                    importe = Math.Round(importe / (1 + (Operation.TasaIva / 100)), 4)
                    Dim Detalle As New CLS_OperacionDetalleInfo
                    Detalle.Codigo = "EST"
                    Detalle.Identificacion = "EST"
                    Detalle.Cantidad = 1
                    Detalle.Descripcion = "Venta"
                    Detalle.ValorUnitario = importe
                    Detalle.Importe = importe
                    ' The ticket's IdBoleto is kept on the line in ExtraNumerico10 and
                    ' Observaciones8, and also replaces Identificacion just below.
                    Detalle.ExtraNumerico10 = Boleto("IdBoleto")
                    Detalle.ExtraNumerico2 = 0
                    Detalle.ExtraNumerico3 = 0
                    ' ExtraNumerico4 stores the unrounded VAT amount, while IvaImporte on the next
                    ' lines is rounded to four decimals.
                    Detalle.ExtraNumerico4 = importe * (Operation.TasaIva / 100)
                    Detalle.Observaciones8 = Boleto("IdBoleto")
                    Detalle.ClaveProdServ = "01010101"
                    Detalle.ClaveUnidad = "ACT"
                    Detalle.IvaPorciento = Operation.TasaIva
                    Detalle.IvaImporte = Math.Round(Detalle.Importe * (Operation.TasaIva / 100), 4)
                    Detalle.Identificacion = Boleto("IdBoleto").ToString
                    Detalle.Unidades = ""
                    ' ObjetoImp is set only for lines that carry VAT. Lines with zero VAT keep
                    ' whatever default the detail object has.
                    If Detalle.IvaImporte > 0 Then
                        Detalle.ObjetoImp = "02"
                    End If
                    ' Lines with a zero or negative net amount are not added to the operation.
                    ' Their amounts still enter TotalIva and Subtotal below.
                    If Detalle.Importe > 0 Then
                        Operation.Detalle.Add(Detalle)
                    End If
                    Operation.ISHImporte = 0
                    ' TotalIva is rounded after each addition, while Subtotal is not. Two tickets
                    ' of 116 and 58 at 16% give Subtotal 150 and TotalIva 24, so TotalImporte
                    ' below is 174.
                    Operation.TotalIva = Math.Round(Operation.TotalIva + (importe * (Operation.TasaIva / 100)), 4)
                    Operation.Subtotal = Operation.Subtotal + importe
                Next
                Operation.TotalImporte = Operation.Subtotal + Operation.TotalIva + Operation.ISHImporte

                ' PeriodicidadSAT is set only when the receptor RFC equals this literal. For any
                ' other RFC, it stays unset.
                If Operation.Receptor.Rfc = "XAXX010101000" Then
                    Operation.PeriodicidadSAT = "01"
                End If
                'Se asignan los datos obligatorios para el SAT (Mes, Año, Exportación)
                Operation.MesesSAT = Date.Now.Month.ToString
                ' Pads a one-digit month with a leading zero, so month 3 becomes "03".
                If Operation.MesesSAT.Trim.Length = 1 Then
                    Operation.MesesSAT = "0" & Date.Now.Month.ToString
                End If
                Operation.Receptor.RegimenFiscalReceptor = "616"
                Operation.AnioSAT = Date.Now.Year.ToString
                Operation.ExportacionSAT = "01"

                Dim Bal As New CLS_OperacionBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ' Save returns the new operation's id. That id is written into isfacturado below
                ' and is also the value this method returns.
                Dim Id As Integer = Bal.Save(Serie, Operation)
                'Actualizamos el campo isfacturado de los boletos con el Id de la factura
                If Folios = "ALL" Then
                    Select_Cmd = String.Format("update {0} set isfacturado = {1} where num_doc > 0 and isnull(isfacturado,0) = 0", Libro.HeaderTableName, Id.ToString)
                Else
                    Select_Cmd = String.Format("update {0} set isfacturado = {1} where num_doc in ({2}) and isnull(isfacturado,0) = 0", Libro.HeaderTableName, Id.ToString, LimpiaFolios(Folios))
                End If
                PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(Select_Cmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 30)
                ' Only "ALL" mode goes on to create the CFD and launch the printing process. For
                ' an explicit list, the operation is only saved and the tickets marked.
                If Folios = "ALL" Then
                    ' Changes the shared system configuration's temporary folder and module name
                    ' before the CFD is created. These values stay set after this method returns.
                    gSystemConfig.TempDirectory = String.Format("{0}TEMP", PROCNASA.Funciones.mod_path_(IOnQ.DirectorioDeSalida))
                    gSystemConfig.ModuleName = "eFact"

                    'Generamos el CFD
                    Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                    Dim TipoComprobanteInfo As New CLS_TipoComprobanteInfo
                    Dim OperationDAO As New CLS_OperacionDAO
                    Dim OperationGeneratePDF As New CLS_OperacionInfo
                    TipoComprobanteInfo = TipoComprobanteBAL.GetTipoComprobante(Serie.OperationType)
                    Operation.Id = Id
                    ' The operation is reloaded by its saved Id so the CFD is built from the
                    ' stored record, not from the in-memory Operation object.
                    OperationGeneratePDF = OperationDAO.GetOperacion(Serie, Operation)
                    OperationGeneratePDF.InvoiceDate = Now.Date
                    OperationGeneratePDF.TipoComprobante = TipoComprobanteInfo

                    Dim OperationBAL As New CLS_OperacionBAL
                    Dim Comprobante As New CLS_ComprobanteInfo
                    Dim Addenda As CLS_AddendaInfo = eFacturasWinForms.CLS_Addenda.SelectAddenda(OperationGeneratePDF.Receptor.Rfc, CStr(CInt(OperationGeneratePDF.TipoComprobante.TipoOperacion)), OperationGeneratePDF.NumeroOrden)
                    ' The receptor regime is assigned again on the reloaded operation before the
                    ' CFD is created.
                    OperationGeneratePDF.Receptor.RegimenFiscalReceptor = "616"
                    Comprobante = OperationBAL.CreateCfdWithLorvavexLibrary2(OperationGeneratePDF, Addenda)
                    SetNewMensaje(String.Format("Se genero la factura Global de Estacionamiento: {0}-{1}", Comprobante.FolioSeries, Comprobante.FolioNumber), EntityObjects.CLS_BitacoraINFO.eTipoMensaje.FacturaGlobal, Interfase, True)

                    Dim comprobanteBal As New Facturak.BusinessLayer.CLS_ComprobanteBAL
                    SetNewMensaje("Imprimiendo Factura Global", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)

                    'Sending To Printer Invoice PDF
                    Comprobante.Email = IOnQ.CorreoFG
                    ' Errors while launching the external executable are only logged. The invoice
                    ' is already saved and the tickets are already marked, so the method still
                    ' returns Id.
                    Try
                        Dim pathEjecutable As String = String.Format("{0}\efacturas.exe", Application.StartupPath)
                        ' The arguments are the current user's login and password, a fixed action
                        ' word, and the CFD's UUID, separated by spaces.
                        Dim Argumento As String = String.Format("{0} {1} VERPDFYENVIARFACTURA {2}", PROCNASA.GLOBAL.gUsuario.Login, PROCNASA.GLOBAL.gUsuario.Password, Comprobante.UUID)
                        Process.Start(pathEjecutable, Argumento)
                    Catch ex As Exception
                        SetNewMensaje("Imprimiendo Factura: " & ex.Message, EntityObjects.CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase, True)
                    End Try

                End If
                Return Id
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_BoletosDAL.GeneraFacturaGlobal: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            Finally
                ' This end message is logged on every exit, whether by a return of 0, a normal
                ' return or an exception.
                SetNewMensaje("Proceso de Factura Global Terminado.", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)
            End Try
        End Function

        ''' <summary>
        ''' Hides tickets by multiplying their num_doc by -1, so queries filtered on num_doc &gt; 0
        ''' stop seeing them. Negative values pass through LimpiaFolios, so sending a negated
        ''' num_doc back through this method restores the positive value.
        ''' </summary>
        Function EliminarFacturaGlobal(ByVal Folios As String) As Integer
            Dim BookTicket As New CLS_Book
            Dim Libro As CLS_BookInfo = BookTicket.GetBook(BookName)
            ' The command is built outside the Try, so errors from CLS_Book.GetBook reach the
            ' caller without the method prefix.
            Dim Select_Cmd As String = String.Format("Update {0} set num_doc = num_doc * -1 where num_doc in ({1})", Libro.HeaderTableName, LimpiaFolios(Folios))
            Try
                PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(Select_Cmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 30)
                ' It returns 1 after any successful execution, even when no row matched the list.
                Return 1
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_BoletosDAL.EliminarFacturaGlobal: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)

            End Try

        End Function

    End Class
End Namespace
