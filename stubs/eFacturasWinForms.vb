' Stand-in for the eFacturasWinForms library (addenda selection, Guardata interface).
Namespace eFacturasWinForms
    Public Class CLS_Interface2Guardata
        Public Sub New()
        End Sub
    End Class
End Namespace
