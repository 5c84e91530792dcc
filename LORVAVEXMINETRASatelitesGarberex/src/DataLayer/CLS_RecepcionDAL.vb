' Builds one consolidated "global" invoice from pending reception documents, checks whether an
' imported XML file's reservation already has an invoice or a pre-invoice, and takes documents out
' of the global flow. GeneraFacturaGlobal selects header rows whose extranumerico10 is 0 and loads
' each one as an operation. It folds them into one CLS_OperacionInfo with one detail line per
' document, saves it, then writes the new id into extranumerico10 so those rows are not picked
' again. IsFacturado and IsPrefactura build a reservation key from the XML header and a segment of
' the file name, then query the header table of the chosen series' book. Caller-supplied values
' placed in SQL text pass through two shared helpers that either double quotes or strip
' non-numeric characters.
Imports System.IO
Imports LORVAVEX.MINETRA.Satelites.Facturak

Namespace DataLayer
    Public Class CLS_RecepcionDAL
        ''' <summary>
        ''' Name of the eBook whose header table holds the reception documents; GeneraFacturaGlobal
        ''' and EliminarFacturaGlobal both resolve the table through this name.
        ''' </summary>
        Public Const BookName As String = "Garberex_FGRecepcion"
        Public Const SubSetName As String = "SubSet-" & BookName
        ''' <summary>
        ''' Folios is either the literal "ALL", which takes every pending row for RFC, or a
        ''' comma-separated list of num_doc values. Returns the id that CLS_OperacionBAL.Save gives
        ''' the new operation, or 0 when no pending rows match. Interfase is only passed on to
        ''' SetNewMensaje.
        ''' </summary>
        Public Function GeneraFacturaGlobal(ByVal Folios As String,
                                            Optional ByVal Interfase As Boolean = False,
                                            Optional ByVal RFC As String = "") As Integer
            Try
                SetNewMensaje("Se Inicia proceso de Factura Global de Recepción", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)
                Dim sCmd As String
                Dim InfoOpeFG As New CLS_OperacionInfo
                Dim dao As New CLS_OperacionDAO
                Dim RecepcionSerieInfo As New CLS_SerieInfo
                Dim Book As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                Dim objBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                Dim BalGalbedex As New Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
                Dim OnQConfigInfo As Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo = BalGalbedex.LoadGeneralConfiguracion()

                Dim SerieInfo As New Facturak.CLS_SerieInfo()
                Dim SerieBAL As New Facturak.BusinessLayer.CLS_SerieBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ' The series resolved here from the OnQ configuration owns the saved invoice: its
                ' BookId, Serie text and OperationType feed the operation, the order number and
                ' the CFD step below.
                SerieInfo = SerieBAL.GetSeriesBySerie(IIf(Not IsDBNull(OnQConfigInfo.SeriePublicoGral.ToString), OnQConfigInfo.SeriePublicoGral.ToString, IIf(Not IsDBNull(OnQConfigInfo.Serie.ToString), OnQConfigInfo.Serie.ToString, SerieBAL.GetSerie(1))))


                Dim InfoSucursal As New Facturak.CLS_SurcursalInfo
                Dim DaoSucursal As New Facturak.CLS_SucursalDAO With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ' Branch 1 and the company record are loaded once; the company's fiscal address
                ' later becomes the receptor address of the global invoice.
                InfoSucursal = DaoSucursal.GetSucursal(1)
                Dim InfoCompania As New Facturak.CLS_CompaniaInfo
                Dim BalCompania As New Facturak.CLS_CompaniaBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                InfoCompania = BalCompania.GetCompaniaInfo()

                objBookInfo = Book.GetBook(BookName)

                ' RecepcionSerieInfo carries only the reception book id, so dao.GetOperacion reads
                ' source documents from the reception book, while SerieInfo is used separately for
                ' saving.
                RecepcionSerieInfo.BookId = objBookInfo.Id

                ' Both modes filter on num_doc > 0 and extranumerico10 = 0, so rows negated by
                ' EliminarFacturaGlobal or already stamped by an earlier run are left out.
                If Folios = "ALL" Then
                    sCmd = String.Format("Select num_doc from {0} where num_doc > 0 and isnull(extranumerico10,0) = 0 and RFC = '{1}'", objBookInfo.HeaderTableName, SqlTexto(RFC))
                Else
                    sCmd = String.Format("Select num_doc from {0} where num_doc in ({1}) and isnull(extranumerico10,0)= 0", objBookInfo.HeaderTableName, SqlNumeros(Folios))
                End If

                Dim dtHeader As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 300)
                ' With no pending rows, nothing is saved or updated; the Finally block still logs
                ' that the process ended.
                If dtHeader.Rows.Count = 0 Then Return 0
                Dim InfoCalculo As New CLS_OperacionInfo
                Dim ContRow As Integer = 0
                ' Holds the largest TotalImporte seen so far, so the invoice's FormaPago comes
                ' from the biggest source document.
                Dim dMaxImp As Double = 0

                For Each rowEncabezado As DataRow In dtHeader.Rows
                    ContRow += 1
                    ' InfoOpeFG is reused on each pass: only Id is set, and the object is then
                    ' replaced by what GetOperacion returns.
                    InfoOpeFG.Id = CType(rowEncabezado("num_doc"), Integer)
                    InfoOpeFG = dao.GetOperacion(RecepcionSerieInfo, InfoOpeFG)
                    ' Header data is taken only from the first document. Later documents add only
                    ' detail lines, running totals and possibly FormaPago.
                    If ContRow = 1 Then

                        InfoCalculo.FechaFactura = Now
                        InfoCalculo.MetodoPago = "PUE"
                        InfoCalculo.UsoCFDI = "S01"
                        InfoCalculo.Moneda = InfoOpeFG.Moneda
                        InfoCalculo.Paridad = 1
                        ' An empty source RFC falls back to "XAXX010101000", and only that exact
                        ' value sets PeriodicidadSAT to "01".
                        If String.IsNullOrEmpty(InfoOpeFG.Receptor.Rfc) Then
                            InfoCalculo.Receptor.Rfc = "XAXX010101000"
                        Else
                            InfoCalculo.Receptor.Rfc = InfoOpeFG.Receptor.Rfc
                        End If
                        If InfoCalculo.Receptor.Rfc = "XAXX010101000" Then
                            InfoCalculo.PeriodicidadSAT = "01"
                        End If
                        ' The receptor name is always "PUBLICO EN GENERAL", even when a real RFC
                        ' was copied from the first document.
                        InfoCalculo.Receptor.NombreComercial = "PUBLICO EN GENERAL"
                        InfoCalculo.Receptor.RazonSocial = "PUBLICO EN GENERAL"
                        InfoCalculo.Receptor.RegimenFiscalReceptor = InfoOpeFG.Receptor.RegimenFiscalReceptor
                        InfoCalculo.Receptor.DomicilioFical.Calle = InfoCompania.DomicilioFical.Calle
                        InfoCalculo.Receptor.DomicilioFical.noExterior = InfoCompania.DomicilioFical.noExterior
                        InfoCalculo.Receptor.DomicilioFical.noInterior = InfoCompania.DomicilioFical.noInterior
                        InfoCalculo.Receptor.DomicilioFical.Colonia = InfoCompania.DomicilioFical.Colonia
                        InfoCalculo.Receptor.DomicilioFical.Municipio = InfoCompania.DomicilioFical.Municipio
                        InfoCalculo.Receptor.DomicilioFical.Estado = InfoCompania.DomicilioFical.Estado
                        InfoCalculo.Receptor.DomicilioFical.Pais = InfoCompania.DomicilioFical.Pais
                        InfoCalculo.Receptor.DomicilioFical.CodigoPostal = InfoCompania.DomicilioFical.CodigoPostal
                        InfoCalculo.Receptor.RegimenFiscalReceptor = "616"
                        InfoCalculo.ExportacionSAT = "01"
                        ' Month is zero-padded to two characters, so month 3 gives "3" and then
                        ' "03".
                        InfoCalculo.MesesSAT = DateTime.Now.Month.ToString()
                        If InfoCalculo.MesesSAT.Trim.Length = 1 Then
                            InfoCalculo.MesesSAT = "0" + InfoCalculo.MesesSAT
                        End If
                        InfoCalculo.AnioSAT = DateTime.Now.Year.ToString()
                        InfoCalculo.ExportacionSAT = "01"
                        InfoCalculo.FacAtrAdquirente = InfoOpeFG.FacAtrAdquirente
                        InfoCalculo.TasaIva = InfoOpeFG.TasaIva
                        InfoCalculo.ISHPorciento = InfoOpeFG.ISHPorciento
                        InfoCalculo.ExtraNumerico2 = InfoOpeFG.ExtraNumerico2

                        ' Several documents get cleared observations, Observaciones9 "FGLOBAL",
                        ' and a NumeroOrden of the prefix plus a yyyyMMddHHmmss timestamp plus the
                        ' series text. The prefix is "FG" in ALL mode and "Grupo" for a folio
                        ' list. A single document keeps its own observations and trimmed order
                        ' number.
                        If dtHeader.Rows.Count > 1 Then
                            InfoCalculo.Observaciones1 = ""
                            InfoCalculo.Observaciones2 = ""
                            InfoCalculo.Observaciones3 = ""

                            InfoCalculo.Observaciones4 = ""
                            InfoCalculo.Observaciones5 = ""
                            InfoCalculo.Observaciones9 = "FGLOBAL"
                            Dim Hoy As DateTime

                            Hoy = Now
                            If Folios = "ALL" Then
                                InfoCalculo.NumeroOrden = String.Format("FG{0}{1}{2}{3}{4}{5}{6}", Hoy.Year.ToString("0000"), Hoy.Month.ToString("00"), Hoy.Day.ToString("00"), Hoy.Hour.ToString("00"), Hoy.Minute.ToString("00"), Hoy.Second.ToString("00"), SerieInfo.Serie)
                            Else
                                InfoCalculo.NumeroOrden = String.Format("Grupo{0}{1}{2}{3}{4}{5}{6}", Hoy.Year.ToString("0000"), Hoy.Month.ToString("00"), Hoy.Day.ToString("00"), Hoy.Hour.ToString("00"), Hoy.Minute.ToString("00"), Hoy.Second.ToString("00"), SerieInfo.Serie)
                            End If
                            InfoCalculo.Observaciones10 = ""
                        Else
                            InfoCalculo.Observaciones1 = ""
                            InfoCalculo.Observaciones2 = InfoOpeFG.Observaciones2
                            InfoCalculo.Observaciones3 = InfoOpeFG.Observaciones3

                            InfoCalculo.Observaciones4 = InfoOpeFG.Observaciones4
                            InfoCalculo.Observaciones5 = InfoOpeFG.Observaciones5
                            InfoCalculo.Observaciones9 = InfoOpeFG.Observaciones9
                            InfoCalculo.NumeroOrden = InfoOpeFG.NumeroOrden.Trim
                            InfoCalculo.Observaciones10 = InfoOpeFG.Observaciones10
                        End If
                        ' NumeroControl always mirrors the NumeroOrden chosen above.
                        InfoCalculo.NumeroControl = InfoCalculo.NumeroOrden
                        InfoCalculo.NumCtaPago = ""
                        InfoCalculo.Serie = SerieInfo
                        InfoCalculo.BookId = SerieInfo.BookId
                        ' BookName is the header table of the series' book, not the reception
                        ' book. ExtraNumerico9 keeps the reception book id as the link back to the
                        ' source rows.
                        InfoCalculo.BookName = Book.GetBook(SerieInfo.BookId).HeaderTableName
                        InfoCalculo.Sucursal = InfoSucursal
                        InfoCalculo.ExtraNumerico9 = objBookInfo.Id
                        If Folios = "ALL" Then
                            ' The configured global-invoice e-mail is set only in ALL mode; list
                            ' mode keeps whatever Receptor.Email already holds.
                            InfoCalculo.Receptor.Email = OnQConfigInfo.CorreoFG
                        End If
                    End If
                    ' The comparison is strict, so on a tie the earlier document's FormaPago is
                    ' kept. If no document has a positive total, FormaPago is never set here.
                    If CType(InfoOpeFG.TotalImporte, Double) > dMaxImp Then
                        InfoCalculo.FormaPago = InfoOpeFG.FormaPago
                        dMaxImp = CType(InfoOpeFG.TotalImporte, Double)
                    End If
                    Dim InfoDetail As New CLS_OperacionDetalleInfo
                    InfoDetail.Descripcion = "Venta"
                    Dim iPos As Integer = 0
                    ' Skips leading characters until the rest of NumeroOrden is numeric. For
                    ' "AB123", index 1 gives "B123" (not numeric) and index 2 gives "123"; "123"
                    ' stays whole, and an empty number or one with no numeric suffix gives 0. This
                    ' suffix is what IsFacturado later matches against ExtraNumericoDET10.
                    While iPos < InfoOpeFG.NumeroOrden.Trim.Length AndAlso Not IsNumeric(InfoOpeFG.NumeroOrden.Trim.Substring(iPos))
                        iPos += 1
                    End While
                    ' ExtraNumerico10 gets the numeric suffix found above, or "0" when there is
                    ' none.
                    InfoDetail.ExtraNumerico10 = If(iPos >= InfoOpeFG.NumeroOrden.Trim.Length, "0", InfoOpeFG.NumeroOrden.Trim.Substring(iPos))
                    ' The detail line carries the source document's ExtraNumerico1, ISH amount and
                    ' retained IVA, so each line can be traced back to its source.
                    InfoDetail.ExtraNumerico2 = InfoOpeFG.ExtraNumerico1
                    InfoDetail.ExtraNumerico3 = InfoOpeFG.ISHImporte
                    InfoDetail.ExtraNumerico4 = InfoOpeFG.IvaRetenido
                    InfoDetail.Observaciones8 = InfoOpeFG.NumeroOrden.Trim
                    InfoDetail.Observaciones9 = InfoOpeFG.Observaciones9
                    InfoDetail.Observaciones10 = InfoOpeFG.Observaciones10

                    InfoDetail.ClaveProdServ = "01010101"
                    InfoDetail.ClaveUnidad = "ACT"
                    InfoDetail.Identificacion = InfoOpeFG.NumeroOrden
                    InfoDetail.Unidades = ""
                    InfoDetail.Cantidad = 1

                    ' Each source document becomes one unit priced at its subtotal, with IVA at
                    ' the header rate taken from the first document. For example, subtotal 1000 at
                    ' TasaIva 16 gives IvaImporte 160.
                    InfoDetail.ValorUnitario = InfoOpeFG.Subtotal
                    InfoDetail.Importe = InfoOpeFG.Subtotal
                    InfoDetail.IvaPorciento = InfoCalculo.TasaIva
                    InfoDetail.ObjetoImp = "02"
                    InfoDetail.IvaImporte = InfoOpeFG.Subtotal * (InfoDetail.IvaPorciento / 100)
                    ' Lines with an Importe of zero or less are neither added nor summed. Their
                    ' header rows are still stamped by the update below, because it uses the same
                    ' filter as the select.
                    If InfoDetail.Importe > 0 Then
                        InfoCalculo.Detalle.Add(InfoDetail)
                        InfoCalculo.TotalIva += InfoDetail.IvaImporte
                        InfoCalculo.Subtotal = InfoCalculo.Subtotal + InfoDetail.Importe
                        InfoCalculo.ISHImporte = InfoCalculo.ISHImporte + InfoOpeFG.ISHImporte
                        InfoCalculo.ExtraNumerico1 += InfoOpeFG.ExtraNumerico1
                        InfoCalculo.ExtraNumerico3 += InfoOpeFG.ExtraNumerico3
                    End If
                Next
                ' For example, subtotal 1000, IVA 160 and ISH 30 give a TotalImporte of 1190.
                InfoCalculo.TotalImporte = InfoCalculo.Subtotal + InfoCalculo.TotalIva + InfoCalculo.ISHImporte
                ' Any FormaPago code longer than two characters is replaced by "01".
                If InfoCalculo.FormaPago.Length > 2 Then
                    InfoCalculo.FormaPago = "01"
                End If

                Dim BalOpe As New CLS_OperacionBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ' Assigning to the function name sets the return value; the saved operation's id
                ' is then written into the source rows below.
                GeneraFacturaGlobal = BalOpe.Save(SerieInfo, InfoCalculo)
                If Folios = "ALL" Then
                    ' The update repeats the selection filter and writes the new id into
                    ' extranumerico10, which is what keeps these rows out of later runs.
                    sCmd = String.Format("update {0} set extranumerico10 = {1} where num_doc > 0 and isnull(extranumerico10,0) = 0 and RFC = '{2}'", objBookInfo.HeaderTableName, GeneraFacturaGlobal.ToString, SqlTexto(RFC))
                Else
                    sCmd = String.Format("update {0} set extranumerico10 = {1} where num_doc in ({2}) and isnull(extranumerico10,0) = 0", objBookInfo.HeaderTableName, GeneraFacturaGlobal.ToString, SqlNumeros(Folios))
                End If
                PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 30)
                ' Only ALL mode goes on to stamp the CFD and launch printing and e-mail; list mode
                ' ends once the operation is saved and the rows are marked.
                If Folios = "ALL" Then
                    ' These are process-wide settings read during CFD creation, so they must be
                    ' set before CreateCfdWithLorvavexLibrary2.
                    MOD_General.gSystemConfig.TempDirectory = String.Format("{0}TEMP", Procnasa.Funciones.mod_path_(OnQConfigInfo.DirectorioDeSalida))
                    MOD_General.gSystemConfig.ModuleName = "eFact"

                    Dim BalTipoComprobante As New CLS_TipoComprobanteBAL
                    Dim InfoComprobante As New CLS_TipoComprobanteInfo
                    Dim daoGlobal As New CLS_OperacionDAO
                    Dim info As New CLS_OperacionInfo

                    InfoComprobante = BalTipoComprobante.GetTipoComprobante(SerieInfo.OperationType)
                    InfoCalculo.Id = GeneraFacturaGlobal
                    ' The saved operation is reloaded by its new id through the invoice series, so
                    ' the CFD is built from stored data; the invoice date is set to today's date
                    ' with no time part.
                    info = daoGlobal.GetOperacion(SerieInfo, InfoCalculo)
                    info.InvoiceDate = DateTime.Now.Date
                    info.TipoComprobante = InfoComprobante
                    Dim FacturakBAL As New CLS_OperacionBAL
                    Dim infoComprobante1 As New CLS_ComprobanteInfo
                    Dim infoAddenda As CLS_AddendaInfo
                    ' The addenda is chosen by receptor RFC, operation type and order number
                    ' before the CFD is created.
                    infoAddenda = eFacturasWinForms.CLS_Addenda.SelectAddenda(info.Receptor.Rfc, CType(info.TipoComprobante.TipoOperacion, String), info.NumeroOrden)
                    infoComprobante1 = FacturakBAL.CreateCfdWithLorvavexLibrary2(info, infoAddenda)
                    SetNewMensaje(String.Format("Se genero la factura Global de Recepción: {0}-{1}", infoComprobante1.FolioSeries, infoComprobante1.FolioNumber), EntityObjects.CLS_BitacoraINFO.eTipoMensaje.FacturaGlobal, Interfase, True)
                    Dim BalComprobante As New Facturak.BusinessLayer.CLS_ComprobanteBAL
                    SetNewMensaje("Imprimiendo Factura Global", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)

                    infoComprobante1.Email = OnQConfigInfo.CorreoFG
                    ' A failure to launch the external program is only logged; it is not rethrown,
                    ' so the invoice stays generated and the rows stay marked.
                    Try
                        Dim sCommand As String = String.Format("{0}\efacturas.exe", System.Windows.Forms.Application.StartupPath)
                        ' The arguments are the current user's login and password, the action
                        ' keyword and the new UUID, separated by spaces.
                        Dim sArgs As String = String.Format("{0} {1} VERPDFYENVIARFACTURA {2}", PROCNASA.GLOBAL.gUsuario.Login, PROCNASA.GLOBAL.gUsuario.Password, infoComprobante1.UUID)
                        Process.Start(sCommand, sArgs)
                    Catch ex As Exception
                        SetNewMensaje("Imprimiendo Factura: " & ex.Message, EntityObjects.CLS_BitacoraINFO.eTipoMensaje.MsgError, Interfase, True)
                    End Try
                End If

            Catch ex As Exception
                ' Every failure is rethrown as a new exception whose message starts with the
                ' method name; the Finally block logs completion in either case.
                Dim Message As String = String.Format("CLS_RecepcionDAL.GeneraFacturaGlobal: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            Finally
                SetNewMensaje("Proceso de Factura Global Terminado.", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, Interfase, True)
            End Try
        End Function 'GeneraFacturaGlobal

        ''' <summary>
        ''' Returns True when the file's reservation already has a generated, non-cancelled invoice.
        ''' It looks first for a header whose nodeorden matches, then for a detail line of a global
        ''' invoice.
        ''' </summary>
        Public Function IsFacturado(ByVal FileInfo As System.IO.FileInfo, ByVal RenvovikOnQConfigInfo As Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo) As Boolean
            Dim _dtHeader As DataTable = Nothing
            Dim _dtDetail As DataTable = Nothing
            Dim _IsFacturado As Boolean = False
            ' The file name is split on "_" and segment 5 is used below. A name with fewer than
            ' six segments fails inside the Try, which sends the file to the error folder.
            Dim StrNameInfo() As String = FileInfo.Name.Split("_")
            Try
                ' A missing or empty file returns False without running any query.
                If Not FileInfo Is Nothing AndAlso FileInfo.Length > 0 Then
                    Dim _dataSet As DataSet = New DataSet()
                    _dataSet.ReadXml(FileInfo.FullName, XmlReadMode.InferTypedSchema)

                    If Not _dataSet Is Nothing AndAlso _dataSet.Tables.Count > 0 Then
                        _dtHeader = _dataSet.Tables("EFACTURA_HEADER")
                        _dtDetail = _dataSet.Tables("TRANS")

                        Dim onq_confirmation_Num As String = ""
                        If _dtHeader.Columns.Contains("confirmation_num") Then
                            ' The key uses only the first header row: confirmation_num, a "0",
                            ' then room_id. For example, "12345" and "7" give "1234507".
                            onq_confirmation_Num = String.Concat(_dtHeader.Rows(0)("confirmation_num").ToString.Trim, "0", _dtHeader.Rows(0)("room_id").ToString.Trim)
                        End If
                        Dim sCmd As String
                        Dim SerieInfo As Facturak.CLS_SerieInfo = New Facturak.CLS_SerieInfo()
                        Dim SerieBAL As New Facturak.BusinessLayer.CLS_SerieBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                        Dim Book As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                        Dim objBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo

                        Dim IsCXC As Boolean = False
                        ' A single "DIRECT BILL" transaction is enough to select the CXC series
                        ' instead of the regular one.
                        For Each row As DataRow In _dtDetail.Rows
                            If row("trans_desc").ToString.Trim = "DIRECT BILL" Then
                                IsCXC = True
                            End If
                        Next
                        If IsCXC Then
                            SerieInfo = SerieBAL.GetSeriesBySerie(IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.SerieCXC), RenvovikOnQConfigInfo.SerieCXC, IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.Serie), RenvovikOnQConfigInfo.Serie, SerieBAL.GetSerie(1))))
                        Else
                            SerieInfo = SerieBAL.GetSeriesBySerie(IIf(Not IsDBNull(RenvovikOnQConfigInfo.Serie.ToString), RenvovikOnQConfigInfo.Serie.ToString, SerieBAL.GetSerie(1)))
                        End If

                        objBookInfo = Book.GetBook(SerieInfo.BookId)

                        ' nodeorden must equal the file-name segment followed by the key, and
                        ' observaciones10 must equal the segment. For example, segment "ABC" and
                        ' key "1234507" require "ABC1234507".
                        sCmd = String.Format("Select nodeorden from {0} where num_doc > 0 and isnull(isgenerated,0) = 1 and isnull(iscancelled,0) = 0 and nodeorden = '{2}{1}' and observaciones10 = '{2}'", objBookInfo.HeaderTableName, SqlTexto(onq_confirmation_Num), SqlTexto(StrNameInfo(5)))

                        Dim rFolio As String = ""
                        rFolio = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 300)
                        ' A Nothing scalar becomes "", so a missing row means not invoiced.
                        rFolio = If(IsNothing(rFolio), "", rFolio)

                        _IsFacturado = rFolio <> ""

                        If Not _IsFacturado Then
                            ' The second check looks in the details of global invoices, where
                            ' ExtraNumericoDET10 holds the numeric order suffix. The key keeps
                            ' only its digits here; if the query fails, for example because the
                            ' key is empty, the result counts as not invoiced.
                            sCmd = String.Format("Select DET.ExtraNumericoDET10 FROM {0} DET INNER JOIN {1} ENC ON DET.CVE_ENC = ENC.CVE_ENC WHERE (ENC.NUM_DOC > 0) AND (DET.ExtraNumericoDET10 = {2}) and (isnull(ENC.IsGenerated,0) = 1) and (isnull(ENC.IsCancelled,0) = 0) and (ObservacionesDet10 = '{3}')", objBookInfo.DetailTableName, objBookInfo.HeaderTableName, SqlNumeros(onq_confirmation_Num), SqlTexto(StrNameInfo(5)))
                            Try

                                rFolio = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 300)
                                _IsFacturado = rFolio <> ""
                            Catch ex As Exception
                                _IsFacturado = False
                            End Try
                        End If

                    End If
                End If
                Return _IsFacturado
            Catch ex As Exception
                ' On failure the file is moved to the "error" folder under the output directory
                ' and the error is logged to the bitacora and the Windows event log. The exception
                ' is then rethrown with the original message only.
                Dim Mensaje As String = String.Format("ErrorImportacion: {0}: {1}", FileInfo.Name, ex.Message)
                ex = New Facturak.CoreException(ex.Message, Mensaje)
                Facturak.CoreException.CoreException_MoverArchivosImportacion_AError(FileInfo.Name, PROCNASA.Funciones.mod_path_(RenvovikOnQConfigInfo.DirectorioDeSalida) & "error")
                SetNewMensaje("SourceError", EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                Dim Bitacora As New CoreFoundation.Estuder.BusinessLayer.CLS_Bitacora
                Bitacora.PushBitacora(PROCNASA.GLOBAL.gUsuario.ID, CoreFoundation.Estuder.EntityObjects.CLS_BitacoraInfo.eType.Error, Mensaje)
                PROCNASA.BusinessLayer.CLS_EventLog.WriteToEventLog(Mensaje, "InterfazXMLOnQ", EventLogEntryType.Error, "Application")
                Throw New Exception(ex.Message)
            End Try
        End Function 'IsFacturado

        ''' <summary>
        ''' Uses the same key and series selection as IsFacturado but looks for a saved header that
        ''' is not yet generated (isgenerated 0). It has no detail-table check and no Try, so errors
        ''' reach the caller without the file being moved.
        ''' </summary>
        Public Function IsPrefactura(ByVal FileInfo As System.IO.FileInfo, ByVal RenvovikOnQConfigInfo As Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo) As Boolean
            Dim _dtHeader As DataTable = Nothing
            Dim _dtDetail As DataTable = Nothing
            Dim _IsFacturado As Boolean = False
            Dim StrNameInfo() As String = FileInfo.Name.Split("_")
            If Not FileInfo Is Nothing AndAlso FileInfo.Length > 0 Then
                Dim _dataSet As DataSet = New DataSet()
                _dataSet.ReadXml(FileInfo.FullName, XmlReadMode.InferTypedSchema)

                If Not _dataSet Is Nothing AndAlso _dataSet.Tables.Count > 0 Then
                    _dtHeader = _dataSet.Tables("EFACTURA_HEADER")
                    _dtDetail = _dataSet.Tables("TRANS")

                    Dim onq_confirmation_Num As String = ""
                    If _dtHeader.Columns.Contains("confirmation_num") Then
                        onq_confirmation_Num = String.Concat(_dtHeader.Rows(0)("confirmation_num").ToString.Trim, "0", _dtHeader.Rows(0)("room_id").ToString.Trim)
                    End If
                    Dim sCmd As String
                    Dim SerieInfo As Facturak.CLS_SerieInfo = New Facturak.CLS_SerieInfo()
                    Dim SerieBAL As New Facturak.BusinessLayer.CLS_SerieBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                    Dim Book As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                    Dim objBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo

                    Dim IsCXC As Boolean = False
                    For Each row As DataRow In _dtDetail.Rows
                        If row("trans_desc").ToString.Trim = "DIRECT BILL" Then
                            IsCXC = True
                        End If
                    Next
                    If IsCXC Then
                        SerieInfo = SerieBAL.GetSeriesBySerie(IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.SerieCXC), RenvovikOnQConfigInfo.SerieCXC, IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.Serie), RenvovikOnQConfigInfo.Serie, SerieBAL.GetSerie(1))))
                    Else
                        SerieInfo = SerieBAL.GetSeriesBySerie(IIf(Not IsDBNull(RenvovikOnQConfigInfo.Serie.ToString), RenvovikOnQConfigInfo.Serie.ToString, SerieBAL.GetSerie(1)))
                    End If

                    objBookInfo = Book.GetBook(SerieInfo.BookId)

                    sCmd = String.Format("Select nodeorden from {0} where num_doc > 0 and isnull(isgenerated,0) = 0 and isnull(iscancelled,0) = 0 and nodeorden = '{2}{1}' and observaciones10 = '{2}'", objBookInfo.HeaderTableName, SqlTexto(onq_confirmation_Num), SqlTexto(StrNameInfo(5)))

                    Dim rFolio As String = ""
                    rFolio = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 300)

                    ' In Visual Basic a Nothing string compares equal to "", so when no row
                    ' matches the result is False.
                    _IsFacturado = rFolio <> ""
                End If
            End If
            Return _IsFacturado
        End Function 'IsPrefactura

        ''' <summary>
        ''' Takes documents out of the global flow by negating num_doc, which every num_doc &gt; 0
        ''' filter in this class then excludes. Returns 1 whenever the update runs, whatever number
        ''' of rows it changed.
        ''' </summary>
        Public Function EliminarFacturaGlobal(ByVal Folios As String) As Integer
            Dim Book As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            Dim objBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            objBookInfo = Book.GetBook(BookName)

            ' The IN list is matched against current values, so calling again with the same
            ' positive folios matches no rows and does not flip them back.
            Dim sCmd As String = String.Format("Update {0} set num_doc = num_doc * -1 where num_doc in ({1})", objBookInfo.HeaderTableName, SqlNumeros(Folios))
            Try
                PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 30)
                Return 1
            Catch ex As Exception
                Dim Message As String = String.Format("CLS_RecepcionDAL.EliminarFacturaGlobal: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try
        End Function

        ''' <summary>
        ''' Doubles single quotes for use inside quoted SQL literals, so O'Neil becomes O''Neil;
        ''' Nothing becomes "".
        ''' </summary>
        Private Shared Function SqlTexto(ByVal Valor As String) As String
            Return If(Valor, "").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Keeps only digits, commas and whitespace, so "12, 3a4;5" becomes "12, 345"; Nothing
        ''' becomes "".
        ''' </summary>
        Private Shared Function SqlNumeros(ByVal Valor As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(If(Valor, ""), "[^0-9,\s]", "")
        End Function
    End Class

End Namespace
