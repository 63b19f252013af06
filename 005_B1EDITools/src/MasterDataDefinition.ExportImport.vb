Imports System.IO

Partial Public Class MasterDataDefinition

    ''' <summary>
    ''' The format of MasterData_EDIFile_Type.
    ''' </summary>
    Private Function FileFormat() As B1_EDI_FileFormat.clsFileFormatType
        For Each fmt As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
            If fmt.FormatID = Me.MasterData_EDIFile_Type Then Return fmt
        Next
        Throw New Exception("Le format '" & Me.MasterData_EDIFile_Type & "' n'a pas été trouvé dans la liste des formats disponibles")
    End Function

    ''' <summary>
    ''' The format writes the company's master data (GenereMasterData) into
    ''' MasterData_Exported_Save_Dir; the files are then sent by FTP or copied to the local folder
    ''' (ExportMasterData). Exported / NotExported get the format's counts; the records in error are
    ''' reported to MasterData_Export_Error_Adr.
    ''' </summary>
    Private Sub ExecuteExport()
        Dim FT As B1_EDI_FileFormat.clsFileFormatType = FileFormat()
        Dim oComp As SAPbobsCOM.Company = GetConnection(Me.Sap_DB, Me.Sap_Log, Me.Sap_Pass, Nothing, False)
        IXVINOR_SBOClass.SBOTools.SBOcomp = oComp ' the formats' master-data code works on SBOTools' company
        Exported = 0
        NotExported = 0
        Directory.CreateDirectory(Me.MasterData_Exported_Save_Dir)
        FT.DirectoryName = Nothing
        FT.DirectoryName = Me.MasterData_Exported_Save_Dir
        FT.LastErrorString = ""
        FT.GenereMasterData(oComp, Exported, NotExported, GetADOConnection(Me.Sap_DB))
        Dim Fichiers() As String = FT.FileName
        ExportMasterData(FT.DirectoryName, Fichiers)
        If NotExported > 0 Then
            SendErrMail(Me.MasterData_Export_Error_Adr, "Erreurs lors de l'export des données de base (Base " & Me.Sap_DB & ")", NotExported.ToString & " enregistrement(s) en erreur. " & FT.LastErrorString, Fichiers)
        End If
    End Sub

    ''' <summary>
    ''' Each file of the import folder (FTP or local, MasterData_UseFTP) that matches RegexFiltre is
    ''' brought into MasterData_Imported_Save_Dir (GetFile) and read by the format
    ''' (ImportMasterData); a copy named after the time of the import stays there, and the file is
    ''' removed from its source (DropFile). Imported / NotImported get the format's counts; the
    ''' records in error are reported to MasterData_Import_Error_Adr.
    ''' </summary>
    Private Sub ExecuteImport()
        Dim FT As B1_EDI_FileFormat.clsFileFormatType = FileFormat()
        Dim oComp As SAPbobsCOM.Company = GetConnection(Me.Sap_DB, Me.Sap_Log, Me.Sap_Pass, Nothing, False)
        IXVINOR_SBOClass.SBOTools.SBOcomp = oComp ' the formats' master-data code works on SBOTools' company
        Imported = 0
        NotImported = 0
        Directory.CreateDirectory(Me.MasterData_Imported_Save_Dir)
        For Each FileName As String In GetFiles()
            If Me.RegexFiltre <> "" AndAlso Not Text.RegularExpressions.Regex.IsMatch(FileName, Me.RegexFiltre, Text.RegularExpressions.RegexOptions.IgnoreCase) Then Continue For
            If GetFile(FileName) Is Nothing Then Continue For
            FT.DirectoryName = Nothing
            FT.DirectoryName = Me.MasterData_Imported_Save_Dir
            FT(0) = FileName
            FT.LastErrorString = ""
            Dim NbErr As Integer = NotImported
            FT.ImportMasterData(oComp, Imported, NotImported)
            If NotImported > NbErr Then
                SendErrMail(Me.MasterData_Import_Error_Adr, "Erreurs lors de l'import des données de base (Base " & Me.Sap_DB & ")", "Le fichier " & FileName & " a donné " & (NotImported - NbErr).ToString & " enregistrement(s) en erreur. " & FT.LastErrorString, New String() {Me.MasterData_Imported_Save_Dir & "\" & FileName})
            End If
            File.Copy(Me.MasterData_Imported_Save_Dir & "\" & FileName, Me.MasterData_Imported_Save_Dir & "\" & Format(Now, "yyyyMMdd_HHmmss_") & FileName, True)
            DropFile(FileName)
        Next
    End Sub

End Class
