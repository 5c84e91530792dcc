' Sets up and drives a general-public invoice workflow for received documents. It makes sure a
' book and a report subset with two action buttons exist, and it generates or deletes global
' invoices through the reception data layer. It also sends stamped invoices by e-mail by launching
' an external executable. The setup methods look records up by name before creating any.
' Generation and deletion report to the user through message boxes. SendInvoice logs progress and
' errors through SetNewMensaje, and it sets shared Facturak configuration before launching the
' sender.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports LORVAVEX.FACTURAK.Tablas
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports System.IO

Namespace BusinessLayer
    Public Class CLS_RecepcionBAL

        ''' <summary>
        ''' Name the book is looked up and created under; CheckFields also receives it. Changing it
        ''' makes CreateBookFGRecepcion create a new book instead of reusing the existing one.
        ''' </summary>
        Public Const BookName As String = "Garberex_FGRecepcion"

        ''' <summary>
        ''' Creates the book only when none exists under BookName, using the first row of the simple
        ''' series template table as its template. Nothing happens when that table is empty.
        ''' CheckFields runs whenever a positive book id is found or created, so an existing book
        ''' also has its fields checked on every call.
        ''' </summary>
        Public Sub CreateBookFGRecepcion()
            Dim Book As New eBOOK.BusinessLayer.CLS_Book
            Dim SerieDAO As New LORVAVEX.MINETRA.Satelites.Facturak.DataLayer.CLS_SerieDAO
            Dim BookId As Integer = 0

            Try
                Dim Comprobante As CoreFoundation.eBook.BusinessLayer.CLS_Template

                Dim dt As DataTable = SerieDAO.GetSimpleSeriesTemplateTable()
                If dt.Rows.Count > 0 Then

                    Comprobante = New CoreFoundation.eBook.BusinessLayer.CLS_Template
                    With Comprobante
                        ' The template id comes from the first column of the first row; any
                        ' further rows are ignored.
                        .Id = CInt(dt.Rows(0)(0))
                        .TemplateType = CoreFoundation.eBook.EntityObjects.CLS_TemplateInfo.eType.SERIE
                    End With

                    If Book.ChkifBookExists(BookName) Then
                        BookId = Book.GetBook(BookName).Id
                    End If

                    ' BookId stays 0 when the book does not exist, and that is what triggers
                    ' creation. CheckFields then runs only if CreateBook returned a positive id.
                    If BookId = 0 Then
                        BookId = CreateBook(BookName, "Facturas Publico Generl Garberex", True, Comprobante, False, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
                    End If

                    If BookId > 0 Then
                        Dim OperacionDAO As New CLS_OperacionDAO
                        OperacionDAO.CheckFields(BookName)
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("CLS_BoletosDAL.GetBookStructure: {0}", ex.Message), ex)
            End Try
        End Sub

        ''' <summary>
        ''' The literal "ALL" runs generation once per comma-separated RFC in the configuration, so
        ''' "A,B" gives two calls. DocNum then keeps only the last call's result, and that result
        ''' decides the message. Any other value is passed through once with an empty RFC.
        ''' </summary>
        Public Sub GeneraFacturaGlobal(ByVal Folios As String)
            Dim DocNum As Integer
            Try

                Dim HamptomOnQBAL As New CLS_GalbedexOnQBAL
                Dim HamptomOnQConfigInfo As CLS_GalbedexOnQInfo = HamptomOnQBAL.LoadGeneralConfiguracion()

                Dim RecepcionDAL As New DataLayer.CLS_RecepcionDAL

                If Folios = "ALL" Then
                    Dim Rfc() As String = HamptomOnQConfigInfo.RFCPublicoGral.Split(","c)

                    For i = 0 To Rfc.Length - 1
                        DocNum = RecepcionDAL.GeneraFacturaGlobal(Folios, False, Rfc(i))
                    Next

                Else
                    DocNum = RecepcionDAL.GeneraFacturaGlobal(Folios, False, "")
                End If

                ' A result of zero or below is treated as nothing generated, and no message is
                ' shown.
                If DocNum > 0 Then
                    MessageBox.Show(String.Format("Se genero la Factura: {0}", DocNum.ToString()))
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        Public Sub BasicReports(ByVal HamptomOnQConfigInfo As CLS_GalbedexOnQInfo)
            Dim BasicReportsDAL As New DataLayer.CLS_BasicReportsDAL
            BasicReportsDAL.FacturasPublicoGeneral(HamptomOnQConfigInfo.SeriePublicoGral)
        End Sub

        ''' <summary>
        ''' The same code is used to find the existing subset and to create a new one, which ties
        ''' the two branches of GetOrCreateDefaultSubset together.
        ''' </summary>
        Public Const SubSetName As String = "SubSet-Garberex_FGRecepcion"
        ''' <summary>
        ''' Returns the subset for the Garberex_rptFacturasPG report, creating it when it is
        ''' missing. Returns Nothing when that report is not found. In both the found and created
        ''' paths, the two buttons are saved with IdConfiguracion set to the subset id.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
            Dim SubSetInfo As eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = Nothing
            Dim SubSetBal = New eBook.BusinessLayer.InternalBooks.CLS_SubSet
            Dim FiltrooSubSetInfo As eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = SubSetBal.GetSubSetConfiguration(SubSetName)
            Dim ButtonBal As New eBook.BusinessLayer.InternalBooks.CLS_Button
            Dim ButtonInfo As New eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            Dim ButtonInfo2 As New eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            Dim ListButtonInfo As New List(Of eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)
            Dim ListButtonInfo2 As New List(Of eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)
            With ButtonInfo
                .ProgramName = "Minetra"
                .ProgramSectionName = "Subconjunto"
                .ProcessType = eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Minetra
                .Prompt = "Genera Prefactura"
                .Description = "Genera Prefactura de los Documentos seleccionados"
                .ExeFullPath = "InterfaseGarberex.exe"
                ' FGR is the only part that differs from the Eliminar button's DELR parameter,
                ' which distinguishes the two actions passed to the same executable.
                .ExeParameters = "&USR &PASS FGR &NUM_DOC"
                ' FindBy is called before Order, Id and option type are assigned, so the search
                ' object carries only the fields set above. When a list comes back, the first
                ' entry's Id is reused, so the button is saved under that existing Id.
                ListButtonInfo = ButtonBal.FindBy(ButtonInfo)
                .Order = 1
                If ListButtonInfo IsNot Nothing Then
                    .Id = ListButtonInfo(0).Id
                End If
                .MinetraOptionType = Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Reporte
            End With
            With ButtonInfo2
                .ProgramName = "Minetra"
                .ProgramSectionName = "Subconjunto"
                .ProcessType = eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Minetra
                .Prompt = "Eliminar"
                .Description = "Elimina registros seleccionados"
                .ExeFullPath = "InterfaseGarberex.exe"
                .ExeParameters = "&USR &PASS DELR &NUM_DOC"
                ListButtonInfo2 = ButtonBal.FindBy(ButtonInfo2)
                .Order = 2
                If ListButtonInfo2 IsNot Nothing Then
                    .Id = ListButtonInfo2(0).Id
                End If
                .MinetraOptionType = Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Reporte
            End With
            ' An existing subset skips creation: only the buttons are linked to it and saved, and
            ' it is returned as found.
            If FiltrooSubSetInfo IsNot Nothing Then
                ButtonInfo.IdConfiguracion = FiltrooSubSetInfo.Id
                ButtonInfo2.IdConfiguracion = FiltrooSubSetInfo.Id
                ButtonBal.Save(ButtonInfo)
                ButtonBal.Save(ButtonInfo2)
                SubSetInfo = FiltrooSubSetInfo
                Return SubSetInfo
            End If
            ' Without the report there is nothing to base the subset on, so the method returns
            ' Nothing and saves no buttons.
            Dim ReportBal = New eBook.BusinessLayer.CLS_ReportBAL
            Dim ReportInfo As eBook.EntityObjects.CLS_ReportInfo = ReportBal.GetReport("Garberex_rptFacturasPG")
            If ReportInfo.Id > 0 Then 'El reporte fue encontrado por lo tanto si pertenece automaticamente al subconjunto
                SubSetInfo = New eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
                With SubSetInfo
                    .AllowEdit = False
                    .AllowNew = False
                    .Code = SubSetName
                    .DisplayEmailButton = False
                    .DisplayExcelButton = True
                    .DisplayPreviewButton = False
                    .MultiSelect = True
                    .SourceId = ReportInfo.Id
                    .SourceType = eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType._Report
                    .Title = "Facturas a Publico General"
                End With
                ' The buttons take IdConfiguracion from this id, so it has to be assigned from
                ' Save before they are saved.
                SubSetInfo.Id = SubSetBal.Save(SubSetInfo)
                ButtonInfo.IdConfiguracion = SubSetInfo.Id
                ButtonInfo2.IdConfiguracion = SubSetInfo.Id
                ButtonBal.Save(ButtonInfo)
                ButtonBal.Save(ButtonInfo2)

                Return SubSetInfo
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Both status checks hand the file and configuration unchanged to the reception data
        ''' layer.
        ''' </summary>
        Public Function IsFacturado(ByVal FileInfo As System.IO.FileInfo, ByVal HamptomOnQConfigInfo As CLS_GalbedexOnQInfo) As Boolean
            Dim DAL As New DataLayer.CLS_RecepcionDAL
            Return DAL.IsFacturado(FileInfo, HamptomOnQConfigInfo)
        End Function

        Public Function IsPrefactura(ByVal FileInfo As System.IO.FileInfo, ByVal HamptomOnQConfigInfo As CLS_GalbedexOnQInfo) As Boolean
            Dim DAL As New DataLayer.CLS_RecepcionDAL
            Return DAL.IsPrefactura(FileInfo, HamptomOnQConfigInfo)
        End Function

        ''' <summary>
        ''' Asks for confirmation first; answering No deletes nothing and returns 0. The success
        ''' message appears only when the data layer returns exactly 1, but whatever value it
        ''' returns is passed back to the caller.
        ''' </summary>
        Public Function EliminarFacturaGlobal(ByVal Folios As String) As Integer
            Dim DocNum As Integer = 0
            Dim resp As Integer
            resp = MsgBox("¿Desea eliminar los registros seleccionados?", MsgBoxStyle.YesNo, "Eliminar Registros")
            If resp = MsgBoxResult.Yes Then

                Dim RecepcionDAL As New DataLayer.CLS_RecepcionDAL

                DocNum = RecepcionDAL.EliminarFacturaGlobal(Folios)
                If DocNum = 1 Then
                    MsgBox("Registros Eliminados")
                End If
            End If
            Return DocNum

        End Function

        ''' <summary>
        ''' Returns True after every row is processed, or Nothing, after logging it, when an error
        ''' escapes the per-invoice handling. Rows without e-mail, and invoices that cannot be
        ''' loaded, are skipped.
        ''' </summary>
        Public Function SendInvoice()
            Try
                Dim ComprobanteBAL As New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_ComprobanteBAL
                Dim ComprobanteInfo As CLS_ComprobanteInfo

                ' Each row needs num_doc, BookId, FolioSeries and Email columns. CInt throws on a
                ' null id, and the outer handler then logs the error and ends the whole run.
                Dim dt As DataTable = ComprobanteBAL.GetComprobantesPendientesEnvioTableSS()
                Dim num_doc As Integer
                Dim book As Integer
                Dim Folio As String
                Dim Email As String

                ' Shared Facturak settings are set once before the loop. The temp directory
                ' derives from the start-up path, so C:\App gives C:\App\eFactTMP\.
                Facturak.MOD_General.gSystemConfig.ModuleName = "eFact"
                Facturak.MOD_General.gSystemConfig.ApplicationDirectory = String.Format("{0}\", Application.StartupPath)
                Facturak.MOD_General.gSystemConfig.TempDirectory = Facturak.MOD_General.gSystemConfig.ApplicationDirectory & "eFactTMP\"

                For Each dr As DataRow In dt.Rows
                    num_doc = CInt(dr("num_doc"))
                    book = CInt(dr("BookId"))
                    Folio = dr("FolioSeries").ToString()
                    Email = dr("Email").ToString()

                    If Not String.IsNullOrEmpty(Email) Then

                        ComprobanteInfo = New CLS_ComprobanteInfo
                        ComprobanteInfo.Id = num_doc
                        ComprobanteInfo.ComprobanteBookId = book
                        ComprobanteInfo.FolioSeries = Folio
                        ' The partial record built from the row serves as the lookup key;
                        ' GetComprobante replaces it with the full record or with Nothing.
                        ComprobanteInfo = ComprobanteBAL.GetComprobante(ComprobanteInfo)

                        If Not IsNothing(ComprobanteInfo) Then

                            ' Only invoices stamped more than five minutes ago are sent. One
                            ' stamped at 10:00 has a threshold of 10:05, so it is sent at 10:06
                            ' but skipped at 10:04, and in that case it is not marked as sent.
                            If Date.Compare(ComprobanteInfo.FechaTimbrado.AddMinutes(5), Now) < 0 Then

                                SetNewMensaje(String.Format("Enviando Factura : {0}-{1} ", ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber), Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)

                                Try

                                    Dim pathFacturaK As String = String.Format("{0}\efacturas.exe", Application.StartupPath)
                                    Dim comando As String = String.Format("{0} {1} VERPDFYENVIARFACTURA {2} 0 1", LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Login, LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Password, ComprobanteInfo.UUID)
                                    ' Process.Start returns once the executable is started,
                                    ' without waiting for it to finish. The "sent" message and the
                                    ' IsSent flag therefore follow a successful launch.
                                    System.Diagnostics.Process.Start(pathFacturaK, comando)

                                    SetNewMensaje(String.Format("Factura {0}-{1} enviada. ", ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber), Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, True, True)

                                    ComprobanteInfo.IsSent = True
                                    ComprobanteBAL.SetStatusEnvio(ComprobanteInfo)

                                Catch ex As Exception
                                    ' A launch or status-update failure is logged, and the loop
                                    ' continues with the next invoice.
                                    SetNewMensaje("Error al Imprimiendo Factura: " & ex.Message, Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
                                End Try


                            End If

                        End If

                    End If
                Next

                Return True
            Catch ex As Exception
                SetNewMensaje("Error al Enviar Facturas: " & ex.Message, Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje.MsgError, True, True)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Fills TotalEnLetras, CertificadoSAT and TimbreDigital on the passed record when they are
        ''' empty, and returns True when any of the checks found a gap. The last two are read from
        ''' the first TimbreFiscalDigital row of the stored XML. It throws when the XML yields
        ''' tables but none is named TimbreFiscalDigital.
        ''' </summary>
        Private Function FaltanValoresEnComprobante(ByRef m_ComprobanteInfo As CLS_ComprobanteInfo) As Boolean
            Dim HacerUpdate As Boolean = False
            Dim ds As New DataSet("Comprobante")
            Dim xmlSR As System.IO.StringReader = New System.IO.StringReader(m_ComprobanteInfo.CFDXML)

            If Not xmlSR Is Nothing Then
                ' Blank XML leaves the data set with no tables. The stamp fields then stay empty
                ' while the method still returns True.
                If m_ComprobanteInfo.CFDXML.Trim <> String.Empty Then
                    ds.ReadXml(xmlSR)
                End If
            End If

            If m_ComprobanteInfo.TotalEnLetras = "" Or m_ComprobanteInfo.TotalEnLetras = String.Empty Then
                HacerUpdate = True
                ' The total is converted to words through NumeroALetra after conversion to Double.
                m_ComprobanteInfo.TotalEnLetras = eBook.BusinessLayer.Functions.NumeroALetra(CDbl(m_ComprobanteInfo.Total))
            End If

            If m_ComprobanteInfo.CertificadoSAT = "" Or m_ComprobanteInfo.CertificadoSAT = String.Empty Then
                HacerUpdate = True
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables.Contains("TimbreFiscalDigital") Then
                            m_ComprobanteInfo.CertificadoSAT = CStr(ds.Tables("TimbreFiscalDigital").Rows(0)("noCertificadoSAT"))
                        Else
                            Throw New Exception("El xml no contiene el Timbre Fiscal Digital")
                        End If
                    End If
                End If
            End If

            If m_ComprobanteInfo.TimbreDigital = "" Or m_ComprobanteInfo.CertificadoSAT = String.Empty Then
                HacerUpdate = True
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables.Contains("TimbreFiscalDigital") Then
                            m_ComprobanteInfo.TimbreDigital = CStr(ds.Tables("TimbreFiscalDigital").Rows(0)("selloSAT"))
                        Else
                            Throw New Exception("El xml no contiene el Timbre Fiscal Digital")
                        End If
                    End If
                End If
            End If
            Return HacerUpdate
        End Function
        ''' <summary>
        ''' Sends the payroll receipt with the three optional arguments as Nothing and returns the
        ''' sender's result. It returns 0 if anything throws, so a caller cannot tell an exception
        ''' from a 0 result.
        ''' </summary>
        Public Function SendReciboNominaByRptDefault(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try
                Dim ComprobanteBAL As New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_ComprobanteBAL


                Dim Resultado As Integer = ComprobanteBAL.SendReciboNomina(ComprobanteInfo, Nothing, Nothing, Nothing)

                Return Resultado

            Catch ex As Exception
                Return 0
            End Try
        End Function

    End Class
End Namespace
