Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutRemote6
Imports Xunit

Public Class DebugLogTests

    <Fact>
    Public Sub DebugWithADebugPathWritesAppendedLinesToALogFileInThatFolder()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "PlayoutRemote6Debug" & Guid.NewGuid().ToString("N"))
        Try
            ' The list is read like a command line: program name, the DEBUG switch, then
            ' /DebugPath naming the folder the log goes to.
            ___BRDebug.InitDebug(New List(Of String) From {"PlayoutRemote6.exe", "DEBUG", "/DebugPath=" & folder})
            ___BRDebug.Append("Loading the connections")

            ' Subfolders are searched as well, so the test holds wherever under the folder the log
            ' file is put.
            Dim logFiles = IO.Directory.GetFiles(folder, "*.log", IO.SearchOption.AllDirectories)
            Assert.Contains(logFiles, Function(f) IO.File.ReadAllText(f).Contains("Loading the connections"))
        Finally
            ' DebugMode lives on ___BRDebug rather than on this test, so it is switched off before
            ' the folder is deleted and other tests run.
            ___BRDebug.DebugMode = DebugMode.Off
            If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class
