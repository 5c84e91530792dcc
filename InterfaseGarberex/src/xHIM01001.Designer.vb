<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class xHIM01001
    Inherits LORVAVEX.MINETRA.WinForms.MinetraMainMenuRibbonMDIForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(xHIM01001))
        Me.BarSubItem1 = New DevExpress.XtraBars.BarSubItem()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LargeImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SmallImageStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MainApplicationMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        '
        '
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.BarSubItem1})
        Me.RibbonControl.MaxItemId = 50
        Me.RibbonControl.Size = New System.Drawing.Size(813, 49)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'LargeImage
        '
        Me.LargeImage.ImageStream = CType(resources.GetObject("LargeImage.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.LargeImage.Images.SetKeyName(0, "Documents New_32x32.png")
        Me.LargeImage.Images.SetKeyName(1, "Documents Timestamp_32x32.png")
        Me.LargeImage.Images.SetKeyName(2, "Documents Check Out_32x32.png")
        Me.LargeImage.Images.SetKeyName(3, "Documents Check_32x32.png")
        Me.LargeImage.Images.SetKeyName(4, "Documents Delete_32x32.png")
        Me.LargeImage.Images.SetKeyName(5, "Perspective Save Configuration_32x32.png")
        Me.LargeImage.Images.SetKeyName(6, "Group_32x32.png")
        Me.LargeImage.Images.SetKeyName(7, "Shipping 2.png")
        Me.LargeImage.Images.SetKeyName(8, "Software.png")
        Me.LargeImage.Images.SetKeyName(9, "Bank 2 Add_32x32.png")
        Me.LargeImage.Images.SetKeyName(10, "Building_32x32.png")
        Me.LargeImage.Images.SetKeyName(11, "Graphic-Design_32x32.png")
        Me.LargeImage.Images.SetKeyName(12, "Industrial_32x32.png")
        Me.LargeImage.Images.SetKeyName(13, "Industrial-2_32x32.png")
        Me.LargeImage.Images.SetKeyName(14, "Mathematics_32x32.png")
        Me.LargeImage.Images.SetKeyName(15, "Printing-and-Publishing_32x32.png")
        Me.LargeImage.Images.SetKeyName(16, "Security_32x32.png")
        Me.LargeImage.Images.SetKeyName(17, "Mail List.png")
        Me.LargeImage.Images.SetKeyName(18, "Logout.png")
        Me.LargeImage.Images.SetKeyName(19, "Check Book.png")
        Me.LargeImage.Images.SetKeyName(20, "confg_32.png")
        '
        'SmallImageStatus
        '
        Me.SmallImageStatus.ImageStream = CType(resources.GetObject("SmallImageStatus.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.SmallImageStatus.Images.SetKeyName(0, "User 3_12x12.png")
        Me.SmallImageStatus.Images.SetKeyName(1, "Software.png")
        Me.SmallImageStatus.Images.SetKeyName(2, "Window.png")
        Me.SmallImageStatus.Images.SetKeyName(3, "Symbol New.png")
        Me.SmallImageStatus.Images.SetKeyName(4, "Symbol Information 2.png")
        Me.SmallImageStatus.Images.SetKeyName(5, "Email Edit 2.png")
        Me.SmallImageStatus.Images.SetKeyName(6, "Flag.png")
        '
        'XtraMinetraToolBar1
        '
        Me.XtraMinetraToolBar1.Location = New System.Drawing.Point(766, 49)
        Me.XtraMinetraToolBar1.Size = New System.Drawing.Size(47, 375)
        '
        'MainApplicationMenu
        '
        Me.MainApplicationMenu.ItemLinks.Add(Me.BarSubItem1)
        '
        'BarSubItem1
        '
        Me.BarSubItem1.Caption = "BarSubItem1"
        Me.BarSubItem1.Id = 49
        Me.BarSubItem1.Name = "BarSubItem1"
        '
        'xHIM01001
        '
        Me.Appearance.Image = CType(resources.GetObject("xHIM01001.Appearance.Image"), System.Drawing.Image)
        Me.Appearance.Options.UseImage = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(813, 455)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "xHIM01001"
        Me.Text = "xHIM01001"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LargeImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SmallImageStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MainApplicationMenu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
End Class
