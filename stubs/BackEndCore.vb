' Stand-in for the platform's web back end and its client (BackEndCore): the back end can't be had,
' so the client answers in-process from the platform's database. Books are rows of the registry
' eBooks, a book's rows are the live rows of its header table, reports are rows of eReports whose
' statement takes @ parameters. Filters are SQL text from the caller. The Uri is kept, never called.
Imports Newtonsoft.Json.Linq

Namespace BackEndCore
    Public Class CLS_BackEndConsoft
        Public Property Uri As String

        ''' <summary>
        ''' A plain stand-in of the back end's sign-in: it checks nothing.
        ''' </summary>
        Public Function LoginAsync(p1 As Integer, User As String, Password As String) As Task
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' The registry rows (cve_bloq, des_bloq) of the books that the filter selects.
        ''' </summary>
        Public Function GetBooksAsync(Filter As String) As Task(Of Object)
            Return Rows($"SELECT cve_bloq, des_bloq FROM eBooks WHERE {Filter}", Nothing, False)
        End Function

        ''' <summary>
        ''' The live rows (num_doc > 0) of the book's header table that the filter selects; an empty
        ''' filter selects them all.
        ''' </summary>
        Public Function GetBookRowsAsync(BookId As Integer, Filter As String) As Task(Of Object)
            Dim table = Query("SELECT HeaderTableName FROM eBooks WHERE cve_bloq = @id", Params("@id", BookId)).Rows(0)(0)
            Return Rows($"SELECT * FROM {table} WHERE num_doc > 0{If(String.IsNullOrEmpty(Filter), "", $" AND ({Filter})")}", Nothing, False)
        End Function

        ''' <summary>
        ''' Runs the report's statement with each parameter (name, value) bound by name; Nothing when
        ''' it gives no row.
        ''' </summary>
        Public Function ExecReportAsync(ReportId As Integer, Parameters As List(Of Hashtable), p3 As Boolean) As Task(Of Object)
            Dim statement = Query("SELECT SQLStatement FROM eReports WHERE Id = @id", Params("@id", ReportId)).Rows(0)(0).ToString
            Return Rows(statement, Parameters.ToDictionary(Function(p) CStr(p("name")), Function(p) p("value")), True)
        End Function

        ''' <summary>
        ''' Inserts the posted header row (CLS_CreateRow) into the posted book, and its details into the
        ''' book's detail table; fields that name no column of the table are left out. The new row's
        ''' num_doc is its CVE_ENC, and is returned.
        ''' </summary>
        Public Function CreateRowAsync(Json As String) As Task(Of Short)
            Dim post = JObject.Parse(Json)
            Dim book = Query("SELECT HeaderTableName, DetailTableName FROM eBooks WHERE cve_bloq = @id", Params("@id", CInt(post("bookid")))).Rows(0)
            Dim id = Insert(book("HeaderTableName"), post("bookrowinfo")("fields_enc"), Nothing)
            For Each detail In post("bookrowinfo")("details")
                Insert(book("DetailTableName"), detail("fields_det"), id)
            Next
            Return Task.FromResult(CShort(id))
        End Function

        Private Shared Function Rows(Sql As String, Parameters As Dictionary(Of String, Object), NothingWhenEmpty As Boolean) As Task(Of Object)
            Dim table = Query(Sql, Parameters)
            Return Task.FromResult(Of Object)(If(NothingWhenEmpty AndAlso table.Rows.Count = 0, Nothing, JArray.FromObject(table)))
        End Function

        ''' <summary>
        ''' The posted fields that are columns of the table, as a new row; returns its key.
        ''' </summary>
        Private Shared Function Insert(Table As String, Fields As JToken, HeaderId As Object) As Integer
            Dim columns = BookEngine.Columns(Table)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each field In Fields.Where(Function(f) f.Type = JTokenType.Object AndAlso columns.Contains(f("Field").ToString))
                values(field("Field").ToString) = Value(field("type").ToString, field("Value"))
            Next
            Return BookEngine.InsertRow(Table, values, HeaderId)
        End Function

        ''' <summary>
        ''' A posted value as its field type gives it: NUMERO as the sender's culture writes numbers,
        ''' FECHA as yyyy-MM-dd HH:mm:ss, SINO as 1 or 0, TEXTO as it is.
        ''' </summary>
        Private Shared Function Value(FieldType As String, Token As JToken) As Object
            If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return DBNull.Value
            Select Case FieldType
                Case "NUMERO" : Return Convert.ToDouble(Convert.ToDecimal(Token.ToString))
                Case "FECHA" : Return Date.ParseExact(Token.ToString, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                Case "SINO" : Return CInt(Token.ToString)
                Case Else : Return Token.ToString
            End Select
        End Function
    End Class

    ''' <summary>
    ''' The back end's entities, valued with the id of their book.
    ''' </summary>
    Public Enum EntityTypes
        Customer = 103
    End Enum
End Namespace
