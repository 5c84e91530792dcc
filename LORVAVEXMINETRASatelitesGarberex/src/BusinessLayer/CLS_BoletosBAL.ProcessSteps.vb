' Imports ticket, consumption and invoice files into the system, and drives global invoice
' generation and pending-invoice sending. Each Process method reads its folders and switches from
' the shared RenvovikOnQConfigInfo object. The file-based methods first rename every input file
' through comprobarArchivo and then list the folder again, so the second pass works on the renamed
' files. Each failure inside a single record is logged and skipped, while a failure in the
' surrounding file handling is rethrown with the method name in front. Process_BackEnd is the
' public loop that keeps running one step every five seconds.
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Garberex.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Namespace BusinessLayer
Partial Public Class CLS_BoletosBAL
    Implements IBoletosInterfase
    ''' <summary>
    ''' Holds the interface configuration that supplies folders, series, RFC list, generation hour
    ''' and interface type. No method here assigns it, and each one dereferences it, so it must be
    ''' set before any of them runs.
    ''' </summary>
    Private RenvovikOnQConfigInfo As Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo
    ''' <summary>
    ''' Reads pipe-separated ticket lines from the CSV files in the folder held in UsuarioTCA and
    ''' saves one ticket per valid line. Each file is then moved to a BOLETOS subfolder of
    ''' DirectorioDeSalida. The whole step is skipped when SerieBoletos is empty.
    ''' </summary>
    Private Sub ProcessBoletos()
        Try
            Dim vPathImportarBoletos As String
            If String.IsNullOrEmpty(RenvovikOnQConfigInfo.SerieBoletos) Then
                Exit Sub
            End If
            vPathImportarBoletos = RenvovikOnQConfigInfo.UsuarioTCA
            ' InputDirectory receives the raw setting before it is trimmed and passed through
            ' mod_path_.
            gSystemConfig.InputDirectory = vPathImportarBoletos
            vPathImportarBoletos = PROCNASA.Funciones.mod_path_(vPathImportarBoletos.Trim())
            If String.IsNullOrEmpty(vPathImportarBoletos.Trim) Then
                SetNewMensaje("No está configurado el Directorio de Entrada para los Archivos CSV", CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                Exit Sub
            End If
            If Not IO.Directory.Exists(vPathImportarBoletos) Then
                SetNewMensaje("No existe el Directorio de Entrada para los Archivos CSV: " & vPathImportarBoletos, CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                Exit Sub
            End If
            Dim files As String() = IO.Directory.GetFiles(vPathImportarBoletos, "*.csv")
            If files Is Nothing Then
                Exit Sub
            End If
            If files.Length <= 0 Then
                Exit Sub
            End If
            For Each OBJ In files
                Dim removeArchivo As New IO.FileInfo(OBJ)
                Dim NewNombreArchivo As String = comprobarArchivo(removeArchivo)
                ' The rename is a copy followed by a delete, done only when no file with the new
                ' name exists yet. If comprobarArchivo returns the current name, that target
                ' already exists, so the file is left untouched.
                If Not IO.File.Exists(IO.Path.Combine(removeArchivo.Directory.FullName, NewNombreArchivo)) Then
                    IO.File.Copy(removeArchivo.FullName, IO.Path.Combine(removeArchivo.Directory.FullName, NewNombreArchivo))
                    IO.File.Delete(removeArchivo.FullName)
                End If
            Next
            'Limpiar Arreglo
            files = IO.Directory.GetFiles(vPathImportarBoletos, "*.csv")
            'Mensaje Inicio
            SetNewMensaje("Inicio de Proceso Carga de Boletos", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
            For Each archivo As String In files
                Dim removeArchivo As New IO.FileInfo(archivo)
                Dim dtBoletos As New DataTable
                Dim Boletos As New CLS_BoletosInfo
                ' Each row of the returned table carries a whole line in its first column, which
                ' is why the fields are split on "|" below rather than read by column.
                dtBoletos = GetBoletosCSV(removeArchivo)
                Dim contrecord As Integer = 0
                Dim RegistrosImportados As Integer = 0
                SetNewMensaje(String.Format("Procesando Archio de Estacionamiento: {0}", removeArchivo.Name), CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                SetNewMensaje("Proesando Registro", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                For Each dr As DataRow In dtBoletos.Rows
                    ' Field layout as the code uses it: 0 ticket ID, 1 plates, 3 and 4 entry date
                    ' and time, 5 and 6 exit date and time, 7 hours of stay, 8 rate, 9 discount,
                    ' 10 amount paid, 11 amount to collect. A line is kept only when field 5 is
                    ' filled, field 13 is blank and field 10 is not "0".
                    Dim ListColumns() = dr.Item(0).ToString.Split("|"c)
                    contrecord += 1
                    ' The comparison ignores case, so a header line whose first field reads
                    ' IdBoleto or IDBOLETO is skipped.
                    If Not (ListColumns(0).ToUpper = "IDBOLETO") Then
                        'Comprobar que el Boleto no tenga FM y que el Boleto Pervivdo no este Cancelado en el Sistema
                        ' A line with fewer than fourteen fields, such as a blank one, is skipped.
                        If ListColumns.Length > 13 AndAlso (ListColumns(5).ToString.Trim <> "" And ListColumns(13).ToString.Trim = "" And ListColumns(10).ToString.Trim <> "0") Then
                            ' A parse or save failure here affects only this line. It is logged
                            ' with its position in the file, and the loop goes on to the next
                            ' line.
                            Try
                                ' Starts from whatever GetEntityObject returns for this ticket ID.
                                ' The fields below then overwrite it before Save.
                                Boletos = GetEntityObject(ListColumns(0))
                                Boletos.IdBoleto = ListColumns(0)
                                Boletos.IdPensionado = 1
                                'Reemplazar TEXTO en HORAS
                                ListColumns(4) = ListColumns(4).Replace("a.m.", "AM")
                                ' Times written with Spanish-style markers are normalised so
                                ' DateTime.Parse can read them, e.g. "10:30 p.m." becomes "10:30
                                ' PM".
                                ListColumns(4) = ListColumns(4).Replace("p.m.", "PM")
                                ListColumns(6) = ListColumns(6).Replace("a.m.", "AM")
                                ListColumns(6) = ListColumns(6).Replace("p.m.", "PM")
                                ' A dotted date "d.m.y" is split and reordered into "y-m-d time".
                                ' Otherwise it is split on "/". IIf evaluates both of its
                                ' arguments, so a blank entry date still reaches DateTime.Parse,
                                ' and that line ends in the Catch.
                                If ListColumns(3).ToString.IndexOf(".") > 0 Then
                                    Dim Fecha As String() = ListColumns(3).ToString.Split("."c)
                                    Boletos.FechaEntrada = IIf(ListColumns(3).ToString.Trim <> "", DateTime.Parse(String.Format("{0}-{1}-{2} {3}", Fecha(2), Fecha(1), Fecha(0), ListColumns(4))), "")
                                Else
                                    Dim Fecha As String() = ListColumns(3).ToString.Split("/"c)
                                    Boletos.FechaEntrada = IIf(ListColumns(3).ToString.Trim <> "", DateTime.Parse(String.Format("{0}-{1}-{2} {3}", Fecha(2), Fecha(1), Fecha(0), ListColumns(4))), "")
                                End If
                                Boletos.Placas = ListColumns(1)
                                Boletos.IdBoletoStatus = 1
                                ' The separator chosen for the exit date in field 5 depends on
                                ' whether the entry date in field 3 contains a dot.
                                If ListColumns(3).ToString.IndexOf(".") > 0 Then
                                    Dim Fecha1 As String() = ListColumns(5).ToString.Split("."c)
                                    Boletos.FechaSalida = DateTime.Parse(String.Format("{0}-{1}-{2} {3}", Fecha1(2), Fecha1(1), Fecha1(0), ListColumns(6)))
                                Else
                                    Dim Fecha1 As String() = ListColumns(5).ToString.Split("/"c)
                                    Boletos.FechaSalida = DateTime.Parse(String.Format("{0}-{1}-{2} {3}", Fecha1(2), Fecha1(1), Fecha1(0), ListColumns(6)))
                                End If
                                ' A blank field becomes 0. Any other text is converted to the
                                ' property's type on assignment, so non-numeric text raises an
                                ' error and the line is skipped.
                                Boletos.HorasEstancia = IIf(ListColumns(7).ToString.Trim <> "", ListColumns(7), 0)
                                Boletos.HorasPagadas = IIf(ListColumns(10).ToString.Trim <> "", ListColumns(10), 0)
                                Boletos.HorasPorCobrar = IIf(ListColumns(11).ToString.Trim <> "", ListColumns(11), 0)
                                'Sello no debe cargar como tal proviene de Isla si no mas bien que lo haga el pensionado
                                Boletos.IdSello = 0
                                ' Field 10 feeds both HorasPagadas above and ImporteaPagar here.
                                Boletos.Tarifa = IIf(ListColumns(8).ToString.Trim <> "", ListColumns(8), 0)
                                Boletos.Descuento = IIf(ListColumns(9).ToString.Trim <> "", ListColumns(9), 0)
                                Boletos.ImporteaPagar = IIf(ListColumns(10).ToString.Trim <> "", ListColumns(10), 0)
                                ' This later assignment overrides the earlier status of 1, so
                                ' tickets are saved with status 0.
                                Boletos.IdBoletoStatus = 0
                                Boletos.ImportePorCobrar = IIf(ListColumns(11).ToString.Trim <> "", ListColumns(11), 0)
                                Boletos.IdBoletoTipo = 0
                                ' The real exit time is copied from the parsed exit date because
                                ' the file has no separate column for it.
                                Boletos.FechaSalidaReal = Boletos.FechaSalida
                                '22/06/2016- Se agrego esta condicion para que solo se cargen los Registros Mayores en Fecha a 2016-03-15
                                If Boletos.FechaSalida >= DateTime.Parse("2016-03-15") Then
                                    ' Tickets whose exit date falls before the fixed cutoff are
                                    ' parsed but not saved, and they are not counted as imported.
                                    Save(Boletos)
                                    RegistrosImportados += 1
                                End If
                                'FIN 22/06/2016
                            Catch ex As Exception
                                ' contrecord counts every line read, the header included, so the
                                ' number logged matches the line's position in the file.
                                SetNewMensaje(String.Format("No se pudo Cargar el Registro #{0}", contrecord), CLS_BitacoraINFO.eTipoMensaje.MsgError, False, True)
                                SetNewMensaje("Se coninua con la Carga...", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                            End Try
                        End If
                    End If
                Next
                ' The output folder is built from DirectorioDeSalida plus "BOLETOS\" and is
                ' created when missing.
                Dim PathDirectorioSalida As String = ""
                'Crear Directorio de Salida Si Existe
                PathDirectorioSalida = PROCNASA.Funciones.mod_path_(String.Format("{0}BOLETOS\", PROCNASA.Funciones.mod_path_(RenvovikOnQConfigInfo.DirectorioDeSalida)))
                If Not IO.Directory.Exists(PathDirectorioSalida) Then
                    IO.Directory.CreateDirectory(PathDirectorioSalida)
                End If
                'Mover el Archivo 
                Dim MoverDestino As String = IO.Path.Combine(PathDirectorioSalida, removeArchivo.Name)
                ' An earlier file with the same name in the output folder is deleted first, so
                ' File.Move does not fail on an existing target.
                If IO.File.Exists(MoverDestino) Then
                    IO.File.Delete(MoverDestino)
                End If
                ' The file is moved even when some of its lines failed, so it is not read again on
                ' the next pass.
                IO.File.Move(removeArchivo.FullName, String.Format("{0}{1}", PROCNASA.Funciones.mod_path_(PathDirectorioSalida), removeArchivo.Name))
            Next
            SetNewMensaje("Termina Carga de Boletos", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)

        Catch ex As Exception
            ' Only the message is carried into the new exception. The original exception type and
            ' stack trace are not passed on.
            Dim mensaje As String = String.Format("CLS_BoletosBAL.ProcessBoletos: {0}", ex.Message)
            Throw New Exception(mensaje)
        End Try
    End Sub
    ''' <summary>
    ''' Imports OnQ XML files from DirectorioDeEntrada when TipoInterfaz is 4. Files that are
    ''' already invoiced or already pre-invoiced are deleted instead of imported.
    ''' </summary>
    Private Sub ProcessXMLOnQ()
        Dim Pathxml As String
        Try
            Dim contrecord As Integer = 0
            If RenvovikOnQConfigInfo.TipoInterfaz = 4 Then
                Pathxml = RenvovikOnQConfigInfo.DirectorioDeEntrada
                ' As in the ticket import, InputDirectory gets the value before it is trimmed.
                gSystemConfig.InputDirectory = Pathxml
                Pathxml = PROCNASA.Funciones.mod_path_(Pathxml.Trim())
                ' The empty-folder and missing-folder checks only log a message and do not leave
                ' the method. A missing folder therefore surfaces as an error from GetFiles, which
                ' the Catch rethrows.
                If String.IsNullOrEmpty(Pathxml.Trim) Then
                    SetNewMensaje("No está configurado el Directorio de Entrada para los Archivos XML", CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                End If
                If Not IO.Directory.Exists(Pathxml) Then
                    SetNewMensaje(String.Format("No existe el Directorio de Entrada para los Archivos XML: {0}", Pathxml), CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                End If
            End If
            Dim files As String() = IO.Directory.GetFiles(Pathxml, "*.xml")
            If files Is Nothing Then
                Exit Sub
            End If
            If files.Length <= 0 Then
                Exit Sub
            End If
            SetNewMensaje(String.Format("Cargando {0} Archivos XML.", files.Length.ToString), CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
            ' Same rename pass as for the CSV files: copy to the name from comprobarArchivo, then
            ' delete the original, but only when that name is free.
            For Each OBJFiles In files
                Dim removeXML As New IO.FileInfo(OBJFiles)
                Dim NewNombreArchivo As String = comprobarArchivo(removeXML)
                If Not IO.File.Exists(IO.Path.Combine(removeXML.Directory.FullName, NewNombreArchivo)) Then
                    IO.File.Copy(removeXML.FullName, IO.Path.Combine(removeXML.Directory.FullName, NewNombreArchivo))
                    IO.File.Delete(removeXML.FullName)
                End If
            Next
            'Limpiar Arreglo
            files = IO.Directory.GetFiles(Pathxml, "*.xml")
            For Each OBJFiles In files
                Dim removeXML As New IO.FileInfo(OBJFiles)
                Dim XML As New Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
                SetNewMensaje(String.Format("Importando archvo {0}", removeXML.Name), CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                Dim recepcionBAL As New CLS_RecepcionBAL
                'Save XML For XML
                If recepcionBAL.IsFacturado(removeXML, RenvovikOnQConfigInfo) Then
                    SetNewMensaje(String.Format("Archvo {0} ya se ha Facturado.", removeXML.Name), CLS_BitacoraINFO.eTipoMensaje.YaFacturado, True, True)
                    IO.File.Delete(removeXML.FullName)
                ElseIf recepcionBAL.IsPrefactura(removeXML, RenvovikOnQConfigInfo) Then
                    SetNewMensaje(String.Format("Archvo {0} ya esta en prefacturas.", removeXML.Name), CLS_BitacoraINFO.eTipoMensaje.YaFacturado, True, True)
                    IO.File.Delete(removeXML.FullName)
                Else
                    ' Imported files are not deleted or moved here. contrecord counts only the
                    ' files actually imported.
                    XML.ImportXML(removeXML, RenvovikOnQConfigInfo)
                    contrecord += 1
                End If
            Next
            'End Save XML For XML
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Loads sales rows from GetConsumosAYB and saves each folio that is not stored yet. It leaves
    ''' without logging anything when ServidorTCA is Nothing or every folio is already stored.
    ''' </summary>
    Private Sub ProcessConsumosAYB()
        Try
            If IsNothing(RenvovikOnQConfigInfo.ServidorTCA) Then
                Exit Sub
            End If
            Dim dtVentas As New DataTable
            Dim Venta As New CLS_ConsumosAYBInfo
            dtVentas = GetConsumosAYB(RenvovikOnQConfigInfo)
            If dtVentas.Rows.Count > 0 Then
                'Mensaje Inicio
                Dim contrecord As Integer = 0
                Dim RegistrosImportados As Integer = 0
                Dim exist As Boolean = False

                'Revisar si existe el registro en pensionado
                For Each dr As DataRow In dtVentas.Rows
                    Dim ventaBAL = New CLS_ConsumosAYBBAL
                    Venta = ventaBAL.GetEntityObject(dr("Folio"))
                    If Venta.Id = 0 Then
                        exist = True
                        Exit For
                    End If
                Next
                If Not exist Then
                    Exit Sub
                End If
                SetNewMensaje("Inicio de Proceso Carga de Consumos", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                SetNewMensaje("Proesando Registro", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)

                For Each dr As DataRow In dtVentas.Rows
                    contrecord += 1
                    Try
                        Dim ventaBAL = New CLS_ConsumosAYBBAL
                        Venta = ventaBAL.GetEntityObject(dr("Folio"))
                        ' Rows whose folio already has a stored entity (Id other than 0) are
                        ' passed over without a message, but they are still counted in contrecord.
                        If Venta.Id = 0 Then
                            Venta.IdCheque = CDbl(dr("Folio"))
                            Venta.CentroConsumo = dr("caja")
                            Venta.Turno = dr("turno")
                            ' fec_che is read as an eight-character yyyymmdd string and rebuilt as
                            ' "yyyy/mm/dd". A shorter value makes Substring throw, so that row is
                            ' logged as failed.
                            Dim vFecha As String = String.Format("{0}/{1}/{2}", dr("fec_che").ToString.Substring(0, 4), dr("fec_che").ToString.Substring(4, 2), dr("fec_che").ToString.Substring(6, 2))
                            Dim vFechaConvert As Date = Date.Parse(vFecha)
                            Venta.Fecha = vFechaConvert
                            Venta.Sub_Total = CDbl(dr("sub_total"))
                            Venta.Propina = CDbl(dr("tip"))
                            Venta.Impuesto = CDbl(dr("impuesto"))
                            Venta.ImporteaPagar = CDbl(dr("total"))
                            ventaBAL.Save(Venta)
                            RegistrosImportados += 1
                        End If
                    Catch ex As Exception
                        SetNewMensaje(String.Format("No se pudo Cargar el Registro #{0}", contrecord), CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                        SetNewMensaje("Se coninua con la Carga...", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                    End Try
                    ' The progress line is updated after every row, whether it was saved, skipped
                    ' or failed.
                    SetMensaje(String.Format("Proesando Registro {0} de {1} Registros Cargados: {2}", contrecord.ToString, dtVentas.Rows.Count, RegistrosImportados.ToString), True)
                Next
                SetNewMensaje("Termina Carga de Consumos", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
            End If
        Catch ex As Exception
            Dim mensaje As String = String.Format("CLS_BoletosBAL.ProcessBoletos: {0}", ex.Message)
            Throw New Exception(mensaje)
        End Try
    End Sub
    ''' <summary>
    ''' Imports TXT consumption and payment files from the folder held in ServidorTCA. It derives a
    ''' centre code from each file name and imports only files whose centre passes the Centros
    ''' filter.
    ''' </summary>
    Private Sub ProcessConsumosAYB_TXT()
        Try
            Dim pathTXT As String = ""
            Dim contrecord As Integer = 0
            If RenvovikOnQConfigInfo.TipoInterfaz = 4 Then
                pathTXT = RenvovikOnQConfigInfo.ServidorTCA
                gSystemConfig.InputDirectory = pathTXT
                pathTXT = PROCNASA.Funciones.mod_path_(pathTXT.Trim())
                If String.IsNullOrEmpty(pathTXT.Trim) Then
                    SetNewMensaje("No está configurado el Directorio de Entrada para los Archivos ", CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                End If
                If Not IO.Directory.Exists(pathTXT) Then
                    SetNewMensaje(String.Format("No existe el Directorio de Entrada para los Archivos : {0}", pathTXT), CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                End If
            End If
            ' pathTXT keeps its empty default when TipoInterfaz is not 4, and it is passed to
            ' GetFiles as it is.
            Dim files As String() = IO.Directory.GetFiles(pathTXT, "*.txt")
            If files Is Nothing Then
                Exit Sub
            End If
            If files.Length <= 0 Then
                Exit Sub
            End If
            For Each OBJFiles In files
                Dim removeTXT As New IO.FileInfo(OBJFiles)
                Dim NewNombreArchivo As String = comprobarArchivo(removeTXT)
                ' The same rename pass as the other imports, building the path with an explicit
                ' backslash instead of Path.Combine.
                If Not IO.File.Exists(String.Format("{0}\{1}", removeTXT.Directory.FullName, NewNombreArchivo)) Then
                    IO.File.Copy(removeTXT.FullName, String.Format("{0}\{1}", removeTXT.Directory.FullName, NewNombreArchivo))
                    IO.File.Delete(removeTXT.FullName)
                End If
            Next
            'Limpiar Arreglo
            files = IO.Directory.GetFiles(pathTXT, "*.txt")
            'Generar Directorio SinProcesar
            Dim removeDIR As String = String.Format("{0}SinProcesar", PROCNASA.Funciones.mod_path_(pathTXT))
            If Not IO.Directory.Exists(removeDIR) Then
                IO.Directory.CreateDirectory(removeDIR)
            End If
            For Each OBJFiles In files
                Dim removeTXT As New IO.FileInfo(OBJFiles)
                Dim arrCentros As String() = Centros.Split(","c)
                ' The centre comes from the underscore-separated name. "PDV_X_..." and
                ' "PAGO_X_..." give X, "GLOBAL_a_X_..." gives X, and names starting with FACT,
                ' NOTA_CXC or CANCELACION_FACT give "CXC". Any other prefix leaves the centre
                ' empty.
                Dim vCentro As String() = removeTXT.Name.Split("_"c)
                Dim vNewCentro As String = ""
                Dim EsPago As Boolean = False
                If vCentro(0).ToUpper = "PDV" Or vCentro(0).ToUpper = "PAGO" Then
                    vNewCentro = vCentro(1)
                    EsPago = vCentro(0).ToUpper = "PAGO"
                ElseIf vCentro(0).ToUpper = "GLOBAL" Then
                    vNewCentro = vCentro(2)
                ElseIf vCentro(0).ToUpper = "FACT" Then
                    vNewCentro = "CXC"
                ElseIf vCentro(0).ToUpper = "NOTA" AndAlso vCentro(1).ToUpper = "CXC" Then
                    vNewCentro = "CXC"
                ElseIf vCentro(0).ToUpper = "CANCELACION" AndAlso vCentro(1).ToUpper = "FACT" Then
                    vNewCentro = "CXC"
                End If
                ' An empty Centros imports every file. Otherwise the centre must match one
                ' comma-separated entry exactly, e.g. Centros "BAR,CXC" accepts "FACT_..." but not
                ' "PDV_REST_...".
                If (Centros = "") Or (Array.IndexOf(arrCentros, vNewCentro) >= 0) Then
                    Dim consumosBAL As New CLS_ConsumosAYBBAL
                    ' Payment files go to ImportPagoTXT only when Pagos is set, and all other
                    ' files go to ImportTXT only when Facturas is set. Files from other centres,
                    ' or files whose switch is off, stay in the folder.
                    If EsPago Then
                        If Pagos Then
                            SetNewMensaje(String.Format("Importando archvo {0}", removeTXT.Name), CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                            consumosBAL.ImportPagoTXT(removeTXT, True)
                        End If
                    Else
                        If Facturas Then
                            SetNewMensaje(String.Format("Importando archvo {0}", removeTXT.Name), CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)
                            consumosBAL.ImportTXT(removeTXT, True)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Dim mensaje As String = String.Format("CLS_BoletosBAL.ProcessConsumosAYB_TXT: {0}", ex.Message)
            Throw New Exception(mensaje)
        End Try
    End Sub

    ''' <summary>
    ''' Generates the global invoices once, during the minute whose hour and minute equal
    ''' HoraGeneraFG. The date is not compared.
    ''' </summary>
    Private Sub ProcessFG()
        Dim TimeNow As DateTime = DateTime.Now
        Dim HoraComparar As DateTime = DateTime.Parse(RenvovikOnQConfigInfo.HoraGeneraFG)
        'SaberSiTerminoLaMañana 
        If TimeNow.Hour = HoraComparar.Hour And TimeNow.Minute = HoraComparar.Minute Then
            Dim recepcionDAL As New CLS_RecepcionDAL
            Dim boletosDAL As New CLS_BoletosDAL
            Dim ConsumosBAL As New CLS_ConsumosAYBBAL
            If Not FG_Generada Then
                FG_Generada = True
                Dim ArrRFCP As String() = RenvovikOnQConfigInfo.RFCPublicoGral.Split(","c)
                Dim MaxRFC As Integer = ArrRFCP.Length - 1
                ' One reception global invoice per RFC in the comma-separated list, so "A,B"
                ' gives two calls. An empty setting still gives one call with an empty RFC.
                For I = 0 To MaxRFC
                    recepcionDAL.GeneraFacturaGlobal("ALL", False, ArrRFCP(I))
                Next
                ' The ticket global invoice is generated once, after the reception invoices for
                ' every RFC.
                boletosDAL.GeneraFacturaGlobal("ALL", True)
                ' The message table is cleared only after a run that generated invoices.
                ClearMessageTable()
            End If
        Else
            FG_Generada = False
        End If
    End Sub
    Private Sub ProcessPendientesxEnviar()
        Try
            Dim recepcionBAL As New CLS_RecepcionBAL
            ' Sending is delegated entirely to CLS_RecepcionBAL.SendInvoice. Any error is rethrown
            ' with this method's name in front.
            recepcionBAL.SendInvoice()
        Catch ex As Exception
            Dim mensaje As String = String.Format("CLS_BoletosBAL.ProcessPendientesxEnviar: {0}", ex.Message)
            Throw New Exception(mensaje)
        End Try
    End Sub
    ''' <summary>
    ''' Runs forever on the calling thread, calling ProcessXMLOnQ_BackEnd and pausing 5000 ms
    ''' between passes.
    ''' </summary>
    Public Sub Process_BackEnd() Implements IBoletosInterfase.Process_BackEnd
        Try
            While True
                Try
                    ProcessXMLOnQ_BackEnd()
                Catch ex As Exception
                    PROCNASA.BusinessLayer.CLS_EventLog.WriteToEventLog(ex.Message, "Interfase Garberex", EventLogEntryType.Error, "Application")
                    SetNewMensaje("CLS_BoletosBAL.ProcessBoletos: " & ex.Message, CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                End Try
                Threading.Thread.Sleep(5000)
            End While
        Catch ex As Exception
            PROCNASA.BusinessLayer.CLS_EventLog.WriteToEventLog(ex.Message, "Interfase Garberex", EventLogEntryType.Error, "Application")
            SetNewMensaje("CLS_BoletosBAL.ProcessBoletos: " & ex.Message, CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the user to confirm with a Yes/No message box before deleting. It returns 0 when the
    ''' user declines, and otherwise returns whatever CLS_BoletosDAL.EliminarFacturaGlobal returns
    ''' for the Folios string.
    ''' </summary>
    Public Function EliminarFacturaGlobal(ByVal Folios As String) As Integer
        Dim result As Integer = 0
        If MsgBox("¿Desea eliminar los registros seleccionados?", MsgBoxStyle.YesNo, "Eliminar Registros") = MsgBoxResult.Yes Then
            Dim BoletosDAL As New CLS_BoletosDAL
            result = BoletosDAL.EliminarFacturaGlobal(Folios)
            ' The confirmation message appears only when the data layer returns exactly 1. Any
            ' other value is returned silently.
            If result = 1 Then
                MsgBox("Registros Eliminados")
            End If
        End If
        Return result
    End Function

End Class
End Namespace
