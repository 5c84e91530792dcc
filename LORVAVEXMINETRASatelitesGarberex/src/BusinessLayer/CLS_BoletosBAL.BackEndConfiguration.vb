' Loads general settings from a back-end service into HamptomOnQConfigInfo, then chains into
' loading the product catalogue into dtCatalagoProductos, and offers a lookup of a payment-method
' code. LoadGeneralConfiguracion_BackEnd is the only method that logs in with BE.
' SetProduct_BackEnd and GetClaveMetododePagoAsync do not log in, so they use BE in whatever state
' that earlier login left it. Progress and failures are reported through SetNewMensaje instead of
' being thrown to callers.
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects.CLS_BitacoraINFO
Imports LORVAVEX.MINETRA.BackEnd

Namespace BusinessLayer
Partial Public Class CLS_BoletosBAL

    Implements IBoletosInterfase

#Region "Back End"
    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so callers get control back at the first Await. Any
    ''' exception ends the assignments at that field, reports the error and skips the product load.
    ''' </summary>
    Public Async Sub LoadGeneralConfiguracion_BackEnd()
        Try
            Dim configInfo As New CLS_GalbedexOnQInfo
            Dim ds
            BE.Uri = "https://ws.example/WS/backend/backendht_nc6/api"
            Await BE.LoginAsync(0, "usuario_demo", "XXXX")
            ' Only the first row, ds(0), is read; any other rows are ignored.
            ds = Await BE.GetBookRowsAsync(305, "")

            SetNewMensaje("Cargando Configuracion General", eTipoMensaje.YaFacturado, True, False)
            With HamptomOnQConfigInfo
                ' When a column lookup yields Nothing, the assignment is skipped and the field
                ' keeps its previous value.
                If Not IsNothing(ds(0)("DirectorioDeEntrada")) Then .DirectorioDeEntrada = ds(0)("DirectorioDeEntrada").ToString
                If Not IsNothing(ds(0)("DirectorioDeSalida")) Then .DirectorioDeSalida = ds(0)("DirectorioDeSalida").ToString
                ' Text is parsed as Decimal and then widened to Double, so "16" becomes 16.0. Text
                ' that is not numeric throws and jumps to the Catch.
                .IVA = Convert.ToDouble(Convert.ToDecimal(ds(0)("IVAPorcentaje").ToString))
                .ISH = Convert.ToDouble(Convert.ToDecimal(ds(0)("ISHPorcentaje").ToString))
                If Not IsNothing(ds(0)("Serie")) Then .Serie = ds(0)("Serie").ToString
                ' Only a value equal to 1 sets the flag; "1.00" parses to 1 and gives True, while
                ' 0 or 2 give False.
                If Convert.ToDecimal(ds(0)("PreFactPorUser").ToString) = 1 Then
                    .PreFactPorUser = True
                Else
                    .PreFactPorUser = False
                End If
                If Not IsNothing(ds(0)("TipoInterfaz")) Then .TipoInterfaz = Convert.ToInt32(Convert.ToDecimal(ds(0)("TipoInterfaz").ToString))

                If Convert.ToDecimal(ds(0)("FacturaMasDeUnaRazon").ToString) = 1 Then
                    .FacturaMasDeUnaRazonSocial = True
                Else
                    .FacturaMasDeUnaRazonSocial = False
                End If
                If Not IsNothing(ds(0)("TipoBusqueda")) Then .TipoBusqueda = Convert.ToInt32(Convert.ToDecimal(ds(0)("TipoBusqueda").ToString))

                If Not IsNothing(ds(0)("RFCPublicoGral")) Then .RFCPublicoGral = ds(0)("RFCPublicoGral").ToString
                If Not IsNothing(ds(0)("SeriePublicoGral")) Then .SeriePublicoGral = ds(0)("SeriePublicoGral").ToString
                If Not IsNothing(ds(0)("SerieCXC")) Then .SerieCXC = ds(0)("SerieCXC").ToString
                If Not IsNothing(ds(0)("SerieBoletos")) Then .SerieBoletos = ds(0)("SerieBoletos").ToString
                If Not IsNothing(ds(0)("SerieConsumos")) Then .SerieConsumos = ds(0)("SerieConsumos").ToString
                ' CDate parses with the current culture, so the stored time text must match that
                ' culture's format.
                If Not IsNothing(ds(0)("HoraGeneraFG")) Then .HoraGeneraFG = CDate(ds(0)("HoraGeneraFG").ToString)
                If Not IsNothing(ds(0)("CorreoFG")) Then .CorreoFG = ds(0)("CorreoFG").ToString
                If Not IsNothing(ds(0)("ServidorTCA")) Then .ServidorTCA = ds(0)("ServidorTCA").ToString
                If Not IsNothing(ds(0)("UsuarioTCA")) Then .UsuarioTCA = ds(0)("UsuarioTCA").ToString
                If Not IsNothing(ds(0)("PassTCA")) Then .PassTCA = ds(0)("PassTCA").ToString
                If Not IsNothing(ds(0)("dbTCA")) Then .dbTCA = ds(0)("dbTCA").ToString
                If Not IsNothing(ds(0)("AgruparDetalle")) Then .AgruparDetalle = CInt(ds(0)("AgruparDetalle").ToString)
                If Not IsNothing(ds(0)("EditarDetalle")) Then .EditarDetalle = CInt(ds(0)("EditarDetalle").ToString)
                If Not IsNothing(ds(0)("ImprimirFactura")) Then .ImprimirFactura = CInt(ds(0)("ImprimirFactura").ToString)
            End With

            SetNewMensaje($"Ruta Entrada: {HamptomOnQConfigInfo.DirectorioDeEntrada}", eTipoMensaje.YaFacturado, True, False)
            ' This runs only after every field above has been assigned without error. As a Sub
            ' call it is not awaited.
            SetProduct_BackEnd()
        Catch ex As Exception
            SetNewMensaje($"Error al Cargar Configuracion: {ex.Message}", eTipoMensaje.YaFacturado, True, True)
        End Try

    End Sub
    Public Async Sub SetProduct_BackEnd()
        Dim ds
        Try
            SetNewMensaje($"Cargando Productos", eTipoMensaje.YaFacturado, True, False)
            ds = Await BE.GetBookRowsAsync(170, "")
            ' The response text must be a JSON array of objects; each object becomes a row and its
            ' keys become the columns.
            dtCatalagoProductos = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(ds.ToString)
        Catch ex As Exception
            SetNewMensaje($"Error al Cargar Productos: {ex.Message}", eTipoMensaje.YaFacturado, True, True)
        End Try

    End Sub
    Public Async Function GetClaveMetododePagoAsync(DescMetodoPago As String) As Task(Of String)
        ' The report takes a list of parameters, each a Hashtable with "name" and "value" keys;
        ' here there is one parameter, @CLAVE.
        Dim pl As List(Of Hashtable) = New List(Of Hashtable)
        Dim ht As Hashtable = New Hashtable
        ht.Add("name", "@CLAVE")
        ht.Add("value", DescMetodoPago)
        pl.Add(ht)
        Dim ds
        ds = Await BE.ExecReportAsync(10066, pl, False)
        ' A missing result gives an empty string. Otherwise the first row's CLAVESAT column is
        ' returned as text.
        If IsNothing(ds) Then
            Return ""
        End If
        Return ds(0)("CLAVESAT").ToString
    End Function
#End Region
End Class

End Namespace
