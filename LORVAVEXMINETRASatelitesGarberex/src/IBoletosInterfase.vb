''' <summary>
''' Contract for two parameterless processing entry points returning nothing.
''' </summary>
Public Interface IBoletosInterfase
    Sub Process()
    Sub Process_BackEnd()
End Interface
