' Keeps a shared in-memory message log for the interface, forwards messages to a bitacora through
' CLS_BitacoraBAL, and strips characters from file names. InitMessageLogTable must run first,
' because until then dtMENSAJES is Nothing. In that state the message subs fail silently and
' ClearMessageTable throws.
Imports LORVAVEX.MINETRA.Data
Imports LORVAVEX.MINETRA.CORE
Imports LORVAVEX.MINETRA.CORE.DataLayer
Imports System.Xml.Serialization.XmlSerializer
Imports System.IO

Public Module MOD_Interfase


#Region "INTERFACE"
    Public dtMENSAJES As DataTable
    Public IdRow As Integer

    Public Sub InitMessageLogTable()
        dtMENSAJES = New DataTable("Log")
        Dim dcMESSAGE As New DataColumn("ID", GetType(Integer))
        dcMESSAGE.AutoIncrement = True
        dtMENSAJES.Columns.Add(dcMESSAGE)
        dcMESSAGE = New DataColumn("Proceso", GetType(String))
        dtMENSAJES.Columns.Add(dcMESSAGE)
        dcMESSAGE = New DataColumn("Fecha", GetType(String))
        dtMENSAJES.Columns.Add(dcMESSAGE)
    End Sub

    Public Sub SetNewMensaje(ByVal Mensaje As String, ByVal Tipo As LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects.CLS_BitacoraINFO.eTipoMensaje, Optional interfase As Boolean = True, Optional bitacora As Boolean = True)
        Dim NewRow As DataRow

        Dim oBitacoraBal As New BusinessLayer.CLS_BitacoraBAL

        Try
            If interfase Then
                NewRow = dtMENSAJES.NewRow()
                NewRow("Proceso") = Mensaje
                ' Fecha is stored as culture-formatted text, not as a DateTime.
                NewRow("Fecha") = FormatDateTime(Now, DateFormat.GeneralDate)
                dtMENSAJES.Rows.Add(NewRow)
                ' Remembers the new row's index so later SetMensaje calls overwrite it in place
                ' instead of adding rows.
                MOD_Interfase.IdRow = dtMENSAJES.Rows.Count - 1
            End If

            ' Any earlier exception, including a missing table, jumps to the empty Catch, so this
            ' push is skipped too.
            If bitacora Then oBitacoraBal.PushBitacora(Tipo, Mensaje)

        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetMensaje(ByVal Mensaje As String, Optional interfase As Boolean = True)
        Try
            If interfase Then
                ' After ClearMessageTable, IdRow still holds the old index, so this raises an
                ' out-of-range error that the Catch hides.
                dtMENSAJES.Rows(IdRow)("Proceso") = Mensaje
                dtMENSAJES.Rows(IdRow)("Fecha") = FormatDateTime(Now, DateFormat.GeneralDate)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function ClearMessageTable() As Boolean
        dtMENSAJES.Rows.Clear()
        Return True
    End Function
#End Region

    Public Function comprobarArchivo(ByVal fileName As FileInfo) As String

        Dim newNameFile = ""

        Try
            Dim newName As String = String.Empty

            ' Mid is 1-based; for example "mi archivo-1,a.xml" becomes "miarchivo1a.xml". Only the
            ' name is checked, not the directory.
            For count As Integer = 1 To fileName.Name.Length

                If Mid(fileName.Name, count, 1) = " " Or
                    Mid(fileName.Name, count, 1) = "," Or
                    Mid(fileName.Name, count, 1) = "-" Then
                    newName = newName & ""
                Else
                    newName = newName & Mid(fileName.Name, count, 1)
                End If

            Next

            newNameFile = newName

        Catch ex As Exception
            ' On failure it shows a dialog and the function returns an empty string.
            MessageBox.Show(String.Format("comprobarArchivo: {0}", ex.Message))
        End Try

        Return newNameFile
    End Function

End Module
