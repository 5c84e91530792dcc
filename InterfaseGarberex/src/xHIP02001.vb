' Runs a business-layer process on a background thread and shows its log messages in a DevExpress
' grid. Load copies the public option fields into the business object, creates the thread without
' starting it, and binds the grid. The thread is started by the start button, or automatically
' when AutoStart or Consumo is set. Closing asks for confirmation and aborts a live thread.
' Minimizing shows a tray balloon, and the tray menu restores the window to its size at load.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading
Imports System.Data
Imports DevExpress.Data

Public Class xHIP02001
    ''' <summary>
    ''' These option fields are read only in Load, so they must be set before the form loads; later
    ''' changes never reach the business object.
    ''' </summary>
    Public AutoStart As Boolean = False
    Public Consumo As Boolean = False
    Public BackEnd As Boolean = False
    Public Centros As String = ""
    Public Facturas As Boolean = True
    Public Pagos As Boolean = True
    Dim m_Thread As Thread
    ''' <summary>
    ''' Size captured in Load and reapplied when the window is restored from the tray menu.
    ''' </summary>
    Dim m_size As Size

    Private Sub SetDataGridViewStyle()
        ' The message table must be prepared before the view over dtMENSAJES is built and bound to
        ' the grid.
        Call InitMessageLogTable()
        Dim m_dataView As New DataView(dtMENSAJES)
        GridControl1.DataSource = m_dataView
    End Sub

    Private Sub xHIP02001_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        ' Disposal also aborts the thread, covering disposal that does not pass through
        ' FormClosing.
        If Not m_Thread Is Nothing AndAlso m_Thread.IsAlive Then
            Try
                m_Thread.Abort()
            Catch ex As ThreadAbortException
            End Try
        End If
    End Sub

    Private Sub xHIP02001_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If MessageBox.Show("¿Desea salir de la Interfase?", "Seleccione una opción",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
            ' A live thread, running or sleeping between passes, is aborted; as a background
            ' thread it does not keep the process alive.
            If Not m_Thread Is Nothing AndAlso m_Thread.IsAlive Then
                Try
                    m_Thread.Abort()
                Catch ex As ThreadAbortException
                End Try
            End If
            MyBase.Dispose()
        Else
            ' Answering No, which is the default button, keeps the form open.
            e.Cancel = True
        End If
    End Sub

    Private Sub xHIP02001_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Dim _BAL = New BusinessLayer.CLS_BoletosBAL(BackEnd)
        m_size = Me.Size
        ' Cross-thread checks are turned off for WinForms and DevExpress, so control access from
        ' the background thread raises no cross-thread errors.
        CheckForIllegalCrossThreadCalls = False
        DevExpress.Data.CurrencyDataController.DisableThreadingProblemsDetection = True
        _BAL.OnlyConsumos = Consumo
        _BAL.BackEnd = BackEnd
        _BAL.Centros = Centros
        _BAL.Facturas = Facturas
        _BAL.Pagos = Pagos
        m_Thread = New Threading.Thread(AddressOf _BAL.Process)
        m_Thread.Name = "Subproceso de Facturacion"
        m_Thread.IsBackground = True
        Call SetDataGridViewStyle()
        ' Consumo alone is enough to start processing without a click.
        If AutoStart Or Consumo Then
            btnIniciar.PerformClick()
        End If

    End Sub

    Private Sub btnIniciar_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnIniciar.ItemClick
        Try
            Call SetNewMensaje("Iniciando subproceso de Carga." & Now.ToShortDateString & " " & Now.ToShortTimeString, EntityObjects.CLS_BitacoraINFO.eTipoMensaje.Informacion, True, False)
            If m_Thread IsNot Nothing Then
                ' A sleeping or finished thread is not Running, so Start throws
                ' ThreadStateException and the catch shows its message.
                If Not m_Thread.ThreadState = ThreadState.Running Then
                    m_Thread.Start()
                End If
            End If
            ' Disabling the button limits the UI to a single start.
            btnIniciar.Enabled = False
        Catch ex As Exception
            MessageBox.Show(String.Format("{0}", ex.Message))
        End Try
    End Sub

    Private Sub btnSalir_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSalir.ItemClick
        Me.Close()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        AbrirInterfaseFacturakToolStripMenuItem.PerformClick()
    End Sub

    Private Sub NotifyIcon1_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseMove
        NotifyIcon1.Text = "Interfase Facturak Garberex"
    End Sub

    Private Sub AbrirInterfaseFacturakToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AbrirInterfaseFacturakToolStripMenuItem.Click
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Size = m_size
        Me.Activate()
        Me.Focus()
    End Sub

    Private Sub CerrarInterfaseFacturakToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CerrarInterfaseFacturakToolStripMenuItem.Click
        btnSalir.PerformClick()
    End Sub

    Private Sub xHIP02001_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Minimized
            ' The balloon is requested with a 3000 ms timeout.
            NotifyIcon1.ShowBalloonTip(3000)
        End If
    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        If Not Me.WindowState = FormWindowState.Minimized Then
            ' Keeps the newest log row in view, but only while visible and with at least two rows.
            If GridView1.RowCount > 1 Then
                GridView1.MoveLast()
            End If
        End If
    End Sub

    Private Sub BarLargeButtonItem2_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarLargeButtonItem2.ItemClick
        ' Routing through btnSalir makes this button show the same exit confirmation.
        btnSalir.PerformClick()
    End Sub
End Class
