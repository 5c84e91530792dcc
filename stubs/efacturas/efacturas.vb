' Stand-in for efacturas.exe, the platform's program that prints an invoice and mails it: it
' appends the arguments it gets, with the time, to efacturas.log beside it.
Module efacturas
    Sub Main(args As String())
        ' Callers start it as "<folder>\efacturas.exe"; under Mono the backslash stays in the path.
        Dim folder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location.Replace("\"c, "/"c))
        System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "efacturas.log"),
                                     String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Date.Now, String.Join(" ", args), Environment.NewLine))
    End Sub
End Module
