' Plain stand-in for the Windows tools that Setup.vb starts from C:\MiveTia\: verpatch.exe,
' signtool.exe and MsiWrapperBatch.exe, which can't be had here. The name it is started under tells
' which one it plays. Each reads the arguments Setup.vb builds and prints one line of what it did;
' it patches and signs nothing, and its MSI is a copy of the wrapped executable.
Module Program
    Function Main(args As String()) As Integer
        Dim name = Environment.GetCommandLineArgs()(0).ToLower()
        If name.EndsWith("verpatch.exe") Then
            ' "file" version /pv version /langid id /s name "value" ...
            Return Report(IO.File.Exists(args(0)), $"verpatch: {args(0)} set to version {args(1)}", $"verpatch: file not found: {args(0)}")
        ElseIf name.EndsWith("signtool.exe") Then
            ' sign /v /f "certificate" /p password /tr url "file"
            Dim certificate = args(Array.IndexOf(args, "/f") + 1)
            Dim file = args.Last()
            If Not IO.File.Exists(certificate) Then Return Report(False, "", $"signtool: certificate not found: {certificate}")
            Return Report(IO.File.Exists(file), $"signtool: signed {file} with {certificate}", $"signtool: file not found: {file}")
        ElseIf name.EndsWith("msiwrapperbatch.exe") Then
            ' config="path of the wrapper's XML"
            Dim config As New Xml.XmlDocument
            config.LoadXml(IO.File.ReadAllText(args(0).Substring(args(0).IndexOf("=") + 1)))
            Dim msi = config.SelectSingleNode("//Installer/Output/@FileName").Value
            Dim exe = config.SelectSingleNode("//WrappedInstaller/Executable/@FileName").Value
            If Not IO.File.Exists(exe) Then Return Report(False, "", $"MsiWrapperBatch: executable not found: {exe}")
            IO.File.Copy(exe, msi, True)
            Return Report(True, $"MsiWrapperBatch: wrote {msi} for {exe}", "")
        End If
        Return Report(False, "", $"unknown tool: {name}")
    End Function

    Private Function Report(success As Boolean, done As String, failed As String) As Integer
        Console.WriteLine(If(success, done, failed))
        Return If(success, 0, 1)
    End Function
End Module
