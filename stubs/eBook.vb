' Stand-in for the maker's eBook books engine. A book is a row of the registry eBooks plus a header
' table (CVE_ENC, num_doc and the header fields) and a detail table (IdDet, CVE_ENC, num_doc and the
' detail fields) in the platform's database; its columns come from template fields (NUMERO,
' TEXTO, FECHA, SINO). Reports, subsets and buttons are rows of eReports, eSubsets and eButtons.
Imports System.Reflection
Imports Mono.Data.Sqlite

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook
    Public Module BookEngine
        Public ReadOnly Property ConnectionString As String
            Get
                Return LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End Get
        End Property

        Public Function Params(ParamArray NamesAndValues() As Object) As Dictionary(Of String, Object)
            Dim result As New Dictionary(Of String, Object)
            For i = 0 To NamesAndValues.Length - 1 Step 2
                result(CStr(NamesAndValues(i))) = NamesAndValues(i + 1)
            Next
            Return result
        End Function

        Public Function Query(Sql As String, Optional Parameters As Dictionary(Of String, Object) = Nothing) As DataTable
            Using connection = Stubs.SqlServer.Open(ConnectionString)
                Return Stubs.SqlServer.Run(connection, Sql, Parameters)
            End Using
        End Function

        Public Function SqlType(FieldType As String, Length As Integer) As String
            Select Case FieldType.ToUpper
                Case "NUMERO" : Return "NUMERIC"
                Case "FECHA" : Return "DATETIME"
                Case "SINO" : Return "BIT"
                Case Else : Return $"NVARCHAR({If(Length > 0, Length, 50)}) COLLATE NOCASE"
            End Select
        End Function

        ''' <summary>
        ''' Creates a book's tables, or adds to them the columns they lack; fields of section "D" go
        ''' to the detail table, the others to the header.
        ''' </summary>
        Public Sub EnsureTables(connection As SqliteConnection, HeaderTable As String, DetailTable As String, Fields As IEnumerable(Of CLS_Template_Fields))
            Stubs.SqlServer.Run(connection, $"CREATE TABLE IF NOT EXISTS {HeaderTable} (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, num_doc INTEGER)", Nothing)
            Stubs.SqlServer.Run(connection, $"CREATE TABLE IF NOT EXISTS {DetailTable} (IdDet INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, num_doc INTEGER)", Nothing)
            For Each field In Fields
                Dim table = If(field.SectionType = "D"c, DetailTable, HeaderTable)
                Dim columns = Stubs.SqlServer.Run(connection, $"PRAGMA table_info({table})", Nothing).Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString)
                If Not columns.Contains(field.FieldName, StringComparer.OrdinalIgnoreCase) Then
                    Stubs.SqlServer.Run(connection, $"ALTER TABLE {table} ADD COLUMN {field.FieldName} {SqlType(field.FieldType, field.Length)}", Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' A registered book's tables from the fields of its template.
        ''' </summary>
        Public Sub CreateTables(connection As SqliteConnection, BookId As Integer)
            Dim book = Stubs.SqlServer.Run(connection, "SELECT * FROM eBooks WHERE cve_bloq = @id", Params("@id", BookId)).Rows(0)
            Dim fields = Stubs.SqlServer.Run(connection, "SELECT * FROM eTemplateFields WHERE TemplateId = @id", Params("@id", book("TemplateId"))).Rows.Cast(Of DataRow).
                Select(Function(r) New CLS_Template_Fields With {.FieldName = r("FieldName"), .FieldType = r("FieldType"), .Length = CInt(r("Length")), .SectionType = CChar(r("SectionType"))})
            EnsureTables(connection, book("HeaderTableName"), book("DetailTableName"), fields)
        End Sub

        Public Function Columns(Table As String) As HashSet(Of String)
            Return New HashSet(Of String)(Query($"PRAGMA table_info({Table})").Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString), StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Adds a row to a book's table and returns its key. A header row (no HeaderId) takes its
        ''' CVE_ENC as num_doc; a detail row takes its header's CVE_ENC and num_doc.
        ''' </summary>
        Public Function InsertRow(Table As String, Values As IDictionary(Of String, Object), Optional HeaderId As Object = Nothing) As Integer
            Dim row As New Dictionary(Of String, Object)(Values, StringComparer.OrdinalIgnoreCase)
            If HeaderId IsNot Nothing Then
                row("CVE_ENC") = HeaderId
                row("num_doc") = HeaderId
            End If
            Dim names = row.Keys.ToList
            Dim parameters = names.Select(Function(n, i) New KeyValuePair(Of String, Object)("@p" & i, row(n))).ToDictionary(Function(p) p.Key, Function(p) p.Value)
            Return CInt(Query($"INSERT INTO {Table} ({String.Join(",", names)}) VALUES ({String.Join(",", parameters.Keys)}); " &
                              If(HeaderId Is Nothing, $"UPDATE {Table} SET num_doc = CVE_ENC WHERE CVE_ENC = last_insert_rowid(); ", "") & "SELECT last_insert_rowid()", parameters).Rows(0)(0))
        End Function

        ''' <summary>
        ''' An object whose writable properties take the row's columns of the same name.
        ''' </summary>
        Public Function Fill(Of T As New)(row As DataRow) As T
            Dim result As New T
            For Each p In GetType(T).GetProperties().Where(Function(x) x.CanWrite)
                If Not row.Table.Columns.Contains(p.Name) OrElse IsDBNull(row(p.Name)) Then Continue For
                Dim target = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                Dim value As Object = row(p.Name)
                p.SetValue(result, If(target.IsEnum, [Enum].ToObject(target, CInt(value)), Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture)))
            Next
            Return result
        End Function

        Public Function Find(Of T As New)(Table As String, Where As String, Parameters As Dictionary(Of String, Object)) As List(Of T)
            Return Query($"SELECT * FROM {Table} WHERE {Where}", Parameters).Rows.Cast(Of DataRow).Select(Function(r) Fill(Of T)(r)).ToList
        End Function

        ''' <summary>
        ''' Inserts the object when its Id is 0, else updates the row with its Id; returns the Id.
        ''' Each writable property of a simple type goes to the column of its name.
        ''' </summary>
        Public Function SaveObject(Table As String, Item As Object) As Integer
            Dim props = Item.GetType.GetProperties().Where(Function(p) p.CanWrite AndAlso p.Name <> "Id" AndAlso (p.PropertyType.IsPrimitive OrElse p.PropertyType.IsEnum OrElse p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Decimal) OrElse p.PropertyType Is GetType(Date))).ToList
            Dim values = props.ToDictionary(Function(p) "@" & p.Name, Function(p) If(p.PropertyType.IsEnum, CInt(p.GetValue(Item)), p.GetValue(Item)))
            Dim id = CInt(Item.GetType.GetProperty("Id").GetValue(Item))
            If id = 0 Then
                Dim sql = $"INSERT INTO {Table} ({String.Join(",", props.Select(Function(p) $"""{p.Name}"""))}) VALUES ({String.Join(",", values.Keys)}); SELECT last_insert_rowid()"
                Return CInt(Query(sql, values).Rows(0)(0))
            End If
            values("@Id") = id
            Query($"UPDATE {Table} SET {String.Join(",", props.Select(Function(p) $"""{p.Name}"" = @{p.Name}"))} WHERE Id = @Id", values)
            Return id
        End Function
    End Module

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
    Public Class CLS_FieldValues
        Public Property FieldName As String
        Public Property FieldValue As Object
        Public Property FieldType As ModEnums.FieldType
        Public Sub New(FieldName As String, FieldValue As Object, FieldType As ModEnums.FieldType)
            Me.FieldName = FieldName
            Me.FieldValue = FieldValue
            Me.FieldType = FieldType
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
    Public Module Functions
        Public Function GetHeaderTableName(BookName As String, CnnString As String) As String
            Return New BusinessLayer.CLS_Book().GetBook(BookName).HeaderTableName
        End Function

        ''' <summary>
        ''' Adds a header row; its num_doc is its CVE_ENC, and is returned.
        ''' </summary>
        Public Function InsertinBook(BookName As String, Fields As List(Of CLS_FieldValues), Values As Object, CnnString As String) As Integer
            Return InsertRow(GetHeaderTableName(BookName, CnnString), Fields.ToDictionary(Function(f) f.FieldName, Function(f) f.FieldValue))
        End Function

        Public Function UpdateinBook(BookName As String, Fields As List(Of CLS_FieldValues), Values As Object, Key As Integer, CnnString As String) As Integer
            Dim parameters = Fields.ToDictionary(Function(f) "@" & f.FieldName, Function(f) f.FieldValue)
            parameters("@num_doc_key") = Key
            Query($"UPDATE {GetHeaderTableName(BookName, CnnString)} SET {String.Join(",", Fields.Select(Function(f) $"{f.FieldName} = @{f.FieldName}"))} WHERE num_doc = @num_doc_key", parameters)
            Return Key
        End Function
    End Module
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
    Public Class CLS_Template_Fields
        Public Property BaseField As Integer
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Description As String
        Public Property FieldName As String
        Public Property FieldType As String
        Public Property isMandatory As Boolean
        Public Property TabIndex As Integer
        Public Property Width As Integer
        Public Property Hide As Boolean
        Public Property Length As Integer
        Public Property Read_Only As Boolean
        Public Property DefaultValue As String
        Public Property Letter As String
        Public Property SectionType As Char
    End Class

    Public Class CLS_Template_Field_Collection
        Inherits List(Of CLS_Template_Fields)
    End Class

    Public Class CLS_Template
        Public Property Id As Integer
        Public Property Description As String
        Public Property Fields As CLS_Template_Field_Collection
        Public Property TemplateType As CLS_TemplateInfo.eType
    End Class

    Public Class CLS_BookStructure
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property BookInfo As CLS_BookInfo
        Public ReadOnly Property Description As String
        Public ReadOnly Property Template As CLS_Template
        Public Sub New(AssemblyName As String, BookInfo As CLS_BookInfo, Description As String, Template As CLS_Template)
            Me.AssemblyName = AssemblyName
            Me.BookInfo = BookInfo
            Me.Description = Description
            Me.Template = Template
        End Sub
    End Class

    Public Class CLS_Book
        Private Function Find(Where As String, Value As Object) As CLS_BookInfo
            Return BookEngine.Find(Of CLS_BookInfo)("(SELECT cve_bloq AS Id, des_bloq AS Name, * FROM eBooks)", Where, Params("@v", Value)).FirstOrDefault
        End Function
        Public Function GetBook(BookName As String) As CLS_BookInfo
            Return Find("Name = @v", BookName)
        End Function
        Public Function GetBook(BookId As Integer) As CLS_BookInfo
            Return Find("Id = @v", BookId)
        End Function
        Public Function ChkifBookExists(BookName As String) As Boolean
            Return GetBook(BookName) IsNot Nothing
        End Function
    End Class

    ''' <summary>
    ''' A module's installer: it registers the module's books and creates or completes their tables.
    ''' </summary>
    Public MustInherit Class CLS_AssemblyStructure
        Public ReadOnly Property ProgressTable As New DataTable

        Public Sub New()
            ProgressTable.Columns.Add("Libro")
            ProgressTable.Columns.Add("Estado")
        End Sub

        Public Overridable Function ExecuteAssemblyBookStructure() As Integer
            For Each bookStructure In GetDefaultBookStruct()
                Dim info = bookStructure.BookInfo
                Dim progress = ProgressTable.Rows.Add(info.Name, "Verificando")
                Application.DoEvents()
                Using connection = Stubs.SqlServer.Open(BookEngine.ConnectionString)
                    Dim found = Stubs.SqlServer.Run(connection, "SELECT HeaderTableName, DetailTableName FROM eBooks WHERE des_bloq = @name", Params("@name", info.Name))
                    If found.Rows.Count = 0 Then
                        Stubs.SqlServer.Run(connection, "INSERT INTO eBooks (des_bloq, Description, HeaderTableName, DetailTableName, IsForModule, ModuleName) VALUES (@n, @d, @h, @t, @m, @mn)",
                                            Params("@n", info.Name, "@d", info.Description, "@h", info.HeaderTableName, "@t", info.DetailTableName, "@m", info.IsForModule, "@mn", bookStructure.AssemblyName))
                    Else
                        info.HeaderTableName = found.Rows(0)(0)
                        info.DetailTableName = found.Rows(0)(1)
                    End If
                    BookEngine.EnsureTables(connection, info.HeaderTableName, info.DetailTableName, bookStructure.Template.Fields)
                End Using
                progress("Estado") = "Listo"
                Application.DoEvents()
            Next
            Return 0
        End Function

        Public MustOverride Function GetAssemblyDescription() As String
        Public MustOverride Function GetAssemblyIcon() As Image
        Public MustOverride Function GetAssemblyName() As String
        Public MustOverride Function GetAssemblyUrl() As String
        Public MustOverride Function GetDefaultBookStruct() As List(Of CLS_BookStructure)
    End Class

    Public Class CLS_ReportBAL
        Public Function GetReport(ReportName As String) As CLS_ReportInfo
            Return BookEngine.Find(Of CLS_ReportInfo)("eReports", "Name = @n", Params("@n", ReportName)).FirstOrDefault
        End Function

        ''' <summary>
        ''' Saves the report and replaces its questions; returns its Id.
        ''' </summary>
        Public Function Save(Report As CLS_ReportInfo, Questions As List(Of CLS_ReportQuestionInfo)) As Integer
            Report.Id = BookEngine.SaveObject("eReports", Report)
            Query("DELETE FROM eReportQuestions WHERE ReportId = @id", Params("@id", Report.Id))
            For Each question In If(Questions, New List(Of CLS_ReportQuestionInfo))
                Query("INSERT INTO eReportQuestions VALUES (@id, @n, @p, @t, @o)", Params("@id", Report.Id, "@n", question.FilterName, "@p", question.FilterPrompt, "@t", question.FieldType, "@o", question.CompareOperator))
            Next
            Return Report.Id
        End Function
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
    Public Class CLS_SubSet
        Public Function GetSubSetConfiguration(Code As String) As CLS_SubsetInfo
            Return BookEngine.Find(Of CLS_SubsetInfo)("eSubsets", "Code = @c", Params("@c", Code)).FirstOrDefault
        End Function
        Public Function Save(SubSet As CLS_SubsetInfo) As Integer
            Return BookEngine.SaveObject("eSubsets", SubSet)
        End Function
    End Class

    Public Class CLS_Button
        ''' <summary>
        ''' The buttons that match the criteria's texts and process type; Nothing when none does.
        ''' </summary>
        Public Function FindBy(Criteria As CLS_ButtonInfo) As List(Of CLS_ButtonInfo)
            Dim found = BookEngine.Find(Of CLS_ButtonInfo)("eButtons",
                "ProgramName = @a AND ProgramSectionName = @b AND ProcessType = @c AND Prompt = @d AND Description = @e AND ExeFullPath = @f AND ExeParameters = @g",
                Params("@a", Criteria.ProgramName, "@b", Criteria.ProgramSectionName, "@c", CInt(Criteria.ProcessType), "@d", Criteria.Prompt,
                       "@e", Criteria.Description, "@f", Criteria.ExeFullPath, "@g", Criteria.ExeParameters))
            Return If(found.Count = 0, Nothing, found)
        End Function
        Public Function Save(Button As CLS_ButtonInfo) As Integer
            Return BookEngine.SaveObject("eButtons", Button)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.FACTURAK
    Public Module Tablas
        ''' <summary>
        ''' Registers a book of the template's layout under a new id, its tables named after it (ENC,
        ''' DET), as the program's own books are, and builds them; returns the id.
        ''' </summary>
        Public Function CreateBook(BookName As String, Description As String, IsForModule As Boolean, Template As CLS_Template, p5 As Boolean, ConnectionString As String) As Integer
            Using connection = Stubs.SqlServer.Open(ConnectionString)
                Dim id = CInt(Stubs.SqlServer.Run(connection, "SELECT max(cve_bloq) + 1 FROM eBooks", Nothing).Rows(0)(0))
                Stubs.SqlServer.Run(connection, "INSERT INTO eBooks VALUES (@id, @n, @d, @n || 'ENC', @n || 'DET', @m, NULL, @t)",
                                    Params("@id", id, "@n", BookName, "@d", Description, "@m", IsForModule, "@t", Template.Id))
                BookEngine.CreateTables(connection, id)
                Return id
            End Using
        End Function
    End Module
End Namespace
