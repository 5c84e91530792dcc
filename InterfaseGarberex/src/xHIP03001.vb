' Loads a date-ranged DataTable from CLS_BasicReportsBAL.GeneraTXT into the grid and exports the
' grid's rows as fixed-width text lines. On load both date pickers are set to the current time and
' the grid is filled, and SimpleButton1 repeats the query with the chosen range. SimpleButton2
' writes whatever table the grid currently holds, so the export expects a DataTable with at least
' 22 columns in this fixed order.
Imports System.Text
Imports System.IO
Imports Microsoft.VisualBasic
Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer

Public Class xHIP03001
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub xHIP03001_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objCLS_BasicReportsBAL As New CLS_BasicReportsBAL
        Dim objTable As New DataTable

        ' Both pickers get the same moment, so the first query passes an identical start and end.
        DateEdit1.DateTime = Now()
        DateEdit2.DateTime = Now()

        objTable = objCLS_BasicReportsBAL.GeneraTXT(DateEdit1.DateTime, DateEdit2.DateTime)

        Me.GridControl1.DataSource = objTable

    End Sub

    Private Sub SimpleButton1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SimpleButton1.Click
        Dim objCLS_BasicReportsBAL As New CLS_BasicReportsBAL
        Dim objTable As New DataTable

        objTable = objCLS_BasicReportsBAL.GeneraTXT(DateEdit1.DateTime, DateEdit2.DateTime)

        Me.GridControl1.DataSource = objTable

    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click

        Dim rutaarchivo As String = ""

        Dim result As DialogResult
        result = SaveFileDialog1.ShowDialog()
        ' Any result other than Cancel uses the chosen name; Cancel returns before any file is
        ' created.
        If (result <> Windows.Forms.DialogResult.Cancel) Then
            rutaarchivo = SaveFileDialog1.FileName
        Else Exit Sub


        End If
        Dim fs As FileStream

        ' File.Create replaces an existing file, and since it runs before the loop an empty table
        ' still leaves an empty file.
        fs = File.Create(rutaarchivo)
        Try

            Dim objtable As New DataTable
            objtable = Me.GridControl1.DataSource
            For Each x As DataRow In objtable.Rows

                Dim linea As String = ""
                Dim y As Date
                y = CDate(x(3))
                Dim z As Date
                z = CDate(x(4))

                linea = x(0).ToString.PadLeft(4, " ")
                linea += x(1).ToString.PadLeft(15, " ")
                ' Longer text is cut to its first 9 characters and shorter text is left-padded
                ' with spaces, so the field is always 9 wide, e.g. "ABC" becomes six spaces then
                ' "ABC"; columns 0 and 1 are only padded, so longer values widen the line.
                linea += IIf(x(2).ToString.Length > 9, Mid(x(2).ToString, 1, 9), x(2).ToString.PadLeft(9, " "))
                ' Dates are written as yyyyMMdd, e.g. year 7, month 3, day 5 gives "00070305".
                linea += y.Year.ToString("0000") + y.Month.ToString("00") + y.Day.ToString("00")
                linea += z.Year.ToString("0000") + z.Month.ToString("00") + z.Day.ToString("00")
                linea += x(5).ToString
                linea += IIf(x(6).ToString.Length > 9, Mid(x(6).ToString, 1, 9), x(6).ToString.PadLeft(9, " "))

                ' Values are rounded to two decimals and zero-padded to 15 characters, e.g. 1234.5
                ' becomes "0000000001234.5", since trailing zeros are not forced.
                linea += Math.Round(x(7), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(8), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(9), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(10), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(11), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(12), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(13), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(14), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(15), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(16), 2).ToString.PadLeft(15, "0")
                linea += Math.Round(x(17), 2).ToString.PadLeft(15, "0")

                linea += IIf(x(18).ToString.Length > 150, Mid(x(18).ToString, 1, 150), x(18).ToString.PadLeft(150, " "))
                linea += IIf(x(19).ToString.Length > 15, Mid(x(19).ToString, 1, 15), x(19).ToString.PadLeft(15, " "))
                linea += IIf(x(20).ToString.Length > 36, Mid(x(20).ToString, 1, 36), x(20).ToString.PadLeft(36, " "))
                linea += IIf(x(21).ToString.Length > 14, Mid(x(21).ToString, 1, 14), x(21).ToString.PadLeft(14, " "))
                linea += vbCrLf
                ' Each line is encoded separately, and non-ASCII characters take several bytes, so
                ' byte widths can exceed the character widths.
                Dim info As Byte() = New UTF8Encoding(True).GetBytes(linea)

                ' Use FileStream to write File 
                fs.Write(info, 0, info.Length)
            Next
        Finally
            ' Runs even if a row conversion throws, leaving the lines already written in the file.
            fs.Close()
        End Try


    End Sub
End Class
