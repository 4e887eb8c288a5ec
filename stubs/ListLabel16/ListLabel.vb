' Stand-in for the List & Label 16 reporting component, whose designer and renderer are native
' Windows DLLs that cannot be had here. It keeps only the members IxviNia calls. Every output
' carries the same plain report text computed from the bound data; no layout is rendered.

Public Enum LlAutoMasterMode
    AsFields
End Enum

Public Enum LlProject
    List
End Enum

Public Enum LlPrintMode
    Normal
    Preview
    MultipleJobs
    Export
End Enum

Public Enum LlBoxType
    NormalMeter
End Enum

Public Class ListLabel
    Private Const UserAbortMessage As String = "User aborted - The user aborted the current action."

    Private dataSet As DataSet
    Private rootTable As String

    Public Property LicensingInfo As String
    Public Property AutoFileAlsoNew As Boolean
    Public Property AdvancedDataBinding As Boolean
    Public Property AutoMasterMode As LlAutoMasterMode
    Public Property AutoProjectType As LlProject
    Public Property AutoProjectFile As String
    Public Property AutoDestination As LlPrintMode
    Public Property AutoShowPrintOptions As Boolean
    Public Property AutoShowSelectFile As Boolean
    Public ReadOnly Property ExportOptions As New Dictionary(Of String, String)
    Public ReadOnly Property Core As New LlCore

    Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String)
        dataSet = CType(dataSource, DataSet)
        rootTable = dataMember
    End Sub

    ''' <summary>For each root row its fields and values, then the rows of each linked table.</summary>
    Private Function ReportText() As String
        Dim text As New System.Text.StringBuilder
        For Each row As DataRow In dataSet.Tables(rootTable).Rows
            text.AppendLine(rootTable)
            For Each column As DataColumn In row.Table.Columns
                text.AppendLine("  " & column.ColumnName & " : " & Convert.ToString(row(column)))
            Next
            For Each relation As DataRelation In row.Table.ChildRelations
                text.AppendLine(relation.ChildTable.TableName)
                For Each child As DataRow In row.GetChildRows(relation)
                    Dim values As New List(Of String)
                    For Each column As DataColumn In child.Table.Columns
                        values.Add(column.ColumnName & "=" & Convert.ToString(child(column)))
                    Next
                    text.AppendLine("  " & String.Join("; ", values))
                Next
            Next
        Next
        Return text.ToString()
    End Function

    Private Function FieldList() As String
        Dim text As New System.Text.StringBuilder
        For Each table As DataTable In dataSet.Tables
            For Each column As DataColumn In table.Columns
                text.AppendLine(table.TableName & "." & column.ColumnName)
            Next
        Next
        Return text.ToString()
    End Function

    Public Sub Design(ByVal title As String, ByVal projectType As LlProject, ByVal projectFile As String, ByVal showFileSelect As Boolean)
        If Not File.Exists(projectFile) AndAlso Not AutoFileAlsoNew Then
            Throw New FileNotFoundException("Project file not found: " & projectFile)
        End If
        Dim fields As String = FieldList()
        ' Unlike the List & Label designer, which edits the report layout, this stub only lists
        ' the table.column names, and once the dialog closes it overwrites the project file with
        ' that list, whatever the user did.
        Using window As New Form, list As New ListBox, ok As New Button
            window.Text = title
            window.ClientSize = New Size(400, 460)
            list.Items.AddRange(fields.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
            list.SetBounds(8, 8, 384, 410)
            ok.Text = "OK"
            ok.DialogResult = DialogResult.OK
            ok.SetBounds(312, 426, 80, 26)
            window.Controls.AddRange(New Control() {list, ok})
            window.AcceptButton = ok
            window.ShowDialog()
        End Using
        File.WriteAllText(projectFile, fields)
    End Sub

    Public Sub Print()
        Print(AutoProjectType, AutoProjectFile, AutoShowSelectFile, AutoDestination, LlBoxType.NormalMeter, "", AutoShowPrintOptions, "")
    End Sub

    Public Sub Print(ByVal projectType As LlProject, ByVal projectFile As String, ByVal showFileSelect As Boolean, ByVal printMode As LlPrintMode, ByVal boxType As LlBoxType, ByVal title As String, ByVal showPrintOptions As Boolean, ByVal tempPath As String)
        If Not File.Exists(projectFile) Then
            Throw New FileNotFoundException("Project file not found: " & projectFile)
        End If
        Dim text As String = ReportText()
        Select Case printMode
            Case LlPrintMode.Preview
                File.WriteAllText(Path.Combine(tempPath, Path.GetFileNameWithoutExtension(projectFile) & ".ll"), text)
                Using preview As New PrintPreviewDialog, document As PrintDocument = NewDocument(text)
                    preview.Text = title
                    preview.SetBounds(0, 0, 800, 1000)
                    preview.Document = document
                    preview.ShowDialog()
                End Using
            Case LlPrintMode.Export
                Dim target As String = Path.Combine(ExportOptions("Export.Path"), ExportOptions("Export.File"))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.WriteAllText(target, text)
            Case Else
                Using document As PrintDocument = NewDocument(text)
                    Core.ReadPrinterFile(projectFile, document.PrinterSettings)
                    If printMode = LlPrintMode.MultipleJobs AndAlso showPrintOptions Then
                        Using options As New PrintDialog
                            options.Document = document
                            If options.ShowDialog() <> DialogResult.OK Then Throw New Exception(UserAbortMessage)
                        End Using
                    End If
                    document.Print()
                End Using
        End Select
    End Sub

    ''' <summary>A document that prints the text line by line, long lines wrapped, as many pages as it takes.</summary>
    Private Function NewDocument(ByVal text As String) As PrintDocument
        Dim lines As New List(Of String)(text.Replace(vbCr, "").TrimEnd(vbLf(0)).Split(vbLf(0)))
        Dim nextLine As Integer = 0
        Dim document As New PrintDocument
        AddHandler document.BeginPrint, Sub(sender, e) nextLine = 0
        AddHandler document.PrintPage,
            Sub(sender As Object, e As PrintPageEventArgs)
                ' Mono's printer graphics draws each Display unit (1/100 inch) as a point: scale it back.
                If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Not document.PrintController.IsPreview Then e.Graphics.ScaleTransform(0.72F, 0.72F)
                Using font As New Font(FontFamily.GenericMonospace, 9)
                    ' The font is monospaced, so the width of ten letters gives the columns a line holds.
                    Dim columns As Integer = Math.Max(1, CInt(Math.Floor(10 * e.MarginBounds.Width / e.Graphics.MeasureString("MMMMMMMMMM", font).Width)))
                    Dim y As Single = e.MarginBounds.Top
                    While nextLine < lines.Count AndAlso y + font.GetHeight(e.Graphics) <= e.MarginBounds.Bottom
                        If lines(nextLine).Length > columns Then
                            lines.Insert(nextLine + 1, lines(nextLine).Substring(columns))
                            lines(nextLine) = lines(nextLine).Substring(0, columns)
                        End If
                        e.Graphics.DrawString(lines(nextLine), font, Brushes.Black, e.MarginBounds.Left, y)
                        y += font.GetHeight(e.Graphics)
                        nextLine += 1
                    End While
                End Using
                e.HasMorePages = nextLine < lines.Count
            End Sub
        Return document
    End Function
End Class

''' <summary>Keeps the printer and duplex chosen for a project in a printer file beside it.</summary>
Public Class LlCore
    Private Shared Function PrinterFile(ByVal projectFile As String) As String
        Return projectFile & ".prn"
    End Function

    Public Sub LlSetPrinterInPrinterFile(ByVal projectType As LlProject, ByVal projectFile As String, ByVal printerSettings As PrinterSettings)
        File.WriteAllLines(PrinterFile(projectFile), New String() {printerSettings.PrinterName, printerSettings.Duplex.ToString()})
    End Sub

    Friend Sub ReadPrinterFile(ByVal projectFile As String, ByVal settings As PrinterSettings)
        If Not File.Exists(PrinterFile(projectFile)) Then Return
        Dim lines() As String = File.ReadAllLines(PrinterFile(projectFile))
        settings.PrinterName = lines(0)
        settings.Duplex = CType([Enum].Parse(GetType(Duplex), lines(1)), Duplex)
    End Sub
End Class
