' Decides whether an exported folio XML file has already been invoiced or pre-invoiced, and loads
' a series record by its name. IsFacturadoAsync and IsPrefacturaAsync run the same steps: read the
' file into a DataSet, build an order key from the header's confirmation number and room id, and
' choose the series based on whether any transaction is a direct bill. They then run a report (66
' or 67) with the series, the key and the folio taken from the file name. On any failure both move
' the file to the error folder under the output directory, log the message and rethrow.
' GetSeriesBySerieAsync maps the first matching series row to a CLS_SerieInfo.
Imports System.Data.OleDb
Imports Newtonsoft.Json

Imports eFacturasCore.Common
Imports eFacturasCore.Common.Interfaces
Imports eFacturasCore
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataLayer
Imports LORVAVEX.PROCNASA.EntityObjects

Namespace BusinessLayer
Partial Public Class CLS_BoletosBAL
    Implements IBoletosInterfase

    ''' <summary>
    ''' Returns True when the report counts at least one invoice for this series, order key and
    ''' folio. Returns False for a missing or empty file, or for one that yields no tables.
    ''' </summary>
    Public Async Function IsFacturadoAsync(FileInfo As IO.FileInfo, RenvovikOnQConfigInfo As CLS_GalbedexOnQInfo) As Task(Of Boolean)
        Dim DT_Header As DataTable = Nothing
        Dim DT_Folio As DataTable = Nothing

        ' The folio is the sixth underscore-separated part of the file name, so
        ' "H_A_B_C_D_100_x.xml" gives "100". A name with fewer than six parts fails at
        ' nameSplit(5), which is inside the Try, so it goes through the Catch path.
        Dim nameSplit As String() = FileInfo.Name.Split("_"c)

        Try
            If FileInfo IsNot Nothing AndAlso FileInfo.Length > 0 Then
                Dim ds As New DataSet

                ' InferTypedSchema gives the columns types inferred from the data instead of plain
                ' strings.
                ds.ReadXml(FileInfo.FullName, XmlReadMode.InferTypedSchema)
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    ' Both tables are needed; a missing one leaves its variable Nothing, and the
                    ' next access throws into the Catch path.
                    DT_Header = ds.Tables("EFACTURA_HEADER")
                    DT_Folio = ds.Tables("TRANS")

                    Dim confirmationNumber As String = ""
                    If DT_Header.Columns.Contains("confirmation_num") Then
                        ' Only the first header row is read. The key is the confirmation number, a
                        ' literal "0", then the room id, so "12345" with room "7" gives "1234507".
                        ' Without a confirmation_num column the key stays empty.
                        confirmationNumber = DT_Header.Rows(0).Item("confirmation_num").ToString.Trim & "0" & DT_Header.Rows(0).Item("room_id").ToString.Trim
                    End If

                    'Obtenemos la serie para la facturacion de CXC
                    Dim IsCXC As Boolean = False
                    ' A single DIRECT BILL row anywhere in the folio is enough to switch to the
                    ' CXC series.
                    For Each row As DataRow In DT_Folio.Rows
                        If row.Item("trans_desc").ToString.Trim = "DIRECT BILL" Then
                            IsCXC = True
                        End If
                    Next

                    'Obtenemos la serie a facturar
                    Dim serieStr As String
                    If IsCXC Then
                        ' Direct-bill folios are looked up under SerieCXC (Serie when it is
                        ' empty) and all others under Serie.
                        serieStr = String.Format("{0}", IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.SerieCXC), RenvovikOnQConfigInfo.SerieCXC, IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.Serie), RenvovikOnQConfigInfo.Serie, "")))
                    Else
                        serieStr = String.Format("{0}", IIf(Not IsDBNull(RenvovikOnQConfigInfo.Serie.ToString), RenvovikOnQConfigInfo.Serie.ToString, ""))
                    End If

                    'Aqui validamos si esta previamente facturado
                    Dim parameters As List(Of Hashtable) = New List(Of Hashtable)
                    ' Each parameter is a Hashtable with "name" and "value" keys, added to the
                    ' list in the order @SERIE, @NODEORDEN, @FOLIO.
                    Dim hshParameter0 As New Hashtable
                    Dim hshParameter1 As New Hashtable
                    Dim hshParameter2 As New Hashtable

                    hshParameter0.Add("name", "@SERIE")
                    hshParameter0.Add("value", serieStr)

                    hshParameter1.Add("name", "@NODEORDEN")
                    hshParameter1.Add("value", confirmationNumber)

                    hshParameter2.Add("name", "@FOLIO")
                    hshParameter2.Add("value", nameSplit(5))

                    parameters.Add(hshParameter0)
                    parameters.Add(hshParameter1)
                    parameters.Add(hshParameter2)
                    Dim response = Await BE.ExecReportAsync(66, parameters, True)
                    ' The first row's ISFACTURADO column holds a count; any value above zero means
                    ' the folio is already invoiced.
                    Dim facturadoCount As Integer = Convert.ToInt32(response(0)("ISFACTURADO").ToString)

                    Return facturadoCount > 0
                End If
            End If
            Return False
        Catch ex As Exception
            Dim coreEx As Exception = ex
            ' The message includes the file name, so the bitácora and event log entries identify
            ' which import failed.
            Dim msgInfo As String = String.Format("ErrorImportacion: {0}: {1}", FileInfo.Name, coreEx.Message)

            coreEx = New CoreException(coreEx.Message, msgInfo)

            ' Before anything is logged, the file is moved into an "error" subfolder of the output
            ' directory.
            CoreException.CoreException_MoverArchivosImportacion_AError(FileInfo.Name, String.Format("{0}\error", mod_path_(RenvovikOnQConfigInfo.DirectorioDeSalida)))

            'Colocamos el mensaje
            MOD_Interfase.SetNewMensaje("SourceError", LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, True, False)
            Dim _bitacora As New CLS_Bitacora
            _bitacora.PushBitacora(gUsuario.ID, CLS_BitacoraInfo.eType.EstadoCuenta, msgInfo)
            CLS_EventLog.WriteToEventLog(msgInfo, "InterfazXMLOnQ", EventLogEntryType.Information, "Application")

            ' Callers receive a plain Exception carrying only the original message; the
            ' CoreException built above is not thrown.
            Throw New Exception(coreEx.Message)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same flow as IsFacturadoAsync, but runs report 67 and reads ISPREFACTURA.
    ''' Returns True when the folio already has a pre-invoice.
    ''' </summary>
    Public Async Function IsPrefacturaAsync(FileInfo As IO.FileInfo, RenvovikOnQConfigInfo As CLS_GalbedexOnQInfo) As Task(Of Boolean)
        Dim DT_Header As DataTable = Nothing
        Dim DT_Folio As DataTable = Nothing

        Dim nameSplit As String() = FileInfo.Name.Split("_"c)

        Try
            If FileInfo IsNot Nothing AndAlso FileInfo.Length > 0 Then
                Dim ds As New DataSet

                ds.ReadXml(FileInfo.FullName, XmlReadMode.InferTypedSchema)
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    DT_Header = ds.Tables("EFACTURA_HEADER")
                    DT_Folio = ds.Tables("TRANS")

                    Dim confirmationNumber As String = ""
                    If DT_Header.Columns.Contains("confirmation_num") Then
                        confirmationNumber = DT_Header.Rows(0).Item("confirmation_num").ToString.Trim & "0" & DT_Header.Rows(0).Item("room_id").ToString.Trim
                    End If

                    'Obtenemos la serie para la facturacion de CXC
                    Dim IsCXC As Boolean = False
                    For Each row As DataRow In DT_Folio.Rows
                        If row.Item("trans_desc").ToString.Trim = "DIRECT BILL" Then
                            IsCXC = True
                        End If
                    Next

                    'Obtenemos la serie a facturar
                    Dim serieStr As String
                    If IsCXC Then
                        ' Chooses the series the same way as IsFacturadoAsync, assigned directly
                        ' instead of through String.Format.
                        serieStr = IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.SerieCXC), RenvovikOnQConfigInfo.SerieCXC, IIf(Not String.IsNullOrEmpty(RenvovikOnQConfigInfo.Serie), RenvovikOnQConfigInfo.Serie, ""))
                    Else
                        serieStr = IIf(Not IsDBNull(RenvovikOnQConfigInfo.Serie.ToString), RenvovikOnQConfigInfo.Serie.ToString, "")
                    End If

                    'Aqui validamos si esta previamente prefacturado
                    Dim parameters As List(Of Hashtable) = New List(Of Hashtable)
                    Dim hshParameter0 As New Hashtable
                    Dim hshParameter1 As New Hashtable
                    Dim hshParameter2 As New Hashtable

                    hshParameter0.Add("name", "@SERIE")
                    hshParameter0.Add("value", serieStr)

                    hshParameter1.Add("name", "@NODEORDEN")
                    hshParameter1.Add("value", confirmationNumber)

                    hshParameter2.Add("name", "@FOLIO")
                    hshParameter2.Add("value", nameSplit(5))

                    parameters.Add(hshParameter0)
                    parameters.Add(hshParameter1)
                    parameters.Add(hshParameter2)
                    Dim response = Await BE.ExecReportAsync(67, parameters, True)
                    ' Any count above zero means a pre-invoice already exists for this series, key
                    ' and folio.
                    Dim prefacturaCount As Integer = Convert.ToInt32(response(0)("ISPREFACTURA").ToString)

                    Return prefacturaCount > 0
                End If
            End If
            Return False
        Catch ex As Exception
            Dim coreEx As Exception = ex
            Dim msgInfo As String = String.Format("ErrorImportacion: {0}: {1}", FileInfo.Name, coreEx.Message)

            coreEx = New CoreException(coreEx.Message, msgInfo)

            CoreException.CoreException_MoverArchivosImportacion_AError(FileInfo.Name, String.Format("{0}\error", mod_path_(RenvovikOnQConfigInfo.DirectorioDeSalida)))

            'Colocamos el mensaje
            MOD_Interfase.SetNewMensaje("SourceError", LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, False, True)
            Dim _bitacora As New CLS_Bitacora
            _bitacora.PushBitacora(gUsuario.ID, CLS_BitacoraInfo.eType.EstadoCuenta, msgInfo)
            CLS_EventLog.WriteToEventLog(msgInfo, "InterfazXMLOnQ", EventLogEntryType.Information, "Application")

            Throw New Exception(coreEx.Message)
        End Try

    End Function

    ''' <summary>
    ''' Obtiene el objeto Serie 
    ''' </summary>
    ''' <param name="serieStr">Serie a validar</param> 
    Public Async Function GetSeriesBySerieAsync(serieStr As String) As Task(Of CLS_SerieInfo)
        Try
            Dim serieInfo As New CLS_SerieInfo()

            ' First finds the book whose des_bloq equals CLS_SerieDAO.BookName, then uses the
            ' first match's cve_bloq to query that book's rows.
            Dim response = Await BE.GetBooksAsync(String.Format("des_bloq = '{0}'", CLS_SerieDAO.BookName))
            Dim dataTable = JsonConvert.DeserializeObject(Of DataTable)(response.ToString())

            ' Single quotes in the series are doubled, so A'B is searched as 'A''B' in the filter.
            ' A Nothing series is searched as an empty string.
            response = Await BE.GetBookRowsAsync(dataTable.Rows(0)("cve_bloq"), String.Format("Series = '{0}'", If(serieStr, "").Replace("'", "''")))
            Dim bookId As Decimal = If(response.Count > 0, Convert.ToDecimal(response(0)("BookId").ToString()), 0)

            Dim dtSerie As DataTable = JsonConvert.DeserializeObject(Of DataTable)(response.ToString())


            ' When no row matches, the returned object keeps its constructor defaults.
            If dtSerie.Rows.Count > 0 Then
                Dim dr As DataRow = dtSerie.Rows(0)

                With serieInfo
                    ' DBNull columns get defaults: Id, Active, BookId and IsRetencion become 0,
                    ' OperationType and NextFolio become 1, Rfc, Serie and TimbraFactura become
                    ' "", and OmitirFactura becomes True.
                    .Id = IIf(Not IsDBNull(dr("num_doc")), dr("num_doc"), 0)
                    .Rfc = IIf(Not IsDBNull(dr("rfc")), dr("rfc"), "")
                    .OperationType = IIf(Not IsDBNull(dr("operationtype")), dr("operationtype"), 1)
                    .Serie = IIf(Not IsDBNull(dr("series")), dr("series").ToString.Trim, "")
                    .Active = IIf(Not IsDBNull(dr("active")), dr("active"), 0)
                    .NextFolio = IIf(Not IsDBNull(dr("nextFolio")), dr("nextFolio"), 1)
                    .BookId = IIf(Not IsDBNull(dr("BookId")), dr("BookId"), 0)
                    .IsRetencion = IIf(Not IsDBNull(dr("IsRetencion")), dr("IsRetencion"), 0)
                    .TimbraFactura = IIf(Not IsDBNull(dr("TimbraFactura")), dr("TimbraFactura"), "")
                    .OmitirFactura = IIf(Not IsDBNull(dr("OmitirFactura")), dr("OmitirFactura"), True)
                End With
            End If

            Return serieInfo

        Catch ex As Exception
            ' Any failure, including finding no book, returns Nothing. Callers must therefore
            ' handle both Nothing and an empty series object.
            Return Nothing

        End Try

    End Function


End Class
End Namespace
