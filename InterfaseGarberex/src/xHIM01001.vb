''' <summary>
''' Declares xHIM01001, which has no members in this declaration.
''' </summary>
Public Class xHIM01001

End Class
