#Region "Imports"
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.Business
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
#End Region

Namespace DataLayer
''' <summary>
''' Data-access class for the Garberex_Consumos book, which holds restaurant-check header rows. It
''' reads and writes those rows through eBOOK, pulls the current day's checks from an external
''' database and groups unbilled rows into one global invoice operation. It also creates and cancels
''' individual invoices and imports invoice and payment text files. It keeps no instance state:
''' every method reads [GLOBAL].CONFIG.SystemConnectionString and some set gSystemConfig. Most
''' methods write errors to the console and rethrow with a "Class.Method:" prefix, while
''' GeneraFactura and CancelaFactura log through SetNewMensaje and return 0 or False.
''' </summary>
Public Class CLS_ConsumosAYBDAL

    ''' <summary>
    ''' Book name passed to eBOOK. GetEntityObject, Insert, Update, GeneraFacturaGlobal and
    ''' EliminarFacturaGlobal turn it into the physical header table name at run time, so queries
    ''' follow the book configuration rather than a hard-coded table.
    ''' </summary>
    Public Const BookName As String = "Garberex_Consumos"
    ''' <summary>
    ''' Concatenated at compile time, so it reads "SubSet-Garberex_Consumos".
    ''' </summary>
    Public Const SubSetName As String = "SubSet-" + BookName

    ''' <summary>
    ''' GetEntityObject declares a local with this same name and takes its value from eBOOK. Inside
    ''' that method the local shadows this constant, so this text is not what its query uses.
    ''' </summary>
    Public Const HeaderTableName As String = "Garberex_ConsumosENC"
    Public Const DetailTableName As String = "Garberex_ConsumosDET"
#Region "Constructors"

    ''' <summary>
    ''' There are no fields to initialise, so a new instance can be used at once and instances are
    ''' interchangeable.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Reads the header row whose IdCHEQUE equals the argument and maps its columns onto a new
    ''' CLS_ConsumosAYBInfo. Only the first row is read, so duplicate checks beyond it are ignored.
    ''' When no row matches, the caller gets the freshly constructed entity with whatever defaults
    ''' that class gives.
    ''' </summary>
    Public Function GetEntityObject(ByVal IdCheque As Integer) As CLS_ConsumosAYBInfo
        Try
            ' The table name comes from eBOOK metadata for BookName at each call, so a renamed
            ' physical table needs no change here.
            Dim HeaderTableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' IdCheque is an Integer, so the formatted text holds only digits. For example, 5192
            ' yields "Select * from <header table> where IdCHEQUE = 5192".
            Dim Query As String = String.Format("Select * from {0} where IdCHEQUE = {1}", HeaderTableName, IdCheque)
            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(Query, [GLOBAL].CONFIG.SystemConnectionString)
            Dim EntityObject As New CLS_ConsumosAYBInfo
            ' A Nothing table or an empty result both skip the mapping, and the unfilled entity is
            ' still returned instead of raising an error.
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Each column is tested with IsDBNull. A database null becomes 0 for numeric
                    ' columns and "" for text and date columns, and VB late conversion then turns
                    ' the chosen value into the property's type. num_doc, the book's row key,
                    ' lands in Id.
                    EntityObject.Id = IIf(IsDBNull(dt.Rows(0)("num_doc")), 0, dt.Rows(0)("num_doc"))
                    EntityObject.IdCheque = IIf(IsDBNull(dt.Rows(0)("IdCheque")), "", dt.Rows(0)("IdCheque"))
                    EntityObject.CentroConsumo = IIf(IsDBNull(dt.Rows(0)("CentroConsumo")), "", dt.Rows(0)("CentroConsumo"))
                    EntityObject.Turno = IIf(IsDBNull(dt.Rows(0)("Turno")), "", dt.Rows(0)("Turno"))
                    EntityObject.Fecha = IIf(IsDBNull(dt.Rows(0)("Fecha")), "", dt.Rows(0)("Fecha"))
                    EntityObject.Sub_Total = IIf(IsDBNull(dt.Rows(0)("Sub_Total")), 0, dt.Rows(0)("Sub_Total"))
                    EntityObject.Propina = IIf(IsDBNull(dt.Rows(0)("Propina")), 0, dt.Rows(0)("Propina"))
                    EntityObject.Impuesto = IIf(IsDBNull(dt.Rows(0)("Impuesto")), 0, dt.Rows(0)("Impuesto"))
                    EntityObject.ImporteaPagar = IIf(IsDBNull(dt.Rows(0)("ImporteaPagar")), 0, dt.Rows(0)("ImporteaPagar"))
                    ' GeneraFacturaGlobal writes the id of the operation that billed the check
                    ' into isfacturado. A nonzero value here is therefore that operation id, not
                    ' just a flag.
                    EntityObject.IsFacturado = IIf(IsDBNull(dt.Rows(0)("IsFacturado")), 0, dt.Rows(0)("IsFacturado"))
                    ' GeneraFacturaGlobal sets BookID to the BookId of the invoice series used to
                    ' bill the check.
                    EntityObject.BookID = IIf(IsDBNull(dt.Rows(0)("BookID")), 0, dt.Rows(0)("BookID"))
                End If
            End If
            Return EntityObject
        Catch ex As Exception
            ' The original exception is reduced to its message, so the rethrown Exception carries
            ' the prefixed text but not the inner exception or its stack.
            Dim msgError As String = String.Format("CLS_ConsumosAYBDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msgError)
            Throw New Exception(msgError)
        End Try
    End Function

    ''' <summary>
    ''' Adds a header row to the book and returns whatever eBOOK.InsertinBook returns. num_doc is
    ''' not in the field list, unlike in Update, so the row key is not set from the entity here.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_ConsumosAYBInfo) As Integer
        Try
            ' A Nothing argument throws inside the Try. The Catch then rewraps it, so the caller
            ' sees the message prefixed with "CLS_ConsumosAYBDAL.Insert:".
            If (Not EntityObject Is Nothing) Then
                With EntityObject
                    ' Each CLS_FieldValues pairs a column name with the entity value and an eBOOK
                    ' type tag. Fecha is tagged Date, CentroConsumo and Turno are variable-length
                    ' text, and the amounts and ids are tagged TextualFixedLength.
                    Dim lFields As List(Of Common.DataLayer.CLS_FieldValues) = New List(Of Common.DataLayer.CLS_FieldValues)
                    With EntityObject
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="IdCheque", FieldValue:=.IdCheque, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="CentroConsumo", FieldValue:=.CentroConsumo, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualVariableLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Turno", FieldValue:=.Turno, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualVariableLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Fecha", FieldValue:=.Fecha, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.Date))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Sub_Total", FieldValue:=.Sub_Total, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="IsFacturado", FieldValue:=.IsFacturado, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Propina", FieldValue:=.Propina, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Impuesto", FieldValue:=.Impuesto, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="ImporteaPagar", FieldValue:=.ImporteaPagar, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="BookID", FieldValue:=.BookID, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                    End With
                    ' Values is passed as Nothing because every value already travels inside the
                    ' Fields list.
                    Insert = eBOOK.DataLayer.Functions.InsertinBook(BookName:=BookName,
                                                                    Fields:=lFields,
                                                                    Values:=Nothing,
                                                                    CnnString:=[GLOBAL].CONFIG.SystemConnectionString)

                End With
                ' Insert was assigned through the function name, so this returns the value
                ' InsertinBook gave back.
                Return Insert
            Else
                Throw New Exception("No recibí el parámetro de Departamento.")
            End If
        Catch ex As Exception
            Dim MsgError As String = String.Format("CLS_ConsumosAYBDAL.Insert: {0}", ex.Message)
            Console.WriteLine(MsgError)
            Throw New Exception(MsgError)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing header row. It builds the same column list as Insert, adds num_doc, and
    ''' passes EntityObject.Id as the key that picks the row. The result is whatever
    ''' eBOOK.UpdateinBook returns.
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_ConsumosAYBInfo) As Integer
        Try
            If (Not EntityObject Is Nothing) Then
                With EntityObject
                    Dim lFields As List(Of Common.DataLayer.CLS_FieldValues) = New List(Of Common.DataLayer.CLS_FieldValues)
                    With EntityObject
                        ' The key column travels with the other values, and the same Id is also
                        ' passed separately as key to UpdateinBook.
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="num_doc", FieldValue:=.Id, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="IdCheque", FieldValue:=.IdCheque, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="CentroConsumo", FieldValue:=.CentroConsumo, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualVariableLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Turno", FieldValue:=.Turno, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualVariableLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Fecha", FieldValue:=.Fecha, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.Date))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Sub_Total", FieldValue:=.Sub_Total, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="IsFacturado", FieldValue:=.IsFacturado, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Propina", FieldValue:=.Propina, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="Impuesto", FieldValue:=.Impuesto, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="ImporteaPagar", FieldValue:=.ImporteaPagar, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="IsFacturado", FieldValue:=.IsFacturado, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                        lFields.Add(New Common.DataLayer.CLS_FieldValues(FieldName:="BookID", FieldValue:=.BookID, FieldType:=eBOOK.DataLayer.ModEnums.FieldType.TextualFixedLength))
                    End With
                    ' key:=EntityObject.Id is what selects the row. An Id that matches no row is
                    ' handled entirely inside UpdateinBook.
                    Update = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(bookName:=BookName,
                                                                                   fields:=lFields,
                                                                                   values:=Nothing,
                                                                                   key:=EntityObject.Id,
                                                                                   cnnString:=[GLOBAL].CONFIG.SystemConnectionString)
                End With
                Return Update
            Else
                ' The wording matches Insert. The Catch below adds the
                ' "CLS_ConsumosAYBDAL.Update:" prefix, which tells the two apart.
                Throw New Exception("No recibí el parámetro de Departamento.")
            End If
        Catch ex As Exception
            Dim MsgError As String = String.Format("CLS_ConsumosAYBDAL.Update: {0}", ex.Message)
            Console.WriteLine(MsgError)
            Throw New Exception(MsgError)
        End Try
    End Function
    ''' <summary>
    ''' Reads the current day's checks from an external SQL Server database whose server, user,
    ''' password and database come from the CLS_GalbedexOnQInfo argument. It returns the raw
    ''' DataTable with every column of hotche, and the caller decides how to map it.
    ''' </summary>
    Public Function GetConsumosAYB(ByVal RenvovikOnQConfigInfo As CLS_GalbedexOnQInfo) As DataTable
        Try
            Dim sb As New StringBuilder("")
            Dim server As String = RenvovikOnQConfigInfo.ServidorTCA
            Dim user As String = RenvovikOnQConfigInfo.UsuarioTCA
            Dim pass As String = RenvovikOnQConfigInfo.PassTCA
            Dim database As String = RenvovikOnQConfigInfo.dbTCA
            ' The date uses the local clock: a four-digit year followed by zero-padded two-digit
            ' month and day, so month 3 becomes "03". It must match the text format stored in
            ' fec_che.
            Dim fecha As String = $"{Now.Year.ToString()}{Now.Month.ToString("00")}{Now.Day.ToString("00")}"
            ' The pieces build a connection string of the form "server=S;uid=U;pwd=P;database=D".
            ' The last segment has no trailing semicolon.
            sb.Append($"server={server};")
            sb.Append($"uid={user};pwd={pass};")
            sb.Append($"database={database}")

            ' Rows pass only when for_pago is not H, X or M, fec_che is today, sub_total is above
            ' zero, caja is 01, 02 or 10, and status is 1. Every filter is literal text inside the
            ' query.
            Dim SQLQueryConsumos As String = $"SELECT * FROM hotche WHERE (for_pago NOT IN ('H', 'X','M')) AND (fec_che = '{fecha}') AND (sub_total > 0) and caja in ('01','02','10') and status = 1;"
            ' This overload takes a third argument, 300, which the helper receives along with the
            ' query and the built connection string.
            Dim dtDatosConsumo As DataTable = DataAccess.SqlHelper.ExecuteDatatable(SQLQueryConsumos, sb.ToString(), 300)
            Return dtDatosConsumo
        Catch ex As Exception
            Dim MsgError As String = String.Format("CLS_ConsumosAYBDAL.GetConsumosAYB: {0}", ex.Message)
            Console.WriteLine(MsgError)
            Throw New Exception(MsgError)
        End Try
    End Function
    ''' <summary>
    ''' Gathers unbilled check rows into one prefactura operation and saves it. Each billed row then
    ''' has the new operation id written into isfacturado. With Folios = "ALL" it also stamps the
    ''' CFDI, prints it and mails it. It returns the operation id, or 0 when no row qualifies. Cajas
    ''' is "centro-serie" or just "serie"; Folios is "ALL" or a comma list of num_doc values.
    ''' </summary>
    Public Function GeneraFacturaGlobal(ByVal Folios As String, ByVal RenvovikOnQConfigInfo As CLS_GalbedexOnQInfo, ByVal Cajas As String, Optional ByVal Interfase As Boolean = False) As Integer


        Try
            ' Interfase is forwarded unchanged to every SetNewMensaje call, so a single flag
            ' controls where the whole run's messages go.
            SetNewMensaje("Se Inicia proceso de Factura Global de Consumos", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)

            Dim bookBAL As New eBOOK.BusinessLayer.CLS_Book
            Dim serieInfo As New CLS_SerieInfo
            Dim serieBAL As New Facturak.BusinessLayer.CLS_SerieBAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}

            Dim sCentroConsumo As String = ""
            ' Cajas is split on "-". For example, "BAR-FB" gives the series "FB" and a filter on
            ' CentroConsumo "BAR". "FB" alone names the series and adds no centro filter. An empty
            ' string splits into one empty element and takes the second branch.
            Dim vCentrosDeconsumo As String() = Cajas.Split("-")
            If vCentrosDeconsumo.Count > 1 Then
                ' The text after the dash names the invoice series handed to GetSeriesBySerie. The
                ' resulting serieInfo decides the invoice book, the BookId written back to the
                ' rows and the suffix of NumeroOrden.
                serieInfo = serieBAL.GetSeriesBySerie(IIf(Not IsDBNull(vCentrosDeconsumo(1)), vCentrosDeconsumo(1), IIf(Not IsDBNull(RenvovikOnQConfigInfo.Serie.ToString()), RenvovikOnQConfigInfo.Serie.ToString(), serieBAL.GetSerie(IdSerie:=1))))
                ' Single quotes are doubled so a centro name containing an apostrophe stays inside
                ' the SQL literal. The fragment starts with "and" because it is appended to each
                ' WHERE clause used to select and to mark rows.
                sCentroConsumo = String.Format(format:="and CentroConsumo = '{0}'", arg0:=vCentrosDeconsumo(0).Replace("'", "''"))
            Else
                serieInfo = serieBAL.GetSeriesBySerie(IIf(Not IsDBNull(vCentrosDeconsumo(0)), vCentrosDeconsumo(0), IIf(Not IsDBNull(RenvovikOnQConfigInfo.Serie.ToString()), RenvovikOnQConfigInfo.Serie.ToString(), serieBAL.GetSerie(IdSerie:=1))))
            End If

            Dim sucursalinfo As New CLS_SurcursalInfo
            ' The branch is always id 1. Its address becomes the receptor's fiscal address, and
            ' the branch itself is attached to the operation.
            sucursalinfo = New CLS_SucursalDAO With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}.GetSucursal(idsucursal:=1)

            ' The consumos book's HeaderTableName is used in the resource script, the row
            ' selection and the final isfacturado update.
            Dim bookInfo As eBook.EntityObjects.CLS_BookInfo = bookBAL.GetBook(BookName)

            Dim sqlCmd As String
            If Folios = "ALL" Then
                ' The resource script is filled twice. {0}, {1} and {2} take the consumos header
                ' table, the invoice book's header table and the series BookId, and the Replace
                ' calls then fill the tokens CONSUMOS, DB_ENC, DB_DET and IDBOOK with the same
                ' objects.
                sqlCmd = String.Format(My.Resources.spFoliosFacturadosConsumos, bookInfo.HeaderTableName, bookBAL.GetBook(serieInfo.BookId).HeaderTableName, serieInfo.BookId)
                sqlCmd = sqlCmd.Replace("CONSUMOS", bookInfo.HeaderTableName)
                sqlCmd = sqlCmd.Replace("DB_ENC", bookBAL.GetBook(serieInfo.BookId).HeaderTableName)
                sqlCmd = sqlCmd.Replace("DB_DET", bookBAL.GetBook(serieInfo.BookId).DetailTableName)
                sqlCmd = sqlCmd.Replace("IDBOOK", serieInfo.BookId.ToString())

                ' The script runs before the SELECT below, so whatever it changes in these tables
                ' is already visible when the unbilled rows are chosen.
                DataAccess.SqlHelper.ExecuteNonQuery(sqlCmd, [GLOBAL].CONFIG.SystemConnectionString, 300)

                ' num_doc > 0 leaves out rows that EliminarFacturaGlobal has negated, and
                ' isfacturado = 0 leaves out rows already tied to an operation. The centro
                ' fragment narrows the set further when Cajas named one.
                sqlCmd = String.Format("Select * from {0} where num_doc > 0 and isfacturado = 0 {1}", bookInfo.HeaderTableName, sCentroConsumo)
            Else
                ' FoliosValidos accepts only digits, commas, spaces and hyphens. "12, 15,20"
                ' passes; "12a", an empty string or Nothing raise the exception, which the Catch
                ' rewraps.
                If Not FoliosValidos(Folios) Then Throw New Exception("La lista de folios no es válida.")
                ' The validated list is placed verbatim inside IN (...). For example, "12,15"
                ' selects num_doc 12 and 15, if they are still unbilled.
                sqlCmd = String.Format("Select * from {0} where num_doc in ({1}) and isfacturado = 0 {2}", bookInfo.HeaderTableName, Folios, sCentroConsumo)
            End If
            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(sqlCmd, [GLOBAL].CONFIG.SystemConnectionString, 300)

            ' Returning here happens before anything is saved or marked. The Finally still logs
            ' the end message.
            If dt.Rows.Count = 0 Then
                Return 0
            End If

            ' A single operation accumulates every row, so one invoice covers the whole selection.
            ' idOperacion starts at 0 and is assigned only after the loop, by the Save call.
            Dim operacionInfo As New CLS_OperacionInfo
            Dim idOperacion As Integer


            Dim contProcesados As Integer = 0
            SetNewMensaje("Procesando Registro.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
            For Each dr As DataRow In dt.Rows
                contProcesados += 1
                ' The counter counts rows read, including rows skipped below for a zero net
                ' amount.
                SetMensaje($"Procesando Registro {contProcesados.ToString()} de {dt.Rows.Count.ToString()}", Interfase)
                If idOperacion = 0 Then
                    operacionInfo.FechaFactura = Now()
                    operacionInfo.FormaPago = "01"             '01 - Efectivo
                    operacionInfo.MetodoPago = "PUE"
                    operacionInfo.UsoCFDI = "P01"               'P01 - Por Definir (4.0)
                    operacionInfo.Moneda = "MXN"                'MXN - Peso Mexicano
                    operacionInfo.Paridad = 1                   'PARIDAD
                    ' The receptor is the public RFC from configuration with fixed trade and legal
                    ' names. The address fields are copied from branch 1.
                    operacionInfo.Receptor.Rfc = RenvovikOnQConfigInfo.RFCPublicoGral
                    operacionInfo.Receptor.NombreComercial = "PUBLICO EN GENERAL"
                    operacionInfo.Receptor.RazonSocial = "PUBLICO EN GENERAL"
                    operacionInfo.Receptor.DomicilioFical.Calle = sucursalinfo.Calle
                    operacionInfo.Receptor.DomicilioFical.noExterior = sucursalinfo.NoExterior
                    operacionInfo.Receptor.DomicilioFical.noInterior = sucursalinfo.NoInterior
                    operacionInfo.Receptor.DomicilioFical.Colonia = sucursalinfo.Colonia
                    operacionInfo.Receptor.DomicilioFical.Municipio = sucursalinfo.Municipio
                    operacionInfo.Receptor.DomicilioFical.Estado = sucursalinfo.Estado
                    operacionInfo.Receptor.DomicilioFical.Pais = sucursalinfo.Pais
                    operacionInfo.Receptor.DomicilioFical.CodigoPostal = sucursalinfo.CodigoPostal
                    ' The IVA rate is a percentage, such as 16, and drives the net-amount division
                    ' and every IVA figure computed below.
                    operacionInfo.TasaIva = RenvovikOnQConfigInfo.IVA
                    operacionInfo.Observaciones1 = ""  'MesaMesero
                    operacionInfo.Observaciones3 = ""  'ID MOVIMIENTO
                    operacionInfo.Observaciones4 = ""  'IDSESION
                    operacionInfo.Observaciones5 = ""  'idmesadeldia
                    operacionInfo.NumCtaPago = "NO IDENTIFICADO"
                    ' The operation carries the whole series object plus its BookId. BookName is
                    ' given the invoice book's header table name, which the isgenerated update
                    ' later uses as its table.
                    operacionInfo.Serie = serieInfo
                    operacionInfo.BookId = serieInfo.BookId
                    operacionInfo.BookName = bookBAL.GetBook(serieInfo.BookId).HeaderTableName
                    operacionInfo.Sucursal = sucursalinfo
                    ' ExtraNumerico9 records the consumos book id on the invoice, linking it back
                    ' to the source book.
                    operacionInfo.ExtraNumerico9 = bookInfo.Id

                    Dim dt1 As Date = Now
                    If Folios = "ALL" Then
                        ' The order number is "FG" plus the year, month, day, hour, minute and
                        ' second, then the series; a folio list uses "Grupo" instead. IsFacturado
                        ' and ImportTXT both treat control numbers starting with "FG" as
                        ' groupings.
                        operacionInfo.NumeroOrden = $"FG{dt1.Year.ToString("0000")}{dt1.Month.ToString("00")}{dt1.Day.ToString("00")}{dt1.Hour.ToString("00")}{dt1.Minute.ToString("00")}{dt1.Second.ToString("00")}{serieInfo.Serie}"
                    Else
                        operacionInfo.NumeroOrden = $"Grupo{dt1.Year.ToString("0000")}{dt1.Month.ToString("00")}{dt1.Day.ToString("00")}{dt1.Hour.ToString("00")}{dt1.Minute.ToString("00")}{dt1.Second.ToString("00")}{serieInfo.Serie}"
                    End If
                End If

                ' Sub_total is treated as a gross amount: it is divided by 1 + rate/100 and
                ' rounded to 2 decimals. For example, 116.00 at 16 gives 116 / 1.16 = 100.00 net,
                ' with 16.00 of IVA.
                Dim subTot = CDbl(dr("Sub_total"))
                subTot = Math.Round(subTot / (1 + (operacionInfo.TasaIva / 100)), 2)

                ' Rows whose net amount rounds to 0 or below add no line. They still match the
                ' WHERE of the later update, so they are marked with the operation id too.
                If subTot > 0 Then
                    Dim operacionDetalleInfo As New CLS_OperacionDetalleInfo
                    ' Identificacion and Unidades are set here and then overwritten further down,
                    ' by the check id and "Actividad". Codigo stays "ALI".
                    operacionDetalleInfo.Codigo = "ALI"
                    operacionDetalleInfo.Identificacion = "ALI"
                    operacionDetalleInfo.Cantidad = 1
                    operacionDetalleInfo.Unidades = "NO APLICA"
                    operacionDetalleInfo.Descripcion = String.Format("{0} - CONSUMO", dr("IdCheque").ToString())
                    operacionDetalleInfo.ValorUnitario = subTot
                    operacionDetalleInfo.Importe = subTot
                    ' ExtraNumerico10 keeps the check id on each line. IsFacturado later searches
                    ' the detail column ExtraNumericoDET10 for a consumo number to decide whether
                    ' a check was already invoiced.
                    operacionDetalleInfo.ExtraNumerico10 = dr("IdCheque")
                    ' The tip is stored on the line and summed into ExtraNumerico1. It never
                    ' enters Subtotal, TotalIva or TotalImporte.
                    operacionDetalleInfo.ExtraNumerico2 = dr("Propina")
                    operacionDetalleInfo.ExtraNumerico3 = 0
                    ' ExtraNumerico4 and IvaImporte hold the same unrounded product. For example,
                    ' 100.00 × 16 / 100 = 16.
                    operacionDetalleInfo.ExtraNumerico4 = subTot * (operacionInfo.TasaIva / 100)
                    operacionDetalleInfo.ClaveProdServ = "01010101"
                    operacionDetalleInfo.ClaveUnidad = "ACT"
                    operacionDetalleInfo.IvaPorciento = operacionInfo.TasaIva
                    operacionDetalleInfo.IvaImporte = (operacionDetalleInfo.Importe * (operacionInfo.TasaIva / 100))
                    operacionDetalleInfo.Identificacion = dr("IdCheque").ToString() 'NumeroCheque
                    operacionDetalleInfo.Unidades = "Actividad"
                    operacionInfo.Detalle.Add(operacionDetalleInfo)
                    ' ISHImporte is forced to 0 on every line, so the final total is only Subtotal
                    ' plus TotalIva.
                    operacionInfo.ISHImporte = 0

                    ' The running totals use the rounded net amount. Two rows of 116.00 and 58.00
                    ' at 16 add 100 + 50 = 150 to Subtotal and 16 + 8 = 24 to TotalIva.
                    operacionInfo.TotalIva += subTot * (operacionInfo.TasaIva / 100)
                    operacionInfo.ExtraNumerico1 += dr("Propina") 'Guardo temporalmente la propina para restarla del total
                    operacionInfo.Subtotal += subTot
                End If

            Next

            ' Continuing that example, TotalImporte = 150 + 24 + 0 = 174.
            operacionInfo.TotalImporte = operacionInfo.Subtotal + operacionInfo.TotalIva + operacionInfo.ISHImporte

            ' Save returns the new operation id. It must exist before the rows are marked, because
            ' that id is the value written into isfacturado.
            idOperacion = New CLS_OperacionBAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}.Save(serieInfo, operacionInfo)
            If Folios = "ALL" Then
                ' The WHERE repeats the selection filter. Writing the operation id into
                ' isfacturado takes these rows out of every later "isfacturado = 0" selection, and
                ' bookID records the invoice series' book. Placeholder order is {1} id, {2} centro
                ' filter, {3} book.
                sqlCmd = String.Format("update {0} set isfacturado = {1}, bookID = {3} where num_doc > 0 and isfacturado = 0 {2}", bookInfo.HeaderTableName, idOperacion.ToString(), sCentroConsumo, serieInfo.BookId.ToString())
            Else
                ' The folio-list form uses the same IN list, so only the requested folios that
                ' were still unbilled are marked.
                sqlCmd = String.Format("update {0} set isfacturado = {1}, bookID = {4} where num_doc in ({2}) and isfacturado = 0 {3}", bookInfo.HeaderTableName, idOperacion.ToString(), Folios, sCentroConsumo, serieInfo.BookId.ToString())
            End If
            ' This call is given 30 rather than the 300 passed to the earlier queries.
            DataAccess.SqlHelper.ExecuteNonQuery(sqlCmd, [GLOBAL].CONFIG.SystemConnectionString, 30)


            ' Only the "ALL" path goes on to stamp, print and mail. A folio list ends with a saved
            ' prefactura and marked rows.
            If Folios = "ALL" Then
                'Genera el CFD de la Factura Global
                gSystemConfig.TempDirectory = String.Format("{0}TEMP", Funciones.mod_path_(RenvovikOnQConfigInfo.DirectorioDeSalida))
                gSystemConfig.ModuleName() = "eFact"

                Dim tpComprobanteBAL As New CLS_TipoComprobanteBAL
                Dim tpComprobanteInfo As New CLS_TipoComprobanteInfo
                Dim operacionDAO As New CLS_OperacionDAO
                Dim operacionWork As New CLS_OperacionInfo
                ' The voucher type comes from the series' OperationType, so the series alone
                ' decides what kind of CFDI is produced.
                tpComprobanteInfo = tpComprobanteBAL.GetTipoComprobante(serieInfo.OperationType)
                ' Id is set to the saved operation so GetOperacion reloads it as stored, and the
                ' CFDI is built from the database copy rather than the in-memory one.
                operacionInfo.Id = idOperacion
                operacionWork = operacionDAO.GetOperacion(serieInfo, operacionInfo)
                operacionWork.InvoiceDate = Now().Date
                operacionWork.TipoComprobante = tpComprobanteInfo

                Dim operacionBAL As New CLS_OperacionBAL
                Dim comprobanteInfo As New CLS_ComprobanteInfo
                ' The addenda is selected from the receptor RFC, the operation type and
                ' NumeroOrden, which for this path starts with "FG".
                Dim addendaFG As CLS_AddendaInfo = eFacturasWinForms.CLS_Addenda.SelectAddenda(operacionWork.Receptor.Rfc, operacionWork.TipoComprobante.TipoOperacion, operacionWork.NumeroOrden)
                ' The returned comprobante supplies the series and folio shown in the next message
                ' and is then printed and mailed.
                comprobanteInfo = operacionBAL.CreateCfdWithLorvavexLibrary2(operacionWork, addendaFG)

                SetNewMensaje($"Se genero la factura Global de Consumos: {comprobanteInfo.FolioSeries}-{comprobanteInfo.FolioNumber}", CLS_BitacoraINFO.eTipoMensaje.FacturaGlobal, Interfase)

                Dim comprobanteBAL As New Facturak.BusinessLayer.CLS_ComprobanteBAL
                SetNewMensaje("Imprimiendo Factura Global", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                ' The global invoice is mailed to the CorreoFG address from configuration, not to
                ' the receptor.
                comprobanteInfo.Email = RenvovikOnQConfigInfo.CorreoFG
                Dim res As Integer
                ' Print or mail failures are only logged. res then stays 0, so the invoice is not
                ' marked as generated, but the operation id is still returned.
                Try
                    res = comprobanteBAL.PrintAndSendByMail(Comprobante:=comprobanteInfo, printPdf:=True, sendMailPdfXml:=True)
                Catch ex As Exception
                    SetNewMensaje("Imprimiendo Factura Global: " & ex.Message, CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase)
                End Try

                If res > 0 Then
                    ' A positive result sets isgenerated = 1 on the invoice book's header row
                    ' whose num_doc is the operation id. IsFacturado only counts invoices with
                    ' IsGenerated = 1.
                    sqlCmd = String.Format("update {0} set isgenerated = 1 where num_doc = {1}", operacionWork.BookName, idOperacion.ToString())
                    DataAccess.SqlHelper.ExecuteNonQuery(sqlCmd, [GLOBAL].CONFIG.SystemConnectionString, 30)
                End If
            End If
            'El cheque incluye Bebidas, Alimentos, Tips 
            Return idOperacion
        Catch ex As Exception
            ' The prefix reads "CLS_ConsumosDAL", not the class name, so search logs for that text
            ' when tracing this method.
            Dim MsgError As String = String.Format("CLS_ConsumosDAL.GeneraFacturaGlobal: {0}", ex.Message)
            Console.WriteLine(MsgError)
            Throw New Exception(MsgError)
        Finally
            ' The Finally runs after a normal return, after the early return of 0 and after an
            ' exception, so the end message is always logged.
            SetNewMensaje("Proceso de Factura Global Terminado.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
        End Try
    End Function

    ''' <summary>
    ''' Turns a saved prefactura into a stamped CFDI. It reloads the operation, sets today's invoice
    ''' date and voucher type, copies the receptor's tax regime from the client record, stamps the
    ''' CFDI and starts efacturas.exe to show and send the PDF. It returns the comprobante Id, or 0
    ''' after logging any error; it never throws.
    ''' </summary>
    Public Function GeneraFactura(ByVal Prefactura As CLS_OperacionInfo, ByVal serie As CLS_SerieInfo, ByVal RenvovikOnQConfigInfo As CLS_GalbedexOnQInfo, Optional ByVal Interfase As Boolean = False) As Integer


        Try
            SetNewMensaje("Generando Factura..", CLS_BitacoraINFO.eTipoMensaje.FacturaGlobal, Interfase)
            ' The global temp directory and module name must be set before CFDI creation, as in
            ' GeneraFacturaGlobal.
            gSystemConfig.TempDirectory = String.Format("{0}TEMP", Funciones.mod_path_(RenvovikOnQConfigInfo.DirectorioDeSalida))
            gSystemConfig.ModuleName() = "eFact"

            Dim tpComprobanteBAL As New CLS_TipoComprobanteBAL
            Dim tpComprobanteInfo As New CLS_TipoComprobanteInfo
            Dim operacionDAO As New CLS_OperacionDAO
            Dim operacionWork As New CLS_OperacionInfo
            Dim clientInfo As eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo
            'Obtengo el IDCliente
            Dim clienteBAL As New eBOOK.BusinessLayer.DefaultBooks.Client

            tpComprobanteInfo = tpComprobanteBAL.GetTipoComprobante(serie.OperationType)
            ' GetOperacion is keyed by the Prefactura object. Callers in ImportTXT set
            ' operacionInfo.Id to the saved id first so the stored record is found.
            operacionWork = operacionDAO.GetOperacion(serie, Prefactura)
            operacionWork.InvoiceDate = Now().Date
            operacionWork.TipoComprobante = tpComprobanteInfo

            Dim operacionBAL As New CLS_OperacionBAL
            Dim comprobanteInfo As New CLS_ComprobanteInfo
            Dim addenda As CLS_AddendaInfo = eFacturasWinForms.CLS_Addenda.SelectAddenda(operacionWork.Receptor.Rfc, operacionWork.TipoComprobante.TipoOperacion, operacionWork.NumeroOrden)
            ' With no IDCliente the client is found by RFC alone; otherwise both RFC and id are
            ' passed to GetClient.
            If operacionWork.IDCliente = 0 Then
                clientInfo = clienteBAL.GetClient(operacionWork.Receptor.Rfc)
            Else
                clientInfo = clienteBAL.GetClient(operacionWork.Receptor.Rfc, operacionWork.IDCliente)
            End If
            ' If GetClient returns Nothing, this line throws, and the outer Catch logs the error
            ' and returns 0.
            operacionWork.Receptor.RegimenFiscalReceptor = clientInfo.RegimenFiscalReceptor

            ' For this RFC the regime is overwritten with "616" whatever the client record holds,
            ' so the client lookup only matters for other receptors.
            If operacionWork.Receptor.Rfc = "XAXX010101000" Then
                operacionWork.Receptor.RegimenFiscalReceptor = "616"
            End If

            comprobanteInfo = operacionBAL.CreateCfdWithLorvavexLibrary2(operacionWork, addenda)

            SetNewMensaje($"Se genero la factura de Consumos: {comprobanteInfo.FolioSeries}-{comprobanteInfo.FolioNumber}", CLS_BitacoraINFO.eTipoMensaje.FacturaGlobal, Interfase)

            SetNewMensaje("Imprimiendo Factura", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
            Try
                ' efacturas.exe is expected in the application's startup folder. Its arguments
                ' are, in order and separated by spaces: the current user's login, the password,
                ' the keyword VERPDFYENVIARFACTURA and the comprobante UUID.
                Dim efacturasAppName As String = String.Format("{0}\efacturas.exe", Application.StartupPath)
                Dim parametros As String = $"{[GLOBAL].gUsuario.Login} {[GLOBAL].gUsuario.Password} VERPDFYENVIARFACTURA {comprobanteInfo.UUID}"
                ' Process.Start returns without waiting for the child process. A launch failure is
                ' only logged, and the CFDI created above remains in place.
                Process.Start(efacturasAppName, parametros)
            Catch ex As Exception
                SetNewMensaje("Imprimiendo Factura: " & ex.Message, CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase)
            End Try

            ' The comprobante Id is returned. ImportTXT calls this method without reading the
            ' value.
            Return comprobanteInfo.Id

        Catch ex As Exception
            ' Errors are logged as MsgError and turned into 0, so callers cannot tell the cause.
            SetNewMensaje($"Genera Factura: {ex.Message}", CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Cancels the CFDI linked to a prefactura through CfdId and CfdBookId. An already cancelled
    ''' comprobante is either reported or retried with the SAT; otherwise it is cancelled locally. A
    ''' successful local cancellation can also flag a record in the project configured by
    ''' IdGuardataProject. It returns True unless an exception reaches the outer Catch.
    ''' </summary>
    Public Function CancelaFactura(ByVal Prefactura As CLS_OperacionInfo, ByVal serie As CLS_SerieInfo, ByVal RenvovikOnQConfigInfo As CLS_GalbedexOnQInfo, Optional ByVal Interfase As Boolean = False) As Boolean
        Try
            Dim comprobanteBAL As New Facturak.BusinessLayer.CLS_ComprobanteBAL

            Dim cfdId As Integer = Prefactura.CfdId
            Dim cfdiBookId As Integer = Prefactura.CfdBookId
            Dim cfdiSerie As String = serie.Serie

            Dim comprobanteInfo As New CLS_ComprobanteInfo
            comprobanteInfo.Id = cfdId
            comprobanteInfo.ComprobanteBookId = cfdiBookId
            ' Only Id and ComprobanteBookId are filled beforehand. GetComprobante returns the full
            ' record, which replaces the seed object.
            comprobanteInfo = comprobanteBAL.GetComprobante(comprobanteInfo)

            Dim res As Integer
            Dim IsCancelled As Boolean = False

            If comprobanteInfo.IsCancelled Then
                ' Only these four version strings take the SAT branch. Any other version is
                ' treated as a plain CFD and only gets a message.
                If comprobanteInfo.Version = "3.3" OrElse comprobanteInfo.Version = "3.2" OrElse comprobanteInfo.Version = "3.0" OrElse comprobanteInfo.Version = "4.0" Then
                    If comprobanteInfo.isCancelledSAT Then
                        'Ya está cancelado en el sistema ERP y también en el SAT
                        SetNewMensaje("El Comprobante CFDI, Serie: " & comprobanteInfo.FolioSeries & " Folio: " & comprobanteInfo.FolioNumber & " ya está Cancelado correctamente en el sistema y también en el SAT.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                    Else
                        'El comprobante está cancelado en el sistema, pero NO en el SAT
                        SetNewMensaje("El Comprobante CFDI, Serie: " & comprobanteInfo.FolioSeries & " Folio: " & comprobanteInfo.FolioNumber & " está Cancelado en el sistema; ahora se enviará al PAC para que su registro en el SAT.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                        ' The retry uses cancel reason "02" with an empty replacement id and
                        ' retrieveCFDI False. IsCancelled stays False on this path, so the
                        ' follow-up block below is skipped.
                        res = comprobanteBAL.CancelaCFDIRetry(comprobante:=comprobanteInfo, cancelReason:="02", [replaceId]:="", retrieveCFDI:=False)

                        ' A result of 0 or less adds no message, so a failed SAT retry is silent
                        ' here.
                        If res > 0 Then
                            SetNewMensaje("Comprobante CFDI Cancelado correctamente en el SAT", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                        End If

                    End If
                Else
                    'Siempre se debe informar al usuario cuando se intenta cancelar un comprobante que ya está cancelado
                    SetNewMensaje("El Comprobante CFD, Serie: " & comprobanteInfo.FolioSeries & " Folio: " & comprobanteInfo.FolioNumber & " ya está Cancelado. El comprobante es un CFD, no será necesario enviarse al PAC.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                End If
            Else
                '---- INICIOS DE CANCELACIONES LOCALES
                Try

                    ' Local cancellation uses reason "02". Any exception is logged and counted as
                    ' res = 0.
                    res = comprobanteBAL.CancelaComprobante(comprobante:=comprobanteInfo, cancelReason:="02")

                Catch ex As Exception
                    SetNewMensaje($"{ex.Message}", CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase)
                    res = 0
                End Try

                ' Only a positive result counts as a successful local cancellation and enables the
                ' follow-up below.
                If res > 0 Then
                    IsCancelled = True
                End If
            End If

            If IsCancelled Then
                'Se requiere obtener la configuración general para determinar la versión del CFD(I) que se está trabajando
                'y mostrar mensajes acordes a la situación
                Dim generalConfigBAL As New Facturak.BusinessLayer.CLS_GeneralConfigBAL
                ' The general configuration is loaded only to choose the wording of the message
                ' and to read the external-project settings.
                Dim generalConfigInfo As eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo = generalConfigBAL.LoadGeneralConfiguracion

                ' Only the three 3.x versions, together with res > 0, produce the "system and SAT"
                ' wording. Any other configured version, 4.0 included, gets the system-only
                ' message.
                If (generalConfigInfo.CFDVersion = eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.eCFDVersion.Cfdi_3_3 OrElse generalConfigInfo.CFDVersion = eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.eCFDVersion.Cfdi_3_2 OrElse generalConfigInfo.CFDVersion = eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.eCFDVersion.Cfdi_3_0) AndAlso res > 0 Then
                    SetNewMensaje("Comprobante CFDI Cancelado correctamente en el sistema y en el SAT", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                Else
                    SetNewMensaje("Comprobante Cancelado correctamente en el sistema.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                End If

                ' The follow-up needs both a positive IdGuardataProject and
                ' IsAutomaticSending2Guardata enabled.
                If Not generalConfigInfo Is Nothing AndAlso generalConfigInfo.IdGuardataProject > 0 AndAlso generalConfigInfo.IsAutomaticSending2Guardata Then
                    Dim liceneseProxy As New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy
                    ' The license proxy is activated before GetProject reads the project through
                    ' it.
                    liceneseProxy.LicenseServiceActive()
                    Dim projectInfo As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = liceneseProxy.GetProject(generalConfigInfo.IdGuardataProject)
                    ' The connection string is assembled from the project's server, user, password
                    ' and database fields.
                    Dim ConnectionString As String = DataAccess.SqlHelper.BuildSQLConnectionString(projectInfo.EbookServer, projectInfo.EbookUser, projectInfo.EbookPassword, projectInfo.EbookDatabase)

                    Dim Integration2Guardata As New Business.CLS_IoXMLBAL.CLS_Interface2GuardataCore
                    Dim AddendaGD As New eFacturasWinForms.CLS_Interface2Guardata
                    Dim CountSuccessfully As Integer = 0
                    Dim CountWarning As Integer = 0

                    Dim sMsgLog As String = ""

                    ' A blank UUID only increments CountWarning and leaves the external record
                    ' untouched.
                    If Not String.IsNullOrEmpty(Prefactura.UUID.ToString().Trim) Then
                        Try
                            Dim gMaestraBal As New Business.CLS_gMaestraBAL
                            ' The record is looked up by the trimmed UUID. Nothing means no record
                            ' exists, and the branch does nothing.
                            Dim gMaestraInfo As Entity.CLS_gMaestraInfo = gMaestraBal.GetEntityObjectsByUUID(Prefactura.UUID.ToString.Trim)
                            If Not gMaestraInfo Is Nothing Then
                                gMaestraInfo.IsValid = False
                                gMaestraInfo.Cancelado = True
                                gMaestraInfo.Informacion = "Cancelado"
                                ' The record is saved as invalid and cancelled with the text
                                ' "Cancelado". The comprobante is then flagged
                                ' IsCancelledInGuardata, and SetStatusCancelled stores that flag.
                                gMaestraBal.Save(info:=gMaestraInfo, sMsg:=Nothing, cmd:=Nothing)
                                comprobanteInfo.IsCancelledInGuardata = True
                                comprobanteBAL.SetStatusCancelled(comprobanteInfo)
                                SetNewMensaje($"Factura {Prefactura.FolioSerie}-{Prefactura.FolioNumber} Cancelda en Guardata", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                            End If
                        Catch ex As Exception
                            ' Errors here are logged only, so the method still returns True after
                            ' a successful local cancellation.
                            SetNewMensaje(ex.Message, CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase)
                        End Try
                    Else
                        CountWarning = CountWarning + 1
                    End If
                End If

            End If

            ' True only means no exception reached the outer Catch. A SAT retry or local
            ' cancellation that returned 0 also ends here.
            Return True

        Catch ex As Exception
            ' The exception text is logged with the Informacion type before False is returned.
            SetNewMensaje($"{ex.Message}", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Removes folios from global billing by negating num_doc, so 15 becomes -15. The num_doc &gt;
    ''' 0 and num_doc IN (...) filters in GeneraFacturaGlobal then no longer match those rows. A
    ''' second call with the same list finds no row, because the row now holds -15.
    ''' </summary>
    Public Function EliminarFacturaGlobal(ByVal Folios As String) As Integer
        Dim bookBAL As New eBOOK.BusinessLayer.CLS_Book
        Dim bookInfo As eBook.EntityObjects.CLS_BookInfo = bookBAL.GetBook(BookName)
        ' The UPDATE text is built before validation, but it only runs after FoliosValidos accepts
        ' the list inside the Try.
        Dim sqlCmd As String = String.Format("Update {0} set num_doc = num_doc * -1 where num_doc in ({1})", bookInfo.HeaderTableName, Folios)

        Try
            If Not FoliosValidos(Folios) Then Throw New Exception("La lista de folios no es válida.")
            ' The call returns 1 without checking how many rows changed, so folios that match
            ' nothing still count as success.
            DataAccess.SqlHelper.ExecuteNonQuery(sqlCmd, [GLOBAL].CONFIG.SystemConnectionString, 30)
            Return 1
        Catch ex As Exception
            Dim MsgError As String = String.Format("CLS_ConsumosDAL.EliminarFacturaGlobal: {0}", ex.Message)
            Console.WriteLine(MsgError)
            Throw New Exception(MsgError)
        End Try
    End Function

    ''' <summary>
    ''' Imports one invoice text file into an operation. "KEY:value" lines fill the header and
    ''' receptor, and lines split on "|" become detail lines recognised by their field count. The
    ''' method then adjusts totals for tips, applies defaults, updates or creates the client, picks
    ''' the series and moves the file into an archive folder. Finally it saves a prefactura and
    ''' invoices it, cancels an existing invoice, or only logs, depending on what already exists.
    ''' </summary>
    Public Sub ImportTXT(ByVal fileInfo As IO.FileInfo, Optional ByVal Interfase As Boolean = False)
        Dim operacionInfo As New CLS_OperacionInfo
        Dim txtFacturas As IO.StreamReader = Nothing

        Dim igeBal As New Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
        Dim generalConfigInfo As New CLS_GalbedexOnQInfo
        ' The loaded configuration supplies IVA, ISH, SerieConsumos, RFCPublicoGral, Serie and the
        ' output directory for the whole import.
        generalConfigInfo = igeBal.LoadGeneralConfiguracion()

        Dim lineaArray() As String

        Dim TipoDocumento As String = ""

        Dim IsFacturaGlobal As Boolean = False
        ' The file name is split on "_". A first part of "GLOBAL" marks a public-general invoice
        ' and a second part of "CXC" marks consumos. For example, "GLOBAL_CXC_5192.txt" sets both.
        ' A name without "_" throws on the index, before the extension check.
        Dim IsFacturaPublicoGeneral As Boolean = (fileInfo.Name.Split("_")(0).ToString().ToUpper() = "GLOBAL")
        Dim IsConsumosAYB As Boolean = (fileInfo.Name.Split("_")(1).ToUpper() = "CXC")

        ' Only a .txt extension in any letter case is processed. Any other file is neither read
        ' nor moved.
        If String.Compare(fileInfo.Extension, ".txt", True) = 0 Then
            Dim fileName As String = fileInfo.FullName
            If IO.File.Exists(fileName) Then
                ' This importer reads UTF-8, while ImportPagoTXT reads with Encoding.Default.
                txtFacturas = New IO.StreamReader(fileName, System.Text.Encoding.UTF8)

                Dim IsCanceled As Boolean = False
                ' totalPropinas collects tip lines that are excluded from the details. It is
                ' subtracted from Subtotal and TotalImporte after the loop.
                Dim totalPropinas As Double = 0.0
                Dim totalImporte As Double = 0.0

                'importo comprobante
                Try
                If Not txtFacturas Is Nothing Then
                    Dim operacionDetalleInfo As CLS_OperacionDetalleInfo

                    Dim ln As String = ""
                    Dim Arreglo() As String
                    Dim PropPago As String = ""
                    Dim ValorPago As String = ""

                    ' Paridad starts at 1. Every amount is multiplied by it as soon as it is read,
                    ' so a TIPOCAMBIO line only affects amounts that come after it in the file.
                    operacionInfo.Paridad = 1
                    operacionInfo.Moneda = "MXN"

                    While Not txtFacturas.EndOfStream
                        ln = txtFacturas.ReadLine()
                        If Not ln Is Nothing Then
                            ' Splitting on ":" cuts any value that itself contains ":"; only the
                            ' second segment is used, except for "# EXTERIOR". A line without ":"
                            ' gets an empty key and falls through to detail-line parsing.
                            Arreglo = ln.Split(":")
                            If Arreglo.Count > 1 Then
                                ' The key is trimmed and upper-cased, and GetStringValue trims the
                                ' value.
                                PropPago = GetStringValue(Arreglo, 0).Trim.ToUpper
                                ValorPago = GetStringValue(Arreglo, 1)
                            Else
                                PropPago = ""
                                ValorPago = ln
                            End If
                            ' A line with an empty value is ignored entirely, so placeholders like
                            ' "CLIENTE:" change nothing.
                            If Not String.IsNullOrEmpty(ValorPago.Trim) Then

                                Select Case PropPago
                                    Case "FACTURA"
                                        ' FACTURA:fo-5192
                                        operacionInfo.NumeroControl = ValorPago
                                        ' Both NumeroControl and NumeroOrden take the folio, and
                                        ' later keys such as CHEQUE can overwrite them.
                                        operacionInfo.NumeroOrden = ValorPago
                                    Case "CFACTURA"
                                        '  CFACTURA:fo-5192       Cancela Factura
                                        operacionInfo.NumeroControl = ValorPago
                                        operacionInfo.NumeroOrden = ValorPago
                                        ' CFACTURA sets the same control number as FACTURA and
                                        ' also flags the file as a cancellation request.
                                        IsCanceled = True
                                    ' A NOTA line stops reading at once. Later lines are ignored,
                                    ' and after archiving into the NOTAS folder the method exits
                                    ' without saving anything.
                                    Case "NOTA"
                                        IsFacturaGlobal = True
                                        Exit While
                                    Case "CANCELACION"
                                        ' CANCELACION:       Cancelar Factura
                                        IsCanceled = True
                                    Case "FECHA"
                                        ' FECHA:2023-02-10
                                    Case "FOLIOCANC"
                                        ' FOLIOCANC:FO-5192
                                        operacionInfo.NumeroControl = ValorPago
                                        operacionInfo.NumeroOrden = ValorPago
                                    Case "FOLIO2CANC"
                                        ' FOLIO2CANC:
                                    Case "CLIENTE"
                                        ' CLIENTE:
                                    Case "RAZON SOCIAL"
                                        ' RAZON SOCIAL:
                                        operacionInfo.Receptor.RazonSocial = ValorPago
                                        operacionInfo.Receptor.NombreComercial = ValorPago
                                    Case "RFC"
                                        ' RFC:XAXX010101000
                                        operacionInfo.Receptor.Rfc = ValorPago
                                    ' Successive DIRECCION lines are joined with one space. For
                                    ' example, "AV 1" followed by "LOCAL 2" gives "AV 1 LOCAL 2";
                                    ' the first line adds no leading space.
                                    Case "DIRECCION"
                                        ' DIRECCION:
                                        operacionInfo.Receptor.DomicilioFical.Calle += IIf(operacionInfo.Receptor.DomicilioFical.Calle = "", "", IIf(operacionInfo.Receptor.DomicilioFical.Calle = "", "", " ")) & ValorPago
                                    Case "LUGAREXP"
                                        ' LUGAREXP:48315
                                        operacionInfo.ExpedidoEn.LugarExpedicion = ValorPago
                                    ' Four spellings of the regime key are accepted, including one
                                    ' where the accented letter arrived unreadable because of an
                                    ' encoding mismatch.
                                    Case "REGIMENFISCAL", "RÉGIMEN FISCAL RECEPTOR", "REGIMEN FISCAL RECEPTOR", "R�GIMEN FISCAL RECEPTOR"
                                        ' REGIMENFISCAL:616
                                        operacionInfo.Receptor.RegimenFiscalReceptor = ValorPago
                                    Case "NUMREGIDTRIB"
                                        ' NUMREGIDTRIB:999999
                                        operacionInfo.NumRegIdTrib = ValorPago
                                    ' noExterior takes the text before the first "#" in the value.
                                    ' A third ":" segment on the same line becomes noInterior.
                                    Case "# EXTERIOR"
                                        ' # EXTERIOR:#918
                                        operacionInfo.Receptor.DomicilioFical.noExterior = ValorPago.Split("#")(0).Trim()
                                        If Arreglo.Count > 2 Then operacionInfo.Receptor.DomicilioFical.noInterior = GetStringValue(Arreglo, 2)
                                    Case "COLONIA"
                                        ' COLONIA:ZONA NORTE
                                        operacionInfo.Receptor.DomicilioFical.Colonia = ValorPago
                                    Case "CP"
                                        ' CP:28000
                                        operacionInfo.Receptor.DomicilioFical.CodigoPostal = ValorPago
                                    Case "CIUDAD"
                                        operacionInfo.Receptor.DomicilioFical.Municipio = ValorPago
                                    Case "ESTADO"
                                        operacionInfo.Receptor.DomicilioFical.Estado = ValorPago
                                    Case "PAIS"
                                        ' PAIS:P
                                        operacionInfo.Receptor.DomicilioFical.Pais = ValorPago
                                        ' ResidenciaFiscal is set only when RFC and NUMREGIDTRIB
                                        ' were read before the PAIS line, so the order of lines
                                        ' matters.
                                        If operacionInfo.Receptor.Rfc = "XEXX010101000" AndAlso Not String.IsNullOrEmpty(operacionInfo.NumRegIdTrib) Then
                                            operacionInfo.ResidenciaFiscal = ValorPago
                                        End If
                                    Case "MAIL"
                                        ' MAIL:
                                        operacionInfo.Receptor.Email = GetStringValue(Arreglo, 1)
                                        PropPago = ""
                                    Case "MONEDA"
                                        ' MONEDA:MXN
                                        operacionInfo.Moneda = ValorPago
                                    ' A rate of zero is replaced by 1. A non-numeric value makes
                                    ' CDbl throw, and the exception leaves the method after the
                                    ' Finally disposes the reader.
                                    Case "TIPOCAMBIO"
                                        ' TIPOCAMBIO:1.0000
                                        operacionInfo.Paridad = IIf(CDbl(ValorPago) = 0, 1, ValorPago)
                                    Case "PREDIAL"

                                    Case "P"
                                        ' P:Z03A
                                    Case "METODO DE PAGO"
                                        ' METODO DE PAGO:CASH
                                        operacionInfo.MetodoPago = ValorPago
                                    Case "FORMAPAGO"
                                        ' FORMAPAGO:CASH

                                        operacionInfo.FormaPago = ValorPago
                                    ' A numeric account is padded to four digits, so "12" gives
                                    ' "0012" and "12345" stays "12345". A non-numeric account is
                                    ' cleared.
                                    Case "CUENTA"
                                        If IsNumeric(ValorPago) Then
                                            operacionInfo.NumCtaPago = String.Format("{0:0000}", Val(ValorPago))
                                        Else
                                            operacionInfo.NumCtaPago = ""
                                        End If
                                    Case "USOCFDI"
                                        ' USOCFDI:S01
                                        operacionInfo.UsoCFDI = ValorPago
                                        operacionInfo.Receptor.UsoCFDI = ValorPago
                                        PropPago = ""
                                    Case "GUIA"
                                        PropPago = ""
                                    Case "MESA"

                                    Case "CAJERO"

                                    ' This value becomes TipoDocumento, which is matched against
                                    ' the prefixes in SerieConsumos to pick the series unless the
                                    ' file is consumos.
                                    Case "CENTRO DE CONSUMO"
                                        'CENTRO DE CONSUMO:
                                        TipoDocumento = ValorPago
                                    Case "FECHA CIERRE"
                                        ' FECHA CIERRE:2023-02-10
                                    Case "CHEQUE"
                                        ' CHEQUE:5192
                                        operacionInfo.NumeroControl = ValorPago
                                        operacionInfo.NumeroOrden = ValorPago
                                        If IsNumeric(operacionInfo.NumeroControl.Replace(" ", "")) Then
                                            operacionInfo.NumeroControl = Val(operacionInfo.NumeroControl.Replace(" ", ""))
                                            operacionInfo.NumeroOrden = Val(operacionInfo.NumeroOrden.Replace(" ", ""))
                                        End If

                                        PropPago = ""
                                    Case "SUBTOTAL"
                                        ' SUBTOTAL:480.9545
                                        operacionInfo.Subtotal = CDbl(ValorPago) * operacionInfo.Paridad
                                    Case "IVA"
                                        ' IVA:76.9527
                                        operacionInfo.TotalIva = CDbl(ValorPago) * operacionInfo.Paridad
                                    ' Both spellings, with and without a trailing period, set the
                                    ' same ISH amount and take the ISH percentage from
                                    ' configuration.
                                    Case "IMP.HOSP"
                                        ' IMP.HOSP:43.2857
                                        operacionInfo.ISHImporte = CDbl(ValorPago) * operacionInfo.Paridad
                                        operacionInfo.ISHPorciento = generalConfigInfo.ISH
                                    Case "IMP.HOSP."
                                        ' IMP.HOSP.:43.2857
                                        operacionInfo.ISHImporte = CDbl(ValorPago) * operacionInfo.Paridad
                                        operacionInfo.ISHPorciento = generalConfigInfo.ISH
                                    ' PROPINAS goes into ExtraNumerico1 and is not part of the tip
                                    ' subtraction after the loop.
                                    Case "PROPINAS"
                                        operacionInfo.ExtraNumerico1 = CDbl(ValorPago) * operacionInfo.Paridad
                                    Case "TOTAL"
                                        ' TOTAL:601.2929
                                        operacionInfo.TotalImporte = CDbl(ValorPago) * operacionInfo.Paridad
                                        PropPago = ""
                                    Case Else
                                        ' Detail lines are recognised only by their number of "|"
                                        ' fields: 7, 8, 11, or 17 (with or without PPD). Lines
                                        ' with any other count are skipped.
                                        lineaArray = ln.Split("|")
                                        ' With 7 fields: field 1 is quantity, 2 description, 3
                                        ' unit value and 4 amount. IVA uses the configured rate.
                                        If lineaArray.Count = 7 Then
                                            operacionDetalleInfo = New CLS_OperacionDetalleInfo
                                            operacionDetalleInfo.Codigo = "ALI"
                                            operacionDetalleInfo.Identificacion = "ALI"
                                            operacionDetalleInfo.Cantidad = GetStringValue(lineaArray, 1)
                                            operacionDetalleInfo.Unidades = "NO APLICA"
                                            operacionDetalleInfo.Descripcion = GetStringValue(lineaArray, 2)
                                            operacionDetalleInfo.ValorUnitario = CDbl(GetStringValue(lineaArray, 3)) * operacionInfo.Paridad
                                            operacionDetalleInfo.Importe = CDbl(GetStringValue(lineaArray, 4)) * operacionInfo.Paridad
                                            operacionDetalleInfo.IvaPorciento = generalConfigInfo.IVA
                                            operacionDetalleInfo.IvaImporte = operacionDetalleInfo.Importe * (operacionDetalleInfo.IvaPorciento / 100)
                                            operacionDetalleInfo.ClaveProdServ = "90101501"
                                            operacionDetalleInfo.ClaveUnidad = "E48"
                                            operacionDetalleInfo.ObjetoImp = "01"
                                            ' ObjetoImp is "02" when the line carries IVA and "01"
                                            ' otherwise. The same rule is repeated in the other
                                            ' layouts.
                                            If operacionDetalleInfo.IvaImporte > 0 Then operacionDetalleInfo.ObjetoImp = "02"

                                            totalImporte += operacionDetalleInfo.Importe
                                            operacionInfo.Detalle.Add(operacionDetalleInfo)
                                        ElseIf lineaArray.Count = 8 Then
                                            operacionDetalleInfo = New CLS_OperacionDetalleInfo
                                            operacionDetalleInfo.Codigo = "ALI"
                                            operacionDetalleInfo.Cantidad = GetStringValue(lineaArray, 1)
                                            operacionDetalleInfo.Descripcion = GetStringValue(lineaArray, 2)
                                            operacionDetalleInfo.ValorUnitario = CDbl(GetStringValue(lineaArray, 4)) * operacionInfo.Paridad
                                            operacionDetalleInfo.Importe = CDbl(GetStringValue(lineaArray, 5)) * operacionInfo.Paridad
                                            operacionDetalleInfo.IvaPorciento = generalConfigInfo.IVA
                                            operacionDetalleInfo.IvaImporte = operacionDetalleInfo.Importe * (operacionDetalleInfo.IvaPorciento / 100)
                                            operacionDetalleInfo.ObjetoImp = "01"
                                            If operacionDetalleInfo.IvaImporte > 0 Then operacionDetalleInfo.ObjetoImp = "02"
                                            operacionDetalleInfo.ClaveProdServ = "01010101"
                                            operacionDetalleInfo.ClaveUnidad = "ACT"
                                            operacionDetalleInfo.Unidades = ""
                                            operacionDetalleInfo.Descripcion = "Venta"
                                            ' This assignment comes last, so an 8-field line
                                            ' always ends with ObjetoImp "02" whatever its IVA.
                                            operacionDetalleInfo.ObjetoImp = "02"
                                            ' A blank check number becomes 0. The same value is
                                            ' copied into Observaciones8 and Identificacion.
                                            operacionDetalleInfo.ExtraNumerico10 = IIf(String.IsNullOrEmpty(GetStringValue(lineaArray, 3).Replace(" ", "")), 0, GetStringValue(lineaArray, 3).Replace(" ", ""))
                                            operacionDetalleInfo.Observaciones8 = operacionDetalleInfo.ExtraNumerico10
                                            operacionDetalleInfo.Identificacion = operacionDetalleInfo.ExtraNumerico10

                                            totalImporte += operacionDetalleInfo.Importe
                                            If operacionDetalleInfo.Importe > 0 Then
                                                operacionInfo.Detalle.Add(operacionDetalleInfo)
                                            End If
                                            IsFacturaPublicoGeneral = True

                                        ElseIf lineaArray.Count = 11 Then
                                            operacionDetalleInfo = New CLS_OperacionDetalleInfo
                                            operacionDetalleInfo.Codigo = "CXC"
                                            operacionDetalleInfo.Identificacion = "CXC"
                                            operacionDetalleInfo.Cantidad = IIf(GetStringValue(lineaArray, 1).Trim = "0", 1, GetStringValue(lineaArray, 1))
                                            operacionDetalleInfo.Unidades = "NO APLICA"
                                            operacionDetalleInfo.Descripcion = GetStringValue(lineaArray, 3)
                                            operacionDetalleInfo.ValorUnitario = CDbl(GetStringValue(lineaArray, 9)) * operacionInfo.Paridad
                                            operacionDetalleInfo.Importe = CDbl(GetStringValue(lineaArray, 10)) * operacionInfo.Paridad
                                            operacionDetalleInfo.IvaPorciento = generalConfigInfo.IVA
                                            operacionDetalleInfo.IvaImporte = operacionDetalleInfo.Importe * (operacionDetalleInfo.IvaPorciento / 100)
                                            operacionDetalleInfo.ClaveProdServ = "90101501"
                                            operacionDetalleInfo.ClaveUnidad = "E48"
                                            operacionDetalleInfo.ObjetoImp = "01"
                                            If operacionDetalleInfo.IvaImporte > 0 Then operacionDetalleInfo.ObjetoImp = "02"
                                            'Cuenta
                                            operacionDetalleInfo.Observaciones2 = GetStringValue(lineaArray, 4) 'CUENTA
                                            operacionDetalleInfo.Observaciones3 = GetStringValue(lineaArray, 6) 'CAJA
                                            operacionDetalleInfo.Observaciones4 = GetStringValue(lineaArray, 7) 'FECHA LLEGADA
                                            operacionDetalleInfo.Observaciones5 = GetStringValue(lineaArray, 8) 'NUMERO DE CHEQUE
                                            totalImporte += operacionDetalleInfo.Importe
                                            ' A description whose first seven characters,
                                            ' upper-cased, are "PROPINA" is counted as a tip and
                                            ' not added; "Propina 10%" is a tip. Shorter
                                            ' descriptions are always added as lines.
                                            If operacionDetalleInfo.Descripcion.Length >= 7 Then
                                                If operacionDetalleInfo.Descripcion.Substring(0, 7).Trim.ToUpper <> "PROPINA" Then
                                                    operacionInfo.Detalle.Add(operacionDetalleInfo) 'Las propinas no se importan como conceptos
                                                Else
                                                    totalPropinas += operacionDetalleInfo.Importe
                                                End If
                                            Else
                                                operacionInfo.Detalle.Add(operacionDetalleInfo) '---- Revisar, algunos no tienen mas de 7 caracteres en la razon social
                                            End If
                                            IsConsumosAYB = True
                                        ElseIf lineaArray.Count = 17 And operacionInfo.MetodoPago = "PPD" Then
                                            operacionDetalleInfo = New CLS_OperacionDetalleInfo
                                            operacionDetalleInfo.Codigo = "CXC"
                                            operacionDetalleInfo.Identificacion = "CXC"
                                            ' Field 0 is the product key, 2 quantity, 3 unit key,
                                            ' 5 description, 11 unit value, 12 IVA amount, 13 IVA
                                            ' percentage and 16 amount.
                                            operacionDetalleInfo.ClaveProdServ = GetStringValue(lineaArray, 0)
                                            operacionDetalleInfo.Cantidad = IIf(GetStringValue(lineaArray, 2).Trim = "0", 1, GetStringValue(lineaArray, 2))
                                            operacionDetalleInfo.ClaveUnidad = GetStringValue(lineaArray, 3)
                                            Dim cfdiClaveUnidadBAL As New Business.CLS_CFDIClaveUnidadBAL
                                            ' The unit key is looked up in the CFDI unit
                                            ' catalogue; an empty name falls back to "NO APLICA".
                                            Dim unidadDesc As String = cfdiClaveUnidadBAL.GetNombre(operacionDetalleInfo.ClaveUnidad)
                                            operacionDetalleInfo.Unidades = IIf(Not String.IsNullOrEmpty(unidadDesc), unidadDesc, "NO APLICA")
                                            operacionDetalleInfo.Descripcion = GetStringValue(lineaArray, 5)
                                            operacionDetalleInfo.ValorUnitario = CDbl(GetStringValue(lineaArray, 11)) * operacionInfo.Paridad
                                            operacionDetalleInfo.Importe = CDbl(GetStringValue(lineaArray, 16)) * operacionInfo.Paridad
                                            operacionDetalleInfo.IvaPorciento = CDec(GetStringValue(lineaArray, 13))
                                            operacionDetalleInfo.IvaImporte = (CDbl(GetStringValue(lineaArray, 12)) * operacionInfo.Paridad)
                                            operacionDetalleInfo.ObjetoImp = "01"
                                            If operacionDetalleInfo.IvaImporte > 0 Then operacionDetalleInfo.ObjetoImp = "02"
                                            'Cuenta
                                            operacionDetalleInfo.Observaciones2 = GetStringValue(lineaArray, 6) 'CUENTA
                                            operacionDetalleInfo.Observaciones3 = GetStringValue(lineaArray, 8) 'CAJA
                                            operacionDetalleInfo.Observaciones4 = GetStringValue(lineaArray, 9) 'FECHA LLEGADA
                                            operacionDetalleInfo.Observaciones5 = GetStringValue(lineaArray, 10) 'NUMERO DE CHEQUE
                                            totalImporte += operacionDetalleInfo.Importe
                                            If operacionDetalleInfo.ValorUnitario <> 0 Then
                                                ' Quantity is recomputed as amount divided by unit
                                                ' value, rounded to a whole number. 300 / 100 gives
                                                ' 3. 250 / 100 = 2.5 gives 2, because Math.Round on
                                                ' a Double rounds halves to even.
                                                Dim nCantidad As Decimal = Math.Round(operacionDetalleInfo.Importe / operacionDetalleInfo.ValorUnitario, 0)
                                                If operacionDetalleInfo.Cantidad <> nCantidad Then
                                                    operacionDetalleInfo.Cantidad = nCantidad
                                                End If
                                            End If
                                            If operacionDetalleInfo.Descripcion.Length >= 7 Then
                                                If operacionDetalleInfo.Descripcion.Substring(0, 7).Trim.ToUpper <> "PROPINA" Then
                                                    operacionInfo.Detalle.Add(operacionDetalleInfo) 'Las propinas no se importan como conceptos
                                                Else
                                                    totalPropinas += operacionDetalleInfo.Importe 'Guardo temporalmente la propina para restarla del Total
                                                End If
                                            Else
                                                operacionInfo.Detalle.Add(operacionDetalleInfo) '---- Revisar, algunos no tienen mas de 7 caracteres en la razon social
                                            End If
                                            IsConsumosAYB = True
                                        ElseIf lineaArray.Count = 17 Then
                                            operacionDetalleInfo = New CLS_OperacionDetalleInfo
                                            operacionDetalleInfo.Codigo = "ALI"
                                            operacionDetalleInfo.Identificacion = "ALI"
                                            operacionDetalleInfo.ClaveProdServ = GetStringValue(lineaArray, 0)
                                            operacionDetalleInfo.Cantidad = GetStringValue(lineaArray, 2)
                                            operacionDetalleInfo.ClaveUnidad = GetStringValue(lineaArray, 3)
                                            Dim cfdiClaveUnidadBAL As New Business.CLS_CFDIClaveUnidadBAL
                                            Dim unidadDesc As String = cfdiClaveUnidadBAL.GetNombre(operacionDetalleInfo.ClaveUnidad)
                                            operacionDetalleInfo.Unidades = IIf(Not String.IsNullOrEmpty(unidadDesc), unidadDesc, "NO APLICA")
                                            operacionDetalleInfo.Descripcion = GetStringValue(lineaArray, 5)
                                            operacionDetalleInfo.ValorUnitario = CDbl(GetStringValue(lineaArray, 11)) * operacionInfo.Paridad
                                            operacionDetalleInfo.Importe = CDbl(GetStringValue(lineaArray, 16)) * operacionInfo.Paridad
                                            operacionDetalleInfo.IvaPorciento = CDec(GetStringValue(lineaArray, 13))
                                            operacionDetalleInfo.IvaImporte = (CDbl(GetStringValue(lineaArray, 12)) * operacionInfo.Paridad)
                                            operacionDetalleInfo.ObjetoImp = "01"
                                            If operacionDetalleInfo.IvaImporte > 0 Then operacionDetalleInfo.ObjetoImp = "02"
                                            If IsFacturaPublicoGeneral Then
                                                ' Runs of two to four spaces are reduced to one, and
                                                ' the second word becomes the check number. "CHEQUE
                                                ' 5192 X" gives "5192". A one-word description
                                                ' throws on the index.
                                                Dim Desc As String = GetStringValue(lineaArray, 5)
                                                Desc = Desc.Replace("    ", " ")
                                                Desc = Desc.Replace("   ", " ")
                                                Desc = Desc.Replace("  ", " ")
                                                operacionDetalleInfo.ClaveProdServ = "01010101"
                                                operacionDetalleInfo.ClaveUnidad = "ACT"
                                                operacionDetalleInfo.Unidades = ""
                                                operacionDetalleInfo.Descripcion = "Venta"
                                                operacionDetalleInfo.ExtraNumerico10 = Desc.Split(" ")(1)
                                                operacionDetalleInfo.Observaciones8 = operacionDetalleInfo.ExtraNumerico10
                                                operacionDetalleInfo.Identificacion = operacionDetalleInfo.ExtraNumerico10
                                                operacionDetalleInfo.ObjetoImp = "02"
                                            End If
                                            If IsConsumosAYB Then
                                                'Cuenta
                                                operacionDetalleInfo.Observaciones2 = GetStringValue(lineaArray, 6) 'CUENTA
                                                operacionDetalleInfo.Observaciones3 = GetStringValue(lineaArray, 8) 'CAJA
                                                operacionDetalleInfo.Observaciones4 = GetStringValue(lineaArray, 9) 'FECHA LLEGADA
                                                operacionDetalleInfo.Observaciones5 = GetStringValue(lineaArray, 10) 'NUMERO DE CHEQUE
                                                If operacionDetalleInfo.ValorUnitario <> 0 Then
                                                    Dim nCantidad As Decimal = Math.Round(operacionDetalleInfo.Importe / operacionDetalleInfo.ValorUnitario, 0)
                                                    If operacionDetalleInfo.Cantidad <> nCantidad Then
                                                        operacionDetalleInfo.Cantidad = nCantidad
                                                    End If
                                                End If
                                            End If

                                            ' In this layout, tip detection also requires the
                                            ' consumos flag. Non-tip lines are added only when
                                            ' their amount is positive.
                                            If IsConsumosAYB AndAlso operacionDetalleInfo.Descripcion.Length >= 7 AndAlso operacionDetalleInfo.Descripcion.Substring(0, 7).Trim.ToUpper = "PROPINA" Then
                                                totalPropinas += operacionDetalleInfo.Importe
                                            ElseIf operacionDetalleInfo.Importe > 0 Then
                                                totalImporte += operacionDetalleInfo.Importe
                                                operacionInfo.Detalle.Add(operacionDetalleInfo)
                                            End If
                                        End If
                                End Select
                            End If
                        End If
                    End While
                    ' Only tips found in detail lines are removed. For example, SUBTOTAL 500,
                    ' TOTAL 600 and tip lines of 50 end as 450 and 550.
                    operacionInfo.Subtotal -= totalPropinas

                    operacionInfo.TotalImporte -= totalPropinas

                    ' Blank values get defaults: receptor UsoCFDI "G01", FormaPago "99" and
                    ' MetodoPago "PUE".
                    If String.IsNullOrEmpty(operacionInfo.Receptor.UsoCFDI) Then operacionInfo.Receptor.UsoCFDI = "G01"

                    If String.IsNullOrEmpty(operacionInfo.FormaPago.Trim) Then operacionInfo.FormaPago = "99"
                    If String.IsNullOrEmpty(operacionInfo.MetodoPago.Trim) Then operacionInfo.MetodoPago = "PUE"
                    ' This RFC gets PeriodicidadSAT "01", which applies only to that receptor.
                    If operacionInfo.Receptor.Rfc = "XAXX010101000" Then
                        operacionInfo.PeriodicidadSAT = "01"
                    End If

                    ' The month is taken from the clock and padded to two digits, so 3 becomes
                    ' "03". The year is the current one.
                    operacionInfo.MesesSAT = Date.Now.Month.ToString
                    If operacionInfo.MesesSAT.Trim.Length = 1 Then operacionInfo.MesesSAT = "0" & operacionInfo.MesesSAT
                    operacionInfo.AnioSAT = Date.Now.Year.ToString
                    operacionInfo.ExportacionSAT = "01" 'No aplica

                    'ANTES DE SALIR, SI ES UNA FACTURA GLOBAL EN TXT DEFAULT, CALCULAR EL IVA DE ACUERDO AL PORCENTAJE DEFINIDO EN LA FACTURA
                    If IsFacturaPublicoGeneral Then
                        'Calcula el IVA y Total
                        operacionInfo.TotalIva = operacionInfo.Subtotal * (generalConfigInfo.IVA / 100)
                        ' For public-general files, TotalIva is recalculated from the tip-adjusted
                        ' Subtotal at the configured rate, so 450 at 16 gives 72. Payment method,
                        ' payment form and use are then fixed.
                        operacionInfo.MetodoPago = "PUE"
                        operacionInfo.FormaPago = "99"
                        operacionInfo.UsoCFDI = "S01"
                        ' "F" is put in front of the control number, so "5192" becomes "F5192",
                        ' and NumeroOrden takes the same value.
                        operacionInfo.NumeroControl = String.Format("F{0}", operacionInfo.NumeroControl)
                        operacionInfo.NumeroOrden = operacionInfo.NumeroControl

                        operacionInfo.Receptor.RazonSocial = "PUBLICO EN GENERAL"
                        operacionInfo.Receptor.NombreComercial = "PUBLICO EN GENERAL"
                        ' The receptor's postal code is taken from ExpedidoEn, and the regime is
                        ' fixed at "616".
                        operacionInfo.Receptor.DomicilioFical.CodigoPostal = operacionInfo.ExpedidoEn.CodigoPostal
                        operacionInfo.Receptor.RegimenFiscalReceptor = "616"
                    End If

                    ' A receptor with an RFC is upserted. The first client found by RFC gets the
                    ' file's regime and use and is saved. Otherwise a new client is built from the
                    ' receptor data, with NoExterior ".". Either way ClaveCliente takes the value
                    ' Save returns.
                    If operacionInfo.Receptor.Rfc.Trim <> "" Then
                        Dim clientBAL As New eBOOK.BusinessLayer.DefaultBooks.Client
                        Dim clientInfo As New eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo
                        clientInfo.RFC = operacionInfo.Receptor.Rfc
                        Dim clients As List(Of eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo) = clientBAL.FindBy(clientInfo)
                        If Not IsNothing(clients) AndAlso clients.Count > 0 Then
                            operacionInfo.Receptor.ClaveCliente = clients(0).ClaveCliente
                            clientInfo = clients(0)
                            clientInfo.RegimenFiscalReceptor = operacionInfo.Receptor.RegimenFiscalReceptor
                            clientInfo.UsoCFDI = operacionInfo.Receptor.UsoCFDI
                            operacionInfo.Receptor.ClaveCliente = clientBAL.Save(clientInfo)
                        Else
                            clientInfo.RazonSocial = operacionInfo.Receptor.RazonSocial
                            clientInfo.NombreComercial = operacionInfo.Receptor.RazonSocial
                            clientInfo.Calle = operacionInfo.Receptor.DomicilioFical.Calle
                            clientInfo.Colonia = operacionInfo.Receptor.DomicilioFical.Colonia
                            clientInfo.NoExterior = "."
                            clientInfo.Municipio = operacionInfo.Receptor.DomicilioFical.Municipio
                            clientInfo.Estado = operacionInfo.Receptor.DomicilioFical.Estado
                            clientInfo.Pais = operacionInfo.Receptor.DomicilioFical.Pais
                            clientInfo.CodigoPostal = operacionInfo.Receptor.DomicilioFical.CodigoPostal
                            clientInfo.Email = operacionInfo.Receptor.Email
                            clientInfo.RegimenFiscalReceptor = operacionInfo.Receptor.RegimenFiscalReceptor
                            clientInfo.UsoCFDI = operacionInfo.Receptor.UsoCFDI
                            operacionInfo.Receptor.ClaveCliente = clientBAL.Save(clientInfo)
                        End If
                    End If

                    ' The reader is closed here, and the Finally disposes it again.
                    txtFacturas.Close()
                    txtFacturas.Dispose()
                End If
                Finally
                    ' The Finally runs even if parsing throws. There is no Catch, so the exception
                    ' propagates and the file stays where it was.
                    txtFacturas.Dispose()
                End Try

                    ' SerieConsumos is a comma list of "TYPE-SERIES" pairs. For example,
                    ' "CXC-C,POS-P" with TipoDocumento "CXC" gives the series "C". The first match
                    ' wins.
                    Dim serieConsumos As String() = generalConfigInfo.SerieConsumos.Split(",")
                    Dim vcxc As String()
                    Dim serieConsumoName As String = ""
                    Dim serieInfo As CLS_SerieInfo

                    Dim consumosBAL As New CLS_ConsumosAYBDAL
                    ' Consumos files always use the CXC entry. RFCPublicoGral is also overwritten
                    ' in this in-memory configuration, which the invoicing checks below and
                    ' GeneraFactura both receive.
                    If IsConsumosAYB Then
                        'Busco la serie de Consumos importada.
                        TipoDocumento = "CXC"
                        generalConfigInfo.RFCPublicoGral = "XAXX010101000"
                    End If

                    For k As Integer = 0 To serieConsumos.Count - 1
                        vcxc = serieConsumos(k).Split("-")
                        If vcxc(0) = TipoDocumento Then
                            serieConsumoName = vcxc(1)
                            Exit For
                        End If
                    Next


                    serieInfo = New CLS_SerieInfo
                    Dim serieBAL As New Facturak.BusinessLayer.CLS_SerieBAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}
                    ' When no entry matched, the configured Serie text is used as the series name
                    ' instead.
                    serieInfo = serieBAL.GetSeriesBySerie(IIf(serieConsumoName <> String.Empty, serieConsumoName, IIf(Not IsDBNull(generalConfigInfo.Serie.ToString()), generalConfigInfo.Serie.ToString(), serieBAL.GetSerie(IdSerie:=1))))

                    Dim sucursalinfo As New CLS_SurcursalInfo
                    sucursalinfo = New CLS_SucursalDAO With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}.GetSucursal(idsucursal:=1)

                    operacionInfo.Serie = serieInfo
                    operacionInfo.BookId = serieInfo.BookId
                    operacionInfo.Sucursal = sucursalinfo
                    operacionInfo.FechaFactura = Now()
                    operacionInfo.CondicionesPago = ""
                    operacionInfo.TasaIva = generalConfigInfo.IVA
                    ' Consumos files are forced to MetodoPago "PPD" and tagged "CXC" in
                    ' Observaciones9, overriding any METODO DE PAGO read from the file. Other
                    ' files are tagged "POS".
                    If IsConsumosAYB Then
                        operacionInfo.Observaciones9 = "CXC"
                        operacionInfo.MetodoPago = "PPD"
                    Else
                        operacionInfo.Observaciones9 = "POS"
                    End If

                    Dim fecha As Date = Now
                    Dim DirTempImportados As String = ""
                    ' The archive folder is mod_path_ of the output directory, then the four-digit
                    ' year and two-digit month, then "NOTAS" for note files or the series name
                    ' otherwise.
                    If IsFacturaGlobal Then
                        DirTempImportados = String.Format("{0}{1}{2}\{3}", Funciones.mod_path_(generalConfigInfo.DirectorioDeSalida),
                                                                  fecha.Year.ToString("0000"),
                                                                  fecha.Month.ToString("00"),
                                                                  "NOTAS\")
                    Else
                        DirTempImportados = String.Format("{0}{1}{2}\{3}", Funciones.mod_path_(generalConfigInfo.DirectorioDeSalida),
                                                                  fecha.Year.ToString("0000"),
                                                                  fecha.Month.ToString("00"),
                                                                  operacionInfo.Serie.Serie + "\")
                    End If
                    DirTempImportados = Funciones.mod_path_(DirTempImportados)

                    If Not IO.Directory.Exists(DirTempImportados) Then
                        IO.Directory.CreateDirectory(DirTempImportados)
                    End If

                    Dim FileNameFullPath As String = IO.Path.Combine(DirTempImportados, fileInfo.Name)

                    ' An earlier archived file with the same name is deleted first, because
                    ' File.Move throws when the destination exists.
                    If IO.File.Exists(FileNameFullPath) Then
                        IO.File.Delete(FileNameFullPath)
                    End If

                    ' The file is moved before any invoice work. Whatever happens next, the source
                    ' folder no longer holds it.
                    IO.File.Move(fileInfo.FullName, $"{Funciones.mod_path_((DirTempImportados))}{fileInfo.Name}")
                    ' Note files stop here, archived and not saved.
                    If IsFacturaGlobal Then Exit Sub

                    ' IsFacturado looks for this control number as a line in a generated,
                    ' uncancelled invoice of the series, meaning the check was already billed in a
                    ' grouping.
                    If IsFacturado(operacionInfo.NumeroControl, operacionInfo.Serie.Serie) Then
                        SetNewMensaje($"Consumo {operacionInfo.NumeroControl.ToString()} ya facturado en una agrupación.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                        SetNewMensaje($"Proceso Terminado.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                    Else
                        Dim operacionBal As New CLS_OperacionBAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}
                        Dim operacionInfoDB As New CLS_OperacionInfo
                        'Se requiere hacer una consulta rápida al Libro de Operaciones solicitado; si el número de comprobante ya existe, se requiere abortar la grabación
                        operacionInfoDB = operacionBal.GetOperacionByNumeroControl(serieInfo, operacionInfo)
                        'Cancelada
                        If Not IsNothing(operacionInfoDB) AndAlso (operacionInfoDB.IsGenerated And Not operacionInfoDB.IsCancelled And IsCanceled) Then
                            ' Cancellation applies only when the stored operation is generated,
                            ' not cancelled, and the file asked for a cancellation.
                            CancelaFactura(operacionInfoDB, serieInfo, generalConfigInfo, Interfase:=True)
                        Else
                            If IsCanceled Then
                                ' Every other cancellation request switches to the series named
                                ' "NC" plus the consumos series, so "C" becomes "NCC", and the
                                ' flow continues to save the document under that series.
                                serieConsumoName = String.Format("NC{0}", serieConsumoName)
                                serieInfo = serieBAL.GetSeriesBySerie(IIf(serieConsumoName <> String.Empty, serieConsumoName, IIf(Not IsDBNull(generalConfigInfo.Serie.ToString()), generalConfigInfo.Serie.ToString(), serieBAL.GetSerie(IdSerie:=1))))
                                operacionInfo.Serie = serieInfo
                                operacionInfo.BookId = serieInfo.BookId
                            End If
                            If Not IsNothing(operacionInfoDB) AndAlso (operacionInfoDB.IsGenerated And Not operacionInfoDB.IsCancelled) Then
                                ' An operation already generated and not cancelled is only
                                ' reported with its folio; nothing is saved.
                                SetNewMensaje($"Consumo {operacionInfoDB.NumeroControl.ToString()} ya facturado con el Folio: {operacionInfoDB.FolioSerie}-{operacionInfoDB.FolioNumber.ToString()}", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                            ElseIf Not IsNothing(operacionInfoDB) AndAlso (operacionInfoDB.Id > 0 And Not operacionInfoDB.IsCancelled) Then
                                'Si existe pero no está generada
                                SetNewMensaje($"Consumo {operacionInfoDB.NumeroControl.ToString()} ya existe como prefactura", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                                ' An existing prefactura keeps its Id, so Save rewrites it instead
                                ' of creating a new one.
                                operacionInfo.Id = operacionInfoDB.Id
                                Dim idOperacion = operacionBal.Save(serieInfo, operacionInfo)
                                operacionInfo.Id = idOperacion
                                ' IndexOf matches the RFC anywhere inside RFCPublicoGral. An empty
                                ' receptor RFC gives 0 and is treated as public, so no invoice is
                                ' generated.
                                If generalConfigInfo.RFCPublicoGral.ToString.ToUpper.IndexOf(operacionInfo.Receptor.Rfc.ToString.ToUpper) < 0 Then
                                    GeneraFactura(operacionInfo, serieInfo, generalConfigInfo, Interfase:=True)
                                End If
                            Else
                                'Si no existe Operación genera Prefactura y la Factura
                                Dim idOperacion = operacionBal.Save(serieInfo, operacionInfo)
                                operacionInfo.Id = idOperacion
                                ' A new prefactura is saved first so that GeneraFactura can reload
                                ' it by Id.
                                SetNewMensaje($"Prefactura Generada # {idOperacion.ToString()}", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                                ' A receptor who is not public is invoiced immediately.
                                If generalConfigInfo.RFCPublicoGral.ToString.ToUpper.IndexOf(operacionInfo.Receptor.Rfc.ToString.ToUpper) < 0 Then
                                    GeneraFactura(operacionInfo, serieInfo, generalConfigInfo, Interfase:=True)
                                Else
                                    ' A public receptor is invoiced only when the control number
                                    ' starts with "FG". Any other public document stays a
                                    ' prefactura for a later grouping.
                                    If Left(operacionInfo.NumeroControl, 2) = "FG" Then
                                        'Si es agrupación la marco como generada
                                        GeneraFactura(operacionInfo, serieInfo, generalConfigInfo, Interfase:=True)
                                    End If
                                End If
                            End If

                            SetNewMensaje($"Proceso Terminado.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                        End If
                    End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Imports a payment file written as brace-nested "key: value" lines. Depth 1 fills the payment
    ''' and depth 2 fills each related document. Each document is matched to its comprobante,
    ''' checked against the payment RFC and given exchange and method data. A payment CFDI is then
    ''' created, saved, linked and mailed. Whatever the outcome, the Finally archives the file into
    ''' the PAGOS folder.
    ''' </summary>
    Public Sub ImportPagoTXT(ByVal fileInfo As IO.FileInfo, Optional ByVal Interfase As Boolean = False)

        Dim Pago As New CLS_Pago
        Dim DoctosRelacionados As New List(Of CLS_DoctoRelacionado)
        Dim docto As CLS_DoctoRelacionado
        Dim EsSustitucion As Boolean = False
        Dim caracterSeparador As Char = ":"
        Dim txtPagos As IO.StreamReader = Nothing
        Dim sMsgTXT As String = ""

        Dim igeBal2 As New Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
        Dim generalConfigInfo As New CLS_GalbedexOnQInfo
        generalConfigInfo = igeBal2.LoadGeneralConfiguracion()

        Dim comprobanteBal As New Facturak.BusinessLayer.CLS_ComprobanteBAL
        Dim comprobanteInfo As New CLS_ComprobanteInfo
        Try
            ' The check number is the third "_" part without its extension, so "PAGO_X_123.txt"
            ' gives "123". A fourth part of "CANC", as in "PAGO_X_123_CANC.txt", cancels that
            ' payment instead.
            Dim NumCheque As String = fileInfo.Name.Split("_")(2).Split(".")(0)
            If fileInfo.Name.Split("_").Count > 3 Then
                If fileInfo.Name.Split("_")(3).ToUpper.Split(".")(0) = "CANC" Then
                    CancelaPago(NumCheque, Interfase)
                    ' Exit Try jumps straight to the Finally, so a cancelled payment's file is
                    ' archived too.
                    Exit Try
                End If
            End If


            If String.Compare(fileInfo.Extension, ".txt", True) = 0 Then
                Dim fileName As String = fileInfo.FullName
                If IO.File.Exists(fileName) Then
                    txtPagos = New IO.StreamReader(fileName, System.Text.Encoding.Default)
                    Dim UsoCFDI As String = ""
                    Dim RegimenFiscalReceptor As String = ""
                    If Not txtPagos Is Nothing Then
                        Dim ln As String = ""
                        Dim PropPago As String = ""
                        Dim ValorPago As String = ""

                        Dim contLinea As Integer = 0
                        While Not txtPagos.EndOfStream
                            ln = txtPagos.ReadLine()
                            ' Quotes and commas are removed from every line. A line "MontoPago":
                            ' "1,250.00", becomes MontoPago: 1250.00, so commas inside values
                            ' disappear as well.
                            ln = ln.Replace(Chr(34), "")
                            ln = ln.Replace(",", "")
                            Select Case ln.Trim
                                ' Only a line that is exactly "{" or "}" changes the depth.
                                ' Opening depth 2 creates a new related document.
                                Case "{"
                                    contLinea = contLinea + 1
                                    If contLinea = 2 Then
                                        docto = New CLS_DoctoRelacionado
                                    End If
                                Case "}"
                                    ' Closing a depth-2 block adds the document unless a
                                    ' CFDISUSTITUCION key was seen earlier in the file.
                                    If contLinea = 2 AndAlso Not EsSustitucion Then
                                        DoctosRelacionados.Add(docto)
                                    End If
                                    contLinea = contLinea - 1
                                Case Else
                            End Select
                            ' A key is taken only when ":" appears after position 0.
                            Dim Separador As Integer = ln.IndexOf(caracterSeparador)
                            If Separador > 0 Then

                                ' The key starts at the second character of the line, which skips
                                ' one leading character, such as indentation, before trimming.
                                PropPago = ln.Substring(1, Separador - 1).Trim
                                ValorPago = ln.Substring(Separador + 1).Trim

                                If contLinea = 1 Then
                                    Select Case PropPago.ToUpper
                                        Case "FECHAPAGO"
                                            Pago.FechaPago = ValorPago
                                        Case "FORMAPAGO"
                                            Pago.FormaDePagoP = ValorPago
                                        Case "MONEDAPAGO"
                                            Pago.MonedaP = ValorPago
                                        Case "MONTOPAGO"
                                            Pago.Monto = ValorPago
                                        Case "NUMOPERACION"
                                            ' NUMOPERACION always takes the check number from the
                                            ' file name, whatever value the line holds.
                                            Pago.NumOperacion = NumCheque
                                        Case "TIPOCAMBIOPAGO"
                                            Pago.TipoCambioP = ValorPago
                                        Case "RFCRECEPTOR"
                                            Pago.RFC = ValorPago
                                        ' Only the accented spelling of this key is matched, after
                                        ' ToUpper.
                                        Case "RÉGIMEN FISCAL RECEPTOR"
                                            RegimenFiscalReceptor = ValorPago
                                        Case "USOCFDI"
                                            UsoCFDI = ValorPago
                                        Case "DOCUMENTOSRELACIONADOS"

                                        Case "CFDISUSTITUCION"
                                            EsSustitucion = True
                                        Case "RFCEMISORCTAORD"
                                            Pago.RfcEmisorCtaOrd = ValorPago
                                        Case "BANCOORD"
                                            Pago.NomBancoOrdExt = ValorPago
                                        Case "CTAORD"
                                            Pago.CtaOrdenante = ValorPago
                                        Case "RFCEMISORCTABEN"
                                            Pago.RfcEmisorCtaBen = ValorPago
                                        Case "CTABEN"
                                            Pago.CtaBeneficiario = ValorPago
                                        Case "TIPOCAD"
                                            Pago.TipoCadPago = ValorPago
                                        Case "CERT"
                                            Pago.CertPago = ValorPago
                                        Case "CAD"
                                            Pago.CadPago = ValorPago
                                        Case "SELLO"
                                            Pago.SelloPago = ValorPago
                                    End Select
                                ElseIf contLinea = 2 Then
                                    Select Case PropPago.ToUpper
                                        Case "SERIE"
                                            docto.Serie = ValorPago
                                        Case "FOLIO"

                                        Case "FOLIOINTERNO"
                                            docto.NoControl = ValorPago
                                        Case "UUID"

                                        Case "PARCIALIDAD"
                                            docto.NumParcialidad = ValorPago
                                        ' Each amount has two accepted spellings, and whichever
                                        ' appears later in the block wins.
                                        Case "IMPSALDOANT"
                                            docto.ImpSaldoAnt = ValorPago
                                        Case "IMPPAGADO"
                                            docto.ImpPagado = ValorPago
                                        Case "IMPSALDOINSOLUTO"
                                            docto.ImpSaldoInsoluto = ValorPago
                                        Case "SALDOANTERIOR"
                                            docto.ImpSaldoAnt = ValorPago
                                        Case "IMPORTEPAGADO"
                                            docto.ImpPagado = ValorPago
                                        Case "SALDOINSOLUTO"
                                            docto.ImpSaldoInsoluto = ValorPago
                                    End Select
                                End If
                            End If
                        End While
                        ' The payment gets the collected list, which may be empty when the file
                        ' had no depth-2 blocks.
                        Pago.Documentos = DoctosRelacionados
                    End If
                    ' The reader is closed before any invoice work, and the Finally disposes it
                    ' again.
                    txtPagos.Close()
                    txtPagos.Dispose()

                    'Rutina para Crear el pago
                    Dim serieBAL As New Facturak.BusinessLayer.CLS_SerieBAL
                    Dim comprobanteDoctoBAL As New Facturak.BusinessLayer.CLS_ComprobanteBAL
                    Dim operacionBAL As New CLS_OperacionBAL
                    Dim listOperacion As New List(Of CLS_OperacionInfo)

                    Dim ImportePagado As Double = 0
                    Dim RFCComprador As String = ""
                    Dim DatosFiscales As New CLS_DomicilioInfo
                    Dim NumRegIdTrib As String = ""
                    Dim ResidenciaFiscal As String = ""
                    Dim NuevaSerieDocto As String = ""
                    For Each doctoRelacionado In Pago.Documentos

                        ' The document series defaults to "A". The CXC entry of SerieConsumos
                        ' replaces it, and because the loop never exits early, the last CXC entry
                        ' wins.
                        NuevaSerieDocto = "A"
                        Dim serieConsumos As String() = generalConfigInfo.SerieConsumos.Split(",")

                        For Each Serie As String In serieConsumos
                            If Serie.Split("-")(0) = "CXC" Then
                                NuevaSerieDocto = Serie.Split("-")(1)
                            End If
                        Next

                        Dim CompDocRelacionado As New CLS_ComprobanteInfo

                        ' A trailing non-digit on the control number is treated as the series, so
                        ' "5192B" gives series "B" and control "5192". It replaces both the lookup
                        ' series and doctoRelacionado.Serie.
                        If Not IsNumeric(doctoRelacionado.NoControl.Substring(doctoRelacionado.NoControl.Length - 1, 1)) Then
                            NuevaSerieDocto = doctoRelacionado.NoControl.Substring(doctoRelacionado.NoControl.Length - 1, 1)
                            doctoRelacionado.Serie = NuevaSerieDocto
                            doctoRelacionado.NoControl = doctoRelacionado.NoControl.Substring(0, doctoRelacionado.NoControl.Length - 1)
                        End If

                        ' A document with no comprobante for that series and control stops the
                        ' whole payment with an exception.
                        CompDocRelacionado = comprobanteDoctoBAL.GetComprobanteByNoControl(NuevaSerieDocto, doctoRelacionado.NoControl.ToString)
                        If IsNothing(CompDocRelacionado) Then
                            sMsgTXT = String.Format("Documento relacion {0}-{1} no existe Pago no generado.", NuevaSerieDocto, CLng(doctoRelacionado.NoControl).ToString())
                            Throw New Exception(sMsgTXT)
                        End If

                        ' RFCs are compared trimmed and upper-cased. A mismatch also stops the
                        ' whole payment.
                        If Not Pago.RFC.ToUpper.Trim = CompDocRelacionado.ReceptorRfc.ToUpper.Trim Then
                            sMsgTXT = String.Format("Documento relacion {0}-{1} no corresponde al RFC[{2}] del pago.", NuevaSerieDocto, CLng(doctoRelacionado.NoControl).ToString(), Pago.RFC)
                            Throw New Exception(sMsgTXT)
                        End If


                        ' The series object comes from doctoRelacionado.Serie, which is the file's
                        ' SERIE value unless a trailing letter replaced it.
                        Dim serieInfodoct As CLS_SerieInfo = serieBAL.GetSeriesBySerie(doctoRelacionado.Serie)
                        Dim Operacion As New CLS_OperacionInfo
                        Operacion = operacionBAL.GetOperacionByComprobante(serieInfodoct, CompDocRelacionado.OperationBookId, CompDocRelacionado.OperationId)
                        ' For this RFC the user is prompted until a tax id and a residence country
                        ' are present. InputBox returns "" on cancel, so the loop asks again, and
                        ' an unattended run waits here.
                        If Operacion.Receptor.Rfc = "XEXX010101000" Then
                            'NumRegIdTrib
                            Do While String.IsNullOrEmpty(Operacion.NumRegIdTrib) And String.IsNullOrEmpty(NumRegIdTrib)
                                NumRegIdTrib = InputBox("Captura Num. Reg. IDTributaria", "NumRegIdTrib")
                                Operacion.NumRegIdTrib = NumRegIdTrib
                            Loop

                            Do While String.IsNullOrEmpty(Operacion.Receptor.DomicilioFical.Pais) And String.IsNullOrEmpty(ResidenciaFiscal)
                                ResidenciaFiscal = InputBox("Captura Residencia Fiscal", "ResidenciaFiscal")
                                Operacion.Receptor.DomicilioFical.Pais = ResidenciaFiscal
                            Loop
                            Operacion.ResidenciaFiscal = Operacion.Receptor.DomicilioFical.Pais
                        End If
                        ' The first operation in this list later supplies the receptor data for
                        ' the payment CFDI.
                        listOperacion.Add(Operacion)
                        Dim numDecimales As Integer = 2
                        numDecimales = Decimales(Operacion.Moneda)
                        Dim NumParcialidad As Integer = 0

                        doctoRelacionado.Id = 0
                        ' The comprobante's UUID, folio series, folio number and currency replace
                        ' what the file said.
                        doctoRelacionado.IdDocumento = CompDocRelacionado.UUID
                        doctoRelacionado.Serie = CompDocRelacionado.FolioSeries
                        doctoRelacionado.Folio = CompDocRelacionado.FolioNumber
                        doctoRelacionado.MonedaDR = CompDocRelacionado.Moneda
                        ' Same currency, or a document in MXN, gives TipoCambioDR 1. Otherwise it
                        ' is ImpPagado / Monto, so 50 paid against a 1000 payment gives 0.05.
                        If doctoRelacionado.MonedaDR <> Pago.MonedaP Then
                            If doctoRelacionado.MonedaDR = "MXN" Then
                                doctoRelacionado.TipoCambioDR = 1
                            Else
                                doctoRelacionado.TipoCambioDR = doctoRelacionado.ImpPagado / Pago.Monto
                            End If
                        Else
                            doctoRelacionado.TipoCambioDR = 1
                        End If
                        doctoRelacionado.MetodoDePagoDR = Operacion.MetodoPago ' PPD

                        ' ImportePagado sums every document's paid amount.
                        ImportePagado = ImportePagado + CDbl(doctoRelacionado.ImpPagado)
                        ' RFCComprador holds the first document's receptor Email. That address is
                        ' written to the payment receptor and used as the mail recipient.
                        If String.IsNullOrEmpty(RFCComprador) Then RFCComprador = Operacion.Receptor.Email
                        'Datos fiscales del primer docrelacionado
                        DatosFiscales = Operacion.Receptor.DomicilioFical

                        ' Only this RFC copies the receptor country into the document's
                        ' ResidenciaFiscal.
                        If Operacion.Receptor.Rfc = "XEXX010101000" Then doctoRelacionado.ResidenciaFiscal = Operacion.Receptor.DomicilioFical.Pais

                    Next

                    'Rutina de Pagos Recibidos.
                    'Check TipoCambio.
                    If Pago.MonedaP = "MXN" Then
                        ' An MXN payment clears TipoCambioP to an empty string.
                        Pago.TipoCambioP = String.Empty
                    Else

                    End If

                    Dim RecepcionPagosBal As New Facturak.BusinessLayer.Complementos.CLS_RecepcionPagosBAL
                    Dim Pagos As New List(Of CLS_Pago)
                    Pagos.Add(Pago)

                    ' The payment operation is built from the first document's postal code, RFC,
                    ' legal name, residence and tax id, plus the payment's NumOperacion, which is
                    ' the check number.
                    Dim Operacion2 As CLS_OperacionInfo = RecepcionPagosBal.CreateOperacionPago(listOperacion(0).ExpedidoEn.CodigoPostal,
                                                                                                  listOperacion(0).Receptor.Rfc,
                                                                                                  listOperacion(0).Receptor.RazonSocial,
                                                                                                  listOperacion(0).ResidenciaFiscal,
                                                                                                  listOperacion(0).NumRegIdTrib,
                                                                                                  "",
                                                                                                  Pago.NumOperacion)

                    'Busca el comprobante
                    comprobanteInfo = comprobanteDoctoBAL.GetComprobanteByNoControl("PAG", NumCheque)
                    ' For a substitution the existing PAG comprobante is cancelled, and the new
                    ' payment relates to its UUID with type "04". comprobanteInfo is cleared so
                    ' the duplicate check below lets the new one through.
                    If EsSustitucion AndAlso Not IsNothing(comprobanteInfo) Then
                        SetNewMensaje($"Cancelando documento {NumCheque} para realizar sustitucion", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                        CancelaPago(NumCheque, Interfase)
                        Operacion2.TipoRelacionCFDIRelacionado = "04"
                        Operacion2.UUIDCFDIRelacionado = comprobanteInfo.UUID
                        comprobanteInfo = Nothing
                    End If

                    ' A payment already issued under this check number is only reported. Exit Sub
                    ' still runs the Finally, which archives the file.
                    If Not IsNothing(comprobanteInfo) Then
                        SetNewMensaje($"Pago {NumCheque} ya fué emitido.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
                        Exit Sub
                    End If

                    Operacion2.Receptor.Email = RFCComprador
                    Operacion2.Receptor.DomicilioFical = DatosFiscales

                    ' The regime and use read from the file fill in only the values the created
                    ' operation left blank.
                    If String.IsNullOrEmpty(Operacion2.Receptor.RegimenFiscalReceptor) Then Operacion2.Receptor.RegimenFiscalReceptor = RegimenFiscalReceptor
                    If String.IsNullOrEmpty(Operacion2.Receptor.UsoCFDI) Then Operacion2.Receptor.UsoCFDI = UsoCFDI

                    ' The CFDI is created from the payment operation and from the payment list
                    ' converted to the CFDI payment structure.
                    Dim comNew As CLS_ComprobanteInfo = RecepcionPagosBal.CreateCfdWithLorvavexLibrary2(Operacion2, RecepcionPagosBal.ConvertPagotoCFDPago(Pagos))

                    ' Pago.OperacionId takes Operacion2.Id before the next assignments replace it
                    ' with the comprobante's OperationId and OperationBookId.
                    Pago.OperacionId = Operacion2.Id
                    ' The saved payment's id is kept in Pagos(0).Id and later links the payment to
                    ' the comprobante and drives the mail.
                    Pagos(0).Id = RecepcionPagosBal.Save(Pagos)
                    Operacion2.Id = comNew.OperationId
                    Operacion2.BookId = comNew.OperationBookId
                    ' The operation is saved again after being given the comprobante's operation
                    ' id and book.
                    operacionBAL.Save(Operacion2)
                    If Not IsNothing(comNew) Then
                        ' UpdatePagoGen links the stored payment to the comprobante id and book
                        ' and to the operation id.
                        RecepcionPagosBal.UpdatePagoGen(Pagos(0).Id, comNew.Id, comNew.ComprobanteBookId, opId:=Operacion2.Id)
                    End If

                    ' The global temp directory and module name are set before the payment mail is
                    ' sent.
                    gSystemConfig.TempDirectory = String.Format("{0}TEMP", Funciones.mod_path_(generalConfigInfo.DirectorioDeSalida))
                    gSystemConfig.ModuleName() = "eFact"
                    ' The mail for the stored payment goes to the address held in RFCComprador.
                    RecepcionPagosBal.EnvioCorreoPago(Pagos(0).Id, RFCComprador, False, True, False)

                    Dim sMsg As String = String.Format("Pago generado correctamente comprobante [{0}-{1}].", Operacion2.FolioSerie, Operacion2.FolioNumber)
                    SetNewMensaje(sMsg, CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)

                End If
            End If
        Catch ex As Exception
            ' The error is logged and rethrown with the prefix "CLS_ConsumosDAL.ImportPagoTXT".
            ' The Finally archives the file before the exception leaves.
            sMsgTXT = String.Format("CLS_ConsumosDAL.ImportPagoTXT: {0}", ex.Message)
            Console.WriteLine(sMsgTXT)
            Throw New Exception(sMsgTXT)
        Finally
            ' The Finally disposes the reader if one was opened and then archives the file, even
            ' when the extension was not .txt or the file had already been moved.
            If txtPagos IsNot Nothing Then txtPagos.Dispose()
            Dim FechaMov As Date = Now
            Dim DirImportados As String = ""
            ' The payment archive is mod_path_ of the output directory, then the year and month
            ' digits, then "PAGOS".
            DirImportados = String.Format("{0}{1}{2}\PAGOS\",
                                                      Funciones.mod_path_(generalConfigInfo.DirectorioDeSalida),
                                                      FechaMov.Year.ToString("0000"),
                                                      FechaMov.Month.ToString("00"))
            DirImportados = Funciones.mod_path_(DirImportados)

            If Not IO.Directory.Exists(DirImportados) Then
                IO.Directory.CreateDirectory(DirImportados)
            End If

            Dim FileNameFullPath As String = IO.Path.Combine(DirImportados, fileInfo.Name)

            ' An earlier archived file with the same name is deleted so File.Move does not throw.
            If IO.File.Exists(FileNameFullPath) Then
                IO.File.Delete(FileNameFullPath)
            End If

            IO.File.Move(fileInfo.FullName, $"{Funciones.mod_path_((DirImportados))}{fileInfo.Name}")

        End Try
    End Sub
    ''' <summary>
    ''' Returns the number of decimals the CFDI currency catalogue gives for Moneda, or 2 when the
    ''' code is not found. The full catalogue is loaded on every call.
    ''' </summary>
    Public Function Decimales(ByVal Moneda As String) As Integer
        Dim CFDIMonedaBAL As New Business.CLS_CFDIMonedaBAL
        Dim CFDIMonedaInfo As New CLS_CFDIMonedaInfo
        Decimales = 2
        CFDIMonedaInfo = CFDIMonedaBAL.GetMonedas().Where(Function(x) x.Clave = Moneda).FirstOrDefault
        If Not IsNothing(CFDIMonedaInfo) Then Decimales = CFDIMonedaInfo.Decimales
    End Function


    ''' <summary>
    ''' Returns the trimmed element at Position. An empty or Nothing array, or a position at or past
    ''' the end, throws, and so does a negative index when the array is read. Every error is
    ''' rewrapped with the method prefix. For example, {"a", " b "} at position 1 gives "b".
    ''' </summary>
    Public Function GetStringValue(ByVal DataArray() As String, ByVal Position As Integer) As String
        Try
            If DataArray IsNot Nothing AndAlso DataArray.Length > 0 Then
                Dim stringValue As String = String.Empty
                If DataArray.Length > Position Then
                    stringValue = DataArray(Position).ToString.Trim
                    Return stringValue
                Else
                    Throw New Exception("No puede obtenerse este valor debido a que no tiene la cantidad de datos necesarios separados por |")
                End If
            Else
                Throw New Exception("No se cuentan con los datos necesarios para poder obtener el valor.")
            End If
        Catch ex As Exception
            Dim MsgError As String = String.Format("CLS_ConsumosAYBDAL.GetStringValue: {0}", ex.Message)
            Console.WriteLine(MsgError)
            Throw New Exception(MsgError)
        End Try
    End Function
    ''' <summary>
    ''' Tells whether a consumo number already appears as a detail line, in ExtraNumericoDET10, of a
    ''' generated, uncancelled invoice with num_doc &gt; 0 in the book of the given series. Control
    ''' numbers starting with "FG" and non-numeric values return False, and a query error also
    ''' returns False.
    ''' </summary>
    Public Function IsFacturado(ByVal Consumo As String, ByVal Serie As String) As Boolean
        If Left(Consumo, 2) = "FG" Then
            Return False
        End If
        Dim dt As DataTable = Nothing
        Dim dt2 As DataTable = Nothing
        Dim IsFact As Boolean = False
        Dim FolioDocRel As String = ""

        Dim serieInfo As New CLS_SerieInfo
        Dim serieBAL As New Facturak.BusinessLayer.CLS_SerieBAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}
        Dim bookBAL As New eBOOK.BusinessLayer.CLS_Book
        Dim bookinfo As New eBOOK.EntityObjects.CLS_BookInfo
        ' The series and its book are looked up before the numeric check, so these calls run even
        ' for non-numeric input.
        serieInfo = serieBAL.GetSeriesBySerie(Serie)
        bookinfo = bookBAL.GetBook(serieInfo.BookId)
        Dim sqlCmd As String = ""

        If Not IsNumeric(Consumo) Then Return False
        ' Consumo is known to be numeric here and is placed directly in the comparison with
        ' ExtraNumericoDET10.
        Dim SQLQuery As String = String.Format("Select DET.ExtraNumericoDET10 FROM {0} DET INNER JOIN {1} ENC ON DET.CVE_ENC = ENC.CVE_ENC WHERE (ENC.NUM_DOC > 0) AND (DET.ExtraNumericoDET10 = {2}) and (isnull(ENC.IsGenerated,0) = 1) and (isnull(ENC.IsCancelled,0) = 0) ", bookinfo.DetailTableName, bookinfo.HeaderTableName, Consumo)
        Try
            FolioDocRel = DataAccess.SqlHelper.ExecuteScalar(SQLQuery, [GLOBAL].CONFIG.SystemConnectionString, 300)
        Catch ex As Exception
            Return False
        End Try

        ' With no matching row, ExecuteScalar gives Nothing. VB treats Nothing as equal to "", so
        ' the result is False.
        IsFact = Not FolioDocRel = ""

        Return IsFact
    End Function

    ''' <summary>
    ''' Finds the comprobante under series "PAG" with this control number and cancels it with the
    ''' arguments True, Nothing and False. Any result of 0 or more is reported as cancelled.
    ''' </summary>
    Private Sub CancelaPago(ByVal NoControl As String, ByVal Interfase As Boolean)
        Dim comprobanteBal As New Facturak.BusinessLayer.CLS_ComprobanteBAL
        Dim comprobanteInfo As New CLS_ComprobanteInfo
        comprobanteInfo = comprobanteBal.GetComprobanteByNoControl("PAG", NoControl)
        Dim res As Integer = comprobanteBal.CancelaComprobante(comprobanteInfo, True, Nothing, False)
        If res >= 0 Then
            SetNewMensaje($"Pago {NoControl} cancelado correctamente.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
        Else
            SetNewMensaje($"Pago {NoControl} no fue cancelado.", CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase)
        End If
    End Sub

    ''' <summary>
    ''' Accepts a non-empty string made only of digits, commas, spaces and hyphens. "3,4, 5" and
    ''' "1-5" pass; "", Nothing and "3;4" fail.
    ''' </summary>
    Private Function FoliosValidos(ByVal Folios As String) As Boolean
        Return Not String.IsNullOrEmpty(Folios) AndAlso Folios.All(Function(c) Char.IsDigit(c) OrElse c = ","c OrElse c = " "c OrElse c = "-"c)
    End Function

#End Region

End Class
End Namespace
