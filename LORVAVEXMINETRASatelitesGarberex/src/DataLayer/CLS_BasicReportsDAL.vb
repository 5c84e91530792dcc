' Installs reporting stored procedures and triggers in the system database, registers report
' definitions that call them, and builds a new re-invoice operation from existing documents. Each
' public report function calls a private script method on a fresh instance; that method drops the
' procedure if it exists, loads a SQL template from resources, fills in table names found through
' series and books, and runs it. The function then looks up the report by name and saves a new
' definition with an EXEC statement only when none exists. GeneraRefactura merges the header and
' detail rows of one or more source documents into one operation, saves it, then writes the new
' document number back into the sources. All SQL runs on the system connection string with the
' shared timeout, and each failure is written to the console and rethrown with a method prefix.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.DataLayer

Namespace DataLayer
    ''' <summary>
    ''' Has no instance fields, so no state carries between calls. Public functions create a new
    ''' instance only to reach the private script methods, and every collaborator is created inside
    ''' the method that uses it.
    ''' </summary>
    Public Class CLS_BasicReportsDAL

#Region "Constantes"

        ''' <summary>
        ''' Report names are the key for CLS_ReportBAL.GetReport and become the Name of a newly
        ''' saved report. The re-invoice procedure is also dropped and created under rptRefacturar,
        ''' whose value equals spRefacturar.
        ''' </summary>
        Public Const rptFacturasPublicoGeneral As String = "Garberex_rptFacturasPG"
        Public Const rptFacturasBoletos As String = "Garberex_rptFacturasBoletos"
        Public Const rptFacturasConsumos As String = "Garberex_rptFacturasConsumos"
        Public Const rptBitacoraMovimientos As String = "Garberex_rptBitacora"
        Public Const rptRefacturar As String = "Garberex_Refacturar"
        Public Const rptFacturasEmitidasTXT As String = "Garberex_rptFacturasEmitidasTXT"

        ''' <summary>
        ''' Procedure names replace the "SPNAME" token in each template and are the target of the
        ''' EXEC text stored in the report definitions, so renaming one requires both places to
        ''' still agree.
        ''' </summary>
        Private Const spFacturasPublicoGeneral As String = "Garberex_spFacturasPG"
        Private Const spFacturasBoletos As String = "Garberex_spFacturasBoletos"
        Private Const spFacturasConsumos As String = "Garberex_spFacturasConsumos"
        Private Const spBitacoraMovimientos As String = "Garberex_spBitacora"
        Private Const spRefacturar As String = "Garberex_Refacturar"
        Private Const spFacturasEmitidasTXT As String = "Garberex_spFacturasEmitidasTXT"
        ''' <summary>
        ''' Passed as the timeout argument to every ExecuteNonQuery, ExecuteDatatable and
        ''' ExecuteScalar call in this class.
        ''' </summary>
        Const _Timeout As Integer = 300


#End Region
#Region "Funtions y Store Procedures"

        ''' <summary>
        ''' Rebuilds the public-general procedure for one series. The drop runs first so the
        ''' resource script can run on every call. The series gives BookId, the book gives header
        ''' and detail table names, and a looked-up header table name replaces the reception
        ''' placeholders.
        ''' </summary>
        Private Sub ExecuteScript_SP_FacturasPublicoGeneral(serie As String)
            Try
                Dim l_Statement As String

                ' The existence check matches both SQL (P) and CLR (PC) procedures with this name
                ' in dbo, so a drop takes place in either case.
                l_Statement =
                    $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{spFacturasPublicoGeneral}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{spFacturasPublicoGeneral}]"
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                l_Statement = My.Resources.spFacturasPublicoGeneral
                ' Resolves the header table name registered for "Garberex_FGRecepcion". The result
                ' fills both the "CONSUMOS" token of the folios query and the reception header
                ' token of the main script.
                Dim HeaderTableName As String = Functions.GetHeaderTableName("Garberex_FGRecepcion", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim ODaoSerie As New CLS_SerieDAO
                Dim OInfoSerie As New CLS_SerieInfo
                ' The series record supplies BookId, which selects the book whose header and
                ' detail table names are written into the folios query.
                OInfoSerie = ODaoSerie.GetSerieBySerie(serie)

                Dim OBALBook As New eBOOK.BusinessLayer.CLS_Book
                Dim InfoBook As New CLS_BookInfo
                InfoBook = OBALBook.GetBook(OInfoSerie.BookId)


                ' The template passes through String.Format before the named-token replacements,
                ' so it may use {0}..{2} or the word tokens. Any literal braces in it must be
                ' doubled, or Format throws.
                Dim l_InfoSQL As String =
                    String.Format(My.Resources.spFoliosFacturadosPublicoGeneral, HeaderTableName, InfoBook.HeaderTableName, OInfoSerie.BookId)
                l_InfoSQL = l_InfoSQL.Replace("CONSUMOS", HeaderTableName)
                l_InfoSQL = l_InfoSQL.Replace("DB_ENC", InfoBook.HeaderTableName)
                l_InfoSQL = l_InfoSQL.Replace("DB_DET", InfoBook.DetailTableName)
                l_InfoSQL = l_InfoSQL.Replace("IDBOOK", OInfoSerie.BookId.ToString)
                ' Replace is case-sensitive and hits every occurrence, including inside longer
                ' words, so the template's tokens must not appear elsewhere in its text. The
                ' folios query goes in at the "--FacturasEmitidas" marker first, and "SERIE" is
                ' replaced by the book's header table name.
                l_Statement = l_Statement.Replace("--FacturasEmitidas", l_InfoSQL)
                l_Statement = l_Statement.Replace("Garberex_FGRecepcionENC", HeaderTableName)
                l_Statement = l_Statement.Replace("SPNAME", spFacturasPublicoGeneral)
                l_Statement = l_Statement.Replace("SERIE", InfoBook.HeaderTableName)
                ' Runs the finished script. Any failure from the drop onward reaches the Catch,
                ' and the drop is not undone if creation fails.
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
            Catch ex As Exception
                Dim l_Message As String
                ' Callers receive a plain Exception whose message carries this prefix. The
                ' original exception object is not attached as an inner exception.
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_FacturasPublicoGeneral: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub

        ''' <summary>
        ''' Same drop-and-recreate pattern as the public-general script, for the parking procedure.
        ''' Here the folios query comes from spFoliosFacturadosEstacionamiento through Replace only,
        ''' with no String.Format, so braces in that template stay literal.
        ''' </summary>
        Private Sub ExecuteScript_SP_FacturasBoletos(Serie As String)
            Try
                Dim l_Statement As String

                l_Statement =
                    $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{spFacturasBoletos}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{spFacturasBoletos}]"
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                l_Statement = My.Resources.spFacturasBoletos
                Dim ODaoSerie As New CLS_SerieDAO
                Dim OInfoSerie As New CLS_SerieInfo
                OInfoSerie = ODaoSerie.GetSerieBySerie(Serie)

                Dim OBALBook As New eBOOK.BusinessLayer.CLS_Book
                Dim InfoBook As New CLS_BookInfo
                InfoBook = OBALBook.GetBook(OInfoSerie.BookId)

                ' Resolved after the book lookup. It fills the "BOLETOS" token in the folios query
                ' and the parking header placeholder in the main script.
                Dim HeaderTableName As String = Functions.GetHeaderTableName("Garberex_Boletos", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                Dim l_InfoSQL As String = My.Resources.spFoliosFacturadosEstacionamiento
                l_InfoSQL = l_InfoSQL.Replace("DB_ENC", InfoBook.HeaderTableName)
                l_InfoSQL = l_InfoSQL.Replace("DB_DET", InfoBook.DetailTableName)
                l_InfoSQL = l_InfoSQL.Replace("BOLETOS", HeaderTableName)
                ' The folios query is spliced in at the "--FacturasEmitidas" marker before the
                ' remaining replacements. So "Garberex_BoletosENC", "SPNAME" and "SERIE" inside
                ' the spliced text are replaced as well.
                l_Statement = l_Statement.Replace("--FacturasEmitidas", l_InfoSQL)
                l_Statement = l_Statement.Replace("Garberex_BoletosENC", HeaderTableName)
                l_Statement = l_Statement.Replace("SPNAME", spFacturasBoletos)
                l_Statement = l_Statement.Replace("SERIE", InfoBook.HeaderTableName)
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

            Catch ex As Exception
                Dim l_Message As String
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_FacturasPublicoGeneral: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub

        ''' <summary>
        ''' Serie is a comma-separated list whose entries each contain a dash. The text after the
        ''' first dash is the series code. For example, "A-X,B-Y" builds folios queries for series X
        ''' and Y. An entry without a dash throws IndexOutOfRangeException, which the Catch wraps.
        ''' </summary>
        Private Sub ExecuteScript_SP_FacturasConsumos(Serie As String)
            Try
                Dim l_Statement As String

                ' The header table name is resolved before the drop, unlike the other script
                ' methods. A lookup failure therefore leaves the existing procedure in place.
                Dim HeaderTableName As String = Functions.GetHeaderTableName("Garberex_Consumos", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                l_Statement =
                    $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{spFacturasConsumos}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{spFacturasConsumos}]"
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                l_Statement = My.Resources.spFacturasConsumos

                Dim ODaoSerie As New CLS_SerieDAO
                Dim OInfoSerie As CLS_SerieInfo
                Dim OBALBook As New eBOOK.BusinessLayer.CLS_Book
                Dim InfoBook As CLS_BookInfo

                Dim sb As StringBuilder = New StringBuilder
                ' Serie.Split(",") is evaluated again on each pass. The loop count equals the
                ' number of comma-separated entries, so an input with no comma yields one
                ' iteration.
                For i = 0 To Serie.Split(",").Count - 1
                    OInfoSerie = ODaoSerie.GetSerieBySerie(Serie.Split(",")(i).Split("-")(1))
                    InfoBook = OBALBook.GetBook(OInfoSerie.BookId)

                    Dim l_InfoSQL As String =
                        String.Format(My.Resources.spFoliosFacturadosConsumos, HeaderTableName, InfoBook.HeaderTableName, OInfoSerie.BookId)
                    l_InfoSQL = l_InfoSQL.Replace("CONSUMOS", HeaderTableName)
                    l_InfoSQL = l_InfoSQL.Replace("DB_ENC", InfoBook.HeaderTableName)
                    l_InfoSQL = l_InfoSQL.Replace("DB_DET", InfoBook.DetailTableName)
                    l_InfoSQL = l_InfoSQL.Replace("IDBOOK", OInfoSerie.BookId.ToString)
                    ' Each query is followed by two line breaks, so consecutive series queries are
                    ' separated by a blank line in the combined text.
                    sb.Append(l_InfoSQL)
                    sb.AppendLine()
                    sb.AppendLine()
                Next

                ' The header and SPNAME replacements run before the joined queries are inserted at
                ' "--UPDATE", so those tokens inside the inserted text are not touched. No "SERIE"
                ' replacement takes place in this script.
                l_Statement = l_Statement.Replace("Garberex_ConsumosENC", HeaderTableName)
                l_Statement = l_Statement.Replace("SPNAME", spFacturasConsumos)
                l_Statement = l_Statement.Replace("--UPDATE", sb.ToString)
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
            Catch ex As Exception
                Dim l_Message As String
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_FacturasConsumos: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub
        ''' <summary>
        ''' Rebuilds the log procedure. It needs no series: only the resolved header table for
        ''' "Garberex_Bitacora" and the procedure name are substituted.
        ''' </summary>
        Private Sub ExecuteScript_SP_BitacoraMovimientos()
            Try
                Dim l_Statement As String
                l_Statement =
                $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{spBitacoraMovimientos}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{spBitacoraMovimientos}]"
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                l_Statement = My.Resources.spFacturasBitacora
                Dim HeaderTableName As String = Functions.GetHeaderTableName("Garberex_Bitacora", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                l_Statement = l_Statement.Replace("Garberex_BitacoraENC", HeaderTableName)
                l_Statement = l_Statement.Replace("SPNAME", spBitacoraMovimientos)
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
            Catch ex As Exception
                Dim l_Message As String
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_BitacoraMovimientos: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the re-invoice procedure from all series whose voucher type is Egreso. For each
        ''' one, the book's header and detail tables fill a copy of SQLFoliosFacturados, and the
        ''' copies are joined with UNION. For example, three series with two Egreso produce "Q1
        ''' UNION Q2". With no Egreso series, the marker is replaced by empty text.
        ''' </summary>
        Private Sub ExecuteScript_SP_Refacturar()
            Try
                Dim l_Statement As String
                Dim FoliosFacturados As String = ""
                l_Statement =
               $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{rptRefacturar}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{rptRefacturar}]"
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                Dim olDao As New CLS_SerieBAL
                Dim _list As New List(Of CLS_SerieInfo)
                _list = olDao.GetSeries()

                For Each item As CLS_SerieInfo In _list
                    Dim l_InfoSQL As String = My.Resources.SQLFoliosFacturados
                    Dim ODaoBook As New eBOOK.BusinessLayer.CLS_Book
                    Dim Info As New CLS_BookInfo
                    Info = ODaoBook.GetBook(item.BookId)
                    Dim DAl As New CLS_TipoComprobanteBAL
                    ' A new CLS_TipoComprobanteBAL is created for each series, and the series'
                    ' OperationType selects the voucher type. Series of any other type contribute
                    ' nothing.
                    If DAl.GetTipoComprobante(item.OperationType).TipoCfd = TypeCFD.Egreso Then
                        l_InfoSQL = l_InfoSQL.Replace("DBSerieENC", Info.HeaderTableName)
                        l_InfoSQL = l_InfoSQL.Replace("DBSerieDET", Info.DetailTableName)
                        ' The first qualifying query starts the text, and each later one is
                        ' appended after " UNION ". SQL UNION drops duplicate rows across series.
                        If FoliosFacturados = "" Then
                            FoliosFacturados = l_InfoSQL
                        Else
                            FoliosFacturados = String.Format("{0} UNION {1}", FoliosFacturados, l_InfoSQL)
                        End If
                    End If

                Next
                ' The procedure template is loaded only after the loop, and the union replaces the
                ' "--FoliosFacturados" marker before the name is set.
                l_Statement = My.Resources.spRefacturar
                l_Statement = l_Statement.Replace("--FoliosFacturados", FoliosFacturados)
                l_Statement = l_Statement.Replace("SPNAME", rptRefacturar)
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
            Catch ex As Exception
                Dim l_Message As String
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_Refacturar: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub

        ''' <summary>
        ''' Same selection and UNION joining as the re-invoice script, but each
        ''' SQLFacturasEmitidasTXT copy only has its "DBSerieENC" token replaced. The result goes in
        ''' at "--FacturasEmitidas".
        ''' </summary>
        Private Sub ExecuteScript_SP_FacturasEmitidasTXT()
            Try
                Dim l_Statement As String
                Dim FoliosFacturados As String = ""
                l_Statement =
               $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{spFacturasEmitidasTXT}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{spFacturasEmitidasTXT}]"
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                Dim olDao As New CLS_SerieBAL
                Dim _list As New List(Of CLS_SerieInfo)
                _list = olDao.GetSeries()

                For Each item As CLS_SerieInfo In _list
                    Dim l_InfoSQL As String = My.Resources.SQLFacturasEmitidasTXT
                    Dim ODaoBook As New eBOOK.BusinessLayer.CLS_Book
                    Dim Info As New CLS_BookInfo
                    Info = ODaoBook.GetBook(item.BookId)
                    Dim DAl As New CLS_TipoComprobanteBAL
                    If DAl.GetTipoComprobante(item.OperationType).TipoCfd = TypeCFD.Egreso Then
                        l_InfoSQL = l_InfoSQL.Replace("DBSerieENC", Info.HeaderTableName)
                        If FoliosFacturados = "" Then
                            FoliosFacturados = l_InfoSQL
                        Else
                            FoliosFacturados = String.Format("{0} UNION {1}", FoliosFacturados, l_InfoSQL)
                        End If
                    End If

                Next
                l_Statement = My.Resources.spFacturasEmitidasTXT
                l_Statement = l_Statement.Replace("--FacturasEmitidas", FoliosFacturados)
                l_Statement = l_Statement.Replace("SPNAME", spFacturasEmitidasTXT)
                SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
            Catch ex As Exception
                Dim l_Message As String
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_Refacturar: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Returns 0 without touching the database when Serie is null or empty. Otherwise it always
        ''' rebuilds the procedure first, then returns the id of an existing report of this name, or
        ''' saves a new one.
        ''' </summary>
        Public Function FacturasPublicoGeneral(Serie As String) As Integer
            Dim l_Result As Integer = 0
            If String.IsNullOrEmpty(Serie) Then
                Return l_Result
            End If
            Dim l_ReportName As String = rptFacturasPublicoGeneral
            Dim l_Description As String = "Reporte de facturas a Publico General de Recepción"
            Dim OCLS_Facturas As New CLS_BasicReportsDAL
            OCLS_Facturas.ExecuteScript_SP_FacturasPublicoGeneral(Serie)
            Dim l_SQLstatement As String
            ' The stored EXEC text has no parameters, so the report runs the procedure as built
            ' for the series given on the last rebuild.
            l_SQLstatement = String.Format("EXEC {0} ", spFacturasPublicoGeneral)

            Dim l_DAL As New eBOOK.BusinessLayer.CLS_ReportBAL
            Dim InfoReport As CLS_ReportInfo = l_DAL.GetReport(l_ReportName)
            ' An existing report with a positive Id is returned unchanged, and its description and
            ' SQL text are not refreshed.
            If Not InfoReport Is Nothing AndAlso InfoReport.Id > 0 Then
                l_Result = InfoReport.Id
            Else

                InfoReport = New CLS_ReportInfo
                With InfoReport
                    .Name = l_ReportName
                    .Description = l_Description
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    .SQLStatement = l_SQLstatement
                    ' No question list is passed because the EXEC text takes no parameters.
                    l_Result = l_DAL.Save(InfoReport, Nothing)
                    ' When the report object has a positive Id after Save, that Id replaces Save's
                    ' return value. Otherwise the return value of Save is what the caller gets.
                    If .Id > 0 Then
                        l_Result = .Id
                    End If
                End With
            End If
            Return l_Result
        End Function

        ''' <summary>
        ''' Parking counterpart of FacturasPublicoGeneral, with the same empty-input rule and
        ''' find-or-create logic, over spFacturasBoletos.
        ''' </summary>
        Public Function FacturasBoletos(Serie As String) As Integer
            Dim l_Result As Integer = 0
            If String.IsNullOrEmpty(Serie) Then
                Return l_Result
            End If
            Dim l_ReportName As String = rptFacturasBoletos
            Dim l_Description As String = "Reporte de facturas de Boletos de Estacionamiento"
            Dim OCLS_Facturas As New CLS_BasicReportsDAL
            OCLS_Facturas.ExecuteScript_SP_FacturasBoletos(Serie)
            Dim l_SQLstatement As String
            l_SQLstatement = String.Format("EXEC {0} ", spFacturasBoletos)

            Dim l_DAL As New eBOOK.BusinessLayer.CLS_ReportBAL
            Dim InfoReport As CLS_ReportInfo = l_DAL.GetReport(l_ReportName)
            If Not InfoReport Is Nothing AndAlso InfoReport.Id > 0 Then
                l_Result = InfoReport.Id
            Else

                InfoReport = New CLS_ReportInfo
                With InfoReport
                    .Name = l_ReportName
                    .Description = l_Description
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    .SQLStatement = l_SQLstatement
                    l_Result = l_DAL.Save(InfoReport, Nothing)
                    If .Id > 0 Then
                        l_Result = .Id
                    End If
                End With
            End If
            Return l_Result
        End Function

        ''' <summary>
        ''' Serie must follow the comma-and-dash format that ExecuteScript_SP_FacturasConsumos
        ''' parses. Apart from that, the empty check and find-or-create logic match the other report
        ''' functions.
        ''' </summary>
        Public Function FacturasConsumos(Serie As String) As Integer
            Dim l_Result As Integer = 0
            If String.IsNullOrEmpty(Serie) Then
                Return l_Result
            End If
            Dim l_ReportName As String = rptFacturasConsumos
            Dim l_Description As String = "Reporte de facturas de Consumos de AYB"
            Dim OCLS_Facturas As New CLS_BasicReportsDAL
            OCLS_Facturas.ExecuteScript_SP_FacturasConsumos(Serie)
            Dim l_SQLstatement As String
            l_SQLstatement = String.Format("EXEC {0} ", spFacturasConsumos)

            Dim l_DAL As New eBOOK.BusinessLayer.CLS_ReportBAL
            Dim InfoReport As CLS_ReportInfo = l_DAL.GetReport(l_ReportName)
            If Not InfoReport Is Nothing AndAlso InfoReport.Id > 0 Then
                l_Result = InfoReport.Id
            Else

                InfoReport = New CLS_ReportInfo
                With InfoReport
                    .Name = l_ReportName
                    .Description = l_Description
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    .SQLStatement = l_SQLstatement
                    l_Result = l_DAL.Save(InfoReport, Nothing)
                    If .Id > 0 Then
                        l_Result = .Id
                    End If
                End With
            End If
            Return l_Result
        End Function

        ''' <summary>
        ''' Has no input to check, so every call rebuilds the log procedure before the
        ''' find-or-create step.
        ''' </summary>
        Public Function BitacoraMovimientos() As Integer
            Dim l_Result As Integer = 0

            Dim l_ReportName As String = rptBitacoraMovimientos
            Dim l_Description As String = "Reporte de Bitacora de Movimientos"
            Dim OCLS_Facturas As New CLS_BasicReportsDAL
            OCLS_Facturas.ExecuteScript_SP_BitacoraMovimientos()
            Dim l_SQLstatement As String
            l_SQLstatement = String.Format("EXEC {0} ", spBitacoraMovimientos)

            Dim l_DAL As New eBOOK.BusinessLayer.CLS_ReportBAL
            Dim InfoReport As CLS_ReportInfo = l_DAL.GetReport(l_ReportName)
            If Not InfoReport Is Nothing AndAlso InfoReport.Id > 0 Then
                l_Result = InfoReport.Id
            Else

                InfoReport = New CLS_ReportInfo
                With InfoReport
                    .Name = l_ReportName
                    .Description = l_Description
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    .SQLStatement = l_SQLstatement
                    l_Result = l_DAL.Save(InfoReport, Nothing)
                    If .Id > 0 Then
                        l_Result = .Id
                    End If
                End With
            End If
            Return l_Result
        End Function

        Public Function ReFacturacion() As Integer
            Dim l_Result As Integer = 0

            Dim l_ReportName As String = rptRefacturar
            Dim l_Description As String = "Reporte de Facturas Emitidas"
            Dim OCLS_Facturas As New CLS_BasicReportsDAL
            OCLS_Facturas.ExecuteScript_SP_Refacturar()
            Dim l_SQLstatement As String
            l_SQLstatement = String.Format("EXEC {0} @FOLIO", rptRefacturar)

            Dim l_DAL As New eBOOK.BusinessLayer.CLS_ReportBAL
            Dim InfoReport As CLS_ReportInfo = l_DAL.GetReport(l_ReportName)
            If Not InfoReport Is Nothing AndAlso InfoReport.Id > 0 Then
                l_Result = InfoReport.Id
            Else
                InfoReport = New CLS_ReportInfo
                With InfoReport
                    .Name = l_ReportName
                    .Description = l_Description
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    .SQLStatement = l_SQLstatement

                    Dim l_Questions As New List(Of CLS_ReportQuestionInfo)
                    Dim question As CLS_ReportQuestionInfo
                    question = New CLS_ReportQuestionInfo
                    With question
                        .FilterName = "@FOLIO"
                        .FilterPrompt = "Folio"
                        .FieldType = "TEXTO"
                        .CompareOperator = "="
                    End With
                    l_Questions.Add(question)

                    l_Result = l_DAL.Save(InfoReport, l_Questions)
                    If .Id > 0 Then
                        l_Result = .Id
                    End If
                End With
            End If
            Return l_Result
        End Function

        Public Function FacturasEmitidasTXT() As Integer
            Dim l_Result As Integer = 0

            Dim l_ReportName As String = rptFacturasEmitidasTXT
            Dim l_Description As String = "Reporte de Facturas Emitidas para Importar TXT"
            Dim OCLS_Facturas As New CLS_BasicReportsDAL
            OCLS_Facturas.ExecuteScript_SP_FacturasEmitidasTXT()
            Dim l_SQLstatement As String
            l_SQLstatement = String.Format("EXEC {0} @FHAINI, @FHAFIN", spFacturasEmitidasTXT)

            Dim l_DAL As New eBOOK.BusinessLayer.CLS_ReportBAL
            Dim InfoReport As CLS_ReportInfo = l_DAL.GetReport(l_ReportName)
            If Not InfoReport Is Nothing AndAlso InfoReport.Id > 0 Then
                l_Result = InfoReport.Id
            Else
                InfoReport = New CLS_ReportInfo
                With InfoReport
                    .Name = l_ReportName
                    .Description = l_Description
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    .SQLStatement = l_SQLstatement

                    Dim l_Questions As New List(Of CLS_ReportQuestionInfo)
                    Dim question As CLS_ReportQuestionInfo
                    question = New CLS_ReportQuestionInfo
                    With question
                        .FilterName = "@FHAINI"
                        .FilterPrompt = "Fecha Inicial"
                        .FieldType = "FECHA"
                        .CompareOperator = "="
                    End With
                    l_Questions.Add(question)
                    question = New CLS_ReportQuestionInfo
                    With question
                        .FilterName = "@FHAFIN"
                        .FilterPrompt = "Fecha Final"
                        .FieldType = "FECHA"
                        .CompareOperator = "="
                    End With
                    l_Questions.Add(question)
                    l_Result = l_DAL.Save(InfoReport, l_Questions)
                    If .Id > 0 Then
                        l_Result = .Id
                    End If
                End With
            End If
            Return l_Result
        End Function

        ''' <summary>
        ''' The three comma-separated arguments are parallel lists. Entry i gives a source document
        ''' number, its book id and a detail id, where 0 means the whole document. l_BookId and
        ''' l_IdDetalle need at least as many entries as l_Num_Doc. The function returns the new
        ''' operation's number from Save, or 0 when the cancel check blocks it.
        ''' </summary>
        Public Function GeneraRefactura(l_Num_Doc As String, l_BookId As String, l_IdDetalle As String, Optional l_Cancel As Boolean = False) As Integer
            Try
                ' With l_Cancel, every listed document is read from the header table named after
                ' the first book id only. For example, books "12,15" with docs "101,205" give
                ' "select * from dbENC12 where num_doc in (101,205) and num_doc > 0". Each value
                ' is converted with CInt, so a non-numeric one throws.
                If l_Cancel Then
                    Dim l_InfoComprobante As New CLS_ComprobanteInfo
                    Dim OBalCfd As New CLS_ComprobanteBAL
                    Dim l_QRYHeader = String.Format("select * from dbENC{0} where {1} in ({2}) and {1} > 0", CInt(l_BookId.Split(",")(0)), "num_doc", String.Join(",", l_Num_Doc.Split(",").Select(Function(d) CInt(d))))
                    Dim l_DtCFDI As DataTable = SqlHelper.ExecuteDatatable(l_QRYHeader, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                    For Each l_RowCFDI As DataRow In l_DtCFDI.Rows
                        l_InfoComprobante = OBalCfd.GetComprobanteByBookIdNum_Doc(l_RowCFDI.Item("Comprobanteid"), l_RowCFDI.Item("ComprobanteBookid"))
                        ' Asks for the CFDI status using issuer RFC, receiver RFC, total and UUID.
                        ' A Nothing status lets that row pass.
                        Dim l_InfoStatus = CLS_ComprobanteBAL.GetCfdiStatus(l_InfoComprobante.EmisorRFC, l_InfoComprobante.ReceptorRfc, l_InfoComprobante.Total, l_InfoComprobante.UUID)
                        ' The status text is compared with the enum member's name. The first
                        ' non-cancelable document shows a modal message box and returns 0 before
                        ' anything is written.
                        If Not l_InfoStatus Is Nothing AndAlso l_InfoStatus.EsCancelable = CLS_ComprobanteInfo.eEsCancelable.NoSeCancela.ToString Then
                            MessageBox.Show("La Factura no se puede Refacturar ya que es un CFDI no Cancelable.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return 0
                        End If
                    Next

                End If


                Dim ArrNum_Doc() As String = l_Num_Doc.Split(",")
                Dim ArrBookId() As String = l_BookId.Split(",")
                Dim ArrIdDetalle() As String = l_IdDetalle.Split(",")

                Dim OBalConfig As New Satelites.Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
                Dim oInfoConfig As Satelites.Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo
                ' The general configuration supplies Serie, SerieBoletos and IVA, which are used
                ' when rewriting "VENTA" lines and when summing header IVA below.
                oInfoConfig = OBalConfig.LoadGeneralConfiguracion()


                Dim ODaoBook As New eBOOK.BusinessLayer.CLS_Book
                Dim Info As New Satelites.Facturak.CLS_SerieInfo
                Dim OBalSerie As New Satelites.Facturak.BusinessLayer.CLS_SerieBAL With {
                    .ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                    }
                Dim BalOperacion As New Satelites.Facturak.CLS_OperacionBAL
                Dim InfoOperacion As New Satelites.Facturak.CLS_OperacionInfo
                Dim dtTemp As New DataTable
                Dim l_Qry As String
                Dim l_UpdDet As String = ""
                Dim NoOrden As String = ""
                Dim OInfoBook As New eBOOK.EntityObjects.CLS_BookInfo
                Dim Info2 As eBOOK.EntityObjects.CLS_BookInfo = Nothing
                ' The "eProduct" book serves as the product catalogue. Its header table provides
                ' line descriptions and the desglozaiva and GeneraISH flags read by the final
                ' update.
                OInfoBook = ODaoBook.GetBook("eProduct")
                For i = 0 To ArrNum_Doc.Count - 1
                    ' These String-to-Integer assignments convert implicitly, so a non-numeric
                    ' entry throws and is wrapped by the Catch.
                    Dim l_DocNum As Integer = ArrNum_Doc(i)
                    Dim l_BookId2 As Integer = ArrBookId(i)
                    Dim l_IdDet As Integer = ArrIdDetalle(i)
                    Info2 = ODaoBook.GetBook(l_BookId2)

                    ' Reads the order number of each source document. It is prefixed with "X" in
                    ' the header update and is the default group label for multi-document lines.
                    l_Qry = String.Format("Select isnull(nodeorden,'') from {0} where num_doc = {1}", Info2.HeaderTableName, l_DocNum.ToString)
                    NoOrden = SqlHelper.ExecuteScalar(l_Qry, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                    ' Only the first source sets up the new operation. It reads that document's
                    ' header row (Rows(0) throws if none exists), finds its series, and clones the
                    ' stored operation as the base.
                    If i = 0 Then
                        l_Qry = String.Format("Select  * From {0} where num_doc = {1}", Info2.HeaderTableName, l_DocNum.ToString)
                        dtTemp = SqlHelper.ExecuteDatatable(l_Qry, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                        Dim Serie = dtTemp.Rows(0).Item("FolioSerie")
                        Info = OBalSerie.GetSeriesBySerie(Serie)

                        InfoOperacion.Serie = Info
                        InfoOperacion.FolioSerie = dtTemp.Rows(0).Item("FolioSerie")
                        InfoOperacion.FolioNumber = dtTemp.Rows(0).Item("FolioNumber")

                        InfoOperacion = BalOperacion.GetOperacionByComprobante(Info, l_BookId2, l_DocNum)

                        InfoOperacion.Serie = Info
                        ' Resetting Id to 0 and FolioNumber to 0, together with IsGenerated =
                        ' False, makes the later Save produce a new operation rather than change
                        ' the source.
                        InfoOperacion.Id = 0

                        ' "PESOS" in any letter case becomes "MXN" with parity 1. Other currencies
                        ' keep the values copied from the source operation.
                        If InfoOperacion.Moneda.ToUpper = "PESOS" Then
                            InfoOperacion.Moneda = "MXN"
                            InfoOperacion.Paridad = 1
                        End If

                        InfoOperacion.FolioNumber = 0
                        InfoOperacion.IsGenerated = False
                        ' With a single document and a detail id of 0, the source number is stored
                        ' negated (101 becomes -101). With a single document and a nonzero detail
                        ' id, it stays 101.
                        InfoOperacion.ExtraNumerico8 = If(l_IdDetalle = 0 And ArrNum_Doc.Count = 1, l_DocNum * -1, l_DocNum)
                        InfoOperacion.FormaPago = "01"
                        InfoOperacion.MetodoPago = "PUE"

                        ' These totals are zeroed because the detail loop below adds to them for
                        ' every row of every source.
                        InfoOperacion.ISHImporte = 0
                        InfoOperacion.TotalIva = 0
                        InfoOperacion.ExtraNumerico1 = 0
                        InfoOperacion.Subtotal = 0
                        InfoOperacion.ExtraNumerico9 = Info.BookId

                        ' Detail lines copied from the source operation are dropped, and lines are
                        ' rebuilt only from the rows read below.
                        InfoOperacion.Detalle.Clear()
                        ' The SAT period comes from the current clock, with the month padded to
                        ' two digits, for example "03".
                        InfoOperacion.MesesSAT = System.DateTime.Now.Month.ToString("00")
                        InfoOperacion.AnioSAT = System.DateTime.Now.Year.ToString()
                        ' These receiver and export values are fixed and overwrite whatever the
                        ' source operation held.
                        InfoOperacion.Receptor.RegimenFiscalReceptor = "616"
                        InfoOperacion.ExportacionSAT = "01"
                        InfoOperacion.Observaciones9 = "RFacturacion"
                        InfoOperacion.Receptor.UsoCFDI = "G03"
                        Dim BalSucursal = New Satelites.Facturak.BusinessLayer.CLS_SucursalBAL
                        Dim ListaSurcursales As List(Of Satelites.Facturak.CLS_SurcursalInfo) = BalSucursal.GetSucursales()

                        ' The first branch returned becomes ExpedidoEn. With none, the value
                        ' copied from the source operation stays.
                        If ListaSurcursales.Count > 0 Then
                            InfoOperacion.ExpedidoEn = ListaSurcursales(0)
                        End If

                    End If


                    ' NoLote is reset per source. A value of 0 means the detail lines of this
                    ' source leave ExtraNumerico10 unset.
                    Dim NoLote As Double = 0

                    Dim dtDetalle = New DataTable
                    ' A detail id of 0 takes every detail row of the document. Any other value
                    ' takes only the row with that IdDet.
                    If l_IdDet = 0 Then

                        l_Qry = String.Format("Select * from {0} where num_doc = {1}", Info2.DetailTableName, l_DocNum.ToString)
                        dtDetalle = SqlHelper.ExecuteDatatable(l_Qry, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                        ' Each new UPDATE is placed after the text built so far, so the batch
                        ' grows over all sources. "#DOC#" waits for the new number from Save.
                        ' NoOrden "A1" gives NoControl and NoDeOrden 'XA1', with quotes doubled.
                        l_UpdDet = String.Format("{3} Update {0} set extranumerico7 = {1}, NoControl = '{4}', NoDeOrden = '{4}' where num_doc = {2}", Info2.HeaderTableName, "#DOC#", l_DocNum, l_UpdDet, $"X{NoOrden}".Replace("'", "''"))
                        ' In whole-document mode, the lot comes from the base operation's
                        ' ExtraNumerico10.
                        NoLote = InfoOperacion.ExtraNumerico10
                    Else

                        l_Qry = String.Format("Select * from {0} where IdDet = {1}", Info2.DetailTableName, l_IdDet.ToString)
                        dtDetalle = SqlHelper.ExecuteDatatable(l_Qry, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                        ' Marks the single detail row. DET7 gets the new number and DET10 gets
                        ' "99" before its old value, so 123 becomes '99123'. Rows(0) throws if the
                        ' IdDet was not found.
                        l_UpdDet = String.Format("{3} Update {0} set extranumericoDET7 = {1}, extranumericoDET10 = '{4}' where IdDet = {2}", Info2.DetailTableName, "#DOC#", l_IdDet, l_UpdDet, $"99{dtDetalle.Rows(0).Item("ExtraNumericoDET10")}")
                        ' For a single source, the row's DET10 value becomes the operation's order
                        ' and control numbers. With several sources, it becomes this source's lot
                        ' and order label, stamped on each of its lines.
                        If ArrNum_Doc.Count = 1 Then
                            InfoOperacion.NumeroOrden = dtDetalle.Rows(0).Item("ExtraNumericoDET10")
                            InfoOperacion.NumeroControl = dtDetalle.Rows(0).Item("ExtraNumericoDET10")
                        Else
                            NoLote = dtDetalle.Rows(0).Item("ExtraNumericoDET10")
                            NoOrden = dtDetalle.Rows(0).Item("ExtraNumericoDET10").ToString
                        End If

                    End If

                    'variables por llena del detalle
                    For x = 0 To dtDetalle.Rows.Count - 1
                        'detalle pc
                        Dim OInfoOperacionDet As Satelites.Facturak.CLS_OperacionDetalleInfo
                        ' One operation line is built per source row. Quantity is fixed at 1 while
                        ' ValorUnitario and Importe are copied from the row as they are.
                        OInfoOperacionDet = New Satelites.Facturak.CLS_OperacionDetalleInfo
                        If NoLote <> 0 Then OInfoOperacionDet.ExtraNumerico10 = NoLote
                        ' Uses claveproducto, else Codigo, else "". IIf evaluates every argument,
                        ' so both columns must exist in the detail table even when the first is
                        ' not null.
                        OInfoOperacionDet.Codigo = IIf(IsDBNull(dtDetalle.Rows(x).Item("claveproducto")), IIf(IsDBNull(dtDetalle.Rows(x).Item("Codigo")), "", dtDetalle.Rows(x).Item("Codigo")), dtDetalle.Rows(x).Item("claveproducto"))
                        OInfoOperacionDet.Identificacion = IIf(IsDBNull(dtDetalle.Rows(x).Item("claveproducto")), IIf(IsDBNull(dtDetalle.Rows(x).Item("Codigo")), "", dtDetalle.Rows(x).Item("Codigo")), dtDetalle.Rows(x).Item("claveproducto"))
                        OInfoOperacionDet.Cantidad = 1
                        OInfoOperacionDet.Descripcion = IIf(IsDBNull(dtDetalle.Rows(x).Item("Descripcion")), "", dtDetalle.Rows(x).Item("Descripcion"))
                        OInfoOperacionDet.ValorUnitario = IIf(IsDBNull(dtDetalle.Rows(x).Item("ValorUnitario")), 0, dtDetalle.Rows(x).Item("ValorUnitario"))
                        OInfoOperacionDet.Importe = IIf(IsDBNull(dtDetalle.Rows(x).Item("Importe")), 0, dtDetalle.Rows(x).Item("Importe"))

                        'agregar la propiedad
                        OInfoOperacionDet.ExtraNumerico2 = 0 'Complemento de pago
                        OInfoOperacionDet.ExtraNumerico3 = 0 'NC
                        ' Line IVA is Importe times TasaIva over 100. For example, Importe 100
                        ' with TasaIva 16 gives 16.
                        OInfoOperacionDet.ExtraNumerico4 = OInfoOperacionDet.Importe * (InfoOperacion.TasaIva / 100)
                        ' With several sources, each description becomes the order label plus the
                        ' catalogue help description for the code, for example "A1 - Cena".
                        ' Because " - " is always present, the "VENTA" test below then never
                        ' matches.
                        If ArrNum_Doc.Count > 1 Then
                            l_Qry = String.Format("select top(1) isnull(Descripcion,'') from {0} where clave = '{1}' and ayuda = 1", OInfoBook.HeaderTableName, OInfoOperacionDet.Codigo.Replace("'", "''"))
                            Dim Observacion As String = SqlHelper.ExecuteScalar(l_Qry, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                            OInfoOperacionDet.Observaciones8 = NoOrden
                            OInfoOperacionDet.Descripcion = String.Format("{0} - {1}", OInfoOperacionDet.Observaciones8, Observacion)
                        End If
                        ' A "VENTA" line (any letter case) is renamed by series. The configured
                        ' Serie gives HAB, SerieBoletos gives EST, and any other series gives ALI.
                        ' The row's ClaveProdServ and ClaveUnidad are cleared so the IsDBNull
                        ' tests below take the catalogue values.
                        If OInfoOperacionDet.Descripcion.ToUpper = "VENTA" Then
                            If InfoOperacion.Serie.Serie = oInfoConfig.Serie Then
                                OInfoOperacionDet.Descripcion = String.Format("HABITACION - {0}", OInfoOperacionDet.Codigo.ToString)
                                OInfoOperacionDet.Codigo = "HAB"
                                OInfoOperacionDet.Identificacion = "HAB"
                                dtDetalle.Rows(x).Item("ClaveProdServ") = Nothing
                                dtDetalle.Rows(x).Item("ClaveUnidad") = Nothing
                            ElseIf InfoOperacion.Serie.Serie = oInfoConfig.SerieBoletos Then
                                OInfoOperacionDet.Descripcion = String.Format("ESTACIONAMIENTO - {0}", OInfoOperacionDet.Codigo.ToString)
                                OInfoOperacionDet.Codigo = "EST"
                                OInfoOperacionDet.Identificacion = "EST"
                                dtDetalle.Rows(x).Item("ClaveProdServ") = Nothing
                                dtDetalle.Rows(x).Item("ClaveUnidad") = Nothing
                            Else
                                OInfoOperacionDet.Descripcion = String.Format("CONSUMO - {0}", OInfoOperacionDet.Codigo.ToString)
                                OInfoOperacionDet.Codigo = "ALI"
                                OInfoOperacionDet.Identificacion = "ALI"
                                dtDetalle.Rows(x).Item("ClaveProdServ") = Nothing
                                dtDetalle.Rows(x).Item("ClaveUnidad") = Nothing
                            End If
                        End If

                        Dim oDaoproduct As New eBOOK.DataLayer.DefaultBooks.CLS_ProductDAO
                        Dim ofiltro As New eBOOK.EntityObjects.DefaultBooks.CLS_ProductInfo
                        ofiltro.Code = OInfoOperacionDet.Codigo
                        ' Looks up the product catalogue by the final code, so a line renamed to
                        ' HAB, EST or ALI gets that product's keys.
                        Dim listProducto As List(Of eBOOK.EntityObjects.DefaultBooks.CLS_ProductInfo) = oDaoproduct.FindBy(ofiltro)

                        Dim ClaveProd As String = ""
                        Dim ClaveUnidad As String = ""
                        If Not IsNothing(listProducto) Then
                            ClaveProd = listProducto(0).ClaveProdServ
                            ClaveUnidad = listProducto(0).ClaveUnidad
                        End If
                        ' A non-null value in the source row wins, trimmed. Otherwise the
                        ' catalogue value is used, or "" when no product list was returned.
                        OInfoOperacionDet.ClaveProdServ = IIf(Not IsDBNull(dtDetalle.Rows(x).Item("ClaveProdServ")), dtDetalle.Rows(x).Item("ClaveProdServ").ToString.Trim, ClaveProd)
                        OInfoOperacionDet.ClaveUnidad = IIf(Not IsDBNull(dtDetalle.Rows(x).Item("ClaveUnidad")), dtDetalle.Rows(x).Item("ClaveUnidad").ToString.Trim, ClaveUnidad)
                        Dim ADaoUnidades As Satelites.Facturak.Business.CLS_CFDIClaveUnidadBAL
                        ADaoUnidades = New Satelites.Facturak.Business.CLS_CFDIClaveUnidadBAL
                        Dim Nombre As String = ""
                        ' The unit name is looked up only for a non-empty ClaveUnidad, and "NO
                        ' APLICA" is used when no name results.
                        If Not String.IsNullOrEmpty(OInfoOperacionDet.ClaveUnidad) Then
                            Nombre = ADaoUnidades.GetNombre(OInfoOperacionDet.ClaveUnidad)
                        End If
                        OInfoOperacionDet.Unidades = IIf(Not String.IsNullOrEmpty(Nombre), Nombre, "NO APLICA")
                        OInfoOperacionDet.IvaPorciento = InfoOperacion.TasaIva
                        OInfoOperacionDet.IvaImporte = OInfoOperacionDet.Importe * (InfoOperacion.TasaIva / 100)

                        InfoOperacion.Detalle.Add(OInfoOperacionDet)
                        ' ObjetoImp is "01" by default and becomes "02" once the line carries
                        ' positive IVA.
                        OInfoOperacionDet.ObjetoImp = "01"
                        If OInfoOperacionDet.IvaImporte > 0 Then OInfoOperacionDet.ObjetoImp = "02"
                        ' Header totals add up row by row. ISH comes from DET3, IVA is
                        ' ValorUnitario times the configured IVA rather than TasaIva,
                        ' ExtraNumerico1 comes from DET2, and Subtotal comes from ValorUnitario.
                        ' For example, ValorUnitario 200 at IVA 16 adds 32 and 200.
                        InfoOperacion.ISHImporte += IIf(IsDBNull(dtDetalle.Rows(x).Item("ExtraNumericoDET3")), 0, dtDetalle.Rows(x).Item("ExtraNumericoDET3"))
                        InfoOperacion.TotalIva += IIf(IsDBNull(dtDetalle.Rows(x).Item("ValorUnitario")), 0, dtDetalle.Rows(x).Item("ValorUnitario")) * (oInfoConfig.IVA / 100)
                        InfoOperacion.ExtraNumerico1 += IIf(IsDBNull(dtDetalle.Rows(x).Item("ExtraNumericoDET2")), 0, dtDetalle.Rows(x).Item("ExtraNumericoDET2"))
                        InfoOperacion.Subtotal += IIf(IsDBNull(dtDetalle.Rows(x).Item("ValorUnitario")), 0, dtDetalle.Rows(x).Item("ValorUnitario"))
                    Next
                    dtDetalle = Nothing
                Next

                Dim l_Aho As Date = Now
                ' A multi-source operation gets one group label: "Grupo", then four-digit year,
                ' two-digit month, day, hour, minute and second, then the first source's series
                ' code.
                If ArrNum_Doc.Count > 1 Then
                    InfoOperacion.NumeroOrden = $"Grupo{l_Aho.Year.ToString("0000")}{l_Aho.Month.ToString("00")}{l_Aho.Day.ToString("00")}{l_Aho.Hour.ToString("00")}{l_Aho.Minute.ToString("00")}{l_Aho.Second.ToString("00")}{Info.Serie}"
                    InfoOperacion.NumeroControl = $"Grupo{l_Aho.Year.ToString("0000")}{l_Aho.Month.ToString("00")}{l_Aho.Day.ToString("00")}{l_Aho.Hour.ToString("00")}{l_Aho.Minute.ToString("00")}{l_Aho.Second.ToString("00")}{Info.Serie}"
                End If


                ' For example, TotalIva 32, Subtotal 200, ISH 6 and ExtraNumerico1 0 give
                ' TotalImporte 238.
                InfoOperacion.TotalImporte = InfoOperacion.TotalIva + InfoOperacion.Subtotal + InfoOperacion.ISHImporte + InfoOperacion.ExtraNumerico1
                Dim BalC As New Satelites.Facturak.CLS_OperacionBAL
                ' Save's return value is the new operation's number. It is the num_doc in the next
                ' update and the value substituted for "#DOC#".
                Dim l_ret As Integer = BalC.Save(InfoOperacion)

                ' Updates the detail rows of the new number in the detail table of the last
                ' source's book. Codes whose catalogue desglozaiva is 1 get ValorConIVA equal to
                ' ValorUnitario times 1 plus the rate, for example 1.16 at 16. Others get
                ' ValorUnitario times 1. DesglozaIVA and GeneraISH are copied from the same
                ' catalogue entry.
                l_Qry = String.Format("update {0} set  ValorConIVA = ValorUnitario * case when (select top(1) isnull(desglozaiva,0) from {3} where clave = codigo and ayuda = 1 ) = 1 then {1} else 1 end, DesglozaIVA = (select top(1) isnull(desglozaiva,0) from {3} where clave = codigo and ayuda = 1 ), GeneraISH = (select top(1) isnull(GeneraISH,0) from {3} where clave = codigo and ayuda = 1 ) where num_doc = {2}",
                                 Info2.DetailTableName, (1 + (InfoOperacion.TasaIva / 100)).ToString, l_ret.ToString, OInfoBook.HeaderTableName)
                SqlHelper.ExecuteNonQuery(l_Qry, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                ' Replaces every "#DOC#" with the new number, for example 5001. The accumulated
                ' header and detail updates then run as one batch. Split always returns at least
                ' one entry, so the batch is never empty.
                l_UpdDet = l_UpdDet.Replace("#DOC#", l_ret.ToString)

                SqlHelper.ExecuteNonQuery(l_UpdDet, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                Return l_ret
            Catch ex As Exception
                Dim l_Message As String
                l_Message = $"CLS_BasicReportsDAL.GeneraRefactura: {ex.Message}"
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Function

        ''' <summary>
        ''' For every series, with no voucher-type filter, drops and recreates a trigger named
        ''' "GranTotal" plus the book Id, for example "GranTotal7" for book 7. The
        ''' spTriggersGranTotal template gets the book's header table at "DBENC" and the name at
        ''' "NAMETRIGGER".
        ''' </summary>
        Public Sub CreateTrigges()
            Try
                Dim l_Statement As String
                Dim olDao As New CLS_SerieBAL
                Dim _list As New List(Of CLS_SerieInfo)
                _list = olDao.GetSeries()



                For Each item As CLS_SerieInfo In _list
                    Dim l_InfoSQL As String = My.Resources.spTriggersGranTotal
                    Dim ODaoBook As New eBOOK.BusinessLayer.CLS_Book
                    Dim Info As New CLS_BookInfo
                    Info = ODaoBook.GetBook(item.BookId)
                    Dim DAl As New CLS_TipoComprobanteBAL
                    Dim l_NameTrigger As String = $"GranTotal{Info.Id.ToString }"

                    ' Series that share a book produce the same trigger name, so that trigger is
                    ' dropped and recreated once per such series.
                    l_Statement = $"IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{l_NameTrigger}]') AND type in (N'TR')) DROP TRIGGER [dbo].[{l_NameTrigger}]"
                    SQLDisconectedSchema.ExecuteNonQuery(l_Statement, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)
                    l_InfoSQL = l_InfoSQL.Replace("DBENC", Info.HeaderTableName)
                    l_InfoSQL = l_InfoSQL.Replace("NAMETRIGGER", l_NameTrigger)
                    SQLDisconectedSchema.ExecuteNonQuery(l_InfoSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, _Timeout)

                Next
            Catch ex As Exception
                Dim l_Message As String
                l_Message = String.Format("CLS_BasicReportsDAL.ExecuteScript_SP_Refacturar: {0}", ex.Message)
                Console.WriteLine(l_Message)
                Throw New Exception(l_Message)
            End Try
        End Sub
    End Class


End Namespace
