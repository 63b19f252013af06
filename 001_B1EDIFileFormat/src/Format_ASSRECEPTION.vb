' Turns goods-receipt requests into SAP Business One purchase delivery notes, one per request, and
' records each outcome on the request. CheckInstall and CheckSQLInstall first set up the user
' metadata, a SQL view and a table function. getselect lists the requests through the view.
' GenereDoc reads the function's rows for one request, builds a delivery note based on purchase
' order lines, adds it inside a transaction and writes a one-line text file whose name goes into
' the format's file list. CommitExport then stores the status and a timestamp on the request and
' empties the list, while the import-side members only throw or do nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Public Class Format_ASSRECEPTION
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns False unconditionally, like the two other capability overrides below.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ExportedDocAreDIDocuments As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Marks the format as export only: import, concatenation and master data are switched off.
    ''' </summary>
    Public Sub New()
        FormatID = "ASSRECEPTION"
        FormatName = "Flux Ass. Réception Marchandises"
        isExportable = True
        isImportable = False
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        ' Sets the company on SBOTools' shared member before its CheckInstall runs.
        SBOTools.SBOcomp = oCompany

        ' The metadata definition file is read from the application's own directory.
        Dim pathOfInstallFile As String = My.Application.Info.DirectoryPath & "\Format_EDICRM_AssReception.o1umd"

        SBOTools.CheckInstall(pathOfInstallFile,
                              True,
                              False,
                              False)

    End Sub

    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        ' The view and the function are each created from their script only when the sys.objects
        ' lookup finds no object of that name and type, so repeated installs leave existing
        ' objects untouched.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[OPT1_EDI_vw_EDICRM_DemandesReceptionsAchatsList]') AND type = N'V'") Then cn.Execute(FileRead(My.Application.Info.DirectoryPath & "\OPT1_EDI_vw_EDICRM_DemandesReceptionsAchatsList.sql", False, True, Nothing, True))

        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[OPT1_EDI_fn_EDICRM_GenereReceptionsAchats]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then cn.Execute(FileRead(My.Application.Info.DirectoryPath & "\OPT1_EDI_fn_EDICRM_GenereReceptionsAchats.sql", False, True, Nothing, True))

    End Sub

    Public Overrides Function getselect(DocDef As clsDocTypeDefinition, Export_AllowExportErrDocs As Boolean, complement As String, Optional ByRef oComp As SAPbobsCOM.Company = Nothing, Optional pListType As en_TypeListDoc = en_TypeListDoc.A_exporter) As String
        AddLog(AppName & "->" & FormatName & " : Start getselect(DocDef = " & DocDef.TypeCourt & ", Export_AllowExportErrDocs = " & Export_AllowExportErrDocs.ToString & ", complement = " & complement & ", oComp is " & IIf(oComp IsNot Nothing AndAlso oComp.Connected, "", "not") & " connected)", 4)

        ' Si l'objet demandé n'est pas le bon
        If Not (pListType = en_TypeListDoc.A_exporter) Then Return Nothing

        AddLog(AppName & "->" & FormatName & " : getselect : Préparation du complément SQL", 5)
        ' The caller passes a bare condition; it gets its WHERE keyword here, and an empty
        ' complement leaves the view unfiltered.
        If complement <> "" Then complement = "WHERE " & complement

        Select Case DocDef.ObjType
            Case SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes
                AddLog(AppName & "->" & FormatName & " : getselect : Réceptions Achats : Création de la liste des demandes de mise en réceptions d'achats", 5)
                Return "SELECT * FROM ""dbo"".""OPT1_EDI_vw_EDICRM_DemandesReceptionsAchatsList"" ""v"" " & complement

            Case Else
                AddLog(AppName & "->" & FormatName & " : getselect : Autre : Pas de retour", 5)
                ' Other object types get a query whose predicate is always false, so the caller
                ' receives an empty result rather than Nothing.
                Return "SELECT 1 WHERE 1 = 2"

        End Select

    End Function

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)

        AddLog(AppName & "->" & FormatName & " : Start GenereDoc(oComp is " & IIf(oComp.Connected, "", "not") & " connected, DocType = " & DocType.TypeCourt & ", DocEntry = " & DocEntry & ")", 4)

        Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim pFileName As String = ""
        Dim sr As StreamWriter = Nothing

        Try
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Initialisation", 5)

            ' Cleared so that an error text from an earlier call does not survive a successful
            ' run.
            LastErrorString = ""

            ' Empties the file list first, so after this call it holds at most the file produced
            ' here.
            File.Clear()

            Dim sSql As String = ""

            Dim newDoc As SAPbobsCOM.Documents = Nothing


            Select Case DocType.ObjType

                Case SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes
                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Fichier généré = Réceptions d'achats", 5)

                    AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Création de la requête avec le contenu du fichier", 5)
                    ' Rows are sorted by base order and then by base line, so the delivery note
                    ' lines follow the purchase order line sequence.
                    sSql = "SELECT * FROM dbo.OPT1_EDI_fn_EDICRM_GenereReceptionsAchats('" & IXVINOR_ClassLib.StrClean(DocEntry) & "') ORDER BY U_BaseEntry, U_BaseLine"
                    ' The name is the short type code, a 14-digit timestamp from year down to
                    ' second, and the request number, followed by .txt.
                    pFileName = DocType.TypeCourt & "_" & Now.ToString("yyyyMMddHHmmss") & "_" & DocEntry & ".txt"

                    newDoc = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)

            End Select

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Test de l'utilisation du format", 5)

            ' newDoc is only created for purchase delivery notes, so any other type fails here,
            ' before a file is opened.
            If newDoc Is Nothing Then Throw New System.Exception("Le type de document " & DocType.TypeLong & " n'est pas géré pour ce format")

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Création du fichier """ & DirectoryName & "\" & pFileName & """", 5)
            ' The file is opened before the query runs; on any error it is closed, deleted and
            ' dropped from the list by File.Clear.
            sr = New StreamWriter(DirectoryName & "\" & pFileName, False, System.Text.Encoding.UTF8)

            Dim BPLId As String = ""
            Dim QteLigne As Integer

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Exécution de la requête de contenu de document SAP", 5)
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Requête = " & sSql, 6)
            rs.DoQuery(sSql)

            ' An empty result raises before any document field is set; the catch then deletes the
            ' file that is already open.
            If rs.EoF Then Throw New System.Exception("Il n'y a pas de données pour générer le document (" & DocType.TypeLong & ")")

            ' Génération du document SAP
            newDoc.CardCode = rs.Fields.Item("CardCode").Value.ToString
            newDoc.DocDate = CDate(rs.Fields.Item("U_DocDate").Value)

            ' Branch assignment is only attempted when the company's Version exceeds the value in
            ' this test; an empty lookup result leaves the branch unset.
            If oComp.Version > "902220" Then

                BPLId = SBOTools.GetSelect("SELECT ""BPLId"" FROM ""OPOR"" ""cmd"" WHERE ""DocEntry"" = " & rs.Fields.Item("U_BaseEntry").Value.ToString)
                If BPLId <> "" Then newDoc.BPL_IDAssignedToInvoice = BPLId

            End If

            With newDoc.Lines

                QteLigne = 0
                Do While Not rs.EoF


                    ' CInt rounds to the nearest integer with ties going to even: 2.5 gives 2, 3.5
                    ' gives 4, and anything below 0.5 gives 0, so that row is logged and skipped.
                    QteLigne = CInt(rs.Fields.Item("U_Quantity").Value)

                    If QteLigne > 0 Then

                        .BaseEntry = rs.Fields.Item("U_BaseEntry").Value.ToString
                        .BaseLine = CInt(rs.Fields.Item("U_BaseLine").Value)
                        .BaseType = SAPbobsCOM.BoObjectTypes.oPurchaseOrders
                        .Quantity = QteLigne

                        ' The BPLId variable is reused here to hold the base order line's SlpCode,
                        ' which becomes the line's sales person when it is not empty.
                        BPLId = SBOTools.GetSelect("SELECT SlpCode FROM POR1 WHERE DocEntry = " & .BaseEntry.ToString & " AND LineNum = " & .BaseLine.ToString)
                        If BPLId <> "" Then .SalesPersonCode = CInt(BPLId)

                    Else

                        AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : La quantité de la ligne doit être > 0", 5)

                    End If


                    rs.MoveNext()

                    ' A new document already holds one line, so another is opened only when a
                    ' further row with a quantity > 0 follows and a base entry has been set; this
                    ' leaves no empty line after the last row.
                    If Not rs.EoF AndAlso Not .BaseEntry = Nothing AndAlso CInt(rs.Fields.Item("U_Quantity").Value) > 0 Then .Add()

                Loop

            End With


            ' Création de la transaction
            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement du document (" & DocType.TypeLong & ")", 5)
            ' The transaction is opened only after every line is built, so a failure while reading
            ' rows never leaves a transaction open.
            SBOTools.StartTransaction()

            ' A non-zero return from Add means failure; the company's last error text becomes the
            ' exception message and the catch rolls back.
            If newDoc.Add <> 0 Then
                Throw New ExceptionSysteme(oComp.GetLastErrorDescription)
            Else
                ' The new record is reloaded from its key so that the DocNum written to the log
                ' and to the file is the one actually assigned.
                If newDoc.GetByKey(oComp.GetNewObjectKey) = False Then Throw New ExceptionSysteme("Impossible d'accéder au document créé")
                AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Le document (" & DocType.TypeLong & ") SAP n°" & newDoc.DocNum.ToString & " a été créée", 4)
            End If

            SBOTools.EndTransaction()


            Dim vContent As String = "La demande de génération de réception de marchandises n°" & DocEntry & " a créée le document SAP (" & DocType.TypeLong & ") n°" & newDoc.DocNum.ToString

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement ajouté avec le contenu = " & vContent, 5)
            sr.WriteLine(vContent)

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement du fichier " & DirectoryName & "\" & pFileName, 5)
            sr.Close()

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : Ajout du fichier dans la liste EDI à traiter pour les envois", 5)
            ' The written file name is stored as the first entry of the format's default indexer,
            ' the list the log line describes as the files to send.
            Me(0) = pFileName

            modFileFormatTools.ReleaseComObject(rs)

        Catch ex As Exception

            ' A rollback only happens when the failure occurred after StartTransaction and before
            ' EndTransaction.
            If IXVINOR_SBOClass.SBOTools.InTransaction Then IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

            modFileFormatTools.ReleaseComObject(rs)

            ' A writer still open here holds a partial file: it is closed and deleted.
            If sr IsNot Nothing Then
                sr.Close()
                IO.File.Delete(DirectoryName & "\" & pFileName)
            End If

            LastErrorString = ex.Message

            AddLog(AppName & "->" & FormatName & " : GenereDoc n°" & DocEntry & " : ERREUR => " & LastErrorString, 1)
            ' Emptying the list on failure means no file name is left behind for sending.
            File.Clear()


        End Try

    End Sub

    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String, Optional errorString As String = "")

        AddLog(AppName & "->" & FormatName & " : Start CommitExport(oComp is " & IIf(oComp.Connected, "", "not") & " connected, DocType = " & DocType.TypeCourt & ", DocEntry = " & DocEntry & ", errorString = " & errorString & ")", 4)

        Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            Dim sSql As String

            Select Case DocType.ObjType
                Case SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes
                    AddLog(AppName & "->" & FormatName & " : CommitExport : Mise à jour du status et des logs de la demande de mise en réception n° " & DocEntry, 5)
                    ' Status is OK on success, otherwise the error text cut to 250 characters and
                    ' passed through StrClean. The date is built as dd/mm/yyyy by style 103 plus
                    ' hh:mm:ss by style 108, and quotes in DocEntry are doubled before it is
                    ' placed in the literal.
                    sSql = "UPDATE ""@MG2S_DVTC_ASR_ENT"" SET ""U_StatutGeneration"" = '" &
                           IIf(errorString = "", "OK", StrClean(Left(errorString, 250))) & "', ""U_DateGeneration"" = CONVERT(NVARCHAR(20), GETDATE(), 103) + ' ' + CONVERT(NVARCHAR(8), GETDATE(), 108) WHERE ""Code"" = '" & DocEntry.ToString.Replace("'", "''") & "';"
                    AddLog(AppName & "->" & FormatName & " : CommitExport : Requête = " & sSql, 6)
                    rs.DoQuery(sSql)

                    AddLog(AppName & "->" & FormatName & " : CommitExport : Vidage de la liste des fichiers", 5)
                    ' The file list is emptied once the request is updated, whether it reports
                    ' success or an error.
                    File.Clear()

            End Select


            ' Types other than purchase delivery notes fall through with no update, and the
            ' recordset is only released.
            modFileFormatTools.ReleaseComObject(rs)

        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(rs)
            ' The exception is passed on after the recordset is released, so the caller sees the
            ' failure.
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The import-side members throw, matching isImportable = False.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Sub

    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    ''' <summary>
    ''' Returns an empty string instead of throwing, unlike the import members around it.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Throw New System.Exception("L'import n'a pas été définit pour ce format")
    End Function

    ''' <summary>
    ''' Left empty, consistent with isMasterDataEnabled = False.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

End Class
