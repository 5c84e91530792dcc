' Turns one guest-stay XML export into an invoice operation, then either saves it or, when no
' billable lines remain, moves the XML aside. ImportXML reads the EFACTURA_HEADER and TRANS
' tables. It fills a CLS_OperacionInfo from the header columns, from the underscore-separated
' parts of the file name and from the CLS_GalbedexOnQInfo settings, and looks up the customer by
' RFC. It then adds one detail for each transaction that is neither a payment nor cancelled by a
' matching negated entry. The first payment left standing sets the payment key, and a DIRECT BILL
' line switches the series and method to the receivable path before SaveAsync gets the finished
' operation. Failures are logged and reported as False rather than thrown.
Imports System.Data.SqlClient
Imports Procnasa.Schemas.Facturas
Imports ConsoftData
Imports ConsoftCore
Imports ConsoftLogic
Imports BackEndCore
Imports Procnasa.Schemas.Comprobante33
Imports System.IO
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
Imports Newtonsoft.Json
Imports LORVAVEX.PROCNASA.Funciones
Imports eFacturasWinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak

Namespace BusinessLayer
Partial Public Class CLS_BoletosBAL
    Implements IBoletosInterfase
    ''' <summary>
    ''' Returns the SaveAsync result when details exist, True when the file is moved aside, and
    ''' False on any exception. The file name must split on "_" into at least seven parts, because
    ''' parts 5 and 6 feed the control number and Observaciones9.
    ''' </summary>
    Public Async Function ImportXML(fileInfo As System.IO.FileInfo, HamptomOnQConfigInfo As CLS_GalbedexOnQInfo) As Task(Of Boolean)
        Dim dtHeader As DataTable = Nothing
        Dim dtTrans As DataTable = Nothing
        Dim pago = False

        Try
            Dim itemsXML As String()
            Dim operacion As CLS_OperacionInfo
            Dim response As DataTable
            Dim responseCString As Object
            Dim fechaInicial As DateTime
            Dim fechaFinal As DateTime

            CLS_EventLog.AppendToLogFile("Importando")
            If fileInfo IsNot Nothing Then
                If fileInfo.Length > 0 Then
                    'Cargar el archivo XML
                    Dim ds As New DataSet
                    ds.ReadXml(fileInfo.FullName, XmlReadMode.InferTypedSchema)
                    If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                        ' The code below reads dtHeader.Rows(0) without checking that the table or
                        ' row exists; any resulting exception lands in the outer Catch and yields
                        ' False.
                        dtHeader = ds.Tables("EFACTURA_HEADER")
                        dtTrans = ds.Tables("TRANS")
                        If dtTrans Is Nothing Then
                            Throw New Exception("El archivo especificado no contiene detalle de transacciones (Tabla TRANS)")
                        End If
                    End If

                End If
            End If
            itemsXML = fileInfo.Name.Split("_"c)
            CLS_EventLog.AppendToLogFile("creando prefactura")
            operacion = New CLS_OperacionInfo
            operacion.FechaFactura = Now()
            operacion.FormaPago = "PAGO EN UNA SOLA EXHIBICIÓN"
            operacion.CondicionesPago = "UNA SOLA EXHIBICION"
            operacion.MetodoPago = "99"
            If (dtHeader.Columns.Contains("Currency_Code")) Then
                operacion.Moneda = dtHeader.Rows(0)("Currency_Code").ToString.Trim()
            End If
            operacion.Paridad = 1
            Try
                ' IIf evaluates both arguments, so Rows(0)("RFC") is read even when the column is
                ' absent. The exception that follows sends control to the Catch, and the Catch,
                ' not the IIf fallback, supplies the generic RFC.
                operacion.Receptor.Rfc = IIf(dtHeader.Columns.Contains("RFC"), dtHeader.Rows(0)("RFC"), "XAXX010101000")
            Catch ex1 As Exception
                operacion.Receptor.Rfc = "XAXX010101000"
            End Try
            ' Part 6 loses everything from its first dot, so a name ending in _ABC.xml stores ABC.
            operacion.Observaciones9 = itemsXML(6).Split("."c)(0)

            If dtHeader.Columns.Contains("guest_email") Then
                operacion.Receptor.Email = dtHeader.Rows(0)("guest_email").ToString.Trim()
            End If

            If operacion.Receptor.Rfc.Trim <> "" Then
                response = New DataTable
                ' Quotes in the RFC are doubled so the filter stays one string literal. The
                ' returned JSON is turned into a DataTable, and only its first row is used.
                responseCString = Await BE.GetBookRowsAsync(EntityTypes.Customer, $"RFC = '{operacion.Receptor.Rfc.Replace("'", "''")}'")
                If Not IsNothing(responseCString) Then
                    response = JsonConvert.DeserializeObject(Of DataTable)(responseCString.ToString)
                End If
                CLS_EventLog.AppendToLogFile("buscando cliente")
                If Not IsNothing(response) AndAlso response.Rows.Count > 0 Then
                    operacion.Receptor.RazonSocial = response.Rows(0)("RazonSocial").ToString()
                    operacion.Receptor.NombreComercial = response.Rows(0)("NombreComercial").ToString()
                    operacion.Receptor.DomicilioFical.Calle = response.Rows(0)("Calle").ToString()
                    operacion.Receptor.DomicilioFical.Colonia = response.Rows(0)("Colonia").ToString()
                    operacion.Receptor.DomicilioFical.noExterior = response.Rows(0)("NoExterior").ToString()
                    operacion.Receptor.DomicilioFical.Municipio = response.Rows(0)("Municipio").ToString()
                    operacion.Receptor.DomicilioFical.Estado = response.Rows(0)("Estado").ToString()
                    operacion.Receptor.DomicilioFical.Pais = response.Rows(0)("Pais").ToString()
                    operacion.Receptor.DomicilioFical.CodigoPostal = response.Rows(0)("CodigoPostal").ToString()
                    operacion.Receptor.ClaveCliente = response.Rows(0)("ClaveCliente").ToString()
                    operacion.Receptor.RegimenFiscalReceptor = response.Rows(0)("RegimenFiscalReceptor").ToString()
                    ' A regime sent in the header overrides the stored one, but only for customers
                    ' that were found.
                    If dtHeader.Columns.Contains("guest_tax_regime") Then
                        operacion.Receptor.RegimenFiscalReceptor = dtHeader.Rows(0)("guest_tax_regime").ToString.Trim()
                    End If
                Else
                    ' An unknown customer keeps its RFC and gets only this placeholder name; the
                    ' invoice still proceeds.
                    operacion.Receptor.NombreComercial = "No existe cliente."
                End If
            End If


            If dtHeader.Columns.Contains("arrival_date") Then
                If Not IsDBNull(dtHeader.Rows(0)("arrival_date")) Then
                    ' A value that IsDate rejects, a DBNull or a missing column all fall back to
                    ' today, and the departure date below follows the same rule.
                    ' comprobarFechaInicial runs twice, once to test and once to assign.
                    If IsDate(comprobarFechaInicial(Split(dtHeader.Rows(0)("arrival_date").ToString.Trim, "/"))) Then
                        fechaInicial = comprobarFechaInicial(Split(dtHeader.Rows(0)("arrival_date").ToString.Trim, "/"))
                    Else
                        fechaInicial = Today
                    End If
                Else
                    fechaInicial = Today
                End If
            Else
                fechaInicial = Today
            End If

            If dtHeader.Columns.Contains("departure_date") Then
                If Not IsDBNull(dtHeader.Rows(0)("departure_date")) Then
                    If IsDate(comprobarFechaFinal(Split(dtHeader.Rows(0)("departure_date").ToString.Trim, "/"))) Then
                        fechaFinal = comprobarFechaFinal(Split(dtHeader.Rows(0)("departure_date").ToString.Trim, "/"))
                    Else
                        fechaFinal = Today
                    End If
                Else
                    fechaFinal = Today
                End If
            Else
                fechaFinal = Today
            End If

            operacion.TasaIva = CDec(HamptomOnQConfigInfo.IVA)
            operacion.ISHPorciento = CDec(HamptomOnQConfigInfo.ISH)
            operacion.ExtraNumerico2 = CDec(HamptomOnQConfigInfo.TipoCuenta)
            If HamptomOnQConfigInfo.TipoBusqueda = 0 Then
                ' MonthName follows the current culture. For a stay from day 3 to day 5 of month
                ' 3, the text is HOSPEDAJE DEL 3, then month 3's name in capitals, then AL 5 and
                ' the same month.
                operacion.Observaciones1 = $"HOSPEDAJE DEL {fechaInicial.Day} {UCase(MonthName(fechaInicial.Month))} AL {fechaFinal.Day} {UCase(MonthName(fechaFinal.Month))}"
            Else
                operacion.Observaciones1 = ""
            End If

            Dim firstname As String = ""
            Dim lastname As String = ""
            If dtHeader.Columns.Contains("guest_lastname") Then
                lastname = dtHeader.Rows(0)("guest_lastname").ToString.Trim()
            End If
            If dtHeader.Columns.Contains("guest_firstname") Then
                firstname = dtHeader.Rows(0)("guest_firstname").ToString.Trim()
            End If
            operacion.Observaciones2 = $"{lastname} {firstname}"
            If dtHeader.Columns.Contains("room_id") Then
                operacion.Observaciones3 = dtHeader.Rows(0)("room_id").ToString.Trim()
            End If

            ' Raw header strings are kept. Missing columns fall back to today as eight digits,
            ' month, day and year, with the slashes removed.
            operacion.Observaciones4 = If(dtHeader.Columns.Contains("arrival_date"), dtHeader.Rows(0)("arrival_date").ToString.Trim(), Today.ToString("MM/dd/yyyy").Replace("/", ""))
            operacion.Observaciones5 = If(dtHeader.Columns.Contains("departure_date"), dtHeader.Rows(0)("departure_date").ToString.Trim(), Today.ToString("MM/dd/yyyy").Replace("/", ""))


            If dtHeader.Columns.Contains("confirmation_num") Then
                ' Example: part 5 "H1", confirmation 12345 and room 204 give H1123450204. room_id
                ' is read here without checking that its column exists.
                operacion.NumeroControl = itemsXML(5).ToString() & dtHeader.Rows(0)("confirmation_num").ToString.Trim() & "0" & dtHeader.Rows(0)("room_id").ToString.Trim()
            End If
            If dtHeader.Columns.Contains("confirmation_num") Then
                operacion.NumeroOrden = itemsXML(5).ToString() & dtHeader.Rows(0)("confirmation_num").ToString.Trim() & "0" & dtHeader.Rows(0)("room_id").ToString.Trim()
            End If

            If Not dtHeader.Columns.Contains("confirmation_num") And dtHeader.Columns.Contains("house_acct") Then
                ' Without a confirmation number, the house account is followed by a yyyyMMddHHmmss
                ' stamp from the clock, and Observaciones3 holds the account instead of the room.
                ' If neither column exists, both numbers stay unset.
                operacion.NumeroControl = itemsXML(5).ToString() & dtHeader.Rows(0)("house_acct").ToString.Trim() & Now().Year.ToString("0000") & Now().Month.ToString("00") & Now().Day.ToString("00") & Now().Hour.ToString("00") & Now().Minute.ToString("00") & Now().Second.ToString("00")
                operacion.NumeroOrden = operacion.NumeroControl
                operacion.Observaciones3 = dtHeader.Rows(0)("house_acct").ToString.Trim()
            End If

            operacion.Observaciones10 = itemsXML(5).ToString()

            If operacion.Receptor.Rfc = "XAXX010101000" Then
                ' Only the generic public RFC gets periodicity 01. The month is padded to two
                ' digits, so 3 becomes 03.
                operacion.PeriodicidadSAT = "01"
            End If
            operacion.MesesSAT = DateTime.Now.Month.ToString()
            If operacion.MesesSAT.Length < 2 Then
                operacion.MesesSAT = "0" & operacion.MesesSAT
            End If
            operacion.AnioSAT = DateTime.Now.Year.ToString()
            operacion.ExportacionSAT = "01"

            CLS_EventLog.AppendToLogFile("Guardando detalles")

            For Each dr As DataRow In dtTrans.Rows
                ' A row is left off the invoice when another row with the same trans_id and
                ' accounting_id_desc has the negated amount: a later one (higher entry_id) for a
                ' charge, an earlier one for a reversal. Example: charge 150 at entry 10 and -150
                ' at entry 12 leave both rows off.
                Dim whereClause As String = $"trans_id = {dr("trans_id").ToString.Trim()}  and accounting_id_desc = '{dr("accounting_id_desc").ToString.Trim().Replace("'", "''")}' and ledger_entry_amount={(dr("ledger_entry_amount") * -1).ToString.Trim} AND entry_id{If(dr("ledger_entry_amount") < 0, "<", ">")}{dr("entry_id").ToString.Trim}"
                Dim drundo() As DataRow = dtTrans.Select(whereClause)
                If drundo Is Nothing OrElse drundo.Length = 0 Then
                    ' Offset pairs and PAYMNT rows never become lines. AddInvoiceDetail receives
                    ' the amount as trimmed text.
                    If dr("entry_type").ToString.Trim.ToUpper <> "PAYMNT" Then
                        AddInvoiceDetail(dr("trans_desc").ToString.Trim, dr("ledger_entry_amount").ToString.Trim, dr("bus_date").ToString.Trim, operacion, HamptomOnQConfigInfo.TipoBusqueda, "00")
                    End If
                End If

                ' DIRECT BILL is compared case-sensitively, while CREDIT CARD ignores case.
                If dr("trans_desc").ToString.Trim = "DIRECT BILL" Then
                    pago = True
                End If
                If dr("trans_desc").ToString.ToUpper.Trim = "CREDIT CARD" Then
                    ' When credit_card_id is numeric, the format pads it to four digits, so 42
                    ' becomes 0042.
                    operacion.NumCtaPago = $"{dr("credit_card_id"):0000}"
                    operacion.MetodoPago = "04"
                End If
            Next

            CLS_EventLog.AppendToLogFile("asignando metodo")

            ' Clearing here means the "04" set in the loop does not survive; the method key comes
            ' only from the payment scan below, and NumCtaPago is what remains of the card match.
            operacion.MetodoPago = ""
            Dim whereclause2 = "entry_type = 'PAYMNT'"
            Dim paymntArray() As DataRow = dtTrans.Select(whereclause2)

            For Each paymntRow As DataRow In paymntArray
                ' Unlike the detail filter, this one ignores entry_id. A payment with any negated
                ' twin under the same trans_id and account is skipped.
                Dim filterClause = $"trans_id = {paymntRow("trans_id").ToString.Trim()}  and accounting_id_desc = '{paymntRow("accounting_id_desc").ToString.Trim().Replace("'", "''")}' and ledger_entry_amount=-{paymntRow("ledger_entry_amount").ToString.Trim}"
                Dim drundo() As DataRow = dtTrans.Select(filterClause)
                If drundo IsNot Nothing AndAlso drundo.Length > 0 Then
                    Continue For
                End If
                ' Exit For stops at the first payment left standing, so the comma branch never
                ' applies and MetodoPago holds one key. With no such payment it becomes 99.
                operacion.MetodoPago = $"{If(operacion.MetodoPago = "", "", ",")}{Await Me.GetClaveMetododePagoAsync(paymntRow("trans_desc").ToString.Trim())}"
                Exit For
            Next

            If operacion.MetodoPago = String.Empty Then
                operacion.MetodoPago = "99"
            End If
            ' With no details the folio is not invoiced, and the Else branch moves the XML to the
            ' output folder.
            If operacion.Detalle.Count > 0 Then
                If HamptomOnQConfigInfo.AgruparDetalle = 1 Then
                    Dim Lista As New List(Of CLS_OperacionDetalleInfo)
                    For Each detale As CLS_OperacionDetalleInfo In operacion.Detalle
                        Dim Encontrado As Boolean = False
                        Dim c As Integer
                        ' After Exit For, c is the index of the match. Without a match c ends at
                        ' Lista.Count and is not used.
                        For c = 0 To Lista.Count - 1
                            If detale.Descripcion = Lista(c).Descripcion Then
                                Encontrado = True
                                Exit For
                            End If
                        Next

                        If Encontrado Then
                            ' Lista holds the original detail objects, so the first line of each
                            ' description is changed in place. Example: ROOM 100, ROOM 100 and TAX
                            ' 16 leave ROOM 200 and TAX 16, in order of first appearance.
                            Lista(c).Importe += detale.Importe
                            Lista(c).IvaImporte += detale.IvaImporte
                            Lista(c).ValorUnitario = Lista(c).Importe
                        Else
                            Lista.Add(detale)
                        End If

                    Next


                    operacion.Detalle.Clear()
                    For Each detale As CLS_OperacionDetalleInfo In Lista
                        operacion.Detalle.Add(detale)
                    Next
                End If

                operacion.TotalImporte = operacion.Subtotal + operacion.ISHImporte + operacion.TotalIva


                Dim serieInfo = New CLS_SerieInfo
                Dim serie As String
                ' Direct-bill folios take SerieCXC (Serie when it is empty) and the rest take Serie.
                If (pago) Then
                    serie = IIf(Not String.IsNullOrEmpty(HamptomOnQConfigInfo.SerieCXC), HamptomOnQConfigInfo.SerieCXC, IIf(Not String.IsNullOrEmpty(HamptomOnQConfigInfo.Serie), HamptomOnQConfigInfo.Serie, ""))
                Else
                    ' A String is never DBNull, so this always picks Serie.ToString().
                    serie = IIf(Not IsDBNull(HamptomOnQConfigInfo.Serie.ToString()), HamptomOnQConfigInfo.Serie.ToString(), "")
                End If
                serieInfo = Await GetSeriesBySerieAsync(serie)
                operacion.Serie = serieInfo
                operacion.BookId = serieInfo.BookId
                operacion.Sucursal = Await GetSucursalAsync(1)
                ' The relative path is resolved against the process's current directory.
                If File.Exists("InterfaseGarberex.exe") Then
                    ' Contains is a case-insensitive substring test, so RFCPublicoGral can hold
                    ' several RFCs, and a blank receptor RFC matches any value. As with the series
                    ' above, the IsDBNull tests here always pick SeriePublicoGral.
                    If pago = False And HamptomOnQConfigInfo.RFCPublicoGral.ToString.ToUpper.Contains(operacion.Receptor.Rfc.ToString.ToUpper) Then
                        serieInfo = Await GetSeriesBySerieAsync(IIf(Not IsDBNull(HamptomOnQConfigInfo.SeriePublicoGral.ToString()), HamptomOnQConfigInfo.SeriePublicoGral.ToString(), IIf(Not IsDBNull(HamptomOnQConfigInfo.Serie.ToString()), HamptomOnQConfigInfo.Serie.ToString(), "")))
                        operacion.Serie = serieInfo
                        Dim bookIdResult = Await GetBookIdConcentradorAsync("Garberex_FGRecepcion")
                        ' BookId changes only when the concentrator lookup returns a positive id.
                        If bookIdResult > 0 Then
                            operacion.BookId = bookIdResult
                            serieInfo.BookId = bookIdResult
                        End If
                    End If

                End If

                ' The payment key moves into FormaPago, and MetodoPago is then reused for the
                ' method code: PPD for direct bill, empty for series C and PUE otherwise.
                operacion.FormaPago = operacion.MetodoPago
                If pago Then
                    operacion.MetodoPago = "PPD"
                Else
                    If serieInfo.Serie = "A" Or serieInfo.Serie = "B" Then
                        operacion.MetodoPago = "PUE"
                    ElseIf serieInfo.Serie = "C" Then
                        operacion.MetodoPago = ""
                    Else
                        operacion.MetodoPago = "PUE"
                    End If
                End If


                If dtHeader.Columns.Contains("usoCfdi") Then
                    operacion.UsoCFDI = dtHeader.Rows(0)("usoCfdi").ToString.Trim()
                Else
                    operacion.UsoCFDI = "G03"
                End If

                CLS_EventLog.AppendToLogFile("creando")
                Return Await SaveAsync(serieInfo, operacion)
            Else
                Dim folderName As String = ""
                ' The folder is the output directory with an underscore and the current year and
                ' month appended, followed by a subfolder named after the series.
                folderName = mod_path_(String.Format("{0}{1}\{2}", mod_path_(HamptomOnQConfigInfo.DirectorioDeSalida), Format(Now, "_yyyyMM"), operacion.Serie.Serie & "\"))
                If Not Directory.Exists(folderName) Then
                    Directory.CreateDirectory(folderName)
                End If
                Dim destino As String = Path.Combine(folderName, fileInfo.Name)
                ' File.Move raises when the destination exists, so an earlier copy with the same
                ' name is deleted first.
                If File.Exists(destino) Then
                    File.Delete(destino)
                End If
                File.Move(fileInfo.FullName, String.Format("{0}{1}", mod_path_(folderName), fileInfo.Name))
                ' A folio with no billable lines counts as handled.
                Return True
            End If

        Catch exsaveEx As Exception
            ' Exceptions are not rethrown, so callers see only False and the log line.
            CLS_EventLog.AppendToLogFile($"Error: {exsaveEx.Message}")
            Return False
        End Try

    End Function

End Class
End Namespace
