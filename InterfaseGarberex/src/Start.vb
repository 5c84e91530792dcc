''' <summary>
''' The platform starts the program as InterfaseGarberex.exe USR PASS KEY [PARAM ...].
''' </summary>
Module Start
    Sub Main(ByVal args As String())
        LORVAVEX.PROCNASA.BusinessLayer.CLS_SignIn.SignIn(args(0), args(1))
        Dim MenuOption As New Classes.CLS_MenuOption(args(2))
        MenuOption.ParameterList.AddRange(args.Skip(3))
        MenuOption.PerformOption()
    End Sub
End Module
