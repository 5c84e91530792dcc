' Builds invoice detail lines on a Facturak operation object from concept and amount pairs,
' normalizes day, month and year arrays into dates, and maps lowercase header field names to
' invoice property names. AddInvoiceDetail matches the concept against dtCatalagoProductos by
' prefix and branches on the matched row's clave and TipoCuenta. Each match either adds to a total
' on Prefactura or appends a detail line, splitting out VAT as needed and raising Subtotal,
' TotalIva and the extra numeric totals. Before a line is appended, IsRefoundCashConcept looks up
' its key in the table returned by GetDetailsTable, so those two decide which lines are kept.
Imports LORVAVEX.MINETRA.Satelites.DataLayer
Imports LORVAVEX.MINETRA.Satelites.BusinessLayer.Interfases
Imports LORVAVEX.MINETRA.Satelites.DataLayer.DTO
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA

Namespace BusinessLayer
Partial Public Class CLS_BoletosBAL
    Implements IBoletosInterfase

    ''' <summary>
    ''' Reads three parts, with part 2 holding the year text, and pads one-digit parts with a
    ''' leading zero. Parts ("3", "12", a year text of five or more characters) give "03/12/" plus
    ''' the first four year characters. With a year text of four or fewer characters, parts 0 and 1
    ''' swap, giving "12/03/" plus the year. CDate then parses the text with the current culture.
    ''' </summary>
    Public Function comprobarFechaInicial(ByVal FechaInicialArray As Array) As Date
        Dim FechaInicial As String = ""

        Try
            If FechaInicialArray(2).ToString.Length > 4 Then
                If FechaInicialArray(0).ToString.Length < 2 Then
                    FechaInicial = FechaInicial + "0" + FechaInicialArray(0).ToString + "/"
                Else
                    FechaInicial = FechaInicial + FechaInicialArray(0).ToString + "/"
                End If
                If FechaInicialArray(1).ToString.Length < 2 Then
                    FechaInicial = FechaInicial + "0" + FechaInicialArray(1).ToString + "/"
                Else
                    FechaInicial = FechaInicial + FechaInicialArray(1).ToString + "/"
                End If
                FechaInicial = FechaInicial + Mid(FechaInicialArray(2).ToString, 1, 4)
            Else
                If FechaInicialArray(1).ToString.Length < 2 Then
                    FechaInicial = FechaInicial + "0" + FechaInicialArray(1).ToString + "/"
                Else
                    FechaInicial = FechaInicial + FechaInicialArray(1).ToString + "/"
                End If
                If FechaInicialArray(0).ToString.Length < 2 Then
                    FechaInicial = FechaInicial + "0" + FechaInicialArray(0).ToString + "/"
                Else
                    FechaInicial = FechaInicial + FechaInicialArray(0).ToString + "/"
                End If
                FechaInicial = FechaInicial + Mid(FechaInicialArray(2).ToString, 1, 4)
            End If

            comprobarFechaInicial = CDate(FechaInicial)

        Catch ex As Exception
            ' Any failure, including a missing element, a null part or text CDate cannot parse,
            ' yields the current date instead of an error.
            comprobarFechaInicial = Today
        End Try

    End Function
    ''' <summary>
    ''' Applies the same padding, part-order switch and fallback to the current date as
    ''' comprobarFechaInicial, for the end of a range.
    ''' </summary>
    Public Function comprobarFechaFinal(ByVal FechaFinalArray As Array) As Date
        Dim FechaFinal As String = ""

        Try
            If FechaFinalArray(2).ToString.Length > 4 Then
                If FechaFinalArray(0).ToString.Length < 2 Then
                    FechaFinal = FechaFinal + "0" + FechaFinalArray(0).ToString + "/"
                Else
                    FechaFinal = FechaFinal + FechaFinalArray(0).ToString + "/"
                End If
                If FechaFinalArray(1).ToString.Length < 2 Then
                    FechaFinal = FechaFinal + "0" + FechaFinalArray(1).ToString + "/"
                Else
                    FechaFinal = FechaFinal + FechaFinalArray(1).ToString + "/"
                End If
                FechaFinal = FechaFinal + Mid(FechaFinalArray(2).ToString, 1, 4)
            Else
                If FechaFinalArray(1).ToString.Length < 2 Then
                    FechaFinal = FechaFinal + "0" + FechaFinalArray(1).ToString + "/"
                Else
                    FechaFinal = FechaFinal + FechaFinalArray(1).ToString + "/"
                End If
                If FechaFinalArray(0).ToString.Length < 2 Then
                    FechaFinal = FechaFinal + "0" + FechaFinalArray(0).ToString + "/"
                Else
                    FechaFinal = FechaFinal + FechaFinalArray(0).ToString + "/"
                End If
                FechaFinal = FechaFinal + Mid(FechaFinalArray(2).ToString, 1, 4)
            End If

            comprobarFechaFinal = CDate(FechaFinal)

        Catch ex As Exception
            comprobarFechaFinal = Today

        End Try

    End Function

    ''' <summary>
    ''' Returns a new table with no rows, so IsRefoundCashConcept finds no match and its callers
    ''' append every line they build.
    ''' </summary>
    Public Function GetDetailsTable() As DataTable
        Return New DataTable
    End Function

    ''' <summary>
    ''' Returns True only when a row's ClaveProducto equals the escaped key exactly. On an empty or
    ''' null table, or with no match, control leaves the Try block and the function returns the
    ''' Boolean default, False.
    ''' </summary>
    Private Function IsRefoundCashConcept(ClaveProducto As String) As Boolean
        Try
            Dim detailsTable As DataTable = GetDetailsTable()

            If detailsTable IsNot Nothing AndAlso detailsTable.Rows.Count > 0 Then
                Dim refoundRows As DataRow() = detailsTable.Select(String.Format("ClaveProducto = '{0}'", Funciones.sqlEscape(ClaveProducto)), "", DataViewRowState.CurrentRows)

                If refoundRows IsNot Nothing AndAlso refoundRows.Length > 0 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            Dim exMessage As String = String.Format("CLS_GalbedexOnQBAL.IsRefoundCashConcept: {0}", ex.Message)
            Console.WriteLine(exMessage)
            ' Callers receive a plain Exception that carries only the prefixed message.
            Throw New Exception(exMessage)
        End Try
    End Function
    ''' <summary>
    ''' Creates a new data-access object on each call and returns its lookup result for the
    ''' payment-method description unchanged.
    ''' </summary>
    Public Function GetClaveMetododePago(ByVal DescMetodoPago As String) As String

        Dim objGarberexDAO As New Facturak.DataLayer.Interfaces.CLS_GalbedexOnQDAO
        Return objGarberexDAO.GetClaveMetododePago(DescMetodoPago)

    End Function

    ''' <summary>
    ''' Prefactura is changed in place. Depending on the catalog match, the concept either adds to
    ''' one of its totals, appends a detail line while increasing Subtotal, or is skipped.
    ''' </summary>
    Private Sub AddInvoiceDetail(ByVal sConcepto As String, sImporte As String, Fecha As String, Prefactura As Facturak.CLS_OperacionInfo, Optional TipoBusqueda As String = "0", Optional Objetoimp As String = "00")

        Try

            Dim dImporte As Double = 0
            ' A blank or non-numeric amount stays 0, so the concept still produces a line or
            ' total, just with a zero amount.
            If Not String.IsNullOrEmpty(sImporte.Trim) AndAlso IsNumeric(sImporte.Trim) Then
                dImporte = sImporte
            End If

            Dim strConceptoLocal As String
            ' Default lookup: keeps only the allowed characters, takes the first six, and escapes
            ' them for the filter that follows.
            If TipoBusqueda = "0" Then
                strConceptoLocal = eBook.ModFunciones.CaracteresPermitidos(sConcepto)
                strConceptoLocal = Funciones.sqlEscape(Mid(strConceptoLocal, 1, 6))
            Else
                strConceptoLocal = sConcepto
                ' Cuts the concept at an "[XFR" or "[RTD" marker, so "HAB [XFR 12]" searches as
                ' "HAB". The check is > 0, so a marker at position 0 is left in place.
                If strConceptoLocal.IndexOf("[XFR") > 0 Then
                    strConceptoLocal = strConceptoLocal.Substring(0, strConceptoLocal.IndexOf("[XFR")).Trim
                End If
                If strConceptoLocal.IndexOf("[RTD") > 0 Then
                    strConceptoLocal = strConceptoLocal.Substring(0, strConceptoLocal.IndexOf("[RTD")).Trim
                End If
            End If

            Dim strCodigoProducto As DataRow()
            If TipoBusqueda = "0" Then
                ' Both filters match by prefix, so several catalog rows can match. Only the first
                ' row returned is used below.
                strCodigoProducto = dtCatalagoProductos.Select(String.Format("CodigoProducto LIKE '{0}%'", strConceptoLocal))
            Else
                strCodigoProducto = dtCatalagoProductos.Select(String.Format("codigoproducto like '{0}%'", strConceptoLocal.Replace("'", "''")))
            End If

            If strCodigoProducto IsNot Nothing AndAlso strCodigoProducto.Length > 0 Then
                Dim strIdentificacion As String = strCodigoProducto(0)("clave").ToString
                ' IsDBNull on a ToString result is never true, so only an empty string falls back
                ' to "0". Non-numeric text makes Convert.ToInt16 throw, which the handler below
                ' rethrows.
                Dim intTipoCuenta As Integer = Convert.ToInt16(IIf(IsDBNull(strCodigoProducto(0)("TipoCuenta").ToString), "0", If(String.IsNullOrEmpty(strCodigoProducto(0)("TipoCuenta").ToString), "0", strCodigoProducto(0)("TipoCuenta").ToString)))

                ' ISH, IVA and the EXE variants feed header totals and never become detail lines.
                ' Because the earlier branches have already caught the other keys, only "TOTAL"
                ' reaches the later compound test.
                If strIdentificacion = "ISH" Then
                    Prefactura.ISHImporte += dImporte
                ElseIf strIdentificacion = "IVA" Then
                    'no hace nada ya que los totales si se timbran
                ElseIf strIdentificacion = "EXE" Or strIdentificacion = "EXES" Then
                    Prefactura.ExtraNumerico1 += dImporte
                ElseIf strIdentificacion = "EXE1" Or strIdentificacion = "EXES1" Then
                    Prefactura.ExtraNumerico3 += dImporte
                ElseIf strIdentificacion = "ISH" Or strIdentificacion = "IVA" Or strIdentificacion = "EXE" Or strIdentificacion = "EXES" Or strIdentificacion = "TOTAL" Then
                    'no hace nada ya que los totales si se timbran
                Else
                    Dim Detalle As New Facturak.CLS_OperacionDetalleInfo
                    Detalle.Cantidad = 1
                    Detalle.Identificacion = strCodigoProducto(0)("clave").ToString
                    Detalle.ValorUnitario = dImporte
                    Detalle.Descripcion = strCodigoProducto(0)("descripcion").ToString
                    Detalle.Observaciones = Fecha
                    ' GeneraISH text is converted into the numeric field. An empty value becomes
                    ' 0.
                    Detalle.ExtraNumerico1 = If(IsDBNull(strCodigoProducto(0)("GeneraISH").ToString), "0", If(String.IsNullOrEmpty(strCodigoProducto(0)("GeneraISH").ToString), "0", strCodigoProducto(0)("GeneraISH").ToString))

                    Detalle.ObjetoImp = "02"
                    ' When the row's value is DBNull, fixed defaults fill the product and unit
                    ' codes.
                    Detalle.ClaveProdServ = IIf(Not IsDBNull(strCodigoProducto(0)("ClaveProdServ")), strCodigoProducto(0)("ClaveProdServ").ToString.Trim, "90111801")
                    Detalle.ClaveUnidad = IIf(Not IsDBNull(strCodigoProducto(0)("ClaveUnidad")), strCodigoProducto(0)("ClaveUnidad").ToString.Trim, "E48")
                    ' TipoCuenta 0, and any value not listed below, treats the amount as having no
                    ' VAT.
                    If intTipoCuenta = 0 Then
                        Detalle.Importe = dImporte
                        Detalle.IvaPorciento = 0
                        Detalle.IvaImporte = 0
                    ElseIf intTipoCuenta = 1 Then
                        ' The amount already includes VAT. With 116 and TasaIva 16, Importe is
                        ' 100.00, IvaImporte is 16, and TotalIva grows by 16. Only Importe is
                        ' rounded to two decimals.
                        Detalle.Importe = Math.Round(dImporte / (1 + (Prefactura.TasaIva / 100)), 2)
                        Detalle.ValorUnitario = Detalle.Importe
                        Detalle.IvaPorciento = Prefactura.TasaIva
                        Detalle.IvaImporte = Detalle.Importe * (Prefactura.TasaIva / 100)
                        Prefactura.TotalIva += Detalle.IvaImporte
                    ElseIf intTipoCuenta = 2 Then
                        ' The amount includes VAT plus the ExtraNumerico2 percentage. With 118,
                        ' TasaIva 16 and ExtraNumerico2 2, Importe is 100, TotalIva grows by 16
                        ' and ExtraNumerico1 by 2. None of these values are rounded.
                        Detalle.Importe = dImporte / (1 + (Prefactura.TasaIva / 100) + (Prefactura.ExtraNumerico2 / 100))
                        Detalle.ValorUnitario = Detalle.Importe
                        Prefactura.TotalIva += Detalle.Importe * (Prefactura.TasaIva / 100)
                        Prefactura.ExtraNumerico1 += Detalle.Importe * (Prefactura.ExtraNumerico2 / 100)
                        Detalle.IvaPorciento = Prefactura.TasaIva
                        Detalle.IvaImporte = Detalle.Importe * (Prefactura.TasaIva / 100)

                    ElseIf intTipoCuenta = 3 Then
                        ' The amount is net, and VAT is added on top. With 100 and TasaIva 16,
                        ' IvaImporte is 16, while Subtotal grows by 100.
                        Detalle.Importe = dImporte
                        Detalle.ValorUnitario = Detalle.Importe
                        Detalle.IvaPorciento = Prefactura.TasaIva
                        Detalle.IvaImporte = Detalle.Importe * (Prefactura.TasaIva / 100)
                        Prefactura.TotalIva += Detalle.IvaImporte
                    Else
                        Detalle.Importe = dImporte
                        Detalle.IvaPorciento = 0
                        Detalle.IvaImporte = 0
                    End If

                    Dim ActividadSB As String = "Actividad"
                    Detalle.Unidades = IIf(Not String.IsNullOrEmpty(ActividadSB), ActividadSB, "NO APLICA")
                    ' Subtotal grows by the net Importe, never by the gross amount, so VAT stays
                    ' only in TotalIva.
                    If Not IsRefoundCashConcept(Detalle.Identificacion) Then
                        Prefactura.Detalle.Add(Detalle)
                        Prefactura.Subtotal += Detalle.Importe
                    End If
                End If

            Else
                ' A concept with no catalog match still becomes a line. It has an empty key, the
                ' raw concept as its description and no VAT, and its full amount goes to Subtotal.
                Dim Detalle As New Facturak.CLS_OperacionDetalleInfo
                Detalle.Cantidad = 1
                Detalle.Identificacion = ""
                Detalle.ValorUnitario = dImporte
                Detalle.Descripcion = sConcepto
                Detalle.Importe = dImporte
                Detalle.Observaciones = Fecha
                Detalle.ExtraNumerico1 = 0
                Detalle.Unidades = "NO APLICA"
                Detalle.IvaPorciento = 0
                Detalle.IvaImporte = 0
                If Not IsRefoundCashConcept(Detalle.Identificacion) Then
                    Prefactura.Detalle.Add(Detalle)
                    Prefactura.Subtotal += dImporte
                End If
            End If
        Catch ex As Exception
            ' The message names the method, and the error is logged to the console before being
            ' rethrown as a new Exception.
            Dim exMessage As String = String.Format("CLS_GalbedexOnQBAL.AddInvoiceDetail: {0}", ex.Message)
            Console.WriteLine(exMessage)
            Throw New Exception(exMessage)
        End Try

    End Sub
    ''' <summary>
    ''' Translates known lowercase source names into invoice field names, for example "tasaiva" to
    ''' "numIVA", "subtotal" to "TOT_Importe" and "observaciones1" to "Observaciones". Any name not
    ''' listed comes back unchanged.
    ''' </summary>
    Public Function FieldName_Enc(Name As String) As String
        Dim translation As String = Name
        Select Case Name
            Case "fechafactura"
                translation = "InvoiceDate"
            Case "formapago"
                translation = "FormaDePago"
            Case "condicionespago"
                translation = "CondicionesPago"
            Case "moneda"
                translation = "Moneda"
            Case "paridad"
                translation = "Paridad"
            Case "rfc"
                translation = "RFC"
            Case "observaciones9"
                translation = "Observaciones9"
            Case "email"
                translation = "Email"
            Case "razonsocial"
                translation = "RazonSocial"
            Case "nombrecomercial"
                translation = "NombreComercial"
            Case "calle"
                translation = "Calle"
            Case "noexterior"
                translation = "NoExterior"
            Case "municipio"
                translation = "Municipio"
            Case "estado"
                translation = "Estado"
            Case "pais"
                translation = "Pais"
            Case "codigopostal"
                translation = "CodigoPostal"
            Case "clavecliente"
                translation = "ClaveCliente"
            Case "tasaiva"
                translation = "numIVA"
            Case "ishporciento"
                translation = "ISHPorciento"
            Case "extranumerico2"
                translation = "ExtraNumerico2"
            Case "observaciones1"
                translation = "Observaciones"
            Case "observaciones2"
                translation = "Observaciones2"
            Case "observaciones3"
                translation = "Observaciones3"
            Case "observaciones4"
                translation = "Observaciones4"
            Case "observaciones5"
                translation = "Observaciones5"
            Case "numerocontrol"
                translation = "NoControl"
            Case "numeroorden"
                translation = "NoDeOrden"
            Case "observaciones10"
                translation = "Observaciones10"
            Case "periodicidadsat"
                translation = "PeriodicidadSAT"
            Case "mesessat"
                translation = "MesesSAT"
            Case "aniosat"
                translation = "AnioSAT"
            Case "exportacionsat"
                translation = "ExportacionSAT"
            Case "numctapago"
                translation = "NumCtaPago"
            Case "metodopago"
                translation = "MetodoDePago"
            Case "totalimporte"
                translation = "TotalAPagar"
            Case "usocfdi"
                translation = "UsoCFDI"
            Case "subtotal"
                translation = "TOT_Importe"
            Case "totaliva"
                translation = "IvaCalculado"
        End Select

        Return translation
    End Function
End Class
End Namespace
