' Plain data holders with no behavior. CLS_CreateRow nests the shape of a row request: a CreateRow
' carries an action, book and row ids, and a Bookrowinfo. That Bookrowinfo holds header fields
' plus detail lines, and each line has its own field list. The three Info classes mirror records
' field by field, and each pairs its properties with a FieldNames class of column-name constants.
Namespace BackEnd.EntityObjects

    ''' <summary>
    ''' Only groups the nested types below and has no members of its own, so callers refer to them
    ''' as CLS_CreateRow.CreateRow and so on.
    ''' </summary>
    Public Class CLS_CreateRow

#Region "subclasses"
        ''' <summary>
        ''' One name/value entry; both the value and its type travel as strings, so any conversion
        ''' is left to whoever builds or reads them.
        ''' </summary>
        Public Class Fields

            Public Property Value As String
            Public Property type As String
            Public Property Field As String

        End Class

        Public Class Bookrowinfo

            ''' <summary>
            ''' Header-level fields of the row, kept apart from the per-line fields held in details.
            ''' </summary>
            Public Property fields_enc As List(Of Fields)

            Public Property details As List(Of Details)

        End Class

        Public Class Details

            Public Property idDetail As Decimal

            Public Property fields_det As List(Of Fields)

        End Class

        Public Class CreateRow

            Public Property bookrowinfo As Bookrowinfo

            ''' <summary>
            ''' A free-form string; nothing here limits which actions are accepted.
            ''' </summary>
            Public Property action As String

            Public Property bookid As Integer

            Public Property id As Integer

        End Class
#End Region

    End Class

End Namespace

Namespace EntityObjects

    Partial Public Class CLS_BitacoraINFO

        ''' <summary>
        ''' Column names for the properties below; Id maps to the column "num_doc" rather than "Id",
        ''' so a lookup by property name would miss it.
        ''' </summary>
        Public Class FieldNames
            Public Const Id = "num_doc"
            Public Const Tipo = "Tipo"
            Public Const Fecha = "Fecha"
            Public Const Mensaje = "Mensaje"
        End Class

        ''' <summary>
        ''' Explicit values 0 to 3 fix the number stored for each type, so reordering members keeps
        ''' them; SetNewMensaje passes one of these on to the bitacora layer.
        ''' </summary>
        Public Enum eTipoMensaje
            Informacion = 0
            FacturaGlobal = 1
            YaFacturado = 2
            MsgError = 3
        End Enum
#Region "vars"
        Public Property Id As Integer
        Public Property Tipo As eTipoMensaje
        Public Property Fecha As DateTime
        Public Property Mensaje As String
#End Region

    End Class

    Public Class CLS_BoletosInfo

        Public Class FieldNames
            ''' <summary>
            ''' Same "num_doc" mapping for Id as in the other Info classes.
            ''' </summary>
            Public Const Id = "num_doc"
            Public Const IdBoleto = "IdBoleto"
            Public Const IdPensionado = "IdPensionado"
            Public Const FechaEntrada = "FechaEntrada"
            Public Const Placas = "Placas"
            Public Const FechaSalida = "FechaSalida"
            Public Const HorasEstancia = "HorasEstancia"
            Public Const HorasPagadas = "HorasPagadas"
            Public Const HorasPorCobrar = "HorasPorCobrar"
            Public Const IdSello = "IdSello"
            Public Const Tarifa = "Tarifa"
            Public Const Descuento = "Descuento"
            Public Const ImporteaPagar = "ImporteaPagar"
            Public Const IdBoletoStatus = "IdBoletoStatus"
            Public Const ImportePorCobrar = "ImportePorCobrar"
            Public Const IdBoletoTipo = "IdBoletoTipo"
            Public Const FechaSalidaReal = "FechaSalidaReal"
            Public Const IsFacturado = "IsFacturado"
        End Class

        Public Enum eActiveService
            Ninguno = 0
            Minetra_Com_Mx = 1
            Minetra_Mx = 2
        End Enum

#Region "vars"
        Public Property Id As Integer
        Public Property IdBoleto As Double
        Public Property IdPensionado As Double
        Public Property FechaEntrada As DateTime
        Public Property Placas As String
        Public Property FechaSalida As DateTime
        Public Property HorasEstancia As Double
        Public Property HorasPagadas As Double
        Public Property HorasPorCobrar As Double
        Public Property IdSello As Double
        Public Property Tarifa As Double
        Public Property Descuento As Double
        Public Property ImporteaPagar As Double
        Public Property IdBoletoStatus As Double
        Public Property ImportePorCobrar As Double
        Public Property IdBoletoTipo As Double
        Public Property FechaSalidaReal As DateTime
        ''' <summary>
        ''' IsFacturado is numeric here, not Boolean, so callers compare a number rather than
        ''' True/False.
        ''' </summary>
        Public Property IsFacturado As Double
#End Region

    End Class

    Public Class CLS_ConsumosAYBInfo

        Public Class FieldNames
            ''' <summary>
            ''' As above, Id reads from "num_doc", while every other constant equals its property
            ''' name.
            ''' </summary>
            Public Const Id = "num_doc"
            Public Const IdCheque = "IdCheque"
            Public Const CentroConsumo = "CentroConsumo"
            Public Const Turno = "Turno"
            Public Const Fecha = "Fecha"
            Public Const Sub_Total = "Sub_Total"
            Public Const Propina = "Propina"
            Public Const Impuesto = "Impuesto"
            Public Const ImporteaPagar = "ImporteaPagar"
            Public Const IsFacturado = "IsFacturado"
            Public Const BookID = "BookID"
        End Class

#Region "vars"
        Public Property Id As Integer
        Public Property IdCheque As Double
        Public Property CentroConsumo As String
        Public Property Turno As String
        Public Property Fecha As DateTime
        Public Property Sub_Total As Double
        Public Property Propina As Double
        Public Property Impuesto As Double
        Public Property ImporteaPagar As Double
        Public Property IsFacturado As Double
        ''' <summary>
        ''' BookID is a Double, while CreateRow.bookid is an Integer, so copying between them needs
        ''' a narrowing conversion.
        ''' </summary>
        Public Property BookID As Double
#End Region

    End Class

End Namespace
