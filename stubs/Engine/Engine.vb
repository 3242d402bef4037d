' STAND-IN for the reporting engine BICore.exe and its tools plelevate.exe,
' SM\ALSecurityManager.exe and TV\ALTenantViewer.exe, which are other programs and not rebuilt
' here. Every run appends its own name and arguments to launch.log in the core folder. As the
' engine, NOACTION creates the repository evdavia.svd beside it from Repository.sql. As
' plelevate, it starts its first argument with the remaining arguments and exits.
Module Engine

    Function Main(args As String()) As Integer
        Dim exePath As String = Reflection.Assembly.GetEntryAssembly().Location
        Dim name As String = Path.GetFileName(exePath)
        Dim coreFolder As String = Path.GetDirectoryName(exePath)
        If Not File.Exists(Path.Combine(coreFolder, "BICore.exe")) Then coreFolder = Path.GetDirectoryName(coreFolder)
        ' Mono takes the application folder from the launch path as given, which may join with "\".
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e) Reflection.Assembly.LoadFrom(Path.Combine(coreFolder, New Reflection.AssemblyName(e.Name).Name & ".dll"))
        AppendToLog(Path.Combine(coreFolder, "launch.log"), name & " " & String.Join(" ", args))

        If name = "plelevate.exe" Then
            Dim rest As IEnumerable(Of String) = args.Skip(1).Select(Function(a) If(a.Contains(" "), """" & a & """", a))
            Process.Start(args(0), String.Join(" ", rest))
        ElseIf name = "BICore.exe" AndAlso args.Contains("NOACTION") Then
            CreateRepository(coreFolder)
        End If
        Return 0
    End Function

    ''' <summary>Tools started together write one at a time: each holds launch.log.lock while it appends.</summary>
    Private Sub AppendToLog(logPath As String, line As String)
        Do
            Try
                File.Open(logPath & ".lock", FileMode.CreateNew).Dispose()
                Exit Do
            Catch ex As IOException
                Threading.Thread.Sleep(10)
            End Try
        Loop
        Try
            File.AppendAllText(logPath, line & Environment.NewLine)
        Finally
            File.Delete(logPath & ".lock")
        End Try
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub CreateRepository(coreFolder As String)
        Mono.Data.Sqlite.SqliteConnection.CreateFile(Path.Combine(coreFolder, "evdavia.svd"))
        Dim data As New ALDATA.CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(coreFolder, "evdavia.svd"))
        data.ExecTransaction(File.ReadAllText(Path.Combine(coreFolder, "Repository.sql")))
        data.DisConnect()
    End Sub

End Module
