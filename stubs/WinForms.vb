' Stand-in for the maker's WinForms framework: the menu option base that the start hands the
' command line to, the progress window of the table check, and the ribbon main-menu base form.
Namespace LORVAVEX.MINETRA.WinForms
    Public Class MinetraMainMenuRibbonMDIForm
        Inherits XtraForm
        Protected WithEvents RibbonControl As New RibbonControl With {.Dock = DockStyle.Top}
        Protected WithEvents LargeImage As New ImageCollection
        Protected WithEvents SmallImageStatus As New ImageCollection
        Protected WithEvents XtraMinetraToolBar1 As New Panel
        Protected WithEvents MainApplicationMenu As New ApplicationMenu

        Public Sub New()
            IsMdiContainer = True
            Controls.Add(RibbonControl)
            Controls.Add(XtraMinetraToolBar1)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the rows of a progress table as the work that fills it goes on.
    ''' </summary>
    Public Class xFrmProgress
        Inherits Form
        Public Sub New(progressTable As DataTable)
            Text = "Progreso"
            Size = New Size(600, 300)
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .DataSource = progressTable, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill})
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.WinForms.Common
    ''' <summary>
    ''' A menu option: the key that names the job and the parameters that follow it.
    ''' </summary>
    Public MustInherit Class BaseMenuOptions
        Public ReadOnly Property OptionKeys As String
        Public ReadOnly Property ParameterList As New List(Of String)

        Public Sub New(MenuOptionKeys As String)
            OptionKeys = MenuOptionKeys
        End Sub

        Public MustOverride Sub PerformOption()
    End Class
End Namespace
