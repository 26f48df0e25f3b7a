' Each test starts the built program under Mono, as it is run beside an open drawing, with the
' stand-ins of stubs/ on its PATH, the printers that stubs/install-driver registers in a registry
' of the test's own, and the test's own temporary folder, where the default printer is kept.
Public Class ProgramTests
    Implements IDisposable

    Private Const Template As String = "/usr/share/Trotec/PrinterDriver.Speedy/PrinterDriver.xml"
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly Work As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly SavedTemplate As String

    Public Sub New()
        If File.Exists(Template) Then SavedTemplate = File.ReadAllText(Template)
        Start("bash", Path.Combine(Root, "stubs", "install-driver"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If SavedTemplate Is Nothing Then File.Delete(Template) Else File.WriteAllText(Template, SavedTemplate)
        Directory.Delete(Work, True)
    End Sub

    Private Function Start(ByVal sProgram As String, ByVal sArgument As String, Optional ByVal nExitCode As Integer = 0) As String
        Dim Info As New ProcessStartInfo(sProgram) With {.RedirectStandardOutput = True}
        Info.ArgumentList.Add(sArgument)
        Info.Environment("CAD4U_PAPERSIZE") = "A4 210,5x297"
        Info.Environment("MONO_IOMAP") = "all"
        Info.Environment("MONO_REGISTRY_PATH") = Work
        Info.Environment("TMPDIR") = Work
        Info.Environment("PATH") = Path.Combine(Root, "stubs", "bin") & ":" & Environment.GetEnvironmentVariable("PATH")
        Using Program As Process = Process.Start(Info)
            Dim sOutput As String = Program.StandardOutput.ReadToEnd()
            Program.WaitForExit()
            Assert.Equal(nExitCode, Program.ExitCode)
            Return sOutput
        End Using
    End Function

    Private Function RunProgram(Optional ByVal nExitCode As Integer = 0) As String
        Dim sConfiguration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
        Return Start("mono", Path.Combine(Root, "src", "bin", sConfiguration, "net48", "CAD4UTrotec.exe"), nExitCode)
    End Function

    <Fact>
    Public Sub WritesThePaperSizeIntoTheTemplate()
        File.WriteAllLines(Template, {"<PrinterDriver>", "", "  <Width value=""600""/>", "  <Height value=""300""/>", "</PrinterDriver>"})
        RunProgram()
        Assert.Equal({"<PrinterDriver>", "  <Width value=""210.5""/>", "  <Height value=""297""/>", "</PrinterDriver>"}, File.ReadAllLines(Template))
    End Sub

    <Fact>
    Public Sub FailsAndPrintsNothingWhereThereIsNoTemplate()
        File.Delete(Template)
        Assert.DoesNotContain("printed", RunProgram(1))
        Assert.False(File.Exists(Template))
        Assert.False(File.Exists(Path.Combine(Work, "default-printer")))
    End Sub

    <Fact>
    Public Sub PrintsOnTheEngraverAndPutsTheSavedPrinterBack()
        Assert.Contains("printed on Trotec Engraver v10.4.0", RunProgram())
        ' Mono with no printing system gives "" as the default printer that Main saves at its start.
        Assert.Equal("", File.ReadAllText(Path.Combine(Work, "default-printer")))
    End Sub

End Class
