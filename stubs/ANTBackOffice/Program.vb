' Stand-in for the back-office program that LaunchBOF starts (strEjecutable, ANTBackOffice.exe).
' It is not rebuilt: when started it only appends one line with the time to started.txt beside
' itself, so that a run can see that the launcher started it.
Module Program
    Sub Main()
        ' Started by the launcher under Mono with a backslash path, the location reads "<cwd>/\folder\file.exe".
        Dim location As String = GetType(Program).Assembly.Location
        If location.Contains("/\") Then location = location.Substring(location.IndexOf("/\") + 1).Replace("\"c, "/"c)
        Dim folder As String = System.IO.Path.GetDirectoryName(location)
        System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "started.txt"), DateTime.Now.ToString("o") & Environment.NewLine)
    End Sub
End Module
