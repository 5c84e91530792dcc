' Dispatches a menu option key, set at construction, to one Garberex operation: a table-structure
' check, the interface form, global invoice generation or deletion, re-invoicing or the TXT form.
' PerformOption matches the trimmed, upper-cased key and each handler reads its arguments by
' position from ParameterList. Any exception that reaches PerformOption is shown with the key and
' ends the process. The three delete handlers catch their own errors, so they never reach that
' path.
Option Explicit On
Option Strict On


Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.Satelites.Garberex.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.Common

Namespace Classes
    Public Class CLS_MenuOption
        Inherits BaseMenuOptions

        ''' <summary>
        ''' The key string goes to the base class; PerformOption later reads OptionKeys and
        ''' ParameterList from it.
        ''' </summary>
        Sub New(ByVal MenuOptionKeys As String)
            MyBase.New(MenuOptionKeys)
        End Sub

        Public Overrides Sub PerformOption()
            Try
                ' Trim and ToUpper make matching case- and space-insensitive, so " chk" selects
                ' the CHK branch.
                Select Case Me.OptionKeys.Trim.ToUpper()
                    Case "CHK"
                        Me.ExecuteChk_InterfaseGarberex()
                    Case "PROCESS"
                        Me.InterfaseProcess()
                    Case "BACKEND"
                        ' End stops the application as soon as the modal interface form closes.
                        Me.InterfaseProcess()
                        End
                    Case "FGR"
                        Me.GeneraFGR()
                    Case "FGB"
                        Me.GeneraFGB()
                    Case "FGC"
                        Me.GeneraFGC()
                    Case "BOLETOS"
                        Me.CargaBoletos()
                    Case "REFACTURAR"
                        Me.GeneraRefactura()
                    Case "DELR"
                        Me.EliminaFacturaGlobalRecepcion()
                    Case "DELC"
                        Me.EliminaFacturaGlobalConsumos()
                    Case "DELB"
                        Me.EliminaFacturaGlobalBoletos()
                    Case "GENERATXT"
                        Me.GeneraTXT()
                    Case Else
                        MessageBox.Show("InterfaseGarberex.EXE Opción seleccionada no existe.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Select
            Catch ex As Exception
                ' Failures from any handler, such as a missing positional parameter, are shown
                ' here and the application then ends.
                MessageBox.Show($"PerformOption: {ex.Message}: {Me.OptionKeys.Trim.ToUpper()}")
                End
            End Try
        End Sub

#Region "Option Implementation"

        ''' <summary>
        ''' Returns True only when the user confirms and the structure check and its closing message
        ''' both finish; declining or any exception returns False.
        ''' </summary>
        Private Function ExecuteChk_InterfaseGarberex() As Boolean
            Dim frmProgress As WinForms.xFrmProgress = Nothing
            Dim ChkResult As Integer = 0
            Try

                If (MessageBox.Show("Con este proceso verificará la estructura de las tablas que usa Facturacion de Garberex. El proceso puede tardar un par de minutos. ¿Confirma que desea ejecutar el proceso de verificación de tablas?" _
                    , "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                    Dim Chk_InterfaseGarberex = New BusinessLayer.CLS_Chk_InterfaseGarberexBAL With {.ApplicationPath = Application.StartupPath}
                    ' The progress form is built on the checker's ProgressTable and shown before
                    ' the check starts; Finally disposes it on every path.
                    frmProgress = New xFrmProgress(Chk_InterfaseGarberex.ProgressTable)
                    frmProgress.Show()
                    Chk_InterfaseGarberex.ExecuteAssemblyBookStructure()
                    MessageBox.Show("Proceso de verificación terminado correctamente." _
                    , "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ChkResult = -1
                End If
                Return (ChkResult <> 0)
            Catch ex As Exception
                MessageBox.Show($"ExecuteChk_INVENT: {ex.Message}")
                Return (ChkResult <> 0)
            Finally
                If Not frmProgress Is Nothing Then
                    frmProgress.Dispose()
                End If
            End Try
        End Function

        Private Sub InterfaseProcess()
            Dim frmInterfaseBackEnd As New xHIP02001 With {.WindowState = FormWindowState.Normal}
            Try
                ' These three flags all test the same first parameter, so at most one of them is
                ' True.
                frmInterfaseBackEnd.AutoStart = Me.ParameterList(0).ToString.Trim.ToUpper = "AUTOSTART"
                frmInterfaseBackEnd.Consumo = Me.ParameterList(0).ToString.Trim.ToUpper = "CONSUMO"
                frmInterfaseBackEnd.BackEnd = Me.ParameterList(0).ToString.Trim.ToUpper = "BACKEND"
                If frmInterfaseBackEnd.Consumo Then
                    frmInterfaseBackEnd.Centros = Me.ParameterList(1).ToString.Trim
                    ' Example: ("CONSUMO", "C1", "1") sets Centros to "C1" and Facturas to True;
                    ' Pagos stays False because Count is 3, not more than 3.
                    If Me.ParameterList.Count > 2 Then frmInterfaseBackEnd.Facturas = Me.ParameterList(2).ToString.Trim.ToUpper = "1"
                    If Me.ParameterList.Count > 3 Then frmInterfaseBackEnd.Pagos = Me.ParameterList(3).ToString.Trim.ToUpper = "1"
                End If
            Catch ex As Exception
                ' Flags set before the failure keep their values; only AutoStart is reset. The
                ' form is still shown afterwards.
                frmInterfaseBackEnd.AutoStart = False
            End Try
            frmInterfaseBackEnd.ShowDialog()
        End Sub

        Private Sub GeneraFGR()
            Dim ObjBAL As New BusinessLayer.CLS_RecepcionBAL
            ObjBAL.GeneraFacturaGlobal(Me.ParameterList(0))
        End Sub

        Private Sub GeneraFGB()
            Dim ObjBAL As New BusinessLayer.CLS_BoletosBAL(False)
            ObjBAL.GeneraFacturaGlobal(Me.ParameterList(0))
        End Sub

        Private Sub GeneraFGC()
            Dim ObjBAL As New BusinessLayer.CLS_ConsumosAYBBAL
            ' Unlike the reception and ticket handlers, this call takes a second argument, here
            ' False.
            ObjBAL.GeneraFacturaGlobal(Me.ParameterList(0), False)
        End Sub

        Private Sub CargaBoletos()
            Dim ObjBAL As New BusinessLayer.CLS_BoletosBAL(False)
        End Sub

        Sub saveLog(Message As String, type As String)
            Try
                ' The arguments are placed out of order: the name is built as
                ' Log-{initials}-{project code}-{yyyyMMdd}.txt, giving one file per user, project
                ' and day under a relative Temp folder.
                Dim path As String = String.Format("Temp/Log-{1}-{2}-{0}.txt", Date.Now.ToString("yyyyMMdd"), PROCNASA.GLOBAL.gUsuario.Iniciales, PROCNASA.GLOBAL.CONFIG.ProjectCode)
                If Not IO.Directory.Exists("Temp") Then
                    IO.Directory.CreateDirectory("Temp")
                End If
                If Not IO.File.Exists(path) Then
                    Dim sw = IO.File.Create(path)
                    sw.Dispose()
                End If
                Dim FILE As System.IO.StreamWriter
                FILE = System.IO.File.AppendText(path)
                FILE.Write(String.Format("{0} [{1}]:{2}", Date.Now, type, Message))
                FILE.WriteLine()
                FILE.Flush()
                FILE.Close()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub GeneraRefactura()
            Dim objBAL As New BusinessLayer.CLS_BasicReportsBAL
            Dim cancel As Boolean = False
            ' A fourth parameter of any value sets cancel; the first three are always passed and
            ' must exist.
            If Me.ParameterList.Count > 3 Then
                cancel = True
            End If
            objBAL.GeneraRefactura(Me.ParameterList(0), Me.ParameterList(1), Me.ParameterList(2), cancel)
        End Sub

        ''' <summary>
        ''' Errors are shown as a message, with their cause, and not rethrown, so a failed delete does
        ''' not end the process.
        ''' </summary>
        Private Sub EliminaFacturaGlobalRecepcion()
            Try
                Dim ObjBAL As New BusinessLayer.CLS_RecepcionBAL
                ObjBAL.EliminarFacturaGlobal(Me.ParameterList(0))
            Catch ex As Exception
                MsgBox($"Registros no seleccionados: {ex.Message}")
            End Try
        End Sub

        Private Sub EliminaFacturaGlobalConsumos()
            Try
                Dim ObjBAL As New BusinessLayer.CLS_ConsumosAYBBAL
                ObjBAL.EliminarFacturaGlobal(Me.ParameterList(0))
            Catch ex As Exception
                MsgBox($"Registros no seleccionados: {ex.Message}")
            End Try
        End Sub
        ''' <summary>
        ''' Uses the same ticket business object, created with False, as GeneraFGB.
        ''' </summary>
        Private Sub EliminaFacturaGlobalBoletos()
            Try
                Dim ObjBAL As New BusinessLayer.CLS_BoletosBAL(False)
                ObjBAL.EliminarFacturaGlobal(Me.ParameterList(0))
            Catch ex As Exception
                MsgBox($"Registros no seleccionados: {ex.Message}")
            End Try
        End Sub

        Private Sub GeneraTXT()
            ' ShowDialog blocks until the TXT form closes.
            Dim frmGeneraTXT As New xHIP03001 With {.WindowState = FormWindowState.Normal}
            frmGeneraTXT.ShowDialog()
        End Sub
#End Region
    End Class
End Namespace
