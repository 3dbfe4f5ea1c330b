' Stand-in for the setup program of the BOS application (BOSSetup.exe), another product that can't
' be had here. It only reports that it ran: on the console and in BOSSetup.log beside it.
Module BOSSetup

    Sub Main()
        Dim report As String = String.Format("BOSSetup ran at {0:u} in {1}", DateTime.Now, Environment.CurrentDirectory)
        Console.WriteLine(report)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BOSSetup.log"), report & Environment.NewLine)
    End Sub

End Module
