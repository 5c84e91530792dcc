Namespace BusinessLayer
''' <summary>
''' Log book Garberex_Bitacora: its template and structure, its filtered view, and the entries that
''' SetNewMensaje pushes.
''' </summary>
Public Class CLS_BitacoraBAL
    ''' <summary>
    ''' Book name shared by PushBitacora, which inserts into it, and GetBookStructure, which defines
    ''' it, so entries land in the defined book.
    ''' </summary>
    Public Const BookName As String = "Garberex_Bitacora"
    ''' <summary>
    ''' The view is both looked up and saved under this code, which lets a rerun find the one saved
    ''' earlier.
    ''' </summary>
    Public Const SubSetName As String = "SubSet-Garberex_Bitacora"

    ''' <summary>
    ''' Writes one entry with the message type stored as its integer value, the time read from the
    ''' local clock at the moment of the call, and the text unchanged.
    ''' </summary>
    Public Sub PushBitacora(ByVal Tipo As EntityObjects.CLS_BitacoraINFO.eTipoMensaje, ByVal Mensaje As String)
        Dim lFields As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
        lFields.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName:=EntityObjects.CLS_BitacoraINFO.FieldNames.Tipo, FieldValue:=CInt(Tipo), FieldType:=CoreFoundation.eBook.DataLayer.ModEnums.FieldType.NumericType))
        lFields.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName:=EntityObjects.CLS_BitacoraINFO.FieldNames.Fecha, FieldValue:=Now, FieldType:=CoreFoundation.eBook.DataLayer.ModEnums.FieldType.DateType))
        lFields.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName:=EntityObjects.CLS_BitacoraINFO.FieldNames.Mensaje, FieldValue:=Mensaje, FieldType:=CoreFoundation.eBook.DataLayer.ModEnums.FieldType.TextualVariableLength))
        CoreFoundation.eBook.DataLayer.Functions.InsertinBook(BookName:=BookName, Fields:=lFields, Values:=Nothing, CnnString:=LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Sub

    ''' <summary>
    ''' Builds one read-only, optional field whose position follows from Index: Y is 5 + 20 × Index
    ''' and tab order 5 × Index, so Index 1, 2, 3 gives Y 25, 45, 65 and tabs 5, 10, 15.
    ''' </summary>
    Private Function NewField(FieldName As String, Description As String, FieldType As String, Letter As String, Index As Integer) As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        Dim field As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        field.BaseField = Index
        field.Coord_X = 5
        field.Coord_Y = 5 + 20 * Index
        field.Description = Description
        field.FieldName = FieldName
        field.FieldType = FieldType
        field.isMandatory = False
        field.TabIndex = 5 * Index
        field.Width = 112
        field.Hide = False
        ' Only the type string "TEXTO" gets 4000 characters; every other type gets 50.
        field.Length = IIf(FieldType = "TEXTO", 4000, 50)
        field.Read_Only = True
        field.DefaultValue = ""
        field.Letter = Letter
        field.SectionType = "E"
        Return field
    End Function

    ''' <summary>
    ''' Describes the book's header and detail tables and a template holding the three fields
    ''' PushBitacora fills, registered as a module book of the given assembly.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Try
            Dim mBookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            With mBookInfo
                .Description = "Bitacora de Movimientos"
                .HeaderTableName = "Garberex_BitacoraENC"
                .DetailTableName = "Garberex_BitacoraDET"
                .Name = BookName
                .IsForModule = True
                .ModuleName = AssemblyName
            End With
            Dim m_Template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            With m_Template
                .Description = "Bitacora de Movimientos"
                .Fields = New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
                ' Field names come from the same FieldNames constants PushBitacora uses, so
                ' inserted values map onto these columns; the rising Index stacks them top to
                ' bottom.
                .Fields.Add(NewField(EntityObjects.CLS_BitacoraINFO.FieldNames.Tipo, "Tipo", "NUMERO", "A", 1))
                .Fields.Add(NewField(EntityObjects.CLS_BitacoraINFO.FieldNames.Fecha, "Fecha", "FECHA", "B", 2))
                .Fields.Add(NewField(EntityObjects.CLS_BitacoraINFO.FieldNames.Mensaje, "Mensaje", "TEXTO", "C", 3))
            End With
            Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, mBookInfo, "Book de la bitacora de movimientos.", m_Template)
        Catch ex As Exception
            ' Any failure is rethrown with the method name prefixed and the original kept as the
            ' inner exception.
            Throw New Exception(String.Format("CLS_BitacoraBAL.GetBookStructure: {0}", ex.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' Reruns reuse the view; it is created only when the report Garberex_rptBitacora exists.
    ''' </summary>
    Public Function GetOrCreateDefaultSubset() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
        Dim mSubSetBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet
        Dim mSubSet As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = mSubSetBAL.GetSubSetConfiguration(SubSetName)
        ' An existing view is returned as stored, without the settings below being applied.
        If Not mSubSet Is Nothing Then Return mSubSet
        Dim mReportInfo = New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL().GetReport(DataLayer.CLS_BasicReportsDAL.rptBitacoraMovimientos)
        ' Nothing is saved here, so a later call tries again; callers must handle a Nothing
        ' result.
        If IsNothing(mReportInfo) OrElse mReportInfo.Id <= 0 Then Return Nothing
        mSubSet = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
        With mSubSet
            ' The view is read-only and single-select, and Excel is its only button.
            .AllowEdit = False
            .AllowNew = False
            .Code = SubSetName
            .DisplayEmailButton = False
            .DisplayExcelButton = True
            .DisplayPreviewButton = False
            .MultiSelect = False
            .SourceId = mReportInfo.Id
            .SourceType = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Report
            .Title = "Bitacora de Movimientos"
        End With
        ' Save's return value becomes the Id, so the caller receives the stored record's key.
        mSubSet.Id = mSubSetBAL.Save(mSubSet)
        Return mSubSet
    End Function
End Class
End Namespace
