' Runs the class's endless polling cycle and holds helpers that turn detail-line field names and
' raw string values into typed row fields. Process loads the configuration once, while
' RenvovikOnQConfigInfo is Nothing, and then on every pass picks a branch from OnlyConsumos and
' BackEnd. The back-end branch reads XML files from the configured input folder, renames them, and
' for each file checks whether it is already invoiced or already a pre-invoice before it calls
' ImportXML. Errors inside one pass are logged and shown, and the loop goes on.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.MOD_General
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects.CLS_BitacoraINFO
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessEntities
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace BusinessLayer
Partial Public Class CLS_BoletosBAL
    Implements IBoletosInterfase

    ''' <summary>
    ''' Matching is exact and case-sensitive, so any name not listed, such as "Cantidad" or "iva",
    ''' comes back unchanged; for example "identificacion" becomes "ClaveProducto".
    ''' </summary>
    Public Function FieldName_Det(Name As String) As String
        Dim NameNew As String
        NameNew = Name
        Select Case Name
            Case "cantidad"
                NameNew = "Cantidad"
            Case "identificacion"
                NameNew = "ClaveProducto"
            Case "valorunitario"
                NameNew = "ValorUnitario"
            Case "descripcion"
                NameNew = "Descripcion"
            Case "observaciones"
                NameNew = "ObservacionesDET"
            Case "extranumerico1"
                NameNew = "ExtraNumericoDET1"
            Case "objetoimp"
                NameNew = "ObjetoImpuesto"
            Case "claveprodserv"
                NameNew = "ClaveProdServ"
            Case "claveunidad"
                NameNew = "ClaveUnidad"
            Case "importe"
                NameNew = "Importe"
            Case "ivaporciento"
                NameNew = "IvaPorcientoDET"
            Case "ivaimporte"
                NameNew = "IvaImporteDET"
            Case "unidades"
                NameNew = "Medida"
        End Select
        Return NameNew

    End Function

    ''' <summary>
    ''' The type string picks how value is normalised into a string; a type other than the four
    ''' listed leaves Value unset but still returns the field with its name and type.
    ''' </summary>
    Public Function AddField(name As String, type As String, value As String) As LORVAVEX.MINETRA.Satelites.Garberex.BackEnd.EntityObjects.CLS_CreateRow.Fields
        Dim createfield = New LORVAVEX.MINETRA.Satelites.Garberex.BackEnd.EntityObjects.CLS_CreateRow.Fields

        Try
            createfield.Field = name
            createfield.type = type
            Select Case type
                Case "TEXTO"
                    createfield.Value = value
                Case "NUMERO"
                    ' An empty or null value stores zero; otherwise the text must parse as a
                    ' decimal or the conversion throws, so "12.50" is stored as the decimal's
                    ' string form.
                    createfield.Value = CStr(If(String.IsNullOrEmpty(value), 0D, Convert.ToDecimal(value)))
                Case "SINO"
                    ' Only the exact text "True" gives 1; "true", "1" or any other non-empty text
                    ' gives 0, as does an empty value.
                    createfield.Value = CStr(IIf(String.IsNullOrEmpty(value), 0, IIf(value = "True", 1, 0)))
                Case "FECHA"
                    ' The date is reformatted as "yyyy-MM-dd HH:mm:ss", so a parsed value of 5
                    ' March 14:07 is stored as its year followed by "-03-05 14:07:00".
                    Dim FechaTemp = Convert.ToDateTime(value)
                    createfield.Value = FechaTemp.ToString("yyyy-MM-dd HH:mm:ss")
            End Select
            Return createfield
        Catch ex As Exception
            ' A conversion error goes to the caller, which leaves that field out.
            Throw
        End Try
    End Function

    Private Async Function ProcessXMLOnQ_BackEnd() As Task(Of Boolean)
        Try

            Dim NumContador As Integer = 0
            Dim CarpetaEntrada As String

            ' The input folder is only read from the configuration when TipoInterfaz is 4, and the
            ' same value is copied into gSystemConfig.InputDirectory.
            If RenvovikOnQConfigInfo.TipoInterfaz = 4 Then
                CarpetaEntrada = RenvovikOnQConfigInfo.DirectorioDeEntrada
                gSystemConfig.InputDirectory = CarpetaEntrada
                CarpetaEntrada = mod_path_(CarpetaEntrada.Trim())
                If String.IsNullOrEmpty(CarpetaEntrada.Trim()) Then
                    SetNewMensaje("No está configurado el Directorio de Entrada para los Archivos XML", eTipoMensaje.MsgError, True, False)
                End If

                If Not Directory.Exists(CarpetaEntrada) Then
                    SetNewMensaje(String.Format("No existe el Directorio de Entrada para los Archivos XML: {0}", CarpetaEntrada), eTipoMensaje.MsgError, True, False)
                End If

            End If

            Dim Archivos() As String = Directory.GetFiles(CarpetaEntrada, "*.xml")

            If Archivos IsNot Nothing AndAlso Archivos.Length > 0 Then
                SetNewMensaje(String.Format("Cargando {0} Archivos XML.", Archivos.Length.ToString), eTipoMensaje.Informacion, True, False)

                'Renombro los archivos para cuando hay xml con el mismo nombre
                For Each item In Archivos
                    ' comprobarArchivo supplies the new file name; the file is copied and the
                    ' original deleted only when no file with that name exists yet, so a name
                    ' already present leaves the original untouched.
                    Dim NewFile = New FileInfo(item)
                    Dim NewNameFile As String = comprobarArchivo(NewFile)
                    If Not File.Exists(Path.Combine(NewFile.Directory.FullName, NewNameFile)) Then
                        File.Copy(NewFile.FullName, Path.Combine(NewFile.Directory.FullName, NewNameFile))
                        File.Delete(NewFile.FullName)
                    End If
                Next

                ' The list is read again because the renaming pass changed the paths gathered
                ' before it.
                Archivos = Directory.GetFiles(CarpetaEntrada, "*.xml")

                For Each item In Archivos

                    Dim Fi As FileInfo = New FileInfo(item)
                    Dim GalbedexOnQBAL As CLS_GalbedexOnQBAL = New CLS_GalbedexOnQBAL()

                    SetNewMensaje(String.Format("Importando archvo {0}", Fi.Name), eTipoMensaje.Informacion, True, False)
                    Dim RecepcionBAL As CLS_RecepcionBAL = New CLS_RecepcionBAL()

                    ' An invoiced file is deleted so it is not picked up again on the next
                    ' five-second pass.
                    Dim Facturado As Boolean = Await IsFacturadoAsync(Fi, RenvovikOnQConfigInfo)

                    If Facturado Then
                        SetNewMensaje(String.Format("Archvo {0} ya se ha Facturado.", Fi.Name), eTipoMensaje.YaFacturado, True, False)
                        File.Delete(Fi.FullName)
                        Continue For
                    End If

                    ' A file that is already a pre-invoice is skipped but kept in the folder, so
                    ' it is checked again on every later pass.
                    Dim Prefacturado As Boolean = Await IsPrefacturaAsync(Fi, RenvovikOnQConfigInfo)

                    If Prefacturado Then
                        Continue For
                    End If

                    ''true Documento Importado del XML, False no se importo.
                    Dim BanderaImport As Boolean = Await Me.ImportXML(Fi, RenvovikOnQConfigInfo)
                    If BanderaImport Then
                        SetNewMensaje(String.Format("Archvo {0} Guardado.", Fi.Name), eTipoMensaje.YaFacturado, True, False)
                    Else
                        SetNewMensaje(String.Format("Archvo {0} No Guardado.", Fi.Name), eTipoMensaje.YaFacturado, True, False)
                    End If

                    NumContador += 1

                Next

            End If

            Return True

        Catch ex As Exception
            ' Only the message is carried to Process, whose inner handler logs it and ends the
            ' current pass.
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Async Sub Process() Implements IBoletosInterfase.Process
        Try
            ' This loop repeats every five seconds for as long as the process runs.
            Do
                Try
                    ' Configuration is loaded only while it is Nothing, so a loaded configuration
                    ' is kept for all later passes; on the back end it is copied from
                    ' HamptomOnQConfigInfo after LoadGeneralConfiguracion_BackEnd fills that
                    ' value.
                    If IsNothing(RenvovikOnQConfigInfo) Then

                        If Not BackEnd Then
                            RenvovikOnQConfigInfo = GalbedexImportProcessBAL.LoadGeneralConfiguracion()
                        Else
                            LoadGeneralConfiguracion_BackEnd()
                            RenvovikOnQConfigInfo = HamptomOnQConfigInfo
                        End If
                    End If

                    ''**** Condicion agregada para cuanto solo queremos generar archivos de consumos en Texto
                    If OnlyConsumos = True Then
                        ProcessConsumosAYB_TXT()
                    Else
                        If BackEnd Then
                            Await ProcessXMLOnQ_BackEnd()
                        Else
                            ' Without the back-end flag, the four stages run one after the other
                            ' in this order on every pass.
                            ProcessXMLOnQ()

                            ProcessBoletos()

                            ProcessFG()

                            ProcessPendientesxEnviar()
                        End If
                    End If
                Catch ex As Exception
                    CLS_EventLog.WriteToEventLog(ex.Message, "Interfase Garberex", EventLogEntryType.Error, "Application")
                    SetNewMensaje("CLS_BoletosBAL.ProcessBoletos: " & ex.Message, eTipoMensaje.MsgError, True, True)
                End Try

                ' Thread.Sleep blocks the running thread between passes instead of awaiting a
                ' delay.
                Thread.Sleep(5000)
            Loop
        Catch ex As Exception
            CLS_EventLog.WriteToEventLog(ex.Message, "Interfase Garberex", EventLogEntryType.Error, "Application")
            SetNewMensaje("CLS_BoletosBAL.ProcessBoletos: " & ex.Message, eTipoMensaje.MsgError, True, True)
        End Try
    End Sub

End Class

End Namespace
