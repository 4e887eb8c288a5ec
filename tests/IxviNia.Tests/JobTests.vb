' Each test starts the built IxviNia.exe under Mono with its six arguments, as the accounting
' application does, in a fresh working folder holding the sample export. It needs an X display
' (DISPLAY), xdotool, pdftotext and the cups-pdf queue IxviNiaPDF as its default printer.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' The print queue passed as the third argument in the direct-print test, and expected as the
    ''' first line of the printer file.
    ''' </summary>
    Private Const Queue As String = "IxviNiaPDF"
    Private Const Company As String = "Boulangerie Martin SARL"
    ''' <summary>
    ''' Each test instance gets its own random folder, so runs don't see each other's files.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ixvinia-" & Path.GetRandomFileName())
    ''' <summary>
    ''' Tests that only wait for a window leave the program open, and Dispose kills whatever is
    ''' recorded here.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Every test starts with bilan.xml as the only entry in the folder, which the export test
        ' checks literally.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bilan.xml"), Path.Combine(folder, "bilan.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each program As Process In started
            If Not program.HasExited Then program.Kill()
        Next
    End Sub

    Private Function Start(ByVal arguments As String) As Process
        ' The executable path is quoted in case the base directory holds spaces, and the six
        ' arguments follow unquoted.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IxviNia.exe") & """ " & arguments)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        ' The French locale is what the assertions on decimal commas such as "1250,75" rely on.
        info.EnvironmentVariables("LANG") = "fr_FR.UTF-8"
        Dim program As Process = Process.Start(info)
        started.Add(program)
        Return program
    End Function

    Private Shared Function Run(ByVal command As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(command, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using tool As Process = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a full pipe buffer cannot block
            ' both processes.
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>The id of the first window whose title matches, or "" after 20 seconds.</summary>
    Private Shared Function WaitWindow(ByVal title As String) As String
        ' timeout stops xdotool's --sync search, which would otherwise wait forever. Empty output
        ' splits into one empty element, so the result is "". The title is matched as a pattern,
        ' which is why callers anchor it with ^ and $.
        Return Run("timeout", "20 xdotool search --sync --name """ & title & """").Split(ControlChars.Lf)(0)
    End Function

    Private Shared Sub Press(ByVal window As String, ByVal key As String)
        ' --sync waits until the window has focus, so the key reaches that window.
        Run("xdotool", "windowfocus --sync " & window & " key " & key)
    End Sub

    Private Shared Sub Ends(ByVal program As Process)
        Assert.True(program.WaitForExit(30000), "the program did not end")
    End Sub

    Private Shared Function PdfFolder() As String
        Return Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
    End Function

    Private Shared Function PdfCount() As Integer
        ' Counting the PDFs before a run lets NextPdfText recognise a file that the run adds.
        Return If(Directory.Exists(PdfFolder()), Directory.GetFiles(PdfFolder(), "*.pdf").Length, 0)
    End Function

    ''' <summary>The text of the first PDF that cups-pdf writes after <paramref name="before"/> files.</summary>
    Private Shared Function NextPdfText(ByVal before As Integer) As String
        ' 60 tries, 500 ms apart, wait about 30 seconds. An empty pdftotext result means the
        ' newest file is not finished yet, so the loop tries again.
        For attempt As Integer = 1 To 60
            If PdfCount() > before Then
                Dim newest As String = New DirectoryInfo(PdfFolder()).GetFiles("*.pdf").OrderByDescending(Function(f) f.LastWriteTime).First().FullName
                Dim text As String = Run("pdftotext", """" & newest & """ -")
                If text <> "" Then Return text
            End If
            Threading.Thread.Sleep(500)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub WrongTypeLetterShowsParameterError()
        ' Only the appearance of the box is checked, and the open program is left for Dispose to
        ' kill.
        Start("bilan.xml bilan.lst -X -V1 x False")
        ' MsgBox without a title takes the application's name as the box's title.
        Assert.NotEqual("", WaitWindow("^IxviNia$"))
    End Sub

    <Fact>
    Public Sub DesignCreatesTheProjectWithTheFieldList()
        Dim program As Process = Start("bilan.xml nouveau.lst -D -V1 x False")
        ' The stub's design window takes the title and makes OK its AcceptButton, so Return closes
        ' it. nouveau.lst does not exist beforehand.
        Press(WaitWindow("^Bilan$"), "Return")
        Ends(program)
        Dim project As String = File.ReadAllText(Path.Combine(folder, "nouveau.lst"))
        ' The stub writes these table.column lines from FieldList into the project file.
        Assert.Contains("Bilan.NomSociete", project)
        Assert.Contains("ProfiPerteDetail.SoldeN", project)
    End Sub

    <Fact>
    Public Sub PrintWithOptionsPrintsOnTheChosenPrinter()
        ' An empty project file is enough, because the stub's Print only checks that the file
        ' exists.
        File.WriteAllText(Path.Combine(folder, "bilan.lst"), "")
        Dim before As Integer = PdfCount()
        Dim program As Process = Start("bilan.xml bilan.lst -P -V1 x False")
        ' Return accepts the print dialog with the default printer.
        Press(WaitWindow("^Print$"), "Return")
        Ends(program)
        Assert.Contains(Company, NextPdfText(before))
    End Sub

    <Fact>
    Public Sub CancelledPrintOptionsEndWithoutErrorBox()
        File.WriteAllText(Path.Combine(folder, "bilan.lst"), "")
        Dim program As Process = Start("bilan.xml bilan.lst -P -V1 x False")
        ' Escape cancels the dialog, and in the stub that raises the user-abort exception.
        Press(WaitWindow("^Print$"), "Escape")
        ' An error box would hold the program open.
        Ends(program)
    End Sub

    <Fact>
    Public Sub PreviewShowsTheReportWithFrenchDecimals()
        File.WriteAllText(Path.Combine(folder, "bilan.lst"), "")
        ' The stub writes the .ll file before it shows the preview, so the file exists once the
        ' window appears.
        Start("bilan.xml bilan.lst -P -V2 x False")
        Assert.NotEqual("", WaitWindow("^Impression Bilan$"))
        Dim preview As String = File.ReadAllText(Path.Combine(folder, "bilan.ll"))
        Assert.Contains(Company, preview)
        ' This matches ReportText's "  name : value" line for a root field.
        Assert.Contains("TotalActifN : 1250,75", preview)
    End Sub

    <Fact>
    Public Sub DirectPrintUsesTheNamedPrinterAndDuplex()
        File.WriteAllText(Path.Combine(folder, "bilan.lst"), "")
        ' Each pair gives the duplex argument and the Duplex name the printer file should then
        ' hold.
        For Each duplex As String() In {New String() {"True", "Horizontal"}, New String() {"False", "Simplex"}}
            Dim before As Integer = PdfCount()
            Ends(Start("bilan.xml bilan.lst -P -V3 " & Queue & " " & duplex(0)))
            Dim printed As String = NextPdfText(before)
            Assert.Contains(Company, printed)
            Assert.Contains("1250,75", printed)
            ' LlCore appends ".prn" to the project path and writes the printer name, then the
            ' duplex.
            Assert.Equal(New String() {Queue, duplex(1)}, File.ReadAllLines(Path.Combine(folder, "bilan.lst.prn")))
        Next
    End Sub

    ''' <summary>Runs -P -V4 with C:\SC\ and both project files present in the working folder.</summary>
    Private Sub ExportIntoScFolder()
        ' On Linux a backslash is an ordinary file-name character, so this is one entry named
        ' "C:\SC\" inside the working folder.
        Directory.CreateDirectory(Path.Combine(folder, "C:\SC\"))
        File.WriteAllText(Path.Combine(folder, "C:\Ixvinia\TestBilan.lst"), "")
        File.WriteAllText(Path.Combine(folder, "bilan.lst"), "")
        Ends(Start("bilan.xml bilan.lst -P -V4 x False"))
    End Sub

    <Fact>
    Public Sub PdfExportWritesBothFilesOnlyWhenTheFolderExists()
        Ends(Start("bilan.xml bilan.lst -P -V4 x False"))
        ' Without the C:\SC\ entry the -V4 run must leave the folder exactly as it was.
        Assert.Equal(New String() {Path.Combine(folder, "bilan.xml")}, Directory.GetFileSystemEntries(folder))

        ExportIntoScFolder()
        ' The stub's export files are plain report text, so the company name can be read directly.
        Assert.Contains(Company, File.ReadAllText(Path.Combine(folder, "C:\SC\", "Bilan_01.pdf")))
        Assert.Contains(Company, File.ReadAllText(Path.Combine(folder, "C:\SC", "Bilan.pdf")))
    End Sub

    <Fact>
    Public Sub ExportWithoutProfitPerteSectionHasNoProfiPerteRows()
        Dim export As String = File.ReadAllText(Path.Combine(folder, "bilan.xml"))
        ' Singleline lets .*? run across lines, and being lazy it stops at the first closing tag.
        File.WriteAllText(Path.Combine(folder, "bilan.xml"), Text.RegularExpressions.Regex.Replace(export, "<ProfitPerte>.*?</ProfitPerte>\s*", "", Text.RegularExpressions.RegexOptions.Singleline))
        ExportIntoScFolder()
        Dim report As String() = File.ReadAllLines(Path.Combine(folder, "C:\SC\", "Bilan_01.pdf"))
        ' On a string array these check whole lines: no table header line reads ProfiPerte, while
        ' the ProfiPerteDetail header is still written.
        Assert.DoesNotContain("ProfiPerte", report)
        Assert.Contains("ProfiPerteDetail", report)
    End Sub

    <Fact>
    Public Sub ReportingErrorsShowTheErrorBox()
        ' A missing project file makes the stub's Print throw FileNotFoundException, which should
        ' end in this error box.
        Dim missingProject As Process = Start("bilan.xml absent.lst -P -V2 x False")
        Press(WaitWindow("^Erreur List & Labels$"), "Return")
        Ends(missingProject)

        File.WriteAllText(Path.Combine(folder, "bilan.lst"), "")
        ' The printer name is one that is not expected to exist, and the open program is left for
        ' Dispose.
        Start("bilan.xml bilan.lst -P -V3 ImprimanteInconnue True")
        Assert.NotEqual("", WaitWindow("^Erreur List & Labels$"))
    End Sub
End Class
