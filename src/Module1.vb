' Resizes a printer driver's XML template to the current drawing's paper size, prints the drawing
' through that printer, then restores the previous Windows default printer. Main reads the size
' from a COM object, loads the template's non-blank lines into the module-level TemplateListe
' array, rewrites the first Width and Height value lines, and writes the array back over the same
' file. It then finds the printer's registry entry by name, makes it the default through rundll32,
' prints, and switches back. The template helpers share TemplateListe, so OpenTemplate must run
' before ReplaceWidthOrHeight and WriteTemplate.
Imports Microsoft.Win32.Registry
Imports System.Drawing.Printing
Imports System.IO
Module Module1

    Private Structure TemplateType
        Public Line As String
    End Structure

    ''' <summary>
    ''' Holds the template's non-blank lines in file order, one element per line; blank lines are
    ''' dropped and not written back.
    ''' </summary>
    Private TemplateListe() As TemplateType


    Sub Main()
        Dim bSuccess As Boolean
        Dim MyDoc As PrintDocument = New PrintDocument()
        ' Captured before any switch so the original default can be restored after printing.
        Dim sDefaultPrinter As String = MyDoc.PrinterSettings.PrinterName

        ' Parameter holen
        Dim Cad4u As Cad4uProgram.Cad4uBasic
        Cad4u = CreateObject("Cad4uProgram")

        Dim nPosTrenner As Integer
        Dim sBreite As String
        Dim sHoehe As String
        Dim sPaperSize As String = Cad4u.PaperSizeGetString()
        ' Keeps the text after the first space; e.g. "A4 210x297" gives "210x297", split at "x"
        ' into "210" and "297". With no space, IndexOf returns -1, so the whole string is kept.
        sPaperSize = sPaperSize.Substring(sPaperSize.IndexOf(" ") + 1)
        ' If the string has no "x", this is -1 and the Substring call throws, which nothing here
        ' catches.
        nPosTrenner = sPaperSize.IndexOf("x")
        sBreite = sPaperSize.Substring(0, nPosTrenner)
        ' Commas become dots so the XML gets a decimal point, e.g. "420,5" becomes "420.5".
        sBreite = sBreite.Replace(",", ".")
        sHoehe = sPaperSize.Substring(nPosTrenner + 1)
        sHoehe = sHoehe.Replace(",", ".")

        ' Template für Trotec Speedy 360 öffnen
        Dim sDatei As String
        Dim sVerzeichnis As String
        Dim sPrinterName As String
        sVerzeichnis = RemoveBackslash(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)) & "\Trotec\PrinterDriver.Speedy"
        sDatei = sVerzeichnis & "\PrinterDriver.xml"


        ' A missing template makes this False, so the program exits with code 1 before any printer
        ' is changed.
        bSuccess = OpenTemplate(sDatei)
        If bSuccess Then
            ' Format ersetzen
            bSuccess = ReplaceWidthOrHeight("<Width value", sBreite)
            bSuccess = ReplaceWidthOrHeight("<Height value", sHoehe)

            ' Datei schreiben
            sDatei = sVerzeichnis & "\PrinterDriver.xml"
            bSuccess = WriteTemplate(sDatei)
        End If
        If Not bSuccess Then
            ' The template keeps its old paper size, so the drawing is not printed.
            Console.Error.WriteLine("{0} could not be read or written: the drawing is not printed", sDatei)
            Environment.Exit(1)
        End If

        ' Drucker auswählen
        sPrinterName = GetPrinterName("SYSTEM\CurrentControlSet\Control\Print\Printers", "Trotec Engraver v10.4.0")
        bSuccess = SetDefaultPrinter(sPrinterName)

        Cad4u.PrintDrawing()

        ' Drucker wieder auf alte Einstellung
        bSuccess = SetDefaultPrinter(sDefaultPrinter)

        End

    End Sub

    Private Function SetDefaultPrinter(ByVal sPrinter As String) As Boolean
        Try
            ' /y sets the default printer and /n names it; the final True makes Shell wait for
            ' rundll32 to exit.
            Shell( _
            String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", sPrinter), AppWinStyle.MinimizedFocus, True)

            ' True once rundll32 has finished: Shell waits for it, so the printer is switched.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Function OpenTemplate(ByRef Pathname As String) As Boolean

        Try
            Dim TemplateFile As StreamReader
            Dim FileInfo As IO.FileInfo
            Dim sLine As String
            Dim iCount As Short

            FileInfo = New IO.FileInfo(Pathname)
            If Not FileInfo.Exists Then
                ' Leaving the Try skips every Return, so the function yields the Boolean default,
                ' False.
                Exit Try
            End If
            TemplateFile = New IO.StreamReader(Pathname)
            Do
                'Zeilen einlesen
                sLine = TemplateFile.ReadLine
                If IsNothing(sLine) Then Exit Do
                If Trim(sLine) <> "" Then
                    ' Grows the array by one per kept line; iCount is a Short, so past 32767 lines
                    ' the overflow is caught and False is returned.
                    ReDim Preserve TemplateListe(iCount)
                    TemplateListe(iCount).Line = sLine
                    iCount += 1
                End If
            Loop
            TemplateFile.Close()

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function ReplaceWidthOrHeight(ByVal CharSearch As String, ByVal CharNew As String) As Boolean

        Dim iPos As Integer
        Dim iPos1 As Integer
        Dim iLine As Integer
        Dim sLine As String
        Dim sNewLine As String

        Try
            ' After an empty template the array is Nothing, UBound throws, and the Catch returns
            ' False.
            For iLine = 0 To UBound(TemplateListe)

                sLine = TemplateListe(iLine).Line
                iPos = sLine.IndexOf(CharSearch)
                If iPos <> -1 Then
                    'gefunden
                    iPos1 = sLine.IndexOf("""")
                    sNewLine = sLine.Substring(0, iPos1 + 1)
                    TemplateListe(iLine).Line = sNewLine & CharNew & """/>"
                    ' Only the first matching line changes; with no match the loop ends and the
                    ' function returns False.
                    Return True
                End If

            Next iLine

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function WriteTemplate(ByRef Pathname As String) As Boolean
        Dim TemplateFile As StreamWriter
        Dim iLine As Short

        Try

            ' Opens without append, so the file is overwritten with the array's lines.
            TemplateFile = New IO.StreamWriter(Pathname)

            'Linien schreiben
            For iLine = 0 To UBound(TemplateListe)
                TemplateFile.WriteLine(TemplateListe(iLine).Line)
            Next iLine

            TemplateFile.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function GetPrinterName(ByVal RegKeyPath As String, ByVal CharSearch As String) As String

        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim PrinterList() As String
        Dim sPrinterName As String
        Dim iPos As Integer
        Dim iIndex As Integer
        ' OpenSubKey returns Nothing for a missing key, so the next call then throws.
        RegKey = LocalMachine.OpenSubKey(RegKeyPath)
        ' Alles Untereinträge auflisten
        PrinterList = RegKey.GetSubKeyNames()
        RegKey.Close()
        GetPrinterName = ""
        ' Untereinträge auflisten
        For iIndex = LBound(PrinterList) To UBound(PrinterList)
            sPrinterName = PrinterList(iIndex)
            iPos = sPrinterName.IndexOf(CharSearch)
            ' Later matches overwrite earlier ones, so the last matching subkey name wins.
            If iPos > -1 Then GetPrinterName = sPrinterName
        Next iIndex

    End Function

    Private Function RemoveBackslash(ByRef Pathname As String) As String
        'Gibt Pfad ohne Backslash zurück
        If Right(Pathname, 1) = "\" Then
            ' Strips one trailing backslash so appending a "\..." path gives no double separator;
            ' ByRef also changes a caller's variable.
            Pathname = Left(Pathname, Len(Pathname) - 1)
        End If
        Return Trim(Pathname)
    End Function

End Module
