' Exports records of an EDI import database as flat files and marks them once sent. getselect
' builds the query that lists pending EntryB1EDI identifiers. GenereDoc writes one file per
' identifier into DirectoryName and puts its name at index 0 of the file list. CommitExport then
' updates the record's status or acknowledgement flag, so that the next getselect no longer
' returns it after a success. Orders and delivery notes yield a one-line text file, and ObjType -1
' yields a CSV acknowledgement; when IsB1HVersion is set, every query is rewritten from + to ||
' and from db..table to db.table.
Imports B1_EDI_FileFormat.modFileFormatTools
Imports IXVINOR_ClassLib.Objets

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

    ''' <summary>
    ''' Builds the file for one EDI record: it picks a file name and content query by ObjType,
    ''' writes each returned "txt" row as a line, and on success puts the file name at index 0. A
    ''' failure is not raised to the caller; it leaves LastErrorString set and the file list empty,
    ''' so callers must check LastErrorString.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        AddLog(AppName & "->" & Me.FormatName & " : Start GenereDoc(oComp is " + IIf(oComp.Connected, "", "not") + " connected, DocType = " + DocType.TypeCourt + ", DocEntry = " + DocEntry + ")", 4)
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim nomFichier As String = ""
        Dim sw As IO.StreamWriter = Nothing

        Try
            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Initialisation", 5)
            LastErrorString = ""
            ' Emptied first so that a name from an earlier call is not reported if this call fails
            ' before index 0 is set.
            Me.File.Clear()

            'Récupération du nom de la base import EDI
            Dim BaseEDI As String = buildImportDBName(oComp)
            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Récupération du nom de la BaseEDI : " & BaseEDI, 5)

            Dim Requete As String = ""

            Select Case DocType.ObjType
                Case SAPbobsCOM.BoObjectTypes.oOrders, SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Fichier généré = DocumentEDI", 5)

                    ' The timestamp to the second plus DocEntry keeps names apart between records
                    ' and runs, e.g. DocEntry 15 gives TypeCourt_yyyyMMddHHmmss_15.txt.
                    nomFichier = DocType.TypeCourt & "_" & Now.ToString("yyyyMMddHHmmss") & "_" & DocEntry & ".txt"

                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Création du nom du fichier = " + nomFichier, 5)
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Création de la requête avec le contenu du fichier", 5)
                    ' Each row gives one line: the EDI entry number and the cleaned company
                    ' database name, separated by a semicolon.
                    Requete = "SELECT CAST(""EntryB1EDI"" AS NVARCHAR(20)) + ';' + '" & StrClean(oComp.CompanyDB, False) & "' AS ""txt"" FROM """ & BaseEDI & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & DocEntry

                    If IsB1HVersion Then
                        Requete = Requete.Replace("+", "||").Replace("..", ".")
                    End If
                Case -1
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Fichier généré = Accusé d'intégration", 5)
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Création du nom du fichier", 5)
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Récupération du numéro de document client", 5)

                    ' This first query only fetches the customer document number for the file
                    ' name; the content query is built after it in the same variable.
                    Requete = "SELECT ""ie"".""DocClientNum"" FROM """ + BaseEDI + """..""Import_Entete"" ie WHERE ""ie"".""EntryB1EDI"" = " & DocEntry

                    If IsB1HVersion Then
                        Requete = Requete.Replace("..", ".")
                    End If

                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Requête = " & Requete, 6)
                    oRs.DoQuery(Requete)

                    ' Only the first row is read, and the recordset is reused for the content
                    ' query further down.
                    Dim DocClientNum As String = oRs.Fields.Item("DocClientNum").Value.ToString()
                    ' Characters that a file name cannot hold become underscores, e.g. "PO/12"
                    ' becomes "PO_12".
                    For Each c As Char In IO.Path.GetInvalidFileNameChars()
                        DocClientNum = DocClientNum.Replace(c, "_"c)
                    Next

                    nomFichier = "AC_" & Now.ToString("yyyyMMddHHmmss") & "_" & DocClientNum & ".csv"

                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Nom du fichier à générer = " + nomFichier, 5)

                    ' Line layout is DocClientNum;DocNum;date as yyyymmdd;verdict;logs. The LEFT
                    ' JOIN with COALESCE leaves DocNum empty when no order matches DocEntrySAP. A
                    ' record in status 4 with no order therefore gives
                    ' "PO12;;yyyymmdd;ERREUR;<logs>".
                    Requete = "SELECT ""ie"".""DocClientNum"" + ';' + COALESCE(CAST(""cmd"".""DocNum"" AS NVARCHAR(20)), '') + ';' + "

                    If IsB1HVersion Then
                        Requete = Requete + "TO_NVARCHAR(NOW(), 'YYYYMMDD')"
                    Else
                        Requete = Requete + "CONVERT(VARCHAR(20), CURRENT_TIMESTAMP , 112)"
                    End If

                    ' Status 1 maps to REFUS and status 4 to ERREUR, each followed by the logs;
                    ' any other status, such as 5, gives OK with an empty last field.
                    Requete = Requete + " + ';' + CASE WHEN ""ie"".""StatusB1EDI"" = 1 THEN 'REFUS' + ';' + ""ie"".""LogsB1EDI"" ELSE CASE WHEN ""ie"".""StatusB1EDI"" = 4 THEN 'ERREUR' + ';' + ""ie"".""LogsB1EDI"" ELSE 'OK' + ';' + '' END END AS ""txt"" FROM """ & BaseEDI & """..""Import_Entete"" ""ie"" LEFT JOIN ORDR ""cmd"" ON ""cmd"".""DocEntry"" = ""ie"".""DocEntrySAP"" WHERE ""ie"".""EntryB1EDI"" = " & DocEntry

                    If IsB1HVersion Then
                        Requete = Requete.Replace("+", "||").Replace("..", ".")
                    End If
                Case Else
            End Select

            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Création du fichier """ & Me.DirectoryName & "\" & nomFichier & "", 5)
            ' False overwrites any file of the same name. Encoding.UTF8 makes the writer emit a
            ' byte-order mark at the start.
            sw = New IO.StreamWriter(Me.DirectoryName & "\" & nomFichier, False, System.Text.Encoding.UTF8)
            Dim LigneVal As String = ""

            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Exécution de la requête de contenu de fichier", 5)
            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Requête = " & Requete, 6)
            oRs.DoQuery(Requete)

            While Not oRs.EoF
                LigneVal = oRs.Fields.Item("txt").Value.ToString()

                ' An empty value, which a NULL column inside the concatenation produces, aborts
                ' the whole file: it is closed and deleted first. sw is then set to Nothing so the
                ' Catch block does not close or delete it a second time.
                If LigneVal = "" Then
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement vide", 1)
                    sw.Close()
                    sw = Nothing
                    IO.File.Delete(Me.DirectoryName & "\" & nomFichier)
                    Throw New ExceptionSysteme("Export BaseEDI : Il y a une valeur NULL dans le document")
                End If

                AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement ajouté avec le contenu = " & LigneVal, 5)

                sw.WriteLine(oRs.Fields.Item("txt").Value.ToString())
                oRs.MoveNext()
            End While

            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement du fichier " & Me.DirectoryName & "\" & nomFichier, 5)
            sw.Close()

            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Ajout du fichier dans la liste EDI à traiter pour les envois", 5)
            ' Index 0 is the entry that Extract copies and GetDocType splits, matching the single
            ' file DocCount reports.
            Me(0) = nomFichier

            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            ' A writer still open here holds a partial file: it is closed and deleted, as for an
            ' empty line.
            If sw IsNot Nothing Then
                sw.Close()
                IO.File.Delete(Me.DirectoryName & "\" & nomFichier)
            End If
            ' The error is recorded, not rethrown. Clearing the list means no file name is left to
            ' be sent.
            LastErrorString = ex.Message
            AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : ERREUR => " & LastErrorString, 1)
            Me.File.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the SQL that lists the EntryB1EDI values to export for DocDef, or Nothing for any
    ''' list type other than A_exporter. A non-empty complement is appended as an extra AND
    ''' condition.
    ''' </summary>
    Public Overrides Function getselect(DocDef As clsDocTypeDefinition, Export_AllowExportErrDocs As Boolean, complement As String, Optional ByRef oComp As SAPbobsCOM.Company = Nothing, Optional pListType As clsFileFormatType.en_TypeListDoc = en_TypeListDoc.A_exporter) As String
        If pListType = en_TypeListDoc.A_exporter Then
            AddLog(AppName + "->" + Me.FormatName + " : Start getselect(DocDef = " & DocDef.TypeCourt & ", Export_AllowExportErrDocs = " & Export_AllowExportErrDocs.ToString() & ", complement = " & complement & ", oComp is " + IIf(oComp.Connected, "", "not") + " connected)", 4)
            'Récupération du nom de la base import EDI
            AddLog(AppName + "->" + Me.FormatName & " : getselect : Récupération du nom de la BaseEDI", 5)
            Dim BaseEDI As String = buildImportDBName(oComp)

            If complement <> "" Then
                complement = "AND " & complement
            End If

            Select Case DocDef.ObjType
                Case SAPbobsCOM.BoObjectTypes.oOrders, SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    AddLog(AppName + "->" + Me.FormatName & " : getselect : Documents : Création de la liste des documents à exporter", 5)

                    ' Records in status 2 are pending. Status 4, which CommitExport sets on
                    ' failure, is listed again only when Export_AllowExportErrDocs is True; True
                    ' gives IN (2, 4).
                    Dim Requete As String = "SELECT CAST(""EntryB1EDI"" AS NVARCHAR(20)) AS ""EntryB1EDI"" FROM """ & BaseEDI & """..""Import_Entete"" ""ie"" WHERE ""StatusB1EDI"" IN (2" + IIf(Export_AllowExportErrDocs, ", 4", "") + ") AND ""DocTypeB1EDI"" = '" + DocDef.TypeCourt + "' " + complement

                    If IsB1HVersion Then
                        Requete = Requete.Replace("..", ".")
                    End If

                    Return Requete
                Case -1
                    AddLog(AppName + "->" + Me.FormatName & " : getselect : Accusés : Création de la liste des documents à exporter", 5)

                    ' Acknowledgements are due while AccuseB1EDI is 1 and the status is 1, 4 or 5.
                    ' CommitExport sets AccuseB1EDI to 0 after a successful send.
                    Dim Requete As String = "SELECT CAST(""EntryB1EDI"" AS NVARCHAR(20)) AS ""EntryB1EDI"" FROM """ & BaseEDI & """..""Import_Entete"" ""ie"" WHERE ""AccuseB1EDI"" = 1 AND ""StatusB1EDI"" IN (1, 4, 5) " & complement

                    If IsB1HVersion Then
                        Requete = Requete.Replace("..", ".")
                    End If

                    Return Requete
                Case Else
                    AddLog(AppName + "->" + Me.FormatName & " : getselect : Autre : Pas de retour", 5)

                    ' A query that returns no rows in either dialect, so the caller finds nothing
                    ' to export instead of receiving Nothing.
                    If IsB1HVersion Then
                        Return "SELECT 1 FROM DUMMY WHERE 1 = 2"
                    Else
                        Return "SELECT 1 WHERE 1 = 2"
                    End If
            End Select
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Records the outcome of sending the file for DocEntry, where an empty errorString means
    ''' success. Both handled cases clear the file list afterwards.
    ''' </summary>
    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String, Optional errorString As String = "")
        AddLog(AppName & "->" & Me.FormatName & " : Start CommitExport(oComp is " + IIf(oComp.Connected, "", "not") + " connected, DocType = " + DocType.TypeCourt + ", DocEntry = " + DocEntry + ", errorString = " + errorString + ")", 4)
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim edibase As String

        AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Récupération du nom de la BaseEDI", 5)
        edibase = buildImportDBName(oComp)

        Select Case DocType.ObjType
            Case SAPbobsCOM.BoObjectTypes.oOrders, SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Mise à jour du status et des logs du document EDI n° " & DocEntry, 5)

                ' Success sets status 3, which getselect never selects. Failure sets status 4 and
                ' keeps at most the first 200 characters of the cleaned message, so a
                ' 250-character error is cut to 200.
                Dim Requete As String = "UPDATE """ & edibase & """..""Import_Entete"" SET ""StatusB1EDI"" = " + IIf(errorString = "", "3", "4") + ", ""LogsB1EDI"" = LEFT('" + StrClean(errorString, False) + "', 200) WHERE ""EntryB1EDI"" = " + DocEntry.ToString() + ";"

                If IsB1HVersion Then
                    ' Only the qualifier in front of Import_ is rewritten, since this statement
                    ' has no concatenation to convert.
                    Requete = Requete.Replace("""" & edibase & """..""Import_", """" & edibase & """.""Import_")
                End If
                AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Requête = " & Requete, 6)

                oRs.DoQuery(Requete)

                AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Vidage de la liste des fichiers", 5)

                Me.File.Clear()
            Case -1
                AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Mise à jour du status d'accusé du document EDI n° " & DocEntry, 5)

                ' On failure AccuseB1EDI stays 1, so the next getselect lists the same
                ' acknowledgement again.
                If errorString = "" Then
                    'Mise à jour du status
                    Dim Requete As String = "UPDATE """ & edibase & """..""Import_Entete"" SET ""AccuseB1EDI"" = 0 WHERE ""EntryB1EDI"" = " & DocEntry.ToString() & ";"

                    If IsB1HVersion Then
                        Requete = Requete.Replace("..", ".")
                    End If
                    AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Requête = " & Requete, 5)

                    oRs.DoQuery(Requete)
                End If

                AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Vidage de la liste des fichiers", 5)
                Me.File.Clear()
            Case Else
        End Select

        modFileFormatTools.ReleaseComObject(oRs)
    End Sub

    ''' <summary>
    ''' GenereDoc writes exactly one file per record, held at index 0.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copies the generated file to a name where its last extension is replaced by -SAV.txt, e.g.
    ''' AC_x_PO12.csv becomes AC_x_PO12-SAV.txt. DirDest is joined with no separator, so it must end
    ''' with one, and the name must contain a dot or Substring fails.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        AddLog(AppName & "->" & Me.FormatName & " : Start Extract(DirDest = " & DirDest & ", docNum = " & docNum.ToString() & ")", 4)

        Dim fich As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.txt"

        AddLog(AppName & "->" & Me.FormatName & " : Extract : Emplacement du fichier de destination : " + fich, 5)
        AddLog(AppName & "->" & Me.FormatName & " : Extract : Copie du fichier " & DirDest & Me(0) & " vers " & fich, 5)

        ' Deleted first because File.Copy without the overwrite flag throws when the target
        ' already exists.
        If IO.File.Exists(fich) Then
            IO.File.Delete(fich)
        End If

        IO.File.Copy(DirDest & Me(0), fich)
    End Sub

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the text before the first underscore of entry i. This is AC for acknowledgements,
    ''' and otherwise the TypeCourt prefix that GenereDoc puts before the timestamp.
    ''' </summary>
    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return Me.Item(i).Split("_")(0)
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    ''' <summary>
    ''' These files carry no line-level data. The String getters return Nothing, and Nothing
    ''' returned as a Double or Integer becomes 0.
    ''' </summary>
    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Return Nothing
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns -1 for every line, unlike the numeric getters around it, which yield 0.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Return -1
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Return Nothing
    End Function
End Class
