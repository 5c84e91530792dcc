' Defines the consumption book, which has a header and a detail table and a ten-field template. It
' also defines its report-based filtered view, with two buttons that launch InterfaseGarberex.exe.
' The remaining members are thin entry points that pass loading, saving, text-file imports and the
' generation and deletion of global invoices to CLS_ConsumosAYBDAL. The constructor loads the
' general configuration into a field, so every new instance performs that load.
' GeneraFacturaGlobal and GetConsumosAYB take their configuration from elsewhere instead of using
' that field.
Namespace BusinessLayer
Public Class CLS_ConsumosAYBBAL
    Public Const BookName As String = "Garberex_Consumos"
    Public Const SubSetName As String = "SubSet-Garberex_Consumos"

    ''' <summary>
    ''' Shared by Save. The other data calls each create their own CLS_ConsumosAYBDAL.
    ''' </summary>
    Dim m_EntityObjectDAL As New DataLayer.CLS_ConsumosAYBDAL
    Dim GalbedexImportProcessBAL As New Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
    Dim RenvovikOnQConfigInfo As New Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo
    Public Const TemplateVersion As String = "4.2.1.5"


    ''' <summary>
    ''' Loads the general configuration at construction, so creating this class for any purpose
    ''' performs the load. A failure in the load propagates from New.
    ''' </summary>
    Sub New()
        RenvovikOnQConfigInfo = GalbedexImportProcessBAL.LoadGeneralConfiguracion
    End Sub
    ''' <summary>
    ''' Returns ten fields, all in section E at X 5 with width 112 and length 50. Each field sits 20
    ''' units below the previous one, so the tenth, BookID, lands at 25 + 20 × 9 = 205. Tab order
    ''' starts at 5 and rises in steps of 5, except for a jump of 10 after IdCheque. Turno and Fecha
    ''' get an empty Letter; the others take A through H in order. Only the first two fields set
    ''' BaseField.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Dim col As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Dim field As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.BaseField = 1
        field.Coord_X = 5
        field.Coord_Y = 25
        field.Description = "Id Cheque"
        field.FieldName = "IdCheque"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 5
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "A"
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.BaseField = 2
        field.Coord_X = 5
        field.Coord_Y = 45
        field.Description = "Centro Consumo"
        field.FieldName = "CentroConsumo"
        field.FieldType = "TEXTO"
        field.isMandatory = False
        field.TabIndex = 15
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "B"
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 65
        field.Description = "Turno"
        field.FieldName = "Turno"
        field.FieldType = "TEXTO"
        field.isMandatory = False
        field.TabIndex = 20
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = ""
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 85
        field.Description = "Sub_Total"
        field.FieldName = "Sub_Total"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 25
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "C"
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 105
        field.Description = "Impuesto"
        field.FieldName = "Impuesto"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 30
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "D"
        field.SectionType = "E"
        col.Add(field)


        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 125
        field.Description = "Importe a Pagar"
        field.FieldName = "ImporteaPagar"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 35
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "E"
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 145
        field.Description = "Propina"
        field.FieldName = "Propina"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 40
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "F"
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 165
        field.Description = "Fecha"
        field.FieldName = "Fecha"
        field.FieldType = "FECHA"
        field.isMandatory = False
        field.TabIndex = 45
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = ""
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 185
        field.Description = "IsFacturado"
        field.FieldName = "IsFacturado"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 50
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "G"
        field.SectionType = "E"
        col.Add(field)

        field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 205
        field.Description = "BookID"
        field.FieldName = "BookID"
        field.FieldType = "NUMERO"
        field.isMandatory = False
        field.TabIndex = 55
        field.Width = 112

        field.Hide = False
        field.Length = 50
        field.Read_Only = False
        field.DefaultValue = ""
        field.Letter = "H"
        field.SectionType = "E"
        col.Add(field)

        Return col

    End Function
    ''' <summary>
    ''' AssemblyName becomes the book's ModuleName. Any failure is rethrown with the original
    ''' exception kept as the inner exception, so a structure is returned only on success.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStruc As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing
        Try
            'Creando la información del libro.
            Dim mBookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            With mBookInfo
                .Description = "Consumos de AYB"
                .HeaderTableName = "Garberex_ConsumosENC"
                .DetailTableName = "Garberex_ConsumosDET"
                .Name = BookName
                .IsForModule = True
                .ModuleName = AssemblyName
            End With

            Dim m_Template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            With m_Template
                .Description = "Consumos de AYB"
                .Fields = Me.GetTemplateFieldCollection
            End With
            BookStruc = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, mBookInfo,
                                                                                 "Book para la captura de Consumos de AYB.",
                                                                                 m_Template)
        Catch ex As Exception
            Dim mcadError As String = String.Format("CLS_ConsumosAYBDAL.GetBookStructure: {0}", ex.Message)
            Throw New Exception(mcadError, ex)
        End Try
        Return BookStruc
    End Function
    Public Function GetEntityObject(ByVal Idcheque As Integer) As EntityObjects.CLS_ConsumosAYBInfo
        Try
            Dim l_DAL As New DataLayer.CLS_ConsumosAYBDAL
            Return l_DAL.GetEntityObject(Idcheque)
        Catch ex As Exception
            Dim mcadError As String = String.Format("CLS_ConsumosAYBBAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(mcadError)
            Throw New Exception(mcadError)
        End Try
    End Function
    ''' <summary>
    ''' Chooses the operation by Id. An Id of 0 inserts and returns whatever Insert returns. Any
    ''' other value, negative included, updates the record and returns that same Id. A Nothing
    ''' argument raises an error that the catch block rewraps with its prefix.
    ''' </summary>
    Public Function Save(ByVal EntityObject As EntityObjects.CLS_ConsumosAYBInfo) As Integer
        Dim mresult As Integer = 0
        Try
            If Not EntityObject Is Nothing Then
                With EntityObject

                    If .Id = 0 Then
                        mresult = m_EntityObjectDAL.Insert(EntityObject)
                    Else
                        m_EntityObjectDAL.Update(EntityObject)
                        mresult = .Id
                    End If

                End With
            Else
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If

            Return mresult

        Catch ex As Exception
            Dim mcadError As String = String.Format("CLS_ConsumosAYBDAL.Save: {0}", ex.Message)
            Console.WriteLine(mcadError)
            Throw New Exception(mcadError)
        End Try
    End Function
    ''' <summary>
    ''' Uses the configuration passed in, which hides the field of the same name, so the
    ''' configuration loaded in the constructor is not consulted here.
    ''' </summary>
    Public Function GetConsumosAYB(ByVal RenvovikOnQConfigInfo As Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo) As DataTable
        Dim DAL As New DataLayer.CLS_ConsumosAYBDAL
        Return DAL.GetConsumosAYB(RenvovikOnQConfigInfo)
    End Function
    ''' <summary>
    ''' Passes the series straight to CLS_BasicReportsDAL.FacturasConsumos.
    ''' </summary>
    Public Sub BasicReports(Serie As String)
        Dim DAL As New DataLayer.CLS_BasicReportsDAL
        DAL.FacturasConsumos(Serie)
    End Sub
    ''' <summary>
    ''' Reruns reuse what exists. If the view is already configured, both buttons are saved against
    ''' it again. Otherwise the view is created only when the report Garberex_rptFacturasConsumos
    ''' exists with a positive Id; if it does not, Nothing is returned and no buttons are saved.
    ''' </summary>
    Public Function GetOrCreateDefaultSubset() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
        ' The view is looked up by SubSetName. A non-Nothing result decides the reuse branch
        ' below.
        Dim mResult As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = Nothing
        Dim mSubSetBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet
        Dim mSubSet As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = mSubSetBAL.GetSubSetConfiguration(SubSetName)
        Dim m_ButtonBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
        Dim mButton As New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
        Dim mButtonDelete As New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo

        Dim mButtons As New List(Of CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)
        Dim mButtons2 As New List(Of CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)

        ' The two buttons differ only in prompt, description and the third token of ExeParameters.
        ' Both launch the same executable, with the user, password and selected document number
        ' substituted into the parameter string.
        With mButton
            .ProgramName = "Minetra"
            .ProgramSectionName = "Subconjunto"
            .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeAsProcess
            .Prompt = "Genera Prefactura"
            .Description = "Genera Prefactura de los Documentos seleccionados"
            .ExeFullPath = "InterfaseGarberex.exe"
            .ExeParameters = "&USR &PASS FGC &NUM_DOC"
            ' The search runs while only the identifying properties are set, before Order, Id and
            ' MinetraOptionType, so it matches on program, section, process type, text and command
            ' line.
            mButtons = m_ButtonBAL.FindBy(mButton)
            .Order = 1
            ' Copying the Id of the first match gives Save the existing button's Id, rather than
            ' leaving a new button with no Id.
            If Not mButtons Is Nothing Then .Id = mButtons(0).Id
            .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.PorCondicion
        End With

        With mButtonDelete
            .ProgramName = "Minetra"
            .ProgramSectionName = "Subconjunto"
            .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.ExeAsProcess
            .Prompt = "Eliminar"
            .Description = "Elimina registros seleccionados"
            .ExeFullPath = "InterfaseGarberex.exe"
            .ExeParameters = "&USR &PASS DELC &NUM_DOC"
            mButtons2 = m_ButtonBAL.FindBy(mButtonDelete)
            .Order = 1
            If Not mButtons2 Is Nothing Then .Id = mButtons2(0).Id
            .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.PorCondicion
        End With


        If Not mSubSet Is Nothing Then

            'Instalando el botón
            mButton.IdConfiguracion = mSubSet.Id
            ' Each button is tied to the view through IdConfiguracion before it is saved, and this
            ' happens on both branches.
            m_ButtonBAL.Save(mButton)

            mButtonDelete.IdConfiguracion = mSubSet.Id
            m_ButtonBAL.Save(mButtonDelete)

            mResult = mSubSet
        Else
            'Here we create a new Subset configuration.

            'Looking for the report.
            Dim m_ReportBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim mReportInfo = m_ReportBAL.GetReport("Garberex_rptFacturasConsumos")

            If Not IsNothing(mReportInfo) AndAlso mReportInfo.Id > 0 Then

                ' The new view is read-only: there is no edit or new. It allows selecting several
                ' rows, shows only the Excel button, and takes its rows from the report found
                ' above.
                mSubSet = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo

                With mSubSet
                    .AllowEdit = False
                    .AllowNew = False
                    .Code = SubSetName
                    .DisplayEmailButton = False
                    .DisplayExcelButton = True
                    .DisplayPreviewButton = False
                    .MultiSelect = True
                    .SourceId = mReportInfo.Id
                    .SourceType = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Report
                    .Title = "Consumos de AYB"
                End With

                'Setting basic information.
                mSubSet.Id = mSubSetBAL.Save(mSubSet)


                'Instalando el botón
                mButton.IdConfiguracion = mSubSet.Id
                m_ButtonBAL.Save(mButton)

                mButtonDelete.IdConfiguracion = mSubSet.Id
                m_ButtonBAL.Save(mButtonDelete)

                mResult = mSubSet
            Else

            End If

        End If


        Return mResult

    End Function

    ''' <summary>
    ''' Runs the DAL once for each comma-separated series in SerieConsumos. For example, "A,B" gives
    ''' two calls, and if they return 12 and 0, only 12 is kept. Entries are passed exactly as
    ''' split, so a space after a comma stays in the series name. The collected numbers are joined
    ''' as "12,15" and shown in a message box, unless Interfase is True. Errors are rethrown with
    ''' only their message.
    ''' </summary>
    Public Sub GeneraFacturaGlobal(Folios As String, Optional Interfase As Boolean = False)
        Try

            Dim m_Bal As New Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
            Dim Config As Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo = m_Bal.LoadGeneralConfiguracion()
            Dim Series = Config.SerieConsumos.Split(",")

            Dim mFacturas As New List(Of Integer)()

            Dim m_Dal As New DataLayer.CLS_ConsumosAYBDAL

            For index = 0 To Series.Count - 1

                Dim mNumDoc As Integer = m_Dal.GeneraFacturaGlobal(Folios, Config, Series(index), Interfase)
                ' A result of 0 or less from a series is left out of the list and the message.
                If mNumDoc > 0 Then
                    mFacturas.Add(mNumDoc)
                End If
            Next

            Dim mLaFactura As String = ""
            If mFacturas.Count > 0 Then

                For Each mFacByDoc As String In mFacturas
                    mLaFactura = IIf(mLaFactura = "", String.Format("{0}", mFacByDoc), String.Format("{0},{1}", mLaFactura, mFacByDoc))
                Next

                If Interfase = False Then
                    MessageBox.Show(String.Format("Se genero la Pre Factura: {0}", mLaFactura))
                End If

            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Always asks for confirmation first. Answering No returns 0 without touching the data. The
    ''' success message appears only when the DAL returns exactly 1, and that value is returned
    ''' either way.
    ''' </summary>
    Public Function EliminarFacturaGlobal(Folios As String) As Integer
        Dim Respuesta As Integer = 0
        If MsgBox("¿Desea eliminar los registros seleccionados?", MsgBoxStyle.YesNo, "Eliminar Registros") = MsgBoxResult.Yes Then
            Dim m_Dal As New DataLayer.CLS_ConsumosAYBDAL()
            Respuesta = m_Dal.EliminarFacturaGlobal(Folios)
            If Respuesta = 1 Then
                MsgBox("Registros Eliminados")
            End If
        End If
        Return Respuesta
    End Function
    ''' <summary>
    ''' Passes Interfase through unchanged to the DAL. A failure is rewrapped with this method's
    ''' prefix and keeps the original exception as the inner exception.
    ''' </summary>
    Public Sub ImportTXT(fileInfo As IO.FileInfo, Optional Interfase As Boolean = False)
        Try
            Dim DAL As New DataLayer.CLS_ConsumosAYBDAL
            DAL.ImportTXT(fileInfo, Interfase)
        Catch ex As Exception
            Dim mcadError As String = String.Format("CLS_ConsumosAYBBAL.ImportTXT: {0}", ex.Message)
            Throw New Exception(mcadError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Behaves like ImportTXT but calls the DAL's payment import, using the same pass-through of
    ''' Interfase and the same error wrapping.
    ''' </summary>
    Public Sub ImportPagoTXT(fileInfo As IO.FileInfo, Optional Interfase As Boolean = False)
        Try
            Dim DAL As New DataLayer.CLS_ConsumosAYBDAL
            DAL.ImportPagoTXT(fileInfo, Interfase)
        Catch ex As Exception
            Dim mcadError As String = String.Format("CLS_ConsumosAYBBAL.ImportPagoTXT: {0}", ex.Message)
            Throw New Exception(mcadError, ex)
        End Try
    End Sub

End Class
End Namespace
