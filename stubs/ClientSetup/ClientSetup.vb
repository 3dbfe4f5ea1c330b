' Stand-in for the setup program of the Client application (ClientSetup.exe), another product that
' can't be had here. It only reports that it ran: on the console and in ClientSetup.log beside it.
Module ClientSetup

    Sub Main()
        Dim report As String = String.Format("ClientSetup ran at {0:u} in {1}", DateTime.Now, Environment.CurrentDirectory)
        Console.WriteLine(report)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClientSetup.log"), report & Environment.NewLine)
    End Sub

End Module
