' Reads balance-sheet data from an XML file named on the command line and sends it to a List &
' Label report, either opening the designer, previewing, printing or exporting to PDF. The Load
' handler parses six arguments into fields, then dispatches to Print, PrintV2, PrintV3 or PrintV4.
' Each of these rebuilds the same DataSet: CreateEntete makes the header table and six Create
' functions make child tables, each linked to the header through ID_Bilan. The form is closed once
' its output step finishes, except on a bad type argument.
Imports System.Drawing.Printing
Imports combit.ListLabel16

''' <summary>
''' The form is only a host: all work starts in its Load handler, and each print routine ends by
''' calling Close whether the report succeeded or failed.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Path of the source XML; the print routines also take its folder, with trailing backslash, as
    ''' the last Print argument.
    ''' </summary>
    Private strXML1 As String
    Private strDesign As String
    ''' <summary>
    ''' Single uppercase letter taken from the third argument; Load uses it to choose between the
    ''' designer branch (D) and the output branches (P).
    ''' </summary>
    Private strType As Char
    ''' <summary>
    ''' Variant text with its leading dash stripped, for example V3; it is only looked at when the
    ''' type letter is P.
    ''' </summary>
    Private strValeur As String
    ''' <summary>
    ''' Used only by PrintV3, which passes it as the printer name for the job.
    ''' </summary>
    Private strImprimanteFormatFichier As String
    ''' <summary>
    ''' Used only by PrintV3, where True selects horizontal duplex and False simplex.
    ''' </summary>
    Private boolRectoVerso As Boolean
    Private strFormat As String

    ''' <summary>
    ''' Parses the command line into the fields, then hands control to one output routine; nothing
    ''' is built or shown on the form itself.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Récupération des parametres dans la ligne de commande
        'param 0 : Fichier xml source
        'param 1 : fichier design
        'param 2 : retourne un caractére pour le type de sortie(-D pour Preview, -P pour print)
        'param 3 : variante d'impression (-V1, -V2, -V3, -V4)
        'param 4 : imprimante
        'param 5 : recto verso
        With My.Application.CommandLineArgs
            ' All six arguments are read before any dispatch, so even the design mode needs six of
            ' them; a shorter command line makes Item throw before any report work starts.
            strXML1 = .Item(0)
            strDesign = .Item(1)
            ' Takes the one character after the dash and upper-cases it, so "-d" and "-D" both
            ' give D; an argument shorter than two characters makes Substring throw.
            strType = .Item(2).Substring(1, 1).ToUpper
            ' Keeps everything after the first character, so "-v3" gives "V3"; the variant cases
            ' below compare against these upper-case forms.
            strValeur = My.Application.CommandLineArgs(3).Substring(1).ToUpper
            strImprimanteFormatFichier = My.Application.CommandLineArgs(4)
            ' The string argument becomes a Boolean through Visual Basic's implicit conversion,
            ' which accepts text such as True, False or a number; other text throws here.
            boolRectoVerso = My.Application.CommandLineArgs(5)
        End With

        ' D goes to Print whatever the variant, so the variant argument only matters for P.
        Select Case strType
            Case "D"
                ' Passes the letter on so Print takes its designer branch.
                Print(strType)
            Case "P"
                Select Case strValeur
                    Case "V1"
                        ' V1 reuses Print with P, which prints in multiple-jobs mode with the
                        ' print options dialog shown, unlike V2 and V3.
                        Print(strType)
                    Case "V2"
                        PrintV2()
                    Case "V3"
                        PrintV3()
                    Case "V4"
                        ' V4 exports the balance sheet to PDF under C:\SC\ when that folder exists.
                        PrintV4()
                End Select

            Case Else
                ' An unknown type letter gets only a message; no data is read.
                MsgBox("Erreur Parametre !")
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Builds the report DataSet from the XML and either opens the List &amp; Label designer (D) or
    ''' prints (P), depending on chrCommand.
    ''' </summary>
    Private Sub Print(ByVal chrCommand As Char)

        Dim ParamDataSet As DataSet
        Dim ds As New DataSet

        Dim ll As New ListLabel
        ll.LicensingInfo = "<LICENSING_INFO>"

        Dim entete As DataTable
        Dim actif As DataTable
        Dim passif As DataTable
        Dim profitperte As DataTable
        Dim actifdetail As DataTable
        Dim passifdetail As DataTable
        Dim profitperdetail As DataTable

        ParamDataSet = New DataSet()

        ' ReadXml infers its tables from the element names in the file, so each Tables lookup
        ' below returns Nothing when that section is absent from the XML.
        ParamDataSet.ReadXml(strXML1)

        ' The header table has to be added first, because every relation below looks up
        ' ds.Tables("Bilan"); if the XML has a child section but no Bilan section, that lookup
        ' gives Nothing and the relation call fails.
        If Not IsNothing(ParamDataSet.Tables("Bilan")) Then
            entete = CreateEntete(ParamDataSet)
            ds.Tables.Add(entete)
        End If

        If Not IsNothing(ParamDataSet.Tables("Actif")) Then
            actif = CreateActif(ParamDataSet)
            ds.Tables.Add(actif)
            ' Column 0 is ID_Bilan on both sides. Every Create function writes 1 into it, so every
            ' child row points to the header row. Relations.Add also puts a unique constraint on
            ' the parent column, so the XML must hold a single Bilan row: a second one, also with
            ' ID 1, makes this call throw.
            ds.Relations.Add("RelBilanActif", ds.Tables("Bilan").Columns(0), ds.Tables("Actif").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("Passif")) Then
            passif = CreatePassif(ParamDataSet)
            ds.Tables.Add(passif)
            ds.Relations.Add("RelBilanPassif", ds.Tables("Bilan").Columns(0), ds.Tables("Passif").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("ProfitPerte")) Then
            ' The source section is ProfitPerte but CreateProfiPerte names its table ProfiPerte,
            ' so the relation must look up the new name; using the source spelling would return
            ' Nothing.
            profitperte = CreateProfiPerte(ParamDataSet)
            ds.Tables.Add(profitperte)
            ds.Relations.Add("RelBilanProfiPerte", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerte").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("ActifDetail")) Then
            actifdetail = CreateActifDetail(ParamDataSet)
            ds.Tables.Add(actifdetail)
            ds.Relations.Add("RelBilanActifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ActifDetail").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("PassifDetail")) Then
            passifdetail = CreatePassifDetail(ParamDataSet)
            ds.Tables.Add(passifdetail)
            ds.Relations.Add("RelBilanPassifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("PassifDetail").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("ProfitPerteDetail")) Then
            profitperdetail = CreateProfiPerteDetail(ParamDataSet)
            ds.Tables.Add(profitperdetail)
            ' Same renaming as above: the source ProfitPerteDetail becomes the table
            ' ProfiPerteDetail in ds.
            ds.Relations.Add("RelBilanProfiPerteDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerteDetail").Columns(0))
        End If

        Select Case chrCommand
            Case "D"
                Try
                    ' Lets the designer's file dialog accept a project file that does not exist
                    ' yet, so a new layout can be started from this command line.
                    ll.AutoFileAlsoNew = True
                    ll.AdvancedDataBinding = True
                    ' With Bilan as the data member bound below, master mode AsFields gives the
                    ' report the header row's values as fields, while the related child tables
                    ' supply the list lines.
                    ll.AutoMasterMode = LlAutoMasterMode.AsFields
                    ll.SetDataBinding(ds, "Bilan")
                    ' The False argument skips the file selection dialog, so the designer opens
                    ' the layout path given as the second argument directly.
                    ll.Design("Bilan", LlProject.List, strDesign, False)
                Catch ex As Exception
                    MsgBox("Erreur : " + ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
                End Try
                ' Reached after the designer closes or after an error message, so the form never
                ' stays open after a design session.
                Close()
            Case "P"
                Try
                    ll.AutoFileAlsoNew = True
                    ll.AdvancedDataBinding = True
                    ll.AutoMasterMode = LlAutoMasterMode.AsFields
                    ll.SetDataBinding(ds, "Bilan")
                    ' Last argument: for "C:\Data\bilan.xml", LastIndexOf("\") is 7, so Mid takes
                    ' 8 characters and gives "C:\Data\"; with no backslash the length is 0 and the
                    ' text is empty.
                    ll.Print(LlProject.List, strDesign, False, LlPrintMode.MultipleJobs, LlBoxType.NormalMeter, "Impression Bilan", True, Mid(strXML1, 1, strXML1.LastIndexOf("\") + 1))
                Catch ex As Exception
                    ' A user cancel comes back as an exception with this exact message and is
                    ' dropped silently; any other failure is shown in a message box.
                    If ex.Message <> "User aborted - The user aborted the current action." Then
                        MsgBox("Erreur : " + ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
                    End If
                End Try
                Close()
        End Select


    End Sub
    ''' <summary>
    ''' Same DataSet build as Print, but always runs the layout in preview mode with the print
    ''' options dialog turned off.
    ''' </summary>
    Private Sub PrintV2()

        Dim ParamDataSet As DataSet
        Dim ds As New DataSet

        Dim ll As New ListLabel
        ll.LicensingInfo = "<LICENSING_INFO>"

        Dim entete As DataTable
        Dim actif As DataTable
        Dim passif As DataTable
        Dim profitperte As DataTable
        Dim actifdetail As DataTable
        Dim passifdetail As DataTable
        Dim profitperdetail As DataTable

        ParamDataSet = New DataSet()

        ParamDataSet.ReadXml(strXML1)

        If Not IsNothing(ParamDataSet.Tables("Bilan")) Then
            entete = CreateEntete(ParamDataSet)
            ds.Tables.Add(entete)
        End If

        If Not IsNothing(ParamDataSet.Tables("Actif")) Then
            actif = CreateActif(ParamDataSet)
            ds.Tables.Add(actif)
            ds.Relations.Add("RelBilanActif", ds.Tables("Bilan").Columns(0), ds.Tables("Actif").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("Passif")) Then
            passif = CreatePassif(ParamDataSet)
            ds.Tables.Add(passif)
            ds.Relations.Add("RelBilanPassif", ds.Tables("Bilan").Columns(0), ds.Tables("Passif").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("ProfitPerte")) Then
            profitperte = CreateProfiPerte(ParamDataSet)
            ds.Tables.Add(profitperte)
            ds.Relations.Add("RelBilanProfiPerte", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerte").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("ActifDetail")) Then
            actifdetail = CreateActifDetail(ParamDataSet)
            ds.Tables.Add(actifdetail)
            ds.Relations.Add("RelBilanActifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ActifDetail").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("PassifDetail")) Then
            passifdetail = CreatePassifDetail(ParamDataSet)
            ds.Tables.Add(passifdetail)
            ds.Relations.Add("RelBilanPassifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("PassifDetail").Columns(0))
        End If

        If Not IsNothing(ParamDataSet.Tables("ProfitPerteDetail")) Then
            profitperdetail = CreateProfiPerteDetail(ParamDataSet)
            ds.Tables.Add(profitperdetail)
            ds.Relations.Add("RelBilanProfiPerteDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerteDetail").Columns(0))
        End If

        Try
            ll.AutoFileAlsoNew = True
            ll.AdvancedDataBinding = True
            ll.AutoMasterMode = LlAutoMasterMode.AsFields
            ll.SetDataBinding(ds, "Bilan")
            ' Preview destination with False for print options, so the preview opens without the
            ' dialog that V1 shows.
            ll.Print(LlProject.List, strDesign, False, LlPrintMode.Preview, LlBoxType.NormalMeter, "Impression Bilan", False, Mid(strXML1, 1, strXML1.LastIndexOf("\") + 1))
        Catch ex As Exception
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " + ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try
        Close()
    End Sub
    ''' <summary>
    ''' Same DataSet build as Print, then prints straight to the printer named on the command line,
    ''' using the duplex setting from the sixth argument.
    ''' </summary>
    Private Sub PrintV3()

        Dim DataS As DataSet
        Dim ds As New DataSet
        Dim ll As New ListLabel
        ll.LicensingInfo = "<LICENSING_INFO>"
        Dim entete As DataTable
        Dim actif As DataTable
        Dim passif As DataTable
        Dim profitperte As DataTable
        Dim actifdetail As DataTable
        Dim passifdetail As DataTable
        Dim profitperdetail As DataTable
        DataS = New DataSet()
        DataS.ReadXml(strXML1)

        If Not IsNothing(DataS.Tables("Bilan")) Then
            entete = CreateEntete(DataS)
            ds.Tables.Add(entete)
        End If

        If Not IsNothing(DataS.Tables("Actif")) Then
            actif = CreateActif(DataS)
            ds.Tables.Add(actif)
            ds.Relations.Add("RelBilanActif", ds.Tables("Bilan").Columns(0), ds.Tables("Actif").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("Passif")) Then
            passif = CreatePassif(DataS)
            ds.Tables.Add(passif)
            ds.Relations.Add("RelBilanPassif", ds.Tables("Bilan").Columns(0), ds.Tables("Passif").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("ProfitPerte")) Then
            profitperte = CreateProfiPerte(DataS)
            ds.Tables.Add(profitperte)
            ds.Relations.Add("RelBilanProfiPerte", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerte").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("ActifDetail")) Then
            actifdetail = CreateActifDetail(DataS)
            ds.Tables.Add(actifdetail)
            ds.Relations.Add("RelBilanActifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ActifDetail").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("PassifDetail")) Then
            passifdetail = CreatePassifDetail(DataS)
            ds.Tables.Add(passifdetail)
            ds.Relations.Add("RelBilanPassifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("PassifDetail").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("ProfitPerteDetail")) Then
            profitperdetail = CreateProfiPerteDetail(DataS)
            ds.Tables.Add(profitperdetail)
            ds.Relations.Add("RelBilanProfiPerteDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerteDetail").Columns(0))
        End If

        Try
            Dim prnSettings As PrinterSettings
            prnSettings = New PrinterSettings()
            ' Printer name comes verbatim from the fifth argument.
            prnSettings.PrinterName = strImprimanteFormatFichier
            If boolRectoVerso = True Then
                ' Horizontal duplex is the only two-sided mode used; any False value for the sixth
                ' argument gives single-sided output.
                prnSettings.Duplex = Duplex.Horizontal
            Else
                prnSettings.Duplex = Duplex.Simplex
            End If
            ll.AutoFileAlsoNew = True
            ll.AdvancedDataBinding = True
            ll.AutoMasterMode = LlAutoMasterMode.AsFields
            ll.SetDataBinding(ds, "Bilan")
            ' Writes the printer and duplex choice into the layout's printer settings before Print
            ' runs; the print below shows no options dialog, so this is where the job gets its
            ' printer.
            ll.Core.LlSetPrinterInPrinterFile(LlProject.List, strDesign, prnSettings)
            ' Normal destination with print options off, so the job goes to the printer without a
            ' preview or dialog, using the settings written just above.
            ll.Print(LlProject.List, strDesign, False, LlPrintMode.Normal, LlBoxType.NormalMeter, "Impression Bilan", False, Mid(strXML1, 1, strXML1.LastIndexOf("\") + 1))
        Catch ex As Exception
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " + ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try
        Close()
    End Sub
    ''' <summary>
    ''' Builds the same DataSet, then runs two PDF exports in turn, each with its own ListLabel
    ''' instance. Both export only if the export folder exists; otherwise the routine does nothing
    ''' but close the form.
    ''' </summary>
    Private Sub PrintV4()

        Dim DataS As DataSet
        Dim ds As DataSet
        Dim ll As New ListLabel
        ds = New DataSet()
        Dim entete As DataTable
        Dim actif As DataTable
        Dim passif As DataTable
        Dim profitperte As DataTable
        Dim actifdetail As DataTable
        Dim passifdetail As DataTable
        Dim profitperdetail As DataTable

        DataS = New DataSet()
        DataS.ReadXml(strXML1)
        If Not IsNothing(DataS.Tables("Bilan")) Then
            entete = CreateEntete(DataS)
            ds.Tables.Add(entete)
        End If

        If Not IsNothing(DataS.Tables("Actif")) Then
            actif = CreateActif(DataS)
            ds.Tables.Add(actif)
            ds.Relations.Add("RelBilanActif", ds.Tables("Bilan").Columns(0), ds.Tables("Actif").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("Passif")) Then
            passif = CreatePassif(DataS)
            ds.Tables.Add(passif)
            ds.Relations.Add("RelBilanPassif", ds.Tables("Bilan").Columns(0), ds.Tables("Passif").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("ProfitPerte")) Then
            profitperte = CreateProfiPerte(DataS)
            ds.Tables.Add(profitperte)
            ds.Relations.Add("RelBilanProfiPerte", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerte").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("ActifDetail")) Then
            actifdetail = CreateActifDetail(DataS)
            ds.Tables.Add(actifdetail)
            ds.Relations.Add("RelBilanActifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ActifDetail").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("PassifDetail")) Then
            passifdetail = CreatePassifDetail(DataS)
            ds.Tables.Add(passifdetail)
            ds.Relations.Add("RelBilanPassifDetail", ds.Tables("Bilan").Columns(0), ds.Tables("PassifDetail").Columns(0))
        End If

        If Not IsNothing(DataS.Tables("ProfitPerteDetail")) Then
            profitperdetail = CreateProfiPerteDetail(DataS)
            ds.Tables.Add(profitperdetail)
            ds.Relations.Add("RelBilanProfiPerteDetail", ds.Tables("Bilan").Columns(0), ds.Tables("ProfiPerteDetail").Columns(0))
        End If

        ' Both export blocks check this folder and skip the export when it is missing, so no
        ' folder is ever created here.
        Dim strPathExport As String = "C:\SC\"

        Try
            If My.Computer.FileSystem.DirectoryExists(strPathExport) Then
                ' Licensing and binding are set only inside the folder check, so this instance is
                ' left unconfigured when the folder is missing.
                ll.LicensingInfo = "<LICENSING_INFO>"
                ll.AdvancedDataBinding = True
                ll.AutoMasterMode = LlAutoMasterMode.AsFields
                ll.SetDataBinding(ds, "Bilan")
                ' Clears the export options before adding keys, so the Add calls start from an
                ' empty collection.
                ll.ExportOptions.Clear()
                ll.AutoProjectType = LlProject.List
                ' This first export uses a fixed layout file, not the design path from the command
                ' line, and writes Bilan_01.pdf.
                ll.AutoProjectFile = "C:\Ixvinia\TestBilan.lst"
                ll.AutoDestination = LlPrintMode.Export
                ll.ExportOptions.Add("Export.Target", "pdf")
                ll.ExportOptions.Add("Export.File", "Bilan_01.pdf")
                ll.ExportOptions.Add("Export.Path", strPathExport)
                ' Quiet export stops List & Label from asking for the target or file, so this run
                ' needs no user input.
                ll.ExportOptions.Add("Export.Quiet", "1")
                ' With both Auto dialogs off, the parameterless Print below runs entirely from the
                ' Auto properties and export options set here.
                ll.AutoShowPrintOptions = False
                ll.AutoShowSelectFile = False
                ' No arguments: project type, project file and destination all come from the Auto
                ' properties set above.
                ll.Print()
            End If
        Catch ex As Exception
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " + ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try

        Try
            ' A new instance is created so nothing set on the first export is carried into this
            ' one.
            ll = New ListLabel
            ll.LicensingInfo = "<LICENSING_INFO>"
            ll.AdvancedDataBinding = True
            ll.AutoMasterMode = LlAutoMasterMode.AsFields
            ll.SetDataBinding(ds, "Bilan")
            If My.Computer.FileSystem.DirectoryExists(strPathExport) Then
                ll.AutoProjectType = LlProject.List
                ' This second export uses the layout passed as the second argument and writes
                ' Bilan.pdf into the same folder as the first.
                ll.AutoProjectFile = strDesign
                ll.AutoDestination = LlPrintMode.Export
                ll.ExportOptions.Clear()
                ll.ExportOptions.Add("Export.Target", "PDF")
                ll.ExportOptions.Add("Export.File", "Bilan.pdf")
                ' Same folder as the earlier check, written without the trailing backslash.
                ll.ExportOptions.Add("Export.Path", "C:\SC")
                ll.ExportOptions.Add("Export.Quiet", "1")
                ll.AutoShowPrintOptions = False
                ll.AutoShowSelectFile = False
                ll.Print()
            End If
        Catch ex As Exception
            If ex.Message <> "User aborted - The user aborted the current action." Then
                MsgBox("Erreur : " + ex.Message, MsgBoxStyle.Exclamation, "Erreur List & Labels")
            End If
        End Try
        ' Closes after both export attempts, including when the folder was missing and nothing was
        ' exported.
        Close()
    End Sub
    ''' <summary>
    ''' Builds the header table named Bilan with a fixed schema and copies every row of the source
    ''' Bilan section into it. Amounts are converted from dot to comma text first. The table name
    ''' must stay Bilan, because the relations and SetDataBinding look it up by that name.
    ''' </summary>
    Private Function CreateEntete(ByVal dsRead As DataSet) As DataTable
        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow


        myTable = New DataTable("Bilan")

        ' AutoIncrement would number new rows, but the loop writes 1 into every row, so the
        ' explicit value is what the relations see.
        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myColumn.AllowDBNull = False
        myColumn.AutoIncrement = True
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("AnneeN", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("AnneeN_1", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeDevise", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Periode", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("TotalActifN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("TotalActifN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("TotalPassifN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("TotalPassifN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("TotalProfitPerteN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("TotalProfitPerteN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("NomSociete", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("AdresseSoc1", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("AdresseSoc2", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("AdresseSoc3", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("NumeroFiscal", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("RegistreCom", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("LicenceSociete", GetType(System.String))
        myTable.Columns.Add(myColumn)

        'Option Equilibre profit perte
        myColumn = myTable.Columns.Add("EquilibreProfitPerte", GetType(System.Int32))
        ' The default only fills the cell between NewRow and the copy below, which overwrites it
        ' from the source row each time.
        myColumn.DefaultValue = 0

        'Option Calcul Pourcentage
        myColumn = myTable.Columns.Add("OptCalcPourcentage", GetType(System.Int32))
        myColumn.DefaultValue = 0


        ' Every column read below must exist in the source Bilan section; a missing one makes the
        ' row indexer throw, and no table is returned.
        For Each row As DataRow In dsRead.Tables("Bilan").Rows

            myRow = myTable.NewRow()

            ' The fixed 1 is the key each child table also writes, which is what ties all child
            ' rows to this header row in the relations.
            myRow("ID_Bilan") = 1
            myRow("AnneeN") = row("AnneeN")
            myRow("AnneeN_1") = row("AnneeN_1")
            myRow("CodeDevise") = row("CodeDevise")
            myRow("Periode") = row("Periode")
            ' The XML carries amounts with a dot; for example "1234.5" becomes "1234,5" and then
            ' goes into a Double column. This relies on that conversion reading a comma as the
            ' decimal separator.
            myRow("TotalActifN") = Replace(row("TotalActifN"), ".", ",")
            myRow("TotalActifN_1") = Replace(row("TotalActifN_1"), ".", ",")
            myRow("TotalPassifN") = Replace(row("TotalPassifN"), ".", ",")
            myRow("TotalPassifN_1") = Replace(row("TotalPassifN_1"), ".", ",")
            myRow("TotalProfitPerteN") = Replace(row("TotalProfitPerteN"), ".", ",")
            myRow("TotalProfitPerteN_1") = Replace(row("TotalProfitPerteN_1"), ".", ",")
            myRow("NomSociete") = row("NomSociete")
            myRow("AdresseSoc1") = row("AdresseSoc1")
            myRow("AdresseSoc2") = row("AdresseSoc2")
            myRow("AdresseSoc3") = row("AdresseSoc3")
            myRow("NumeroFiscal") = row("NumeroFiscal")
            myRow("RegistreCom") = row("RegistreCom")
            myRow("LicenceSociete") = row("LicenceSociete")
            myRow("EquilibreProfitPerte") = row("EquilibreProfitPerte")
            myRow("OptCalcPourcentage") = row("OptCalcPourcentage")

            myTable.Rows.Add(myRow)
        Next
        Return myTable
    End Function

    ''' <summary>
    ''' Builds the Actif child table with ten columns and copies each source Actif row into it. The
    ''' key is set to 1, and the four amount and percentage fields are changed from dot to comma
    ''' text. The Passif, ProfiPerte and detail functions repeat this schema and loop.
    ''' </summary>
    Private Function CreateActif(ByVal dsRead As DataSet) As DataTable

        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow

        myTable = New DataTable("Actif")

        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Code", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Libelle", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeParent", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Niveau", GetType(System.Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Police", GetType(System.String))
        myTable.Columns.Add(myColumn)

        ' One output row per source row, in source order; an empty section gives an empty table
        ' that is still added and related.
        For Each row As DataRow In dsRead.Tables("Actif").Rows

            myRow = myTable.NewRow()

            ' Constant key matching the header row's ID_Bilan, needed for the RelBilanActif
            ' relation to accept the row.
            myRow("ID_Bilan") = 1
            myRow("Code") = row("Code")
            myRow("Libelle") = row("Libelle")
            myRow("CodeParent") = row("CodeParent")
            ' Same decimal handling as the header totals: "12.75" becomes "12,75" before it is
            ' stored as a Double.
            myRow("SoldeN") = Replace(row("SoldeN"), ".", ",")
            myRow("SoldeN_1") = Replace(row("SoldeN_1"), ".", ",")
            myRow("PourcentN") = Replace(row("PourcentN"), ".", ",")
            myRow("PourcentN_1") = Replace(row("PourcentN_1"), ".", ",")
            ' Niveau and Police are copied as they are; Niveau goes into an Int32 column, so its
            ' XML text must convert to an integer.
            myRow("Niveau") = row("Niveau")
            myRow("Police") = row("Police")

            myTable.Rows.Add(myRow)

        Next

        Return myTable
    End Function

    ''' <summary>
    ''' Builds the Passif child table with the same ten-column schema as CreateActif, from the
    ''' source Passif section.
    ''' </summary>
    Private Function CreatePassif(ByVal dsRead As DataSet) As DataTable

        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow

        myTable = New DataTable("Passif")

        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Code", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Libelle", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeParent", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Niveau", GetType(System.Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Police", GetType(System.String))
        myTable.Columns.Add(myColumn)

        ' Reads the Passif section, so every source row must carry all ten field names used below.
        For Each row As DataRow In dsRead.Tables("Passif").Rows
            'Creer une nouvelle ligne
            myRow = myTable.NewRow()
            'Lui passer les valeurs de la ligne en cours
            myRow("ID_Bilan") = 1
            myRow("Code") = row("Code")
            myRow("Libelle") = row("Libelle")
            myRow("CodeParent") = row("CodeParent")
            ' Amounts and percentages get the dot-to-comma replacement before they reach the
            ' Double columns.
            myRow("SoldeN") = Replace(row("SoldeN"), ".", ",")
            myRow("SoldeN_1") = Replace(row("SoldeN_1"), ".", ",")
            myRow("PourcentN") = Replace(row("PourcentN"), ".", ",")
            myRow("PourcentN_1") = Replace(row("PourcentN_1"), ".", ",")
            myRow("Niveau") = row("Niveau")
            myRow("Police") = row("Police")
            'Ajouter la ligne a la Datatable en cours
            myTable.Rows.Add(myRow)
        Next
        Return myTable
    End Function

    ''' <summary>
    ''' Builds the profit and loss child table from the source ProfitPerte section. The result is
    ''' named ProfiPerte, the name that the relation code in the print routines uses.
    ''' </summary>
    Private Function CreateProfiPerte(ByVal dsRead As DataSet) As DataTable

        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow

        ' This name differs from the source section name; the print routines depend on this exact
        ' spelling.
        myTable = New DataTable("ProfiPerte")

        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Code", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Libelle", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeParent", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Niveau", GetType(System.Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Police", GetType(System.String))
        myTable.Columns.Add(myColumn)

        ' The source is read under its original name ProfitPerte even though the output table uses
        ' the shorter name.
        For Each row As DataRow In dsRead.Tables("ProfitPerte").Rows
            'Creer une nouvelle ligne
            myRow = myTable.NewRow()
            'Lui passer les valeurs de la ligne en cours
            myRow("ID_Bilan") = 1
            myRow("Code") = row("Code")
            myRow("Libelle") = row("Libelle")
            myRow("CodeParent") = row("CodeParent")
            ' Same decimal conversion as the other child tables, for example "0.5" to "0,5".
            myRow("SoldeN") = Replace(row("SoldeN"), ".", ",")
            myRow("SoldeN_1") = Replace(row("SoldeN_1"), ".", ",")
            myRow("PourcentN") = Replace(row("PourcentN"), ".", ",")
            myRow("PourcentN_1") = Replace(row("PourcentN_1"), ".", ",")
            myRow("Niveau") = row("Niveau")
            myRow("Police") = row("Police")
            'Ajouter la ligne a la Datatable en cours
            myTable.Rows.Add(myRow)
        Next
        Return myTable
    End Function

    ''' <summary>
    ''' Builds the ActifDetail child table with the shared ten-column schema, from the source
    ''' ActifDetail section.
    ''' </summary>
    Private Function CreateActifDetail(ByVal dsRead As DataSet) As DataTable

        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow

        myTable = New DataTable("ActifDetail")

        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Code", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Libelle", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeParent", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Niveau", GetType(System.Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Police", GetType(System.String))
        myTable.Columns.Add(myColumn)

        ' Each source row gives one output row with key 1, so it is related to the single header
        ' row.
        For Each row As DataRow In dsRead.Tables("ActifDetail").Rows
            'Creer une nouvelle ligne
            myRow = myTable.NewRow()
            'Lui passer les valeurs de la ligne en cours
            myRow("ID_Bilan") = 1
            myRow("Code") = row("Code")
            myRow("Libelle") = row("Libelle")
            myRow("CodeParent") = row("CodeParent")
            ' Same dot-to-comma change before the Double columns.
            myRow("SoldeN") = Replace(row("SoldeN"), ".", ",")
            myRow("SoldeN_1") = Replace(row("SoldeN_1"), ".", ",")
            myRow("PourcentN") = Replace(row("PourcentN"), ".", ",")
            myRow("PourcentN_1") = Replace(row("PourcentN_1"), ".", ",")
            myRow("Niveau") = row("Niveau")
            myRow("Police") = row("Police")
            'Ajouter la ligne a la Datatable en cours
            myTable.Rows.Add(myRow)
        Next
        Return myTable
    End Function

    ''' <summary>
    ''' Builds the PassifDetail child table with the shared ten-column schema, from the source
    ''' PassifDetail section.
    ''' </summary>
    Private Function CreatePassifDetail(ByVal dsRead As DataSet) As DataTable

        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow

        myTable = New DataTable("PassifDetail")

        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Code", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Libelle", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeParent", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Niveau", GetType(System.Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Police", GetType(System.String))
        myTable.Columns.Add(myColumn)

        ' A missing column in any source row throws from the row indexer, and the whole print
        ' routine then fails before reaching its Try block.
        For Each row As DataRow In dsRead.Tables("PassifDetail").Rows
            'Creer une nouvelle ligne
            myRow = myTable.NewRow()
            'Lui passer les valeurs de la ligne en cours
            myRow("ID_Bilan") = 1
            myRow("Code") = row("Code")
            myRow("Libelle") = row("Libelle")
            myRow("CodeParent") = row("CodeParent")
            ' Same dot-to-comma change before the Double columns.
            myRow("SoldeN") = Replace(row("SoldeN"), ".", ",")
            myRow("SoldeN_1") = Replace(row("SoldeN_1"), ".", ",")
            myRow("PourcentN") = Replace(row("PourcentN"), ".", ",")
            myRow("PourcentN_1") = Replace(row("PourcentN_1"), ".", ",")
            myRow("Niveau") = row("Niveau")
            myRow("Police") = row("Police")
            'Ajouter la ligne a la Datatable en cours
            myTable.Rows.Add(myRow)
        Next
        Return myTable
    End Function

    ''' <summary>
    ''' Builds the detail profit and loss table from the source ProfitPerteDetail section. The
    ''' result is named ProfiPerteDetail to match the relation lookup in the print routines.
    ''' </summary>
    Private Function CreateProfiPerteDetail(ByVal dsRead As DataSet) As DataTable

        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim myRow As DataRow

        ' Output name without the t, unlike the source section; the relation
        ' RelBilanProfiPerteDetail looks it up by this spelling.
        myTable = New DataTable("ProfiPerteDetail")

        myColumn = New DataColumn("ID_Bilan", GetType(Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Code", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Libelle", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("CodeParent", GetType(System.String))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("SoldeN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("PourcentN_1", GetType(System.Double))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Niveau", GetType(System.Int32))
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn("Police", GetType(System.String))
        myTable.Columns.Add(myColumn)

        ' The source section keeps its full name ProfitPerteDetail.
        For Each row As DataRow In dsRead.Tables("ProfitPerteDetail").Rows
            'Creer une nouvelle ligne
            myRow = myTable.NewRow()
            'Lui passer les valeurs de la ligne en cours
            myRow("ID_Bilan") = 1
            myRow("Code") = row("Code")
            myRow("Libelle") = row("Libelle")
            myRow("CodeParent") = row("CodeParent")
            ' Same dot-to-comma change before the Double columns.
            myRow("SoldeN") = Replace(row("SoldeN"), ".", ",")
            myRow("SoldeN_1") = Replace(row("SoldeN_1"), ".", ",")
            myRow("PourcentN") = Replace(row("PourcentN"), ".", ",")
            myRow("PourcentN_1") = Replace(row("PourcentN_1"), ".", ",")
            myRow("Niveau") = row("Niveau")
            myRow("Police") = row("Police")
            'Ajouter la ligne a la Datatable en cours
            myTable.Rows.Add(myRow)
        Next
        Return myTable
    End Function

End Class
