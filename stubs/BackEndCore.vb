' Stand-in for the platform's web back-end client (BackEndCore): compile-level members that the
' BACKEND issue makes work in-process over the same database.
Namespace BackEndCore
    Public Class CLS_BackEndConsoft
        Public Property Uri As String
        Public Function LoginAsync(p1 As Integer, User As String, Password As String) As Task
            Throw New NotImplementedException()
        End Function
        Public Function GetBooksAsync(Filter As String) As Task(Of Object)
            Throw New NotImplementedException()
        End Function
        Public Function GetBookRowsAsync(BookId As Integer, Filter As String) As Task(Of Object)
            Throw New NotImplementedException()
        End Function
        Public Function ExecReportAsync(ReportId As Integer, Parameters As List(Of Hashtable), p3 As Boolean) As Task(Of Object)
            Throw New NotImplementedException()
        End Function
        Public Function CreateRowAsync(Json As String) As Task(Of Short)
            Throw New NotImplementedException()
        End Function
        Public Sub New()
        End Sub
    End Class
    Public Enum EntityTypes
        Customer
    End Enum
End Namespace
