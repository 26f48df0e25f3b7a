' Stand-in for the CAD program's automation object (ProgId "Cad4uProgram"). The CAD program is a
' host that is not rebuilt here: this class only gives the program an open drawing to work on.
<ProgId("Cad4uProgram")>
Public Class Cad4uBasic

    ' The open drawing's paper size, such as "A4 210,5x297", taken from CAD4U_PAPERSIZE.
    Public Function PaperSizeGetString() As String
        Return Environment.GetEnvironmentVariable("CAD4U_PAPERSIZE")
    End Function

    ' Prints the open drawing on the default printer, which the rundll32 stand-in keeps in the
    ' file default-printer in the temporary folder.
    Public Sub PrintDrawing()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "default-printer")
        Dim sPrinter As String = ""
        If File.Exists(sFile) Then sPrinter = File.ReadAllText(sFile)
        If sPrinter = "" Then
            Console.WriteLine("Drawing {0} not printed: no default printer set", PaperSizeGetString())
        Else
            Console.WriteLine("Drawing {0} printed on {1}", PaperSizeGetString(), sPrinter)
        End If
    End Sub

End Class
