' Acts as the business layer behind a parking-ticket book in the eBook framework. It builds that
' book's field layout and structure, and saves ticket records through a DAL by inserting or
' updating. It also hands Paradox, CSV and consumption reads, and a report, straight to their DAL
' classes. GetOrCreateDefaultSubset finds or creates the subset of tickets to invoice and attaches
' two action buttons to it, and GeneraFacturaGlobal asks the DAL for a global pre-invoice. The
' constructor must run first because it fills the configuration field, while GetBookStructure
' builds its template from GetTemplateFieldCollection on every call.
#Region "Imports"

Imports System.IO
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Garberex.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports BackEndCore
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.CoreFoundation.eBook

#End Region

Namespace BusinessLayer

    Partial Public Class CLS_BoletosBAL
        Implements IBoletosInterfase

#Region "Attributes & Properties"
        ''' <summary>
        ''' Plain stored values with no validation: the setters accept any value, and the three
        ''' String properties may hold Nothing until a caller assigns them.
        ''' </summary>
        Private m_OnlyConsumos As Boolean
        Public Property OnlyConsumos As Boolean
            Get
                Return Me.m_OnlyConsumos
            End Get
            Set(ByVal value As Boolean)
                Me.m_OnlyConsumos = value
            End Set 'OnlyConsumos
        End Property

        Private m_BackEnd As Boolean
        Public Property BackEnd As Boolean
            Get
                Return Me.m_BackEnd
            End Get
            Set(ByVal value As Boolean)
                Me.m_BackEnd = value
            End Set 'BackEnd
        End Property

        Private m_Centros As String
        Public Property Centros As String
            Get
                Return Me.m_Centros
            End Get
            Set(ByVal value As String)
                Me.m_Centros = value
            End Set 'Centros
        End Property

        Private m_Facturas As String
        Public Property Facturas As String
            Get
                Return Me.m_Facturas
            End Get
            Set(ByVal value As String)
                Me.m_Facturas = value
            End Set 'Facturas
        End Property

        Private m_Pagos As String
        Public Property Pagos As String
            Get
                Return Me.m_Pagos
            End Get
            Set(ByVal value As String)
                Me.m_Pagos = value
            End Set 'Pagos
        End Property
#End Region

