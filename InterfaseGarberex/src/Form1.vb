Imports System.Data.OleDb
Imports System.Text
Public Class Form1

   ''' <summary>
   ''' Reads every row of the Boleto Paradox table through the Jet 4.0 provider, which runs only in
   ''' a 32-bit process.
   ''' </summary>
   Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Using Con As New OleDbConnection()
    'Guarda la cadena de Conexión
    Dim StrCone As New StringBuilder("")
    'Elegimos el provedor que nos interese
    StrCone.Append("Provider=Microsoft.Jet.OLEDB.4.0;")
    StrCone.Append("Extended Properties=Paradox 5.x;")
    'Indicamos la ruta dónde se encuentra
    StrCone.Append("Data Source=E:\TMP\usuario\BD Estacionamiento\;")
    'Abrimos la conexión
    Con.ConnectionString = StrCone.ToString
    Con.Open()
        'Mosntamos las consulta
    Dim cmd As New OleDbCommand
        cmd.Connection = Con
        'Ponemos una Consulta de SQL
        cmd.CommandText = "SELECT * FROM Boleto;"
        Dim AdaptadorDATA As New OleDbDataAdapter(cmd)
        Dim dataProp As New DataSet
        AdaptadorDATA.Fill(dataProp)
        DataGridView1.DataSource = dataProp
        ' The grid shows the first table the adapter filled.
        DataGridView1.DataMember = dataProp.Tables(0).TableName
    End Using
    End Sub
End Class
