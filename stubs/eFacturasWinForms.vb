' Stand-in for the eFacturasWinForms library (addenda selection, Guardata interface).
Namespace eFacturasWinForms
    Public Class CLS_Addenda
        Public Shared Function SelectAddenda(Rfc As String, TipoOperacion As String, NumeroOrden As String) As CLS_AddendaInfo
            Throw New NotImplementedException()
        End Function
    End Class
    Public Class CLS_Interface2Guardata
        Public Sub New()
        End Sub
    End Class
End Namespace
