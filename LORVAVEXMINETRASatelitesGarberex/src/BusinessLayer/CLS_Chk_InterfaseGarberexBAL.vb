' Registers the Garberex module with the book framework and builds its objects in a fixed order.
' ExecuteAssemblyBookStructure runs the base setup first. It then creates the reception book, the
' basic reports, the filtered views and the triggers, each through its own business class.
' GetDefaultBookStruct separately supplies the three record books (Boletos, consumption and
' Bitacora), each built under the module name held in m_Assembly.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK

Namespace BusinessLayer

    ''' <summary>
    ''' Registers the Garberex module with the book framework: its record books, reports, filtered
    ''' views and triggers.
    ''' </summary>
    Public Class CLS_Chk_InterfaseGarberexBAL

        Inherits LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

        ''' <summary>
        ''' Module name handed to every GetBookStructure call, which stores it as the book's
        ''' ModuleName; it is separate from m_AssemblyName, which GetAssemblyName reports.
        ''' </summary>
        Private Const m_Assembly As String = "Garberex"
        ''' <summary>
        ''' Assembly name.
        ''' </summary>
        Private Const m_AssemblyName As String = "InterfaseGarberex"
        ''' <summary>
        ''' Assembly description.
        ''' </summary>
        Private Const m_AssemblyDescription As String = "Interfase Garberex."
        ''' <summary>
        ''' Assembly code.
        ''' </summary>
        Private Const m_AssemblyCode As String = "InterfaseGarberex"
        ''' <summary>
        ''' Name of the default executable program for this assembly.
        ''' </summary>
        Private Const mDefaultExe As String = "InterfaseGarberex.exe"
        Public ApplicationPath As String = ""

        Public Const TemplateVersion As String = "4.2.1.1"

        ''' <summary>
        ''' Always returns 0 when it completes. Any failure is written to the console and rethrown
        ''' as a new exception that carries only the prefixed message text.
        ''' </summary>
        Public Overrides Function ExecuteAssemblyBookStructure() As Integer
            Dim mResult As Integer = 0

            Try
                ' The base structure is executed before any Garberex objects are added.
                MyBase.ExecuteAssemblyBookStructure()

                CreaFacturasPublicoGeneral()
                CreaReportesBasicos()
                ' Runs after the reports are created, because a view such as the consumption one
                ' is only created when its source report is already found.
                CreteSubSet()
                CreateTriggers()

                Return mResult
            Catch ex As Exception
                Dim mcadError As String = String.Format("CLS_Chk_InterfaseGarberexBAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
                Console.WriteLine(mcadError)
                Throw New Exception(mcadError)
            End Try

        End Function

        Public Overrides Function GetAssemblyDescription() As String

            Return m_AssemblyDescription

        End Function

        Public Overrides Function GetAssemblyIcon() As System.Drawing.Image

            Return My.Resources.Resources.Garberex

        End Function

        Public Overrides Function GetAssemblyName() As String

            Return m_AssemblyName

        End Function

        Public Overrides Function GetAssemblyUrl() As String

            Return "http://www.invoicing-vendor.example/Invent/"

        End Function

        ''' <summary>
        ''' Builds one book structure per business class, in the order Boletos, consumption,
        ''' Bitacora. Each uses m_Assembly as the module name.
        ''' </summary>
        Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
            Try
                'loading important books.
                Dim mBookStruct_Collection As New Generic.List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)

                Dim m_EntityObjectBAL As New CLS_BoletosBAL(False)
                mBookStruct_Collection.Add(m_EntityObjectBAL.GetBookStructure(m_Assembly))

                Dim m_EntityObjectBAL2 As New CLS_ConsumosAYBBAL
                mBookStruct_Collection.Add(m_EntityObjectBAL2.GetBookStructure(m_Assembly))

                Dim m_EntityObjectBAL3 As New CLS_BitacoraBAL
                mBookStruct_Collection.Add(m_EntityObjectBAL3.GetBookStructure(m_Assembly))

                Return mBookStruct_Collection
            Catch ex As Exception
                Dim mcadError As String = String.Format("CLS_Chk_InterfaseGarberexBAL.GetDefaultBookStruct: {0}", ex.Message)
                Console.WriteLine(mcadError)
                Throw New Exception(mcadError)
            End Try
        End Function

        ''' <summary>
        ''' Procesa la generación de nuevos elementos para el Core Log-IN
        ''' </summary>
        Private Sub CreaFacturasPublicoGeneral()
            Dim m_RecepcionBAL As New CLS_RecepcionBAL
            m_RecepcionBAL.CreateBookFGRecepcion()
        End Sub
        Private Sub CreaReportesBasicos()
            Dim m_BasicReportsBAL As New CLS_BasicReportsBAL
            m_BasicReportsBAL.CreateBasicReports()
        End Sub
        ''' <summary>
        ''' Each call finds an existing view or creates it, so running setup again reuses what
        ''' exists. CLS_BasicReportsBAL contributes four report views of its own.
        ''' </summary>
        Private Sub CreteSubSet()
            Dim bal As New CLS_RecepcionBAL
            'Creación de Subsets
            bal.GetOrCreateDefaultSubset()

            Dim m_EntityObjectBAL As New CLS_BoletosBAL(False)
            m_EntityObjectBAL.GetOrCreateDefaultSubset()

            Dim m_EntityObjectBAL2 As New CLS_ConsumosAYBBAL
            m_EntityObjectBAL2.GetOrCreateDefaultSubset()

            Dim m_EntityObjectBAL3 As New CLS_BitacoraBAL
            m_EntityObjectBAL3.GetOrCreateDefaultSubset()

            Dim m_BasicReportsBAL As New CLS_BasicReportsBAL
            m_BasicReportsBAL.GetOrCreatetRefacturarSubset()
            m_BasicReportsBAL.GetOrCreatetFacturasEmitidasTXTSubset()
            m_BasicReportsBAL.GetOrCreatetFoliosEmitidosSubset()
            m_BasicReportsBAL.GetOrCreatetRefacturarSubset2022()

        End Sub
        Private Sub CreateTriggers()
            Dim bal As New CLS_BasicReportsBAL
            bal.CreateTriggers()
        End Sub
    End Class
End Namespace
