' Log entry type: the parameterless constructor sets nothing, while the other sets message type,
' text and source together.
Namespace EntityObjects
    Partial Public Class CLS_BitacoraINFO
        Sub New()

        End Sub

        Sub New(ByVal TipoMensaje As eTipoMensaje, ByVal Mensaje As String, ByVal Source As String)
            Me.TipoMensaje = TipoMensaje
            Me.Mensaje = Mensaje
            Me.Source = Source
        End Sub

        Public Property TipoMensaje As eTipoMensaje
        Public Property Source As String
    End Class
End Namespace
