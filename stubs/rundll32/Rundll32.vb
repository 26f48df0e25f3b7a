' Stand-in for Windows' rundll32, which this machine has not got. It takes only the call that makes
' a printer the default one, printui.dll,PrintUIEntry /y /n NAME, and writes NAME to the file
' default-printer in the temporary folder, where the CAD program's stand-in looks for it.
Module Rundll32

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 4 OrElse args(0) <> "printui.dll,PrintUIEntry" OrElse args(1) <> "/y" OrElse args(2) <> "/n" Then
            Console.Error.WriteLine("rundll32 stand-in: only printui.dll,PrintUIEntry /y /n NAME is known")
            Return 1
        End If
        File.WriteAllText(Path.Combine(Path.GetTempPath(), "default-printer"), args(3))
        Return 0
    End Function

End Module
