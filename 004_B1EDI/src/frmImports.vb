' Loading the form reads the settings and document type definitions, then fills the combo boxes
' from them. Document types are split by whether they can be imported, used as a base or
' generated, and file formats are filtered to importable ones. The encoding list is fixed. The
' source checklist is rebuilt last and keeps earlier checks only while an import name is entered.
Imports B1_SolriTix.clsB1_EDI
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

Partial Public Class frmImports
    Inherits System.Windows.Forms.Form

    Private Sub frmImports_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        B1_EDI_Tools.modB1EDI.LoadSettings()
        ' Both loads must run before the loops below, which read DocList and FileTypes.
        clsDocTypeDefinition.LoadDocDefinition()

        Dim xDocDt As clsDocTypeDefinition
        'Load Combobox used for get SAP Document
        'List for Create the Header of Document
        cTypeDocSource.Items.Clear()
        cTypeDocGen.Items.Clear()
        TypeDocGen.Items.Clear()
        cTypeDoc.Items.Clear()
        TypeDocSource.Items.Clear()
        ' One definition can go into several lists, so a type that can be both a base and a
        ' generated document appears in both sets of boxes.
        For Each xDocDt In clsDocTypeDefinition.DocList.Values
            If xDocDt.Importable Then cTypeDoc.Items.Add(xDocDt.TypeLong)
            If xDocDt.CanBaseDoc Then cTypeDocSource.Items.Add(xDocDt.TypeLong)
            If xDocDt.CanBaseDoc Then TypeDocSource.Items.Add(xDocDt.TypeLong)
            If xDocDt.CanGenDoc Then
                cTypeDocGen.Items.Add(xDocDt.TypeLong)
                TypeDocGen.Items.Add(xDocDt.TypeLong)
            End If

        Next

        Dim xTypeFich As clsFileFormatType

        cTypeFichier.Items.Clear()

        For Each xTypeFich In clsFormatTypeDefinition.FileTypes
            If xTypeFich.isImportable Then
                cTypeFichier.Items.Add(xTypeFich.FormatName)
            End If
        Next

        cbEncodingFile.Items.Clear()
        cbEncodingFile.Items.Add(SourceDefinition.enEncoding.UTF8)
        cbEncodingFile.Items.Add(SourceDefinition.enEncoding.UTF7)
        cbEncodingFile.Items.Add(SourceDefinition.enEncoding.Unicode)
        cbEncodingFile.Items.Add(SourceDefinition.enEncoding.Windows1252)
        cbEncodingFile.Items.Add(SourceDefinition.enEncoding.ASCII)
        cbEncodingFile.Items.Add(SourceDefinition.enEncoding.Base64)

        LoadImports(Nothing)

        LoadPrinter()
        LoadSourcesInCheckedListBox()
    End Sub

    Private Sub LoadSourcesInCheckedListBox()
        Dim selectedSources As Collection
        Dim importName As String
        Dim source As String

        ' This stays empty when no import name is entered, so every source is then added
        ' unchecked.
        selectedSources = New Collection

        'if there is an import selected
        If tImportName.Text <> "" Then
            'read and store checked sources
            For Each chs As String In clbImportSource.CheckedItems
                ' The text is also the key, so Contains(source) below matches by key.
                selectedSources.Add(chs, chs)
            Next
        End If

        'removing all sources in the checklistBox
        clbImportSource.Items.Clear()

        'reading sources list
        For Each source In GetListSources("")

            'display this source
            clbImportSource.Items.Add(source, selectedSources.Contains(source))

        Next

    End Sub

End Class
