' Stand-in for the PROCNASA framework library (global configuration and user, sign-in, event log,
' path helpers).
Namespace LORVAVEX.PROCNASA
    Public Class CLS_ConfigInfo
        ''' <summary>
        ''' Read from the program's own app.config.
        ''' </summary>
        Public Property SystemConnectionString As String = Configuration.ConfigurationManager.AppSettings("SystemConnectionString")
        Public Property ProjectCode As String
    End Class
    Public Module Funciones
        ''' <summary>
        ''' The folder path in this system's form (a backslash separates folders too), with its closing
        ''' separator; an empty path stays empty.
        ''' </summary>
        Public Function mod_path_(Path As String) As String
            Path = If(Path, "").Trim.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Return If(Path = "" OrElse Path.EndsWith(IO.Path.DirectorySeparatorChar), Path, Path & IO.Path.DirectorySeparatorChar)
        End Function
        Public Function sqlEscape(Value As String) As String
            Return If(Value, "").Replace("'", "''")
        End Function
    End Module
    Public Module [GLOBAL]
        Public CONFIG As New CLS_ConfigInfo
        Public gUsuario As New CLS_UsuarioInfo
    End Module
    Public Class CLS_UsuarioInfo
        Public Property ID As Integer
        Public Property Login As String
        Public Property Password As String
        Public Property Iniciales As String
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.BusinessLayer
    ''' <summary>
    ''' Stand-in for the platform's sign-in: it checks nothing and fills gUsuario with the user and
    ''' password the platform handed to the program.
    ''' </summary>
    Public Class CLS_SignIn
        Public Shared Sub SignIn(User As String, Password As String)
            [GLOBAL].gUsuario = New CLS_UsuarioInfo With {.ID = 1, .Login = User, .Password = Password, .Iniciales = Left(User, 3).ToUpper}
        End Sub
    End Class
    ''' <summary>
    ''' The Windows event log's stand-in: lines of EventLog.txt in the program's folder.
    ''' </summary>
    Public Class CLS_EventLog
        Private Shared ReadOnly FileLock As New Object
        Public Shared Sub WriteToEventLog(Message As String, Source As String, EntryType As EventLogEntryType, LogName As String)
            AppendToLogFile(String.Format("{0} {1} {2}: {3}", LogName, EntryType, Source, Message))
        End Sub
        Public Shared Sub AppendToLogFile(Message As String)
            SyncLock FileLock
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EventLog.txt"), String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Now, Message, Environment.NewLine))
            End SyncLock
        End Sub
    End Class
End Namespace

