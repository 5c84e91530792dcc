<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the program's connection string at a new, empty database file, which the platform's
''' seed fills on first use.
''' </summary>
Public Module TestDatabase
    Public Function Fresh() As String
        Dim file = Path.Combine(Path.GetTempPath(), "garberex-test-" & Guid.NewGuid().ToString("N") & ".db")
        LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString = "Data Source=" & file
        Return file
    End Function

    ''' <summary>
    ''' A new folder, with the program in it, as the working directory: the program's folder, which
    ''' the seed configuration's relative folders (Interfaz/...) are under.
    ''' </summary>
    Public Function ProgramFolder() As String
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "garberex-program-" & Guid.NewGuid().ToString("N"))).FullName
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InterfaseGarberex.exe"), Path.Combine(folder, "InterfaseGarberex.exe"))
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    ''' <summary>
    ''' A new database on which the table check (CHK) has run.
    ''' </summary>
    Public Sub Checked()
        Fresh()
        Call New LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer.CLS_Chk_InterfaseGarberexBAL().ExecuteAssemblyBookStructure()
    End Sub

    Public Function Query(Sql As String) As DataTable
        Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(Sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

    Public Function Scalar(Sql As String) As Object
        Return Query(Sql).Rows(0)(0)
    End Function
End Module
