' Stand-in for the maker's CoreFoundation framework (eBook books engine, Estuder log, Common data
' layer, licence client): compile-level members that the jobs make do their work.
Namespace LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
    ''' <summary>
    ''' The licence service: its stand-in always refuses.
    ''' </summary>
    Public Class CLS_LicenseServiceProxy
        Public Sub LicenseServiceActive()
            Throw New UnauthorizedAccessException("El servicio de licencias no autoriza esta instalación.")
        End Sub
        Public Function GetProject(IdProject As Integer) As CLS_ProjectInfo
            Throw New NotImplementedException()
        End Function
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Chk_Net.EntityObjects
    Public Class CLS_ProjectInfo
        Public Property EbookServer As String
        Public Property EbookUser As String
        Public Property EbookPassword As String
        Public Property EbookDatabase As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    ''' <summary>
    ''' The platform's activity log: rows of the table Bitacora.
    ''' </summary>
    Public Class CLS_Bitacora
        Public Sub PushBitacora(UserId As Integer, Type As CLS_BitacoraInfo.eType, Message As String)
            eBook.BookEngine.Query("INSERT INTO Bitacora (IdUsuario, Tipo, Mensaje, Fecha) VALUES (@u, @t, @m, @f)", eBook.BookEngine.Params("@u", UserId, "@t", CInt(Type), "@m", Message, "@f", Now))
        End Sub
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    Public Class CLS_BitacoraInfo
        Public Enum eType
            EstadoCuenta
            [Error]
        End Enum
    End Class
    Public Class CLS_OptionTypeInfo
        Public Enum eConsoftElement
            Principal
        End Enum
        Public Enum eMinetraElement
            Subconjunto
            Reporte
            PorCondicion
        End Enum
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook
    Public Class ModFunciones
        ''' <summary>
        ''' The text with only its letters, digits and spaces.
        ''' </summary>
        Public Shared Function CaracteresPermitidos(texto As String) As String
            Return New String(If(texto, "").Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = " "c).ToArray)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
    Public Class Functions
        Public Shared Function NumeroALetra(Numero As Double) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
    Public Module ModEnums
        Public Enum FieldType
            NumericType
            DateType
            CharType
            TextualFixedLength
            TextualVariableLength
            [Date]
        End Enum
    End Module
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.DefaultBooks
    Public Class CLS_ProductDAO
        ''' <summary>
        ''' The products of the book eProduct whose clave is Criteria.Code; Nothing when there is none.
        ''' </summary>
        Public Function FindBy(Criteria As CLS_ProductInfo) As List(Of CLS_ProductInfo)
            Dim result = BookEngine.Find(Of CLS_ProductInfo)($"(SELECT clave AS Code, * FROM {New CLS_Book().GetBook("eProduct").HeaderTableName})", "Code = @c", Params("@c", Criteria.Code))
            Return If(result.Count = 0, Nothing, result)
        End Function
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
    Public Class CLS_BookInfo
        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property HeaderTableName As String
        Public Property DetailTableName As String
        Public Property IsForModule As Boolean
        Public Property ModuleName As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_ReportInfo
        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property ReportType As CLS_ReportInfo.eReportType
        Public Property SQLStatement As String
        ''' <summary>
        ''' The procedure that the report's statement runs (EXEC name ...).
        ''' </summary>
        Public ReadOnly Property StoredProcedure As String
            Get
                Return Text.RegularExpressions.Regex.Match(If(SQLStatement, ""), "^\s*EXEC\s+(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            End Get
        End Property
        Public Sub New()
        End Sub
        Public Enum eReportType
            Query
        End Enum
    End Class
    Public Class CLS_ReportQuestionInfo
        Public Property FilterName As String
        Public Property FilterPrompt As String
        Public Property FieldType As String
        Public Property CompareOperator As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_TemplateInfo
        Public Enum eType
            SERIE
        End Enum
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
    Public Class CLS_ClientInfo
        Public Property RFC As String
        Public Property ClaveCliente As String
        Public Property RazonSocial As String
        Public Property NombreComercial As String
        Public Property Calle As String
        Public Property Colonia As String
        Public Property NoExterior As String
        Public Property Municipio As String
        Public Property Estado As String
        Public Property Pais As String
        Public Property CodigoPostal As String
        Public Property Email As String
        Public Property RegimenFiscalReceptor As String
        Public Property UsoCFDI As String
        Public Sub New()
        End Sub
    End Class
    Public Class CLS_ProductInfo
        Public Property Code As String
        Public Property ClaveProdServ As String
        Public Property ClaveUnidad As String
        Public Sub New()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Facturak
    Public Class CLS_GeneralConfigInfo
        Public Property CFDVersion As CLS_GeneralConfigInfo.eCFDVersion
        Public Property IdGuardataProject As Integer
        Public Property IsAutomaticSending2Guardata As Boolean
        Public Enum eCFDVersion
            Cfdi_3_0
            Cfdi_3_2
            Cfdi_3_3
        End Enum
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
    Public Class CLS_ButtonInfo
        Public Property Id As Integer
        Public Property ProgramName As String
        Public Property ProgramSectionName As String
        Public Property ProcessType As CLS_ButtonInfo.eType
        Public Property Prompt As String
        Public Property Description As String
        Public Property ExeFullPath As String
        Public Property ExeParameters As String
        Public Property Order As Integer
        Public Property IdConfiguracion As Integer
        Public Property UpdateAfterExecution As Boolean
        Public Property Enabled As Boolean
        Public Property ConsoftOptionType As CLS_OptionTypeInfo.eConsoftElement
        Public Property MinetraOptionType As CLS_OptionTypeInfo.eMinetraElement
        Public Sub New()
        End Sub
        Public Enum eType
            Process
            Ejecutable
            Minetra
            ExeAsProcess
        End Enum
    End Class
    Public Class CLS_SubsetInfo
        Public Property Id As Integer
        Public Property AllowEdit As Boolean
        Public Property AllowNew As Boolean
        Public Property Code As String
        Public Property DisplayEmailButton As Boolean
        Public Property DisplayExcelButton As Boolean
        Public Property DisplayPreviewButton As Boolean
        Public Property MultiSelect As Boolean
        Public Property SourceId As Integer
        Public Property SourceType As CLS_SubsetInfo.eSubSetSourceType
        Public Property Title As String
        Public Sub New()
        End Sub
        Public Enum eSubSetSourceType
            Book
            Report
            Reporte = Report
            _Report = Report
        End Enum
    End Class
End Namespace
