' Stand-in for the updater's own updater: puts newupdater.exe over updater.exe and each theme\newNAME.png
' over theme\NAME.png, then starts the updater again.

Module ToolUpdater

    Sub Main()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        For Each newFile As String In Directory.GetFiles(folder, "newupdater.exe").Concat(Directory.GetFiles(Path.Combine(folder, "theme"), "new*.png"))
            Dim target As String = Path.Combine(Path.GetDirectoryName(newFile), Path.GetFileName(newFile).Substring(3))
            File.Delete(target)
            File.Move(newFile, target)
        Next
        Process.Start(Path.Combine(folder, "updater.exe"))
    End Sub

End Module
