' Exports rows of the Import_Entete table, in the EDI database named by buildImportDBName, as
' small text files for sending. Two kinds are handled: order and delivery document records, and
' integration acknowledgements (ObjType -1). getselect builds the query that lists the EntryB1EDI
' keys to export. GenereDoc takes one such key as DocEntry, writes one file into DirectoryName and
' stores its name at index 0. CommitExport then records the outcome on the same row. Every query
' is written in SQL Server syntax and rewritten for HANA when IsB1HVersion is set.
Imports System.Text
Imports IXVINOR_ClassLib
Imports IXVINOR_ExcelLibrary
Imports System.IO
Imports IXVINOR_ZIP
Imports SAPbobsCOM

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

    ''' <summary>
    ''' GenereDoc builds a content query for the ObjType, runs it and writes each "txt" value as one
    ''' line of a new file. Errors do not escape: the Catch stores the message in LastErrorString
    ''' and empties the file list, so callers must check LastErrorString. For an unhandled ObjType,
    ''' NomDuFic stays "". The path then resolves to DirectoryName itself, IsInsideFolder returns
    ''' False and the resulting exception ends in that Catch.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        AddLog(AppName & "->" & FormatName & " : Start " & "GenereDoc(oComp is " & IIf(oComp.Connected, "", "not") & " connected, DocType = " & DocType.TypeCourt & ", DocEntry = " & DocEntry & ")", ec_Tracelevel.tlTimeStampSub)

        Dim oRS As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim NomDuFic As String = ""
        Dim sw As StreamWriter = Nothing

        Try
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Initialisation", ec_Tracelevel.tlTimeStampSubSub)
            LastErrorString = ""

            ' The file list is emptied before a new name can be recorded, so an earlier document's
            ' name cannot be reused after a failure.
            File.Clear()

            '---------------------------------------------------------------

            Dim Import_DBName As String = buildImportDBName(oComp)
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Récupération du nom de la BaseEDI : " & Import_DBName, ec_Tracelevel.tlTimeStampSubSub)
            Dim Requete As String = ""

            Select Case DocType.ObjType

                Case SAPbobsCOM.BoObjectTypes.oOrders, SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    '-----------------------------------------------------------
                    '---------- Requête pour exporter les documents ------------
                    '-----------------------------------------------------------
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Fichier généré = DocumentEDI", ec_Tracelevel.tlTimeStampSubSub)

                    ' Example: TypeCourt "X" and DocEntry "57" give "X_<14-digit
                    ' timestamp>_57.txt". GetDocType splits this name on "_" and returns its first
                    ' part, so a TypeCourt containing "_" would be cut short there.
                    NomDuFic = DocType.TypeCourt & "_" & Now.ToString("yyyyMMddHHmmss") & "_" & DocEntry & ".txt"
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Création du nom du fichier = " & NomDuFic, ec_Tracelevel.tlTimeStampSubSub)


                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Création de la requête avec le contenu du fichier", ec_Tracelevel.tlTimeStampSubSub)
                    ' The file holds one line, "EntryB1EDI;CompanyDB", for the staging row. The
                    ' company database name goes through StrClean before it is embedded as a SQL
                    ' literal. If no row matches, the loop writes nothing and an empty file is
                    ' kept.
                    Requete = "SELECT CAST(""EntryB1EDI"" AS NVARCHAR(20)) + ';' + '" & StrClean(oComp.CompanyDB, False) & "' AS ""txt"" FROM """ & Import_DBName & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & DocEntry

                    If IsB1HVersion Then
                        ' HANA uses || to join strings and a single dot between schema and table.
                        Requete = Requete.Replace("+", "||").Replace("..", ".")
                    End If

                Case -1
                    '-----------------------------------------------------------
                    '---------- Requête pour générer les accusés ---------------
                    '-----------------------------------------------------------
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Fichier généré = Accusé d'intégration", ec_Tracelevel.tlTimeStampSubSub)

                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Création du nom du fichier", ec_Tracelevel.tlTimeStampSubSub)

                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Récupération du numéro de document client", ec_Tracelevel.tlTimeStampSubSub)
                    ' This first query only fetches DocClientNum, which is needed to name the
                    ' acknowledgement file before its content is generated.
                    Requete = "SELECT ""ie"".""DocClientNum"" " & _
                              "FROM """ & Import_DBName & """..""Import_Entete""" & _
                                " ie WHERE ""ie"".""EntryB1EDI"" = " & DocEntry
                    If IsB1HVersion Then Requete = Requete.Replace("..", ".")
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Requête = " & Requete, ec_Tracelevel.tlTimeStampSubSubSub)
                    oRS.DoQuery(Requete)

                    ' Example: DocClientNum "A12" gives "AC_<timestamp>_A12.csv". GetDocType then
                    ' returns "AC" for it.
                    NomDuFic = "AC_" & Now.ToString("yyyyMMddHHmmss") & "_" & oRS.Fields.Item("DocClientNum").Value.ToString() & ".csv"
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Nom du fichier à générer = " & NomDuFic, ec_Tracelevel.tlTimeStampSubSub)

                    ' Each acknowledgement line reads DocClientNum;order DocNum;date;status;logs.
                    ' The LEFT JOIN to ORDR on DocEntrySAP leaves DocNum empty when no order is
                    ' linked. Example: status 4, no order and logs "x" give
                    ' "A12;;<date>;ERREUR;x".
                    Requete = "SELECT ""ie"".""DocClientNum"" + ';' + COALESCE(CAST(""cmd"".""DocNum"" AS NVARCHAR(20)), '') + ';' + "

                    If IsB1HVersion Then
                        ' Both branches produce the date as YYYYMMDD. Style 112 is that format in
                        ' SQL Server.
                        Requete &= "TO_NVARCHAR(NOW(), 'YYYYMMDD')"
                    Else
                        Requete &= "CONVERT(VARCHAR(20), CURRENT_TIMESTAMP , 112)"
                    End If

                    ' StatusB1EDI 1 maps to REFUS and 4 to ERREUR, each followed by LogsB1EDI; any
                    ' other status gives "OK;". A NULL LogsB1EDI concatenated here makes the whole
                    ' value NULL, which is the case the empty-line check below reports.
                    Requete &= " + ';' + " & _
                          "CASE WHEN ""ie"".""StatusB1EDI"" = 1 THEN 'REFUS' + ';' + ""ie"".""LogsB1EDI"" " & _
                          "ELSE " & _
                              "CASE WHEN ""ie"".""StatusB1EDI"" = 4 THEN 'ERREUR' + ';' + ""ie"".""LogsB1EDI"" " & _
                              "ELSE 'OK' + ';' + '' " & _
                              "END " & _
                          "END AS ""txt"" FROM """ & Import_DBName & """..""Import_Entete""" & _
                            " ""ie"" LEFT JOIN ORDR ""cmd"" " & _
                                  "ON ""cmd"".""DocEntry"" = ""ie"".""DocEntrySAP"" WHERE ""ie"".""EntryB1EDI"" = " & DocEntry

                    If IsB1HVersion Then
                        Requete = Requete.Replace("+", "||").Replace("..", ".")
                    End If

                ' Requete and NomDuFic stay empty here, so the folder check below throws and no
                ' file is written.
                Case Else
                    '-----------------------------------------------------------
                    '-- Requête pour exporter les documents non prévus (vides - ne rien exporter)
                    '-----------------------------------------------------------

            End Select
            '-----------------------------------------------------------
            '-----------------------------------------------------------
            '-----------------------------------------------------------

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Création du fichier """ & DirectoryName & "\" & NomDuFic & """", ec_Tracelevel.tlTimeStampSubSub)
            ' The name can contain DocClientNum taken from staging data. A name that resolves
            ' outside DirectoryName, or to the folder itself, is refused before any file is
            ' created.
            If Not IsInsideFolder(DirectoryName, DirectoryName & "\" & NomDuFic) Then
                Throw New ExceptionSysteme("Export BaseEDI : Nom de fichier invalide : " & NomDuFic)
            End If
            ' False overwrites any existing file of that name. Encoding.UTF8 makes the
            ' StreamWriter emit a byte-order mark.
            sw = New StreamWriter(DirectoryName & "\" & NomDuFic, False, System.Text.Encoding.UTF8)

            Dim Ligne As String = ""
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Exécution de la requête de contenu de fichier", ec_Tracelevel.tlTimeStampSubSub)
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Requête = " & Requete, ec_Tracelevel.tlTimeStampSubSubSub)
            oRS.DoQuery(Requete)
            While Not oRS.EoF
                Ligne = oRS.Fields.Item("txt").Value.ToString()
                ' On an empty value the writer is closed, set to Nothing so the Catch does not
                ' close and delete a second time, and the partial file is removed before throwing.
                If Ligne = "" Then
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Enregistrement vide", ec_Tracelevel.tlError)
                    sw.Close()
                    sw = Nothing
                    System.IO.File.Delete(DirectoryName & "\" & NomDuFic)
                    Throw New ExceptionSysteme("Export BaseEDI : Il y a une valeur NULL dans le document")
                End If
                AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Enregistrement ajouté avec le contenu = " & Ligne, ec_Tracelevel.tlTimeStampSubSub)
                sw.WriteLine(oRS.Fields.Item("txt").Value.ToString())
                oRS.MoveNext()
            End While


            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Enregistrement du fichier " & DirectoryName & "\" & NomDuFic, ec_Tracelevel.tlTimeStampSubSub)
            sw.Close()

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "Ajout du fichier dans la liste EDI à traiter pour les envois", ec_Tracelevel.tlTimeStampSubSub)
            ' Only the bare file name is stored, without a directory. Extract puts DirDest in
            ' front of it, and DocCount reports this single entry.
            Me(0) = NomDuFic

            ' The recordset is released on both the success path and the error path.
            modFileFormatTools.ReleaseComObject(oRS)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRS)
            ' A writer still open here holds a partial file: it is closed and deleted, as for an
            ' empty line.
            If sw IsNot Nothing Then
                sw.Close()
                System.IO.File.Delete(DirectoryName & "\" & NomDuFic)
            End If
            LastErrorString = ex.Message()
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : " & "ERREUR => " & LastErrorString, ec_Tracelevel.tlError)
            File.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Returns SQL yielding EntryB1EDI keys as text, and only for the A_exporter list type; any
    ''' other type gets Nothing. complement is appended as raw SQL after "AND ", so it must be a
    ''' valid condition on Import_Entete. For an unhandled ObjType the query returns no rows, and
    ''' HANA needs FROM DUMMY for that.
    ''' </summary>
    Public Overrides Function getselect(DocDef As clsDocTypeDefinition,
                                        Export_AllowExportErrDocs As Boolean,
                                        complement As String,
                                        Optional ByRef oComp As Company = Nothing,
                                        Optional pListType As en_TypeListDoc = en_TypeListDoc.A_exporter) As String

        If pListType <> en_TypeListDoc.A_exporter Then Return Nothing

        ' oComp is read here and by buildImportDBName, so callers must pass it even though it is
        ' Optional.
        AddLog(AppName & "->" & FormatName & " : Start " &
               "getselect(DocDef = " & DocDef.TypeCourt & ", Export_AllowExportErrDocs = " & Export_AllowExportErrDocs.ToString() & ", complement = " & complement & ", oComp is " & IIf(oComp.Connected, "", "not") & " connected)",
               ec_Tracelevel.tlTimeStampSub)

        AddLog(AppName & "->" & FormatName & " : getselect : Récupération du nom de la BaseEDI",
               ec_Tracelevel.tlTimeStampSubSub)

        Dim Import_DBName As String = buildImportDBName(oComp)

        If complement <> "" Then complement = "AND " & complement

        Select Case DocDef.ObjType
            Case SAPbobsCOM.BoObjectTypes.oOrders, SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                AddLog(AppName & "->" & FormatName & " : getselect : " &
                                   "Documents : Création de la liste des documents à exporter",
                                   ec_Tracelevel.tlTimeStampSubSub)

                Dim Requete As String
                ' Rows with status 2 are listed. CommitExport sets 3 on success and 4 on failure,
                ' so failed rows come back only when Export_AllowExportErrDocs adds 4.
                Requete = "SELECT CAST(""EntryB1EDI"" AS NVARCHAR(20)) AS ""EntryB1EDI"" " &
                "FROM """ & Import_DBName & """..""Import_Entete"" ""ie"" " &
                "WHERE ""StatusB1EDI"" IN (2" &
                                IIf(Export_AllowExportErrDocs, ", 4", "") &
                            ") AND ""DocTypeB1EDI"" = '" & DocDef.TypeCourt & "' " & complement

                If IsB1HVersion Then
                    Requete = Requete.Replace("..", ".")
                End If

                Return Requete

            Case -1
                AddLog(AppName & "->" & FormatName & " : getselect : Accusés : Création de la liste des documents à exporter", ec_Tracelevel.tlTimeStampSubSub)
                Dim Requete As String

                ' CommitExport clears AccuseB1EDI only after a successful acknowledgement, so a
                ' failed one stays in this list for the next run.
                Requete = "SELECT CAST(""EntryB1EDI"" AS NVARCHAR(20)) AS ""EntryB1EDI"" " &
                                 "FROM """ & Import_DBName & """..""Import_Entete"" ""ie"" " &
                                 "WHERE ""AccuseB1EDI"" = 1 AND ""StatusB1EDI"" IN (1, 4, 5) " & complement

                If IsB1HVersion Then
                    Requete = Requete.Replace("..", ".")
                End If

                Return Requete

            Case Else ' Cas où le type d'objet ne retourne aucun enregistrement
                AddLog(AppName & "->" & FormatName & " : getselect : Autre : Pas de retour", ec_Tracelevel.tlTimeStampSubSub)
                If IsB1HVersion Then
                    Return "SELECT 1 FROM DUMMY WHERE 1 = 2"
                Else
                    Return "SELECT 1 WHERE 1 = 2"
                End If
        End Select
    End Function

    ''' <summary>
    ''' An empty errorString means success. Either branch ends by emptying the file list; for any
    ''' other ObjType nothing runs and that list is left as it is.
    ''' </summary>
    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String, Optional errorString As String = "")
        AddLog(AppName & "->" & FormatName & " : Start " & "CommitExport(oComp is " & IIf(oComp.Connected, "", "not") & " connected, DocType = " & DocType.TypeCourt & ", DocEntry = " & DocEntry & ", errorString = " & errorString & ")", ec_Tracelevel.tlTimeStampSub)

        Dim oRS As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        AddLog(AppName & "->" & FormatName & " : CommitExport : Récupération du nom de la BaseEDI", ec_Tracelevel.tlTimeStampSubSub)
        Dim Import_DBName As String = buildImportDBName(oComp)

        Select Case DocType.ObjType
            Case SAPbobsCOM.BoObjectTypes.oOrders, SAPbobsCOM.BoObjectTypes.oDeliveryNotes

                AddLog(AppName & "->" & FormatName & " : CommitExport : Mise à jour du status et des logs du document EDI n° " & DocEntry, ec_Tracelevel.tlTimeStampSubSub)
                Dim Requete As String
                ' Success sets status 3 and failure sets 4. Logs store the StrClean-ed error text
                ' truncated to 200 characters, and an empty string on success.
                Requete = "UPDATE """ & Import_DBName & """..""Import_Entete"" SET ""StatusB1EDI"" = " & IIf(errorString = "", "3", "4") &
                          ", ""LogsB1EDI"" = LEFT('" & StrClean(errorString, False) & "', 200) " &
                              "WHERE ""EntryB1EDI"" = " & DocEntry.ToString() & ";"

                If IsB1HVersion Then
                    ' Only the prefix of this table is rewritten for HANA, so ".." found elsewhere
                    ' in the statement is left unchanged.
                    Requete = Requete.Replace("""" & Import_DBName & """..""Import_", """" & Import_DBName & """.""Import_")
                End If
                AddLog(AppName & "->" & FormatName & " : CommitExport : Requête = " & Requete, ec_Tracelevel.tlTimeStampSubSubSub)
                oRS.DoQuery(Requete)

                '----------- Vidage des listes des fichiers --------------------
                AddLog(AppName & "->" & FormatName & " : CommitExport : Vidage de la liste des fichiers", ec_Tracelevel.tlTimeStampSubSub)
                File.Clear()
                '---------------------------------------------------------------

            Case -1
                AddLog(AppName & "->" & FormatName & " : CommitExport : Mise à jour du status d'accusé du document EDI n° " & DocEntry, ec_Tracelevel.tlTimeStampSubSub)
                Dim Requete As String

                ' On error no update is made, so AccuseB1EDI stays 1 and getselect lists the
                ' acknowledgement again.
                If errorString = "" Then
                    Requete = "UPDATE """ & Import_DBName & """..""Import_Entete"" " &
                              "SET ""AccuseB1EDI"" = " & "0 WHERE ""EntryB1EDI"" = " & DocEntry.ToString() & ";"

                    If IsB1HVersion Then
                        Requete = Requete.Replace("..", ".")
                    End If

                    AddLog(AppName & "->" & FormatName & " : CommitExport : Requête = " & Requete, ec_Tracelevel.tlTimeStampSubSub)
                    oRS.DoQuery(Requete)
                End If

                '----------- Vidage des listes des fichiers ------------------
                AddLog(AppName & "->" & FormatName & " : CommitExport : Vidage de la liste des fichiers", ec_Tracelevel.tlTimeStampSubSub)
                File.Clear()
                '------------------------------------------------------------

        End Select

        modFileFormatTools.ReleaseComObject(oRS)
    End Sub


    ''' <summary>
    ''' Both paths are made absolute before comparing. The root always ends with a separator, so
    ''' "C:\out" cannot match "C:\outX\f.txt". The length test rejects the folder itself, for
    ''' example an empty file name. The comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseFolder As String, filePath As String) As Boolean
        Dim root As String = System.IO.Path.GetFullPath(baseFolder & "\")
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then root &= System.IO.Path.DirectorySeparatorChar
        Dim target As String = System.IO.Path.GetFullPath(filePath)
        Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso target.Length > root.Length
    End Function

    ''' <summary>
    ''' Each generated document produces one file, held at index 0.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copies DirDest &amp; Me(0) to the same name with its extension replaced by "-SAV.txt".
    ''' DirDest must therefore end with a separator. Example: "X_&lt;timestamp&gt;_57.txt" becomes
    ''' "X_&lt;timestamp&gt;_57-SAV.txt". Any earlier copy is deleted first because File.Copy
    ''' without overwrite throws when the target exists.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        AddLog(AppName & "->" & FormatName & " : Start " & "Extract(DirDest = " & DirDest & ", docNum = " & docNum.ToString & ")", ec_Tracelevel.tlTimeStampSub)

        Dim DestFullPAth As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.txt"

        AddLog(AppName & "->" & FormatName & " : Extract : Emplacement du fichier de destination : " & DestFullPAth, ec_Tracelevel.tlTimeStampSubSub)

        AddLog(AppName & "->" & FormatName & " : Extract : Copie du fichier " & DirDest & Me(0) & " vers " & DestFullPAth, ec_Tracelevel.tlTimeStampSubSub)
        If System.IO.File.Exists(DestFullPAth) Then System.IO.File.Delete(DestFullPAth)
        System.IO.File.Copy(DirDest & Me(0), DestFullPAth)

    End Sub

    ''' <summary>
    ''' The generated files carry no item lines, so the line-level lookups below return fixed empty
    ''' values: -1, 0 or Nothing.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Return -1
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As Company) As String
        Return Nothing
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    ''' <summary>
    ''' Returns the prefix before the first "_" of the stored name, which is TypeCourt for document
    ''' files and "AC" for acknowledgements.
    ''' </summary>
    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return Me(i).Split("_"c)(0)
    End Function


    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

End Class
