''' <summary>
''' Stand-in for the program's installer, which SelfUpdater.DownloadAndApply downloads and starts
''' with /VERYSILENT and the other silent arguments. It installs nothing: it appends the
''' arguments it was started with to installer-args.txt in the temporary folder.
''' </summary>
Module Installer
    Sub Main(args As String())
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "installer-args.txt"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