#Region "Constants"
        ''' <summary>
        ''' BookName becomes the Name of the book built in GetBookStructure. SubSetName serves both
        ''' as the lookup key and as the Code of a newly created subset, so a subset created on one
        ''' call is the one found on the next.
        ''' </summary>
        Public Const BookName As String = "Garberex_Boletos"
        Public Const SubSetName As String = "SubSet-Garberex_Boletos"
#End Region

        ''' <summary>
        ''' Of the methods here, only Save uses this shared instance; the others create a fresh DAL
        ''' object on each call.
        ''' </summary>
        Private m_EntityObjectDAL As New LORVAVEX.MINETRA.Satelites.Garberex.DataLayer.CLS_BoletosDAL
        Private BE As New CLS_BackEndConsoft
        ''' <summary>
        ''' Instance field initializers run before the constructor body, so this object already
        ''' exists when New calls LoadGeneralConfiguracion on it.
        ''' </summary>
        Dim GalbedexImportProcessBAL As New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces.CLS_GalbedexOnQBAL
        ''' <summary>
        ''' Holds an empty instance from the initializer until the constructor replaces it on the
        ''' non-BackEnd path.
        ''' </summary>
        Dim HamptomOnQConfigInfo As New LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo
        Public Const TemplateVersion As String = "4.2.1.5"

        ''' <summary>
        ''' With BackEnd False the configuration comes from GalbedexImportProcessBAL and replaces
        ''' the empty HamptomOnQConfigInfo created with the field. Otherwise
        ''' LoadGeneralConfiguracion_BackEnd is called, and that field keeps its empty instance
        ''' unless that method sets it. The BackEnd argument is not stored in the BackEnd property.
        ''' </summary>
        Public Sub New(Optional BackEnd As Boolean = False)

            If Not BackEnd Then

                HamptomOnQConfigInfo = GalbedexImportProcessBAL.LoadGeneralConfiguracion()

            Else


                LoadGeneralConfiguracion_BackEnd()

            End If


        End Sub

        ''' <summary>
        ''' Builds 17 fields in one column at Coord_X 5, each 112 wide with Length 50, optional,
        ''' editable and in section 'E'. Coord_Y grows by 20 per field from 25, so field n sits at
        ''' 25 + 20*(n-1), and the 17th, IsFacturado, lands at 345. TabIndex goes 5, 15, then rises
        ''' by 5 up to 90. Only the first two fields set BaseField, to 1 and 2.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection

            Dim oTemplateFieldCollection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection

            Dim oTemplateField As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            ' A fresh instance is created before each field so that every added entry stays
            ' distinct from the next one being filled in the With block.
            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .BaseField = 1
                .Coord_X = 5
                .Coord_Y = 25
                .Description = "Id Boleto"
                .FieldName = "IdBoleto"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 5
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "A"
                .SectionType = "E"c
            End With

            ' The order of Add calls is the order of the collection, and Coord_Y and TabIndex rise
            ' in that same order, so a field inserted between two others needs its neighbours'
            ' values adjusted.
            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .BaseField = 2
                .Coord_X = 5
                .Coord_Y = 45
                .Description = "Id Pensionado"
                .FieldName = "IdPensionado"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 15
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "B"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 65
                .Description = "Fecha Entrada"
                .FieldName = "FechaEntrada"
                .FieldType = "FECHA"
                .isMandatory = False
                .TabIndex = 20
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                ' The FECHA and TEXTO fields are the ones left with an empty Letter; every NUMERO
                ' field in this list carries a letter.
                .Letter = ""
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 85
                .Description = "Placas"
                .FieldName = "Placas"
                .FieldType = "TEXTO"
                .isMandatory = False
                .TabIndex = 25
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = ""
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 105
                .Description = "Fecha Salida"
                .FieldName = "FechaSalida"
                .FieldType = "FECHA"
                .isMandatory = False
                .TabIndex = 30
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = ""
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 125
                .Description = "Horas Estancia"
                .FieldName = "HorasEstancia"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 35
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "C"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 145
                .Description = "Horas Pagadas"
                .FieldName = "HorasPagadas"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 40
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "C"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 165
                .Description = "Horas Por Cobrar"
                .FieldName = "HorasPorCobrar"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 45
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "D"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 185
                .Description = "IdSello"
                .FieldName = "IdSello"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 50
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "E"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 205
                .Description = "Tarifa"
                .FieldName = "Tarifa"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 55
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "F"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 225
                .Description = "Descuento"
                .FieldName = "Descuento"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 60
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "G"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 245
                .Description = "Importe a pagar"
                .FieldName = "ImporteaPagar"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 65
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "H"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 265
                .Description = "Id Boleto Status"
                .FieldName = "IdBoletoStatus"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 70
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "I"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 285
                .Description = "Importe por cobrar"
                .FieldName = "ImportePorCobrar"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 75
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "J"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 305
                .Description = "IdBoletoTipo"
                .FieldName = "IdBoletoTipo"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 80
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "K"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 325
                .Description = "Fecha salida real"
                .FieldName = "FechaSalidaReal"
                .FieldType = "FECHA"
                .isMandatory = False
                .TabIndex = 85
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = ""
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            oTemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With oTemplateField
                .Coord_X = 5
                .Coord_Y = 345
                .Description = "IsFacturado"
                .FieldName = "IsFacturado"
                .FieldType = "NUMERO"
                .isMandatory = False
                .TabIndex = 90
                .Width = 112
                .Hide = False
                .Length = 50
                .Read_Only = False
                .DefaultValue = ""
                .Letter = "L"
                .SectionType = "E"c
            End With

            oTemplateFieldCollection.Add(oTemplateField)

            ' The collection is built anew on each call, so a caller can change the returned
            ' fields without affecting later calls.
            Return oTemplateFieldCollection

        End Function

        ''' <summary>
        ''' Pairs a book description, which names the header and detail tables, with a template
        ''' whose fields come from GetTemplateFieldCollection. AssemblyName is stored as ModuleName
        ''' and is also passed to the structure's constructor.
        ''' </summary>
        Public Function GetBookStructure(AssemblyName As String) As CoreFoundation.eBOOK.BusinessLayer.CLS_BookStructure

            Dim oConsoftBookStructure As CoreFoundation.eBOOK.BusinessLayer.CLS_BookStructure = Nothing

            Try

                Dim oBookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                With oBookInfo
                    .Description = "Boletos Estacionamiento"
                    .HeaderTableName = "Garberex_BoletosENC"
                    .DetailTableName = "Garberex_BoletosDET"
                    .Name = BookName
                    .IsForModule = True
                    .ModuleName = AssemblyName
                End With

                Dim oBookTemplate As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template
                With oBookTemplate
                    .Description = "Boletos Estacionamiento"
                    .Fields = Me.GetTemplateFieldCollection()
                End With

                ' The third argument is a free-text description of the book, separate from the
                ' Description values set on the info and template objects above.
                oConsoftBookStructure = New CoreFoundation.eBOOK.BusinessLayer.CLS_BookStructure(AssemblyName, oBookInfo, "Book para la captura Boletos de Estacionamiento.", oBookTemplate)


            Catch ex As Exception
                Dim msg As String
                msg = String.Format("CLS_BoletosDAL.GetBookStructure: {0}", ex.Message)
                ' The original exception is kept as the inner exception here, unlike the wrappers
                ' in GetEntityObject and Save, which pass on only the message text.
                Throw New Exception(msg, ex)
            End Try

            ' This line is reached only after the assignment above succeeded, because any failure
            ' is rethrown, so the Nothing initial value is never returned.
            Return oConsoftBookStructure

        End Function

        ''' <summary>
        ''' Reads a single ticket through a new DAL object. A failure is written to the console and
        ''' rethrown as a new exception that carries only the prefixed message.
        ''' </summary>
        Private Function GetEntityObject(ByVal IdBoleto As Integer) As LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects.CLS_BoletosInfo
            Try
                Dim rMyInfo As New CLS_BoletosDAL
                Return rMyInfo.GetEntityObject(IdBoleto)
            Catch ex As Exception
                Dim msg As String
                msg = String.Format("CLS_BoletosBAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function 'GetEntityObject


        ''' <summary>
        ''' An Id of 0 marks a new record. For example, a ticket with Id 0 is inserted and the Id
        ''' returned by Insert comes back, while a ticket with Id 57 is updated and 57 is returned.
        ''' Any non-zero Id, including a negative one, takes the update path.
        ''' </summary>
        Public Function Save(ByVal EntityObject As CLS_BoletosInfo) As Integer

            Dim nId As Integer = 0

            Try

                If Not EntityObject Is Nothing Then
                    With EntityObject
                        If .Id = 0 Then
                            ' The new record's Id comes only from the DAL's Insert return value;
                            ' the Id on the entity object is not read on this path.
                            nId = Me.m_EntityObjectDAL.Insert(EntityObject)
                        Else
                            Me.m_EntityObjectDAL.Update(EntityObject)
                            ' The Id the record already has is returned; nothing from Update is
                            ' used.
                            nId = .Id
                        End If
                    End With

                    Return nId
                Else
                    ' This exception is caught by the handler below, so the caller receives it
                    ' again with the Save prefix added to the message.
                    Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
                End If

            Catch ex As Exception
                Dim msg As String
                msg = String.Format("CLS_BoletosDAL.Save: {0}", ex.Message)
                Console.WriteLine(msg)
                ' The message also goes to the console, and the rethrown exception keeps neither
                ' the original type nor the inner exception.
                Throw New Exception(msg)
            End Try

        End Function

        ''' <summary>
        ''' Passes Path unchanged to the DAL. With no handler here, any DAL exception reaches the
        ''' caller exactly as it was thrown.
        ''' </summary>
        Public Function GetBoletosParadox(ByVal Path As String) As DataSet

            Dim myDAL As New CLS_BoletosDAL()
            Return myDAL.GetBoletosParadox(Path)

        End Function

        ''' <summary>
        ''' Like the other read helpers, forwards the file to a fresh DAL object and returns its
        ''' table without catching errors.
        ''' </summary>
        Public Function GetBoletosCSV(File As FileInfo) As DataTable

            Dim myDAL As New CLS_BoletosDAL()
            Return myDAL.GetBoletosCSV(File)

        End Function

        ''' <summary>
        ''' Forwards the FileInfo to the DAL's generic CSV reader and returns its table unchanged.
        ''' </summary>
        Public Function GetDatatableFromCsv(FileInfo As FileInfo) As DataTable

            Dim myDAL As New CLS_BoletosDAL()
            Return myDAL.GetDatatableFromCsv(FileInfo)

        End Function

        ''' <summary>
        ''' The parameter has the same name as the class field and hides it, so the configuration
        ''' loaded in the constructor is used here only when the caller passes that object in.
        ''' </summary>
        Public Function GetConsumosAYB(HamptomOnQConfigInfo As LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces.CLS_GalbedexOnQInfo) As DataTable

            Dim myDAL As New CLS_ConsumosAYBDAL()
            Return myDAL.GetConsumosAYB(HamptomOnQConfigInfo)

        End Function

        ''' <summary>
        ''' Passes Serie to the DAL's FacturasBoletos report routine. Nothing is returned, and any
        ''' exception propagates to the caller.
        ''' </summary>
        Public Sub BasicReports(Serie As String)

            Dim oBasicReportsDAL As New CLS_BasicReportsDAL()
            oBasicReportsDAL.FacturasBoletos(Serie)

        End Sub

        ''' <summary>
        ''' Obtiene o crea la configuración del subconjunto por defecto para mostrar los Boletos que se van a 
        ''' facturar.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetOrCreateDefaultSubset() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo

            Dim oDefaultSubset As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = Nothing

            Dim oSubSetBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet
            ' The lookup uses the SubSetName key. A result of Nothing means no subset is
            ' configured yet, which sends the code into the creation branch further down.
            Dim oSubSetInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = oSubSetBal.GetSubSetConfiguration(SubSetName)

            'Add Buttons
            Dim oButtonBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            ' Both button descriptions are filled with their identifying values before FindBy
            ' runs, so the search uses those values to locate an already-saved button.
            Dim oButtonInfoGeneraPrefactura As New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            Dim oButtonInfoEliminaBoleto As New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
            Dim oButtonInfoList As New List(Of CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)
            Dim oButtonInfoListDelete As New List(Of CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo)

            'Genera Prefactura Garberex

            With oButtonInfoGeneraPrefactura
                .ProgramName = "Consoft"
                .ProgramSectionName = "Subconjunto"
                .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Process
                .Prompt = "Genera Prefactura"
                .Description = "Genera Prefactura de los Documentos seleccionados"
                .ExeFullPath = "InterfaseGarberex.exe"
                ' The third token, FGB, is what separates this action from the delete button's
                ' DELB when InterfaseGarberex.exe is launched.
                .ExeParameters = "&USR &PASS FGB &NUM_DOC"

            End With

            ' When FindBy returns a list, the first entry's Id is copied onto the description, so
            ' the later Save call carries the stored button's Id instead of 0.
            oButtonInfoList = oButtonBal.FindBy(oButtonInfoGeneraPrefactura)

            With oButtonInfoGeneraPrefactura
                ' Order and ConsoftOptionType are assigned only after FindBy, so they are not
                ' among the values in the object used for the search.
                .Order = 1
                If Not oButtonInfoList Is Nothing Then
                    .Id = oButtonInfoList(0).Id
                End If

                .ConsoftOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eConsoftElement.Principal
            End With 'ButtonInfoGeneraPrefactura

            'Elimiar Documento

            With oButtonInfoEliminaBoleto
                .ProgramName = "Consoft"
                .ProgramSectionName = "Subconjunto"
                .ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.Process
                .Prompt = "Eliminar"
                .Description = "Elimina registro seleccionados"
                .ExeFullPath = "InterfaseGarberex.exe"
                .ExeParameters = "&USR &PASS DELB &NUM_DOC"
            End With 'Eliminar Boleto

            oButtonInfoListDelete = oButtonBal.FindBy(oButtonInfoEliminaBoleto)

            With oButtonInfoEliminaBoleto
                .Order = 1
                If Not oButtonInfoListDelete Is Nothing Then
                    .Id = oButtonInfoListDelete(0).Id
                End If
                .ConsoftOptionType = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eConsoftElement.Principal
            End With 'Eliminar Boleto

            ' An existing subset gets both buttons saved against it on every call. A new subset is
            ' created only when the report Garberex_rptFacturasBoletos exists with an Id above
            ' zero. If it does not, the function returns Nothing and no button is saved.
            If Not oSubSetInfo Is Nothing Then
                With oButtonInfoGeneraPrefactura
                    ' IdConfiguracion ties the button to the subset, and it is set just before
                    ' each Save so the button is linked to the subset Id in effect on this call.
                    .IdConfiguracion = oSubSetInfo.Id
                    oButtonBal.Save(oButtonInfoGeneraPrefactura)
                End With

                With oButtonInfoEliminaBoleto
                    .IdConfiguracion = oSubSetInfo.Id
                    oButtonBal.Save(oButtonInfoEliminaBoleto)
                End With
                oDefaultSubset = oSubSetInfo

            Else
                Dim oReportBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                Dim oReportInfo As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
                oReportInfo = oReportBAL.GetReport("Garberex_rptFacturasBoletos")
                If Not oReportInfo Is Nothing Then
                    If oReportInfo.Id > 0 Then
                        ' A newly created subset is read-only for users: no edit and no new rows.
                        ' Multi-select is on and only the Excel button is shown.
                        oSubSetInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo

                        With oSubSetInfo
                            .AllowEdit = False
                            .AllowNew = False
                            .Code = SubSetName
                            .DisplayEmailButton = False
                            .DisplayExcelButton = True
                            .DisplayPreviewButton = False
                            .MultiSelect = True
                            ' SourceId and SourceType point the subset at the report found above,
                            ' so its rows come from that report.
                            .SourceId = oReportInfo.Id
                            .SourceType = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Report
                            .Title = "Boletos de Estacionamiento"
                        End With 'oSubSetInfo


                        ' The subset must be saved before the buttons, because the Id returned
                        ' here is what each button stores in IdConfiguracion.
                        oSubSetInfo.Id = oSubSetBal.Save(oSubSetInfo)

                        With oButtonInfoGeneraPrefactura
                            .IdConfiguracion = oSubSetInfo.Id
                            oButtonBal.Save(oButtonInfoGeneraPrefactura)
                        End With


                        With oButtonInfoEliminaBoleto
                            .IdConfiguracion = oSubSetInfo.Id
                            oButtonBal.Save(oButtonInfoEliminaBoleto)
                        End With

                        oDefaultSubset = oSubSetInfo

                    Else
                        'The SubSet DOES NOT EXISTS yet!
                    End If
                Else
                    'The SubSet DOES NOT EXISTS yet!
                End If
            End If


            ' The result is the subset in use, or Nothing when neither the subset nor a report
            ' with a positive Id exists.
            Return oDefaultSubset

        End Function

        Private dtCatalagoProductos As DataTable
        Private FG_Generada As Boolean = False


        ''' <summary>
        ''' Hands the folio list to the DAL, which returns the Id of the generated pre-invoice, and
        ''' shows that Id to the user in a message box.
        ''' </summary>
        Public Sub GeneraFacturaGlobal(Folios As String)

            Try
                Dim IdPreFacturaGenerada As Integer
                Dim oBoletosDAL As New CLS_BoletosDAL()
                IdPreFacturaGenerada = oBoletosDAL.GeneraFacturaGlobal(Folios, False)

                If IdPreFacturaGenerada > 0 Then
                    ' The message box appears only for a positive Id, so a result of 0 or less
                    ' ends the call silently.
                    MessageBox.Show(String.Format("Se genero la Pre Factura: {0}", IdPreFacturaGenerada.ToString()))
                End If

            Catch ex As Exception
                ' Only the message text is carried over, so callers lose the original exception
                ' type, inner exception and stack trace.
                Throw New Exception(ex.Message)
            End Try

        End Sub

    End Class

End Namespace
