Imports LORVAVEX.MINETRA.Satelites.Garberex.EntityObjects

Public Class MessageLogTests
    ''' <summary>
    ''' Every job logs to the window through SetNewMensaje and rewrites its last line with SetMensaje.
    ''' </summary>
    <Fact>
    Public Sub SetMensajeRewritesTheLineThatSetNewMensajeAdded()
        InitMessageLogTable()
        SetNewMensaje("uno", CLS_BitacoraINFO.eTipoMensaje.Informacion, True, False)
        SetNewMensaje("dos", CLS_BitacoraINFO.eTipoMensaje.MsgError, True, False)
        SetMensaje("tres")
        Assert.Equal({"uno", "tres"}, dtMENSAJES.Rows.Cast(Of DataRow).Select(Function(r) r("Proceso").ToString).ToArray)
    End Sub
End Class
