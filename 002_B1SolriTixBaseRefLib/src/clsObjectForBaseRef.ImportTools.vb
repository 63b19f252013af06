Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass

Partial Public MustInherit Class clsObjectForBaseRef

#Region "Classe d'acces au container (Datatable ou recordset)"
    ''' <summary>
    ''' Lecture / écriture d'une cellule du container (DataTable .NET, DataTable SAP ou Recordset DI)
    ''' et chargement du container par une requête.
    ''' </summary>
    Partial Public Class ContainerAccessTools

        ''' <summary>
        ''' Valeur de la colonne pColName à la ligne pRow (base 0). Une valeur nulle (DBNull) rend Nothing.
        ''' </summary>
        Public Function ContainerReadValue(ByVal pColName As String, ByVal pRow As Integer) As Object
            Dim Value As Object = Nothing
            Select Case ContainerType
                Case enContainerType.NET_DataTable
                    Value = DirectCast(Container, DataTable).Rows(pRow).Item(pColName)
                Case enContainerType.Sap_RecordSet
                    'Le recordset DI n'a pas d'accès direct à une ligne : on se positionne depuis le début
                    Dim rs As SAPbobsCOM.Recordset = Container
                    rs.MoveFirst()
                    For i As Integer = 1 To pRow
                        rs.MoveNext()
                    Next
                    Value = rs.Fields.Item(pColName).Value
                Case enContainerType.Sap_DataTable
                    Value = Container.GetValue(pColName, pRow)
            End Select
            If IsDBNull(Value) Then Return Nothing
            Return Value
        End Function

        ''' <summary>
        ''' Ecrit pValue dans la colonne pColName de la ligne pRow (base 0). Un recordset DI est en lecture
        ''' seule : l'écriture y est sans effet.
        ''' </summary>
        Public Sub ContainerWriteValue(ByVal pColName As String, ByVal pRow As Integer, ByVal pValue As Object)
            Select Case ContainerType
                Case enContainerType.NET_DataTable
                    Dim dt As DataTable = Container
                    If dt.Columns(pColName).ReadOnly Then dt.Columns(pColName).ReadOnly = False
                    If pValue Is Nothing Then
                        dt.Rows(pRow).Item(pColName) = DBNull.Value
                    Else
                        dt.Rows(pRow).Item(pColName) = pValue
                    End If
                Case enContainerType.Sap_DataTable
                    Container.SetValue(pColName, pRow, pValue)
                Case enContainerType.Sap_RecordSet
            End Select
        End Sub

        ''' <summary>
        ''' Charge dans le container le résultat de la requête pSQL exécutée sur la connexion pAdocn. Le
        ''' container garde sa propre copie des lignes (les tables temporaires sont supprimées ensuite).
        ''' Une DataTable .NET est vidée puis remplie (même instance), un Recordset DI et une DataTable SAP
        ''' exécutent eux-mêmes la requête.
        ''' </summary>
        Public Shared Sub ContainerExecuteQuery(ByRef pContainer As Object, ByVal pSQL As String, ByVal pAdocn As ADODB.Connection)
            If TypeOf pContainer Is DataTable Then
                Dim Target As DataTable = pContainer
                Dim Source As DataTable = QueryToDataTable(pAdocn, pSQL, "")
                Target.Rows.Clear()
                Target.Columns.Clear()
                For Each col As DataColumn In Source.Columns
                    Target.Columns.Add(col.ColumnName, col.DataType)
                Next
                For Each row As DataRow In Source.Rows
                    Target.Rows.Add(row.ItemArray)
                Next
                Target.AcceptChanges()
            ElseIf TypeOf pContainer Is SAPbobsCOM.Recordset Then
                DirectCast(pContainer, SAPbobsCOM.Recordset).DoQuery(pSQL)
            ElseIf TypeOf pContainer Is SAPbouiCOM.DataTable Then
                pContainer.ExecuteQuery(pSQL)
            Else
                Throw New Exception("ContainerExecuteQuery : type de container non géré (" & TypeName(pContainer) & ")")
            End If
        End Sub

    End Class
#End Region

#Region "Outils communs des imports de prix spéciaux, traductions et tables utilisateur"

    ''' <summary>
    ''' Déclare la zone cible TargetZU (colonne TargetField, type .NET pTypeName) et la valorise pour chaque
    ''' ligne du fichier avec la valeur source convertie dans ce type. Une valeur source absente laisse la
    ''' cellule vide.
    ''' </summary>
    Protected Sub AddTrancodedColumn(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal pTypeName As String)
        ListOfTrancodedColumns.Add(TargetZU, TargetField)
        ListOfTrancodedColumnTypes.Add(TargetZU, pTypeName)
        For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
            Dim TmpEachRow As New Hashtable
            If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)
            Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
            If TmpStrValue Is Nothing Then Continue For

            Dim TmpTraductionRow As New Hashtable
            If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                ListOfTrancodedRows.Remove(FileRowIndex)
            End If
            If Not TmpTraductionRow.Contains(TargetZU) Then
                Select Case pTypeName
                    Case GetType(Integer).ToString
                        TmpTraductionRow.Add(TargetZU, CInt(Objets.xVal(TmpStrValue)))
                    Case GetType(Double).ToString
                        TmpTraductionRow.Add(TargetZU, Objets.xVal(TmpStrValue))
                    Case GetType(Date).ToString
                        Dim TmpDate As Date
                        Try
                            TmpDate = SBOTools.DStr2Date(TmpStrValue)
                        Catch ex As Exception
                        End Try
                        If TmpDate = Nothing Then Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & TmpStrValue & "' n'est pas une date valide.")
                        TmpTraductionRow.Add(TargetZU, TmpDate)
                    Case Else
                        TmpTraductionRow.Add(TargetZU, TmpStrValue)
                End Select
            End If
            ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
        Next
    End Sub

    ''' <summary>
    ''' Valeurs de la ligne recodifiée pRow par nom de champ cible (et non par zone), sans tenir compte de la
    ''' casse. Nothing si la ligne n'existe pas.
    ''' </summary>
    Protected Function GetTrancodedRowByField(ByVal pRow As Integer) As Hashtable
        If Not ListOfTrancodedRows.ContainsKey(pRow) Then Return Nothing
        Dim Result As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Dim ThisRow As Hashtable = ListOfTrancodedRows(pRow)
        For Each TargetZU As String In ThisRow.Keys
            Result(ListOfTrancodedColumns(TargetZU).ToString) = ThisRow(TargetZU)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Lignes d'une requête (sans valeur à passer) lue par un recordset DI, colonnes par nom sans casse.
    ''' </summary>
    Protected Function SelectRows(ByVal pSQL As String) As List(Of Hashtable)
        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim Result As New List(Of Hashtable)
        rs.DoQuery(pSQL)
        Do While Not rs.EoF
            Dim Row As New Hashtable(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rs.Fields.Count - 1
                Row(rs.Fields.Item(i).Name) = rs.Fields.Item(i).Value
            Next
            Result.Add(Row)
            rs.MoveNext()
        Loop
        Return Result
    End Function

    Private LastUserTableCodes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Prochain code numérique (8 caractères) d'une table utilisateur (nom sans @).
    ''' </summary>
    Protected Function NextUserTableCode(ByVal pTableName As String) As String
        If Not LastUserTableCodes.ContainsKey(pTableName) Then
            Dim MaxCode As Integer = 0
            For Each r As Hashtable In SelectRows("SELECT ""Code"" FROM ""@" & StrClean(pTableName, False) & """")
                If IsNumeric(r("Code")) AndAlso CInt(r("Code")) > MaxCode Then MaxCode = CInt(r("Code"))
            Next
            LastUserTableCodes.Add(pTableName, MaxCode)
        End If
        LastUserTableCodes(pTableName) += 1
        Return LastUserTableCodes(pTableName).ToString.PadLeft(8, "0")
    End Function

    Private SAPItemCodes As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Code SAP de l'article de la base de référence pItemCode (code SAP ou U_SYMETIX_DVT_ItemCode), Nothing si
    ''' l'article n'est pas dans SAP.
    ''' </summary>
    Protected Function GetSAPItemCode(ByVal pItemCode As String) As String
        If pItemCode Is Nothing OrElse pItemCode = "" Then Return Nothing
        Dim oItem As SAPbobsCOM.Items = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        If oItem.GetByKey(pItemCode) Then Return oItem.ItemCode
        If SAPItemCodes Is Nothing Then
            SAPItemCodes = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each r As Hashtable In SelectRows("SELECT ""ItemCode"", ""U_SYMETIX_DVT_ItemCode"" FROM OITM")
                If r("U_SYMETIX_DVT_ItemCode") IsNot Nothing AndAlso Not IsDBNull(r("U_SYMETIX_DVT_ItemCode")) AndAlso Not SAPItemCodes.ContainsKey(r("U_SYMETIX_DVT_ItemCode").ToString) Then
                    SAPItemCodes.Add(r("U_SYMETIX_DVT_ItemCode").ToString, r("ItemCode").ToString)
                End If
            Next
        End If
        If SAPItemCodes.ContainsKey(pItemCode) Then Return SAPItemCodes(pItemCode)
        Return Nothing
    End Function

    Protected Delegate Function dlg_ImportRow(ByVal pRow As Integer) As String()
    ''' <summary>
    ''' Boucle d'import des lignes du container (comme clsArticleForBaseRef.ImportToSAP) : chaque ligne dont le
    ''' statut n'est pas OK est importée par pImportRow, qui rend {statut, "ADD"/"UPD", détail}. Rend False si
    ''' une ligne est en erreur.
    ''' </summary>
    Protected Function ImportContainerRows(ByRef pContainer As Object, ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement, ByVal pObjectLabel As String, ByVal pLabelField As String, ByVal pImportRow As dlg_ImportRow) As Boolean
        Dim CrtRowReadStatut As New ContainerAccessTools(pContainer)
        Dim WithError As Boolean = False
        ImportToSAP_StopCurrentImport = False

        Dim FileRowMaxIdx As Integer = pContainer.Rows.Count
        For FileRowIndex As Integer = 0 To FileRowMaxIdx - 1
            If CrtRowReadStatut.ContainerReadValue("Statut Import", FileRowIndex) <> "OK" Then
                If NotifyAvancement IsNot Nothing Then
                    Dim Label As String = ""
                    Try
                        Label = CStr(CrtRowReadStatut.ContainerReadValue(pLabelField, FileRowIndex))
                    Catch ex As Exception
                        'Champ libellé non mappé
                    End Try
                    NotifyAvancement((FileRowIndex + 1), FileRowMaxIdx, pObjectLabel & " " & Label)
                End If
                Dim tRowNum As Integer = CrtRowReadStatut.ContainerReadValue("#RowNum", FileRowIndex)
                Dim RetImport() As String = pImportRow(tRowNum)

                CrtRowReadStatut.ContainerWriteValue("Statut Import", FileRowIndex, IIf(ImportToSAP_IsTest, "TEST : ", "") & RetImport(0))
                CrtRowReadStatut.ContainerWriteValue("Détail", FileRowIndex, IIf(RetImport(1) = "ADD", "Création", "Mise à jour") & IIf(RetImport(2) <> "", " : " & RetImport(2), ""))
                If RetImport(0) = "ERREUR" Then WithError = True
            End If
            If ImportToSAP_StopCurrentImport Then
                ImportToSAP_StopCurrentImport = False
                Exit For
            End If
        Next
        Return Not WithError
    End Function

    ''' <summary>
    ''' Mappe une zone source sur un des champs cibles pTargetFields (champ -> type .NET). Un champ inconnu est
    ''' une erreur (pWhat : nature des champs, ex. "de traduction").
    ''' </summary>
    Protected Sub MapTargetField(ByVal pTargetFields As Dictionary(Of String, Type), ByVal pWhat As String, ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String)
        If SourceField = "-1" Then Return
        If Not pTargetFields.ContainsKey(TargetField) Then Throw New Exception("Impossible de mapper le champ " & TargetField & " : champ " & pWhat & " inconnu.")
        AddTrancodedColumn(TargetZU, TargetField, SourceField, SourceValue, pTargetFields(TargetField).ToString)
    End Sub

    Protected Delegate Function dlg_ImportRowBody(ByVal ThisRow As Hashtable, ByVal RetunStatut() As String) As Boolean
    ''' <summary>
    ''' Import de la ligne recodifiée pRow : rend {statut, "ADD"/"UPD", détail}. pBody fait l'import de la ligne
    ''' (ouvre la transaction) et rend False après avoir rempli statut et détail pour une ligne refusée ou en
    ''' erreur (la transaction ouverte est alors annulée). Sinon la transaction est annulée (pTest) ou validée
    ''' puis pOnCommit est appelé. Une exception annule la transaction et met la ligne en erreur.
    ''' </summary>
    Protected Function ImportTrancodedRow(ByVal pRow As Integer, ByVal pTest As Boolean, ByVal pBody As dlg_ImportRowBody, Optional ByVal pOnCommit As Action = Nothing) As String()
        Dim RetunStatut(2) As String
        RetunStatut(0) = ""
        RetunStatut(1) = "ADD"
        RetunStatut(2) = ""
        Try
            Dim ThisRow As Hashtable = GetTrancodedRowByField(pRow)
            If ThisRow Is Nothing Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = "Ligne inéxistante"
                Exit Try
            End If
            If Not pBody(ThisRow, RetunStatut) Then
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                Exit Try
            End If

            If pTest Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            Else
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                If pOnCommit IsNot Nothing Then pOnCommit()
            End If
            RetunStatut(0) = "OK"

        Catch ex As Exception
            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            RetunStatut(0) = "ERREUR"
            RetunStatut(2) = ErrorText(ex)
        End Try
        Return RetunStatut
    End Function

    ''' <summary>
    ''' Report dans SAP par pExport, qui rend 0 si OK, sinon le code d'erreur SAP. Une exception rend -1.
    ''' LastImportErrors donne le message d'erreur ("" si OK).
    ''' </summary>
    Protected Function TryExportToSAP(ByVal pExport As Func(Of Integer)) As Integer
        LastImportErrors = ""
        Try
            Return pExport()
        Catch ex As Exception
            LastImportErrors = ErrorText(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Crée (pCode Nothing : code suivant de la table) ou met à jour la ligne pCode de la table utilisateur
    ''' pTableName (sans @) avec les valeurs pValues (champ U_xxx -> valeur, Nothing = champ non modifié).
    ''' Rend le code de la ligne ; une erreur DI est levée en exception.
    ''' </summary>
    Protected Function SaveUserTableRow(ByVal pTableName As String, ByVal pCode As String, ByVal pValues As Hashtable) As String
        Dim oUDT As SAPbobsCOM.UserTable = sbocomp.UserTables.Item(pTableName)
        Dim Exists As Boolean = pCode IsNot Nothing AndAlso oUDT.GetByKey(pCode)
        If Not Exists Then
            If pCode Is Nothing Then pCode = NextUserTableCode(pTableName)
            oUDT.Code = pCode
            oUDT.Name = pCode
        End If
        For Each Field As String In pValues.Keys
            If pValues(Field) IsNot Nothing Then oUDT.UserFields.Fields.Item(Field).Value = pValues(Field)
        Next
        Dim ErrCode As Integer = If(Exists, oUDT.Update(), oUDT.Add())
        If ErrCode <> 0 Then Throw New Exception(pTableName & " : " & sbocomp.GetLastErrorDescription)
        Return pCode
    End Function

    ''' <summary>
    ''' Supprime la ligne pCode de la table utilisateur pTableName (sans @) ; une erreur DI est levée en exception.
    ''' </summary>
    Protected Sub RemoveUserTableRow(ByVal pTableName As String, ByVal pCode As String)
        Dim oUDT As SAPbobsCOM.UserTable = sbocomp.UserTables.Item(pTableName)
        If oUDT.GetByKey(pCode) AndAlso oUDT.Remove() <> 0 Then Throw New Exception(pTableName & " : " & sbocomp.GetLastErrorDescription)
    End Sub

    ''' <summary>
    ''' Positionne une collection de lignes DI (lignes d'un objet SAP) sur une nouvelle ligne : la première ligne
    ''' vide d'un objet nouveau est utilisée telle quelle, sinon une ligne est ajoutée.
    ''' </summary>
    Protected Shared Sub NewDILine(ByVal pLines As Object, ByVal pIsNewObject As Boolean, ByVal pLineIndex As Integer)
        If Not (pIsNewObject AndAlso pLineIndex = 0 AndAlso pLines.Count > 0) Then pLines.Add()
        pLines.SetCurrentLine(pLines.Count - 1)
    End Sub

    ''' <summary>
    ''' Valeur d'une colonne lue par SelectRows en texte ("" si nulle).
    ''' </summary>
    Protected Shared Function RowText(ByVal pRow As Hashtable, ByVal pField As String) As String
        If pRow(pField) Is Nothing OrElse IsDBNull(pRow(pField)) Then Return ""
        Return pRow(pField).ToString
    End Function

    ''' <summary>
    ''' Message d'une exception (et de son exception interne) pour le détail d'une ligne.
    ''' </summary>
    Protected Shared Function ErrorText(ByVal ex As Exception) As String
        If ex.InnerException IsNot Nothing Then Return ex.Message & " ( " & ex.InnerException.Message & ")"
        Return ex.Message
    End Function

#End Region

End Class
