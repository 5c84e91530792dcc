' Builds report definitions and triggers for the Garberex interface, registers subsets over those
' reports, and runs the re-invoicing and TXT export actions. CreateBasicReports reads the invoice
' series from the general configuration and hands them to the data layer. Each GetOrCreate method
' looks up a subset by its fixed code and reuses it if found. Otherwise it builds the subset over
' a report looked up by one of the constant codes, and may add an executable button linked to the
' new subset. These methods return Nothing when that report lookup yields no positive Id.
' GeneraRefactura rejects mixed books before delegating to the data layer, and GeneraTXT runs the
' stored procedure recorded on the TXT report for a date range.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports CFDLib
Imports CFDLib.Automation
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA

Namespace BusinessLayer
    Public Class CLS_BasicReportsBAL
        ''' <summary>
        ''' Report codes for the data-layer reports. In this class only rptRefacturar and
        ''' rptFacturasEmitidasTXT are passed to CLS_ReportBAL.GetReport, by the subset methods and
        ''' GeneraTXT.
        ''' </summary>
        Public Const rptFacturasPublicoGeneral As String = "Garberex_rptFacturasPG"
        Public Const rptFacturasBoletos As String = "Garberex_rptFacturasBoletos"
        Public Const rptFacturasConsumos As String = "Garberex_rptFacturasConsumos"
        Public Const rptBitacoraMovimientos As String = "Garberex_rptBitacora"
        Public Const rptRefacturar As String = "Garberex_Refacturar"
        Public Const rptFacturasEmitidasTXT As String = "Garberex_rptFacturasEmitidasTXT"

        ''' <summary>
        ''' The configuration is loaded once, before any data-layer call. The three series-bound
        ''' reports each receive their own series value, while the last three calls take no
        ''' arguments.
        ''' </summary>
        Public Sub CreateBasicReports()
            Dim facturakBAL As New CLS_GalbedexOnQBAL
            Dim facturakInfo As CLS_GalbedexOnQInfo = facturakBAL.LoadGeneralConfiguracion()

            Dim basicReportDAL As New DataLayer.CLS_BasicReportsDAL
            basicReportDAL.FacturasPublicoGeneral(facturakInfo.SeriePublicoGral)
            basicReportDAL.FacturasBoletos(facturakInfo.SerieBoletos)
            basicReportDAL.FacturasConsumos(facturakInfo.SerieConsumos)
            basicReportDAL.BitacoraMovimientos()
            basicReportDAL.ReFacturacion()
            basicReportDAL.FacturasEmitidasTXT()
        End Sub

        ''' <summary>
        ''' Delegates directly to the data layer; no configuration or series is read here.
        ''' </summary>
        Public Sub CreateTriggers()
            Dim dal As New DataLayer.CLS_BasicReportsDAL
            dal.CreateTrigges()
        End Sub

        ''' <summary>
        ''' The button is described up front, but it is saved only when a new subset is created.
        ''' When the subset already exists, the only change is forcing MultiSelect to True and
        ''' re-saving it, keeping the Id that Save returns. The new subset's source is the report
        ''' found under rptFacturasEmitidasTXT.
        ''' </summary>
        Public Function GetOrCreatetRefacturarSubset() As CLS_SubsetInfo
            Dim result As CLS_SubsetInfo = Nothing
            Dim subsetBAL As New CLS_SubSet
            Dim subsetInfo As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration("SubSet-Refacturar")
            Dim buttonBAL As New CLS_Button
            Dim buttonInfo As New CLS_ButtonInfo
            buttonInfo.ProgramName = "Minetra"
            buttonInfo.ProgramSectionName = "Subconjunto"
            buttonInfo.ProcessType = CLS_ButtonInfo.eType.Ejecutable
            buttonInfo.Prompt = "Genera Prefactura"
            buttonInfo.Description = "Genera Prefactura de los Documentos seleccionados"
            buttonInfo.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Subconjunto
            buttonInfo.ExeFullPath = "InterfaseGarberex.exe"
            ' Ampersand tokens are stored verbatim in the button record. The launched executable
            ' receives REFACTURAR as a fixed literal between them.
            buttonInfo.ExeParameters = "&USR &PASS REFACTURAR &NUM_DOC &CVE_BLOQ &IDDETALLE"
            buttonInfo.Order = 1
            buttonInfo.UpdateAfterExecution = True
            buttonInfo.Enabled = True
            If Not subsetInfo Is Nothing Then
                subsetInfo.MultiSelect = True
                subsetInfo.Id = subsetBAL.Save(subsetInfo)
                result = subsetInfo
            Else
                Dim reportBAL As New CLS_ReportBAL
                Dim reportInfo As CLS_ReportInfo = reportBAL.GetReport(rptFacturasEmitidasTXT)
                ' Only a positive Id counts as an existing report. Any other value makes the
                ' method return Nothing without saving either the subset or the button.
                If reportInfo.Id > 0 Then
                    subsetInfo = New CLS_SubsetInfo
                    With subsetInfo
                        .AllowEdit = False
                        .AllowNew = False
                        .Code = "SubSet-Refacturar"
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = False
                        .MultiSelect = True
                        .SourceId = reportInfo.Id
                        .SourceType = CLS_SubsetInfo.eSubSetSourceType.Reporte
                        .Title = "Re Facturación"
                    End With
                    ' The subset must be saved first because its returned Id becomes the button's
                    ' IdConfiguracion. Saving the button earlier would leave it linked to no
                    ' configuration.
                    subsetInfo.Id = subsetBAL.Save(subsetInfo)
                    buttonInfo.IdConfiguracion = subsetInfo.Id
                    buttonBAL.Save(buttonInfo)
                    result = subsetInfo
                Else
                    Return Nothing
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' Same flow as GetOrCreatetRefacturarSubset, but it uses its own subset code and takes its
        ''' source from the rptRefacturar report. Its button parameters end with an extra literal 1.
        ''' </summary>
        Public Function GetOrCreatetRefacturarSubset2022() As CLS_SubsetInfo
            Dim result As CLS_SubsetInfo = Nothing
            Dim subsetBAL As New CLS_SubSet
            Dim subsetInfo As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration("SubSet-Refacturar2022")
            Dim buttonBAL As New CLS_Button
            Dim buttonInfo As New CLS_ButtonInfo
            buttonInfo.ProgramName = "Minetra"
            buttonInfo.ProgramSectionName = "Subconjunto"
            buttonInfo.ProcessType = CLS_ButtonInfo.eType.Ejecutable
            buttonInfo.Prompt = "Genera Prefactura"
            buttonInfo.Description = "Genera Prefactura de los Documentos seleccionados"
            buttonInfo.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Subconjunto
            buttonInfo.ExeFullPath = "InterfaseGarberex.exe"
            buttonInfo.ExeParameters = "&USR &PASS REFACTURAR &NUM_DOC &CVE_BLOQ &IDDETALLE 1"
            buttonInfo.Order = 1
            buttonInfo.UpdateAfterExecution = True
            buttonInfo.Enabled = True
            If Not subsetInfo Is Nothing Then
                subsetInfo.MultiSelect = True
                subsetInfo.Id = subsetBAL.Save(subsetInfo)
                result = subsetInfo
            Else
                Dim reportBAL As New CLS_ReportBAL
                Dim reportInfo As CLS_ReportInfo = reportBAL.GetReport(rptRefacturar)
                If reportInfo.Id > 0 Then
                    subsetInfo = New CLS_SubsetInfo
                    With subsetInfo
                        .AllowEdit = False
                        .AllowNew = False
                        .Code = "SubSet-Refacturar2022"
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = False
                        .MultiSelect = True
                        .SourceId = reportInfo.Id
                        .SourceType = CLS_SubsetInfo.eSubSetSourceType.Reporte
                        .Title = "Re Facturación"
                    End With
                    subsetInfo.Id = subsetBAL.Save(subsetInfo)
                    buttonInfo.IdConfiguracion = subsetInfo.Id
                    buttonBAL.Save(buttonInfo)
                    result = subsetInfo
                Else
                    Return Nothing
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' Creates a read-only, multi-select consultation subset over the rptRefacturar report.
        ''' Unlike the other subset methods, it never creates a button.
        ''' </summary>
        Public Function GetOrCreatetFoliosEmitidosSubset() As CLS_SubsetInfo
            Dim result As CLS_SubsetInfo = Nothing
            Dim subsetBAL As New CLS_SubSet
            Dim subsetInfo As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration("SubSet-GarberexFoliosEmitidos")
            If Not subsetInfo Is Nothing Then
                subsetInfo.MultiSelect = True
                subsetInfo.Id = subsetBAL.Save(subsetInfo)
                result = subsetInfo
            Else
                Dim reportBAL As New CLS_ReportBAL
                Dim reportInfo As CLS_ReportInfo = reportBAL.GetReport(rptRefacturar)
                If reportInfo.Id > 0 Then
                    subsetInfo = New CLS_SubsetInfo
                    With subsetInfo
                        .AllowEdit = False
                        .AllowNew = False
                        .Code = "SubSet-GarberexFoliosEmitidos"
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = False
                        .MultiSelect = True
                        .SourceId = reportInfo.Id
                        .SourceType = CLS_SubsetInfo.eSubSetSourceType.Reporte
                        .Title = "Consulta de Folios Emitidos"
                    End With
                    subsetInfo.Id = subsetBAL.Save(subsetInfo)
                    result = subsetInfo
                Else
                    Return Nothing
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' The button here leaves UpdateAfterExecution and Enabled unset, so they keep whatever
        ''' defaults CLS_ButtonInfo gives them. Its parameters carry the literal GENERATXT instead
        ''' of document tokens.
        ''' </summary>
        Public Function GetOrCreatetFacturasEmitidasTXTSubset() As CLS_SubsetInfo
            Dim result As CLS_SubsetInfo = Nothing
            Dim subsetBAL As New CLS_SubSet
            Dim subsetInfo As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration("SubSet-FacturasEmitidasTXT")
            Dim buttonBAL As New CLS_Button
            Dim buttonInfo As New CLS_ButtonInfo
            buttonInfo.ProgramName = "Minetra"
            buttonInfo.ProgramSectionName = "Subconjunto"
            buttonInfo.ProcessType = CLS_ButtonInfo.eType.Ejecutable
            buttonInfo.Prompt = "Facturas Emitidas TXT"
            buttonInfo.Description = "Genera TXT de Facturas"
            buttonInfo.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Subconjunto
            buttonInfo.ExeFullPath = "InterfaseGarberex.exe"
            buttonInfo.ExeParameters = "&USR &PASS GENERATXT"
            buttonInfo.Order = 1
            ' An existing subset is only forced to MultiSelect and re-saved; in that branch the
            ' button is neither linked nor saved.
            If Not subsetInfo Is Nothing Then
                subsetInfo.MultiSelect = True
                subsetInfo.Id = subsetBAL.Save(subsetInfo)
                result = subsetInfo
            Else
                Dim reportBAL As New CLS_ReportBAL

                Dim reportInfo As CLS_ReportInfo = reportBAL.GetReport(rptFacturasEmitidasTXT)
                ' A new subset and its button are created only when the TXT report lookup returns
                ' a positive Id.
                If reportInfo.Id > 0 Then
                    subsetInfo = New CLS_SubsetInfo
                    With subsetInfo
                        .AllowEdit = False
                        .AllowNew = False
                        .Code = "SubSet-FacturasEmitidasTXT"
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = False
                        .MultiSelect = True
                        .SourceId = reportInfo.Id
                        .SourceType = CLS_SubsetInfo.eSubSetSourceType.Reporte
                        .Title = "Facturas Emitidas a Importar"
                    End With
                    subsetInfo.Id = subsetBAL.Save(subsetInfo)
                    buttonInfo.IdConfiguracion = subsetInfo.Id
                    buttonBAL.Save(buttonInfo)
                    result = subsetInfo
                Else
                    Return Nothing
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' BookId is a comma-separated list with one book per selected row. Num_Doc, IdDetalle and
        ''' Cancel pass unchanged to the data layer. A return of 0 means either that the mixed-book
        ''' check rejected the input or that the data layer produced no pre-invoice.
        ''' </summary>
        Public Function GeneraRefactura(ByVal Num_Doc As String, ByVal BookId As String, ByVal IdDetalle As String, Optional ByVal Cancel As Boolean = False) As Integer
            ' Split never returns an empty array, so lines(0) always exists. An empty BookId
            ' yields a single empty entry and skips the check.
            Dim lines() As String = BookId.Split(","c)
            If lines.Count > 1 Then
                ' Every entry is compared with the first one. For "A,A,B", index 1 matches and
                ' index 2 differs, so the method shows the message and returns 0 before the data
                ' layer is called.
                For I = 1 To lines.Count - 1
                    If lines(0) <> lines(I) Then
                        MsgBox("No se puede generar una prefactura de diferentes series")
                        Return 0
                    End If
                Next
            End If
            Dim dal As New DataLayer.CLS_BasicReportsDAL
            Dim Prefactura As Integer = dal.GeneraRefactura(Num_Doc, BookId, IdDetalle, Cancel)
            ' Only a positive result is announced; zero or negative values come back silently.
            If Prefactura > 0 Then MessageBox.Show($"Se genero la Pre Factura: {Prefactura.ToString}")
            Return Prefactura
        End Function

        Public Function GeneraTXT(ByVal FhaIni As Date, FhaFin As Date) As DataTable
            Dim clave As String = CLS_BasicReportsBAL.rptFacturasEmitidasTXT
            Dim bal As New CLS_ReportBAL
            Dim info As CLS_ReportInfo = bal.GetReport(clave)
            ' Parts are not zero-padded, so 5 March 2024 becomes "2024-3-5". The year-month-day
            ' order is what the stored procedure receives.
            Dim FechaIni As String = $"{FhaIni.Year}-{FhaIni.Month}-{FhaIni.Day}"
            Dim FechaFin As String = $"{FhaFin.Year}-{FhaFin.Month}-{FhaFin.Day}"
            ' The procedure name comes from the report record, and both dates are inlined as
            ' quoted literals in the EXEC text rather than sent as parameters.
            Dim sqlquery As String = $"EXEC {info.StoredProcedure} '{FechaIni}','{FechaFin}'"
            ' Runs on the system connection string and returns whatever rows the procedure
            ' produces as a DataTable.
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(sqlquery, CONFIG.SystemConnectionString)
            Return dt
        End Function

    End Class
End Namespace
