' Exports two kinds of CSV file for the SAP Business One DI API. One is a stock file for each
' business partner flagged in OCRD, using object type -1. The other is a delivery-tracking file
' for each delivery note flagged for export. getselect builds the SQL that lists the keys to
' export, GenereDoc writes one file per key into DirectoryName and appends its name to File, and
' CommitExport or RollbackExport then writes the outcome back to the delivery note's status fields
' and empties File. CheckInstall and CheckSQLInstall must run before any export, because the
' queries depend on the user fields and the SQL table functions they create. The import and
' master-data overrides do no work.
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass

Public Class Format_CLIENTCALVAREX
    Inherits clsFileFormatType

    ''' <summary>
    ''' These identifiers and capability flags are not declared here, so they come from
    ''' clsFileFormatType; the constructor only fills them in for this format.
    ''' </summary>
    Public Sub New()
        formType.Add("MG2S_EDI_CPL", "MG2S_EDI_CPL")
        FormatID = "CLIENTCALVAREX"
        FormatName = "Client CALVAREX"
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = True
    End Sub

    ''' <summary>
    ''' Each tracking field name is the base class's name with "_CPL" appended, so this format keeps
    ''' its own copy of each flag on ORDR. For example, if LA_ZU_AEXPORTER were "X", the column
    ''' would be U_X_CPL.
    ''' </summary>
    Public ReadOnly LA_ZU_AEXPORTER_CPL As String = LA_ZU_AEXPORTER + "_CPL"
    Public ReadOnly LA_ZU_ETATEXPORT_CPL As String = LA_ZU_ETATEXPORT + "_CPL"
    Public ReadOnly LA_ZU_EXPORTER_CPL As String = LA_ZU_EXPORTER + "_CPL"

    ''' <summary>
    ''' Always False, so this format never brings in import taxes.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property


    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Installation"
    ''' <summary>
    ''' The base installation runs first. Each field is then created only if UDFExists says it is
    ''' missing, so running this again on an installed company adds nothing. If Add fails, the COM
    ''' object is released before the DI error text is thrown, so a failure leaves no object open.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        Dim oUserField As SAPbobsCOM.UserFieldsMD

        ' This partner flag is mandatory and defaults to "N". getselect's type -1 branch exports
        ' stock only for partners where it is 'Y'.
        If Not SBOTools.UDFExists("OCRD", "MG2S_EDI_CPLExSt") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OCRD"
            oUserField.Name = "MG2S_EDI_CPLExSt"
            oUserField.Description = "Export du stock"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.Size = 1
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "N"
            If oUserField.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' Numeric quantity field on items, defaulting to 0. Nothing in this class reads it.
        If Not SBOTools.UDFExists("OITM", "MG2S_EDI_CPLSeuil") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OITM"
            oUserField.Name = "MG2S_EDI_CPLSeuil"
            oUserField.Description = "Seuil minimal de stock"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            oUserField.DefaultValue = 0
            If oUserField.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' No Type is set, so the field keeps the DI default type, with a length of 100.
        If Not SBOTools.UDFExists("ORDR", "MG2S_EDI_CPLNoCli") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "MG2S_EDI_CPLNoCli"
            oUserField.Description = "Code client final"
            oUserField.Size = 100
            If oUserField.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        'Champs UDF Suivi des BL
        If Not SBOTools.UDFExists("ORDR", LA_ZU_AEXPORTER_CPL) Then
            ' Mandatory to-export flag, defaulting to "N". getselect only picks delivery notes
            ' where it is 'Y', and neither CommitExport nor RollbackExport changes it.
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = LA_ZU_AEXPORTER_CPL
            oUserField.Description = "Suivi BL : A exporter"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.DefaultValue = "N"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            If oUserField.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Export status with three values: N, E and O. CommitExport writes O or E, and
        ' RollbackExport writes N or E.
        If Not SBOTools.UDFExists("ORDR", LA_ZU_EXPORTER_CPL) Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = LA_ZU_EXPORTER_CPL
            oUserField.Description = "Suivi BL : Statut Export"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.DefaultValue = "N"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non exécuté"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "E"
            oUserField.ValidValues.Description = "En Erreur"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "O"
            oUserField.ValidValues.Description = "Succés"
            If oUserField.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Free-text state of up to 250 characters. It receives 'Export effectué', 'Export annulé'
        ' or the cleaned error message.
        If Not SBOTools.UDFExists("ORDR", LA_ZU_ETATEXPORT_CPL) Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = LA_ZU_ETATEXPORT_CPL
            oUserField.Description = "Suivi BL : Etat de l'export"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 250
            If oUserField.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' Installs the two carrier formats' structures too. CommitExport updates
        ' [@IXVINOR_EDI_CPSUIVI] and [@IXVINOR_EDI_SCSUIVI] through DLN7.U_IXVINOR_EDI_CPNumCol,
        ' and this class does not create those tables itself.
        Dim FTR As New Format_Chronopost
        FTR.CheckInstall(oCompany)

        Dim FTR2 As New Format_COLIPOSTE
        FTR2.CheckInstall(oCompany)

    End Sub

    ''' <summary>
    ''' Each inline table-valued function (type 'IF' in sys.objects) is created only when missing,
    ''' from a .sql file next to the executable. A function that already exists is never replaced,
    ''' so editing the .sql file does not change a database that already has it.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        If IsMissing(cn, "SELECT 1 FROM sys.objects WHERE name = 'MG2S_EDI_fnStocksCLIENTCALVAREX' AND type = 'IF'") Then cn.Execute(FileRead(My.Application.Info.DirectoryPath + "\fnt_MG2S_EDI_StocksCLIENTCALVAREX.sql", False, True, Nothing, True))
        ' Before execution, the script's column name U_MG2S_B1E_DAEXP is replaced with the column
        ' built from LA_ZU_DATEEXPORT, so the function reads the real export-date field.
        If IsMissing(cn, "SELECT 1 FROM sys.objects WHERE name = 'MG2S_EDI_fnSuiviBLCLIENTCALVAREX' AND type = 'IF'") Then cn.Execute(FileRead(My.Application.Info.DirectoryPath + "\fnt_MG2S_EDI_SuiviBLCLIENTCALVAREX.sql", False, True, Nothing, True).Replace("U_MG2S_B1E_DAEXP", "U_" & LA_ZU_DATEEXPORT))
        If IsMissing(cn, "SELECT 1 FROM sys.objects WHERE name = 'MG2S_EDI_fnSuiviBLCLIENTCALVAREX_List' AND type = 'IF'") Then cn.Execute(FileRead(My.Application.Info.DirectoryPath + "\fnt_MG2S_EDI_SuiviBLCLIENTCALVAREX_List.sql", False, True, Nothing, True))
    End Sub
#End Region

#Region "Export"

    ''' <summary>
    ''' The file name and content query depend on DocType.ObjType. Each row's txt column becomes one
    ''' line of the file. On failure the method does not rethrow: it sets LastErrorString and clears
    ''' File, so callers have to check LastErrorString.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        AddLog(AppName + "->" + FormatName + " : Start GenereDoc(oComp is " + IIf(oComp.Connected, "", "not") + " connected, DocType = " + DocType.TypeCourt + ", DocEntry = " + DocEntry + ")", 4)
        ' Cleared first so that a message left by an earlier call is not mistaken for this call's
        ' failure.
        LastErrorString = ""

        Dim oRS As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            Dim FileName As String = ""
            Dim SQLstr As String = ""
            ' For any other object type neither branch runs, FileName stays empty and no query
            ' runs on oRS.
            Select Case DocType.ObjType
                Case SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Fichier généré = Suivi des BLs", 5)
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Création du nom du fichier", 5)

                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Récupération des informations pour le nom du fichier", 5)
                    ' The UNION ALL also looks in ODRF, so a draft with this DocEntry still
                    ' supplies a reference. Only the first row returned is read.
                    SQLstr = "SELECT NumAtCard FROM O" & DocType.TableName & " WHERE ObjType = " & DocType.ObjType & " AND DocEntry = " & DocEntry & _
                    " UNION ALL SELECT NumAtCard FROM ODRF WHERE ObjType = " & DocType.ObjType & " AND DocEntry = " & DocEntry
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Requête = " + SQLstr, 6)
                    oRS.DoQuery(SQLstr)
                    If oRS.EoF Then Throw New ExceptionSysteme("Il n'y a pas de référence commande client ('NumAtCard') dans le bon de livraison avec le DocEntry = '" & DocEntry & "'")
                    ' Slashes are stripped after CleanNomFichier. For example, NumAtCard "PO/12"
                    ' gives SVBL_<yyyyMMddHHmmss>_PO12.csv.
                    FileName = CleanNomFichier("SVBL_" + Now.ToString("yyyyMMddHHmmss") + "_" + oRS.Fields.Item("NumAtCard").Value + ".csv").Replace("/", "")
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Nom du fichier = " + FileName, 5)
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Récupération du contenu du fichier", 5)
                    SQLstr = "SELECT txt FROM MG2S_EDI_fnSuiviBLCLIENTCALVAREX(" & DocEntry & ", " & DocType.ObjType & ")"
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Requête = " + SQLstr, 6)
                    oRS.DoQuery(SQLstr)

                Case -1
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Fichier généré = Export du stock", 5)
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Création du nom du fichier", 5)
                    ' For type -1, DocEntry holds the partner's CardCode returned by getselect,
                    ' not a document number.
                    FileName = "STK_" + Now.ToString("yyyyMMddHHmmss") + "_" + DocEntry + ".csv"
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Nom du fichier = " + FileName, 5)
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Récupération du contenu du fichier", 5)
                    ' Apostrophes are doubled so the CardCode stays inside the string literal. For
                    ' example, O'B becomes 'O''B'.
                    SQLstr = "SELECT txt FROM MG2S_EDI_fnStocksCLIENTCALVAREX('" + Replace(DocEntry, "'", "''") + "')"
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Requête = " + SQLstr, 6)
                    oRS.DoQuery(SQLstr)
            End Select

            If Not oRS.EoF Then
                AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Création du fichier """ + DirectoryName + "\" + FileName + "", 5)
                ' Append is False, so a file with the same name is overwritten. The encoding is
                ' ISO-8859-15, the same one ConcatFiles uses to read the files back.
                Dim fs As New System.IO.StreamWriter(DirectoryName + "\" + FileName, False, System.Text.Encoding.GetEncoding("iso-8859-15"))
                Dim vSplit As String = ""
                Do Until oRS.EoF
                    vSplit = oRS.Fields.Item("txt").Value.ToString
                    ' A single empty line aborts the whole file. The writer is closed and the
                    ' partial file deleted before throwing, and the Catch below then records the
                    ' message, so no incomplete file is added to File.
                    If vSplit = "" Then
                        fs.Close()
                        fs = Nothing
                        IO.File.Delete(DirectoryName + "\" + FileName)
                        Throw New ExceptionSysteme("Il y a une valeur NULL dans le document")
                    End If
                    AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Enregistrement ajouté avec le contenu = " + vSplit, 5)
                    fs.WriteLine(oRS.Fields.Item("txt").Value.ToString)
                    oRS.MoveNext()
                Loop
                AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Enregistrement du fichier " + DirectoryName + "\" + FileName, 5)
                fs.Close()
                AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Ajout du fichier dans la liste EDI à traiter pour les envois", 5)
                ' Each name is keyed by the current count, so successive files get keys 0, 1, 2 in
                ' the order they were generated.
                File.Add(File.Count, FileName)
            Else
                ' An empty result throws for delivery notes and for stock. Both exceptions land in
                ' the Catch below and become LastErrorString. Other object types pass through
                ' silently.
                AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : Il n'y a pas d'enregistrement pour la requête : " + SQLstr, 4)
                Select Case DocType.ObjType
                    Case SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                        Throw New System.Exception("Il n'y a pas de statut de transport non envoyé pour l'emballage avec le transporteur Chronopost ou ColiPoste dans le bon de livraison avec le DocEntry = '" & DocEntry & "'")
                    Case -1
                        Throw New ExceptionSysteme("Il n'y a pas de catalogue partenaire pour le partenaire")
                End Select
            End If

            modFileFormatTools.ReleaseComObject(oRS)
        Catch ex As Exception
            ' File.Clear removes every entry on this instance, including files registered by
            ' earlier successful calls.
            modFileFormatTools.ReleaseComObject(oRS)
            LastErrorString = ex.Message
            AddLog(AppName + "->" + FormatName + " : GenereDoc n°" + DocEntry + " : ERREUR => " + LastErrorString, 1)
            File.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for any list type other than A_exporter. For other object types it returns
    ''' an empty string.
    ''' </summary>
    Public Overrides Function getselect(ByVal DocDef As clsDocTypeDefinition, ByVal Export_AllowExportErrDocs As Boolean, ByVal complement As String, Optional ByRef oComp As SAPbobsCOM.Company = Nothing, Optional ByVal pListType As en_TypeListDoc = en_TypeListDoc.A_exporter) As String
        If pListType <> en_TypeListDoc.A_exporter Then Return Nothing

        AddLog(AppName + "->" + FormatName + " : Start getselect(DocDef = " + DocDef.TypeCourt + ", Export_AllowExportErrDocs = " + Export_AllowExportErrDocs.ToString + ", complement = " + complement + ", oComp is " + IIf(oComp IsNot Nothing AndAlso oComp.Connected, "", "not") + " connected)", 4)
        Dim s As String = ""
        Select Case DocDef.ObjType
            Case SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                ' The caller's extra filter is wrapped and ANDed in. For example, "CardCode='C1'"
                ' becomes " and (CardCode='C1') ".
                If complement <> "" Then complement = " and (" + complement + ") "
                AddLog(AppName + "->" + FormatName + " : getselect : Documents : Création de la liste des BLs à exporter pour le suivi client", 5)
                ' Keeps item-type deliveries flagged 'Y' that the List function returns and whose
                ' system entry and type fields equal their own DocEntry and ObjType. Both values
                ' are compared as nvarchar(20) text.
                s = "SELECT DISTINCT doc.DocEntry FROM O" & DocDef.TableName & " doc INNER JOIN [dbo].[MG2S_EDI_fnSuiviBLCLIENTCALVAREX_List]() fn ON fn.DocEntry = doc.DocEntry WHERE doc.DocType = 'I' AND doc.U_" & LA_ZU_AEXPORTER_CPL & " = 'Y' AND CAST(doc.DocEntry AS nvarchar(20)) = U_" & LA_ZU_SYSTEM_ENTRY & " AND CAST(doc.ObjType AS nvarchar(20)) = U_" & LA_ZU_SYSTEM_TYPE & " " & complement
            Case -1
                If complement <> "" Then complement = " and (" + complement + ") "
                AddLog(AppName + "->" + FormatName + " : getselect : Documents : Création de la liste des partenaires pour l'export du stock", 5)
                s = "SELECT DISTINCT CardCode FROM OCRD WHERE U_MG2S_EDI_CPLExSt = 'Y'" + complement
        End Select
        Return s
    End Function

    ''' <summary>
    ''' Acts only on delivery notes; for stock exports no partner field is updated. File is emptied
    ''' on success. Unlike GenereDoc, a failure is rethrown wrapped in ExceptionSysteme.
    ''' </summary>
    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        AddLog(AppName + "->" + FormatName + " : Start CommitExport(oComp is " + IIf(oComp.Connected, "", "not") + " connected, DocType = " + DocType.TypeCourt + ", DocEntry = " + DocEntry + ", errorString = " + errorString + ")", 4)
        Dim oRS As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim SQLstr As String
        Try
            Select Case DocType.ObjType
                Case SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    AddLog(AppName + "->" + FormatName + " : CommitExport : Mise à jour du BL pour le suivi des BLs", 5)
                    ' With an empty errorString the status becomes 'O' and the state 'Export
                    ' effectué'. With "timeout", the status becomes 'E' and the state
                    ' StrClean("timeout").
                    SQLstr = "UPDATE O" & DocType.TableName & " SET U_" & LA_ZU_EXPORTER_CPL & "=" & IIf(errorString = "", "'O'", "'E'") & ", U_" & LA_ZU_ETATEXPORT_CPL & " =  " & IIf(errorString = "", "'Export effectué'", "'" & StrClean(errorString) & "'") & " WHERE DocEntry =" & DocEntry.ToString & ";"
                    ' Ajout de la modification des lignes de colis de type chronopost (SCLE) ou colliposte(SCP) :
                    If errorString = "" Then
                        ' Only on success: stamps the current time on tracking rows matching this
                        ' delivery's DLN7 package numbers. The IS NULL test keeps earlier
                        ' timestamps, so each row is stamped once. All statements run in a single
                        ' DoQuery, separated by semicolons.
                        SQLstr = SQLstr & "UPDATE [@IXVINOR_EDI_CPSUIVI] SET U_EDIExpDate = GETDATE() FROM [@IXVINOR_EDI_CPSUIVI] sc INNER JOIN DLN7 c ON c.U_IXVINOR_EDI_CPNumCol = sc.U_NumLtChr AND c.DocEntry = " + DocEntry.ToString + " WHERE sc.U_EDIExpDate IS NULL;"
                        SQLstr = SQLstr & "UPDATE [@IXVINOR_EDI_SCSUIVI] SET U_EDIExpDate = GETDATE() FROM [@IXVINOR_EDI_SCSUIVI] sc INNER JOIN DLN7 c ON c.U_IXVINOR_EDI_CPNumCol = sc.U_Colis AND c.DocEntry = " + DocEntry.ToString + " WHERE sc.U_EDIExpDate IS NULL;"
                    End If
                    AddLog(AppName + "->" + FormatName + " : CommitExport : Requête = " + SQLstr, 6)
                    oRS.DoQuery(SQLstr)
            End Select
            AddLog(AppName + "->" + FormatName + " : CommitExport : Vidage de la liste des fichiers à traiter", 5)
            File.Clear()
            modFileFormatTools.ReleaseComObject(oRS)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRS)
            AddLog(AppName + "->" + FormatName + " : CommitExport : ERREUR => " + ex.Message, 1)
            Throw New ExceptionSysteme("CommitExport : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Merges the content of every file in Dir, whatever its prefix, into one new
    ''' SVBL_&lt;yyyyMMddHHmmss&gt;.csv. Afterwards File holds only that merged name.
    ''' </summary>
    Public Overrides Sub ConcatFiles()
        Dim NomFichier As String = "SVBL_" & Now.ToString("yyyyMMddHHmmss") & ".csv"
        Dim fich As New System.IO.StreamWriter(Dir & "\" & NomFichier, False, System.Text.Encoding.GetEncoding("iso-8859-15"))
        File.Clear()
        Dim fn2 As String
        Try
            For Each fn2 In System.IO.Directory.GetFiles(Dir)
                ' The output file is opened before the directory is listed, so it appears in the
                ' listing. The paths are normalised to backslashes so a separator mismatch cannot
                ' make the output be read into itself.
                If Not System.IO.Path.Combine(Dir, NomFichier).Replace("/", "\") = fn2.Replace("/", "\") Then
                    Using v As New System.IO.StreamReader(fn2, System.Text.Encoding.GetEncoding("iso-8859-15"))
                        fich.Write(v.ReadToEnd)
                    End Using
                End If
            Next
        Finally
            ' The Finally closes the output even if a read fails. In that case the exception skips
            ' File.Add, leaving File empty.
            fich.Close()
        End Try
        File.Add(File.Count, NomFichier)
    End Sub

    Public Overrides Sub RollbackExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        ' Rollback resets the status and clears the export date and id, but leaves the to-export
        ' flag alone. The document therefore stays selectable in getselect for the next run. As in
        ' CommitExport, a partner of the stock export (type -1) is not marked.
        Dim SQLstr As String = "update O" & DocType.TableName & " set U_" & LA_ZU_EXPORTER_CPL & "=" & IIf(errorString = "", "'N'", "'E'") & ", U_" & LA_ZU_ETATEXPORT_CPL & " =  " & IIf(errorString = "", "'Export annulé'", "'" & StrClean(errorString) & "'") & ", U_" & LA_ZU_DATEEXPORT & "=null " & ", U_" & LA_ZU_IDEXPORT & "=null  where DocEntry =" & DocEntry.ToString & ";"
        Dim oRS As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The statement is built for any type but runs only for delivery notes. For example, an
        ' empty errorString gives status 'N' and 'Export annulé', and any message gives 'E' with
        ' that cleaned text.
        If DocType.ObjType = SAPbobsCOM.BoObjectTypes.oDeliveryNotes Then oRS.DoQuery(SQLstr)
        File.Clear()
    End Sub

    ''' <summary>
    ''' Always 1, whatever was generated.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copies the first registered file to &lt;name without extension&gt;-SAV.txt in DirDest, so
    ''' Item(0) must contain a dot and DirDest must end with a separator. An existing copy is
    ''' deleted first because File.Copy without an overwrite argument throws if the target exists.
    ''' When an encoding is given, the file is read in that encoding and written as Unicode. docNum
    ''' is not used.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim SAVName As String = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "-SAV.txt"
        If System.IO.File.Exists(SAVName) Then
            System.IO.File.Delete(SAVName)
        End If
        If pEncoding Is Nothing Then
            System.IO.File.Copy(DirDest & Me.Item(0), SAVName)
        Else
            Objets.FileWrite(SAVName, Objets.FileRead(DirDest & Me.Item(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub

    ''' <summary>
    ''' The line-level getters below do nothing useful on export. GetBaseQuantity and GetQuantity
    ''' return Nothing as Double, which is 0.0.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return -1
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return Nothing
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' Returns "CC" for any index i.
        Return "CC"
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return Nothing
    End Function

#End Region

#Region "Import"

    ''' <summary>
    ''' Always returns Ignore without touching oDoc, so this format never creates a document on
    ''' import.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtract As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        Return en_ResultType.Ignore
    End Function

#End Region

#Region "Import des données de base"

    ''' <summary>
    ''' The master-data bodies are empty, so CptOk and cptErr keep whatever values the caller passed
    ''' in.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub
#End Region

End Class
