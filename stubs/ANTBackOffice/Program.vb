' Stand-in for the back-office program that LaunchBOF starts (strEjecutable, ANTBackOffice.exe).
' It is not rebuilt: when started it only appends one line with the time to started.txt beside
' itself, so that a run can see that the launcher started it.
Module Program
    Sub Main()
        Dim folder As String = System.IO.Path.GetDirectoryName(GetType(Program).Assembly.Location)
        System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "started.txt"), DateTime.Now.ToString("o") & Environment.NewLine)
    End Sub
End Module
