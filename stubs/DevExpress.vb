' Stand-in for the DevExpress WinForms suite (XtraEditors, XtraGrid, XtraBars, Utils, Data): thin
' classes over Windows Forms with only the members that the project's designers and forms use.
Imports System.ComponentModel

Namespace DevExpress.Data
    Public Class CurrencyDataController
        ''' <summary>
        ''' Here the flag is only stored. In DevExpress it turns off the data controller's check for
        ''' data changed from another thread, and this stub makes no such check.
        ''' </summary>
        Public Shared Property DisableThreadingProblemsDetection As Boolean
    End Class
End Namespace

Namespace DevExpress.Utils
    Public Class AppearanceOptions
        Public Property UseImage As Boolean
    End Class

    Public Class AppearanceObject
        Public Property Image As Image
        Public ReadOnly Property Options As New AppearanceOptions
    End Class

    ''' <summary>
    ''' Serialised image list of the real suite; here it carries no images.
    ''' </summary>
    <Serializable>
    Public Class ImageCollectionStreamer
    End Class

    Public Class ImageCollectionImages
        Public ReadOnly Property Keys As New Dictionary(Of Integer, String)
        Public Sub SetKeyName(index As Integer, name As String)
            Keys(index) = name
        End Sub
    End Class

    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize
        Public Property ImageSize As Size = New Size(16, 16)
        ''' <summary>
        ''' The stream is never read, so this collection holds no images. In DevExpress the image
        ''' list is loaded from it.
        ''' </summary>
        Public Property ImageStream As ImageCollectionStreamer
        Public ReadOnly Property Images As New ImageCollectionImages
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraBars
    Public Enum BarDockStyle
        None
        Left
        Top
        Right
        Bottom
    End Enum

    Public Enum BarCanDockStyle
        Bottom
    End Enum

    Public Enum BarItemLinkAlignment
        [Default]
        Left
        Right
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A command; the bar manager shows it as a tool strip button that raises ItemClick.
    ''' </summary>
    Public Class BarItem
        Inherits Component
        Friend Button As ToolStripButton
        Private m_Enabled As Boolean = True
        Public Property Caption As String
        Public Property Id As Integer
        Public Property Name As String
        Public Property Alignment As BarItemLinkAlignment
        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)
        Public Property Enabled As Boolean
            Get
                Return m_Enabled
            End Get
            Set(value As Boolean)
                m_Enabled = value
                If Button IsNot Nothing Then Button.Enabled = value
            End Set
        End Property
        Public Sub PerformClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs)
        End Sub
    End Class

    Public Class BarLargeButtonItem
        Inherits BarItem
        Public Property LargeImageIndex As Integer
    End Class

    Public Class BarSubItem
        Inherits BarItem
    End Class

    Public Class BarItems
        Inherits List(Of BarItem)
    End Class

    Public Class BarItemLinkCollection
        Inherits List(Of BarItem)
    End Class

    Public Class LinkPersistInfo
        Public ReadOnly Property Item As BarItem
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
    End Class

    Public Class LinksInfo
        Inherits List(Of LinkPersistInfo)
    End Class

    Public Class BarOptions
        Public Property AllowQuickCustomization As Boolean
        Public Property MultiLine As Boolean
        Public Property UseWholeRow As Boolean
        Public Property DrawDragBorder As Boolean
    End Class

    Public Class Bar
        Public Property BarName As String
        Public Property DockCol As Integer
        Public Property DockRow As Integer
        Public Property DockStyle As BarDockStyle
        Public Property CanDockStyle As BarCanDockStyle
        Public Property Text As String
        Public ReadOnly Property LinksPersistInfo As New LinksInfo
        Public ReadOnly Property OptionsBar As New BarOptions
    End Class

    Public Class Bars
        Inherits List(Of Bar)
    End Class

    Public Class BarDockControl
        Inherits Panel
    End Class

    Public Class BarDockControls
        Inherits List(Of BarDockControl)
    End Class

    ''' <summary>
    ''' When initialisation ends, each bar becomes a tool strip in the dock control on its side.
    ''' </summary>
    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize
        Public ReadOnly Property Bars As New Bars
        Public ReadOnly Property DockControls As New BarDockControls
        Public ReadOnly Property Items As New BarItems
        Public Property Form As Control
        Public Property LargeImages As Object
        Public Property MainMenu As Bar
        Public Property StatusBar As Bar
        Public Property MaxItemId As Integer

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>
        ''' Only Bottom is honoured: bars docked Left or Right go to the top dock control. Dock
        ''' column, dock row and bar options are ignored, and a BarSubItem becomes a plain button
        ''' with no drop-down. DevExpress instead docks each bar on the side its DockStyle names and
        ''' shows sub-item menus.
        ''' </summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            For Each mBar In Bars
                Dim dock = If(mBar.DockStyle = BarDockStyle.Bottom, DockStyle.Bottom, DockStyle.Top)
                Dim host = DockControls.FirstOrDefault(Function(d) d.Dock = dock)
                If host Is Nothing Then Continue For
                Dim strip As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .Text = mBar.Text}
                For Each link In mBar.LinksPersistInfo
                    Dim item = link.Item
                    item.Button = New ToolStripButton(item.Caption) With {.Enabled = item.Enabled, .Name = item.Name}
                    If item.Alignment = BarItemLinkAlignment.Right Then item.Button.Alignment = ToolStripItemAlignment.Right
                    AddHandler item.Button.Click, Sub() item.PerformClick()
                    strip.Items.Add(item.Button)
                Next
                host.Controls.Add(strip)
            Next
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon
    Public Class ApplicationMenu
        Inherits Component
        Implements ISupportInitialize
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RibbonQuickAccessToolbar
        Public Property ShowCustomizeItem As Boolean
    End Class

    ''' <summary>
    ''' Here the ribbon is an empty panel: its items and quick access toolbar are never drawn,
    ''' unlike the DevExpress ribbon.
    ''' </summary>
    Public Class RibbonControl
        Inherits Panel
        Implements ISupportInitialize
        Public ReadOnly Property ExpandCollapseItem As New BarItem
        Public ReadOnly Property Items As New BarItems
        Public Property MaxItemId As Integer
        Public ReadOnly Property Toolbar As New RibbonQuickAccessToolbar
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraEditors
    Public Class XtraForm
        Inherits Form
        Public ReadOnly Property Appearance As New AppearanceObject
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class SimpleButton
        Inherits Button
    End Class

    ''' <summary>
    ''' A date picker; DateTime and EditValue are its value.
    ''' </summary>
    Public Class DateEdit
        Inherits DateTimePicker
        Public ReadOnly Property Properties As New RepositoryItemDateEdit
        Public Sub New()
            Format = DateTimePickerFormat.Short
        End Sub
        Public Property DateTime As Date
            Get
                Return Value
            End Get
            Set(value As Date)
                Me.Value = value
            End Set
        End Property
        Public Property EditValue As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                ' Setting Nothing becomes the date 1/1/0001, which the picker rejects with an
                ' ArgumentOutOfRangeException. A DevExpress DateEdit takes Nothing as an empty
                ' value.
                Me.Value = CDate(value)
            End Set
        End Property
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Controls
    Public Enum ButtonPredefines
        Combo
    End Enum

    Public Class EditorButton
        Public ReadOnly Property Kind As ButtonPredefines
        Public Sub New()
        End Sub
        Public Sub New(kind As ButtonPredefines)
            Me.Kind = kind
        End Sub
    End Class

    Public Class EditorButtonCollection
        Inherits List(Of EditorButton)
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
    Public Class RepositoryItemTimeEdit
        Implements ISupportInitialize
        Public ReadOnly Property Buttons As New EditorButtonCollection
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemTimeEdit
        Public ReadOnly Property VistaTimeProperties As New RepositoryItemTimeEdit
    End Class
End Namespace

Namespace DevExpress.XtraGrid
    ''' <summary>
    ''' A read-only grid showing its DataSource; the columns of its main view, where it has any,
    ''' give the visible columns, their captions and widths.
    ''' </summary>
    Public Class GridControl
        Inherits DataGridView
        Implements ISupportInitialize
        Private m_MainView As BaseView
        Public Property MenuManager As Object
        Public ReadOnly Property ViewCollection As New ViewRepositoryCollection

        Public Sub New()
            ' This grid is always read-only and ignores each column's AllowEdit. A DevExpress grid
            ' view is editable by default.
            Me.ReadOnly = True
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            RowHeadersVisible = False
        End Sub

        Public Property MainView As BaseView
            Get
                Return m_MainView
            End Get
            Set(value As BaseView)
                m_MainView = value
                value.GridControl = Me
            End Set
        End Property

        Protected Overrides Sub OnDataBindingComplete(e As DataGridViewBindingCompleteEventArgs)
            MyBase.OnDataBindingComplete(e)
            Dim view = TryCast(m_MainView, GridView)
            If view Is Nothing OrElse view.Columns.Count = 0 Then Return
            For Each column As DataGridViewColumn In Columns
                Dim gridColumn = view.Columns.FirstOrDefault(Function(c) String.Equals(c.FieldName, column.DataPropertyName, StringComparison.OrdinalIgnoreCase))
                column.Visible = gridColumn IsNot Nothing AndAlso gridColumn.Visible
                If column.Visible Then
                    column.HeaderText = gridColumn.Caption
                    column.Width = gridColumn.Width
                    column.DisplayIndex = Math.Min(gridColumn.VisibleIndex, Columns.Count - 1)
                End If
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Columns
    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property AllowMove As Boolean = True
        Public Property AllowShowHide As Boolean = True
    End Class

    Public Class GridColumn
        Public Property Caption As String
        Public Property FieldName As String
        Public Property Name As String
        Public Property Width As Integer = 75
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1
        Public ReadOnly Property OptionsColumn As New OptionsColumn
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Base
    Public Class BaseView
        Inherits Component
        Implements ISupportInitialize
        Public Property GridControl As GridControl
        Public Property Name As String
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class ViewRepositoryCollection
        Inherits List(Of BaseView)
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid
    Public Class GridOptionsCustomization
        Public Property AllowGroup As Boolean = True
        Public Property AllowSort As Boolean = True
    End Class

    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
    End Class

    Public Class GridView
        Inherits BaseView
        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsView As New GridOptionsView

        Public ReadOnly Property RowCount As Integer
            Get
                Return If(GridControl Is Nothing, 0, GridControl.RowCount)
            End Get
        End Property

        ''' <summary>
        ''' Focuses the last row, which scrolls it into view.
        ''' </summary>
        Public Sub MoveLast()
            Dim column = If(GridControl Is Nothing, Nothing, GridControl.Columns.Cast(Of DataGridViewColumn).FirstOrDefault(Function(c) c.Visible))
            If RowCount = 0 OrElse column Is Nothing Then Return
            GridControl.CurrentCell = GridControl.Rows(RowCount - 1).Cells(column.Index)
        End Sub
    End Class
End Namespace
