' Generates SAP Business One stock transfers from an existing document; the format can only
' export, and every import-side member throws. CheckInstall adds three user fields: a base type
' and a base key on OWTR, and a partner code on OSHP. CheckSQLInstall creates three SQL Server
' table functions that supply the header, line and bin values. GenereDoc runs them in that order
' and copies their columns onto DI API objects by name through queryToObject. Inside one
' transaction it adds one transfer per header row and logs every step to a timestamped file under
' Dir.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

Public Class Format_GenerateurTS
    Inherits clsFileFormatType
    Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property
    Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Log file name, set at the start of each GenereDoc call. addinfo writes to Dir\tmpfilename,
    ''' so it must be assigned before the first log line; on success it is also stored as the result
    ''' in Me(0).
    ''' </summary>
    Private tmpfilename As String
    ''' <summary>
    ''' Capability flags mark the format as export-only, without concatenation or master data, so
    ''' the import members below are not expected to be reached.
    ''' </summary>
    Sub New()
        Me.FormatID = "GenTS"
        Me.FormatName = "Générateur de transfert de stock"
        Me.isExportable = True
        Me.isImportable = False
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False
    End Sub


    ''' <summary>
    ''' This and the other import-side members raise the same exception. GetExtNum instead returns
    ''' an empty string, so callers that ask for an external number still get a value.
    ''' </summary>
    Overrides Function DocCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Sub


    'Cette fonction est appeler à l'install du add-on. Il devra créer ou mette à jour les éléments nécessaire  au bon fonctionnement du format dans SAP
    'ici sont typiquement créés les UDF et les règles.
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        ' The base installation runs first; the field creation below only adds what is missing.
        MyBase.CheckInstall(oCompany)

        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

        ' Each field is created only when absent, so running the install again is harmless. An
        ' existing field is left as it is, so editing the valid values here does not change a
        ' database that already has the field.
        If Not SBOTools.UDFExists("OWTR", "SYMETIX_GTS_BType") Then
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "OWTR"
            oUserFieldsMD.Name = "SYMETIX_GTS_BType"

            oUserFieldsMD.Description = "EDI : Type de base"

            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 10

            ' Each entry is a document object type code with its label. GenereDoc writes
            ' DocType.ObjType into this field, and the duplicate check compares against it.
            oUserFieldsMD.ValidValues.Value = "17"
            oUserFieldsMD.ValidValues.Description = "Commande client"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "15"
            oUserFieldsMD.ValidValues.Description = "BL client"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "13"
            oUserFieldsMD.ValidValues.Description = "Facture client"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "16"
            oUserFieldsMD.ValidValues.Description = "Retour client"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "14"
            oUserFieldsMD.ValidValues.Description = "Avoir Client"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "22"
            oUserFieldsMD.ValidValues.Description = "Commande fournisseur"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "20"
            oUserFieldsMD.ValidValues.Description = "BL fournisseur"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "18"
            oUserFieldsMD.ValidValues.Description = "Facture fournisseur"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "21"
            oUserFieldsMD.ValidValues.Description = "Retour fournisseur"
            oUserFieldsMD.ValidValues.Add()

            oUserFieldsMD.ValidValues.Value = "19"
            oUserFieldsMD.ValidValues.Description = "Avoir fournisseur"

            ' Commande de création (ajout dans SAP)

            If oUserFieldsMD.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserFieldsMD) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)

            ' This release is reached only after a successful Add; the failure path on the
            ' previous statement releases the object itself before throwing.
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)


        End If

        ' Holds the base DocEntry as text (10 chars). The duplicate check in GenereDoc compares it
        ' as a quoted string together with the base type.
        If Not SBOTools.UDFExists("OWTR", "SYMETIX_GTS_BEntry") Then

            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)


            oUserFieldsMD.TableName = "OWTR"
            oUserFieldsMD.Name = "SYMETIX_GTS_BEntry"


            oUserFieldsMD.Description = "EDI : Clé de base"


            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 10


            If oUserFieldsMD.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserFieldsMD) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)

            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Partner code attached to a shipping type; the header function joins OSHP on TrnspCode
        ' and returns this value as the transfer's CardCode.
        If Not SBOTools.UDFExists("OSHP", "SYMETIX_GTS_CardCode") Then

            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "OSHP"
            oUserFieldsMD.Name = "SYMETIX_GTS_CardCode"

            oUserFieldsMD.Description = "EDI : Code partenaire associé"

            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100


            If oUserFieldsMD.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserFieldsMD) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)

            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

    End Sub

    Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Sub

    Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Function GetExtNum() As String
        Return ""
    End Function

    Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Function GetLinesCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Sub

    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        ' Functions are created only if missing, so changes to the SQL text below never reach a
        ' database that already has them. Their column names must match DI API property names
        ' exactly, because queryToObject looks them up by name.
        If Not ADOTools.FunctionExists(cn, cn.DefaultDatabase, "SYMETIX_GenTS_fnENTETE", ADOTools.en_DataServerTypes.SQLServer) Then
            ' Returns one header row per distinct partner code, date and warehouse among delivery
            ' lines in item group 101 with pallet type EUROPE. Two warehouses therefore give two
            ' header rows and two transfers. Only ODLN/DLN1 are read, so a base type with no rows
            ' there gives no header, and GenereDoc stops with an error.
            cn.Execute("CREATE function SYMETIX_GenTS_fnENTETE(@ObjType int, @DocEntry int) " & vbNewLine &
                       "returns table " & vbNewLine &
                       "as  " & vbNewLine &
                       "--Fonction permettant d'alimenter les données de l'entete du transfert de stock.  " & vbNewLine &
                       "--Si besoin, ajouter des champs de retour nommés comme les champs DI API (Cf DTW) ou avec des noms de ZU " & vbNewLine &
                       "--Attention, la casse des nom de champs est importante " & vbNewLine &
                       "return  " & vbNewLine &
                       "SELECT " & vbNewLine &
                       "T2.U_SYMETIX_GTS_CardCode as CardCode, T0.DocDate , T1.WhsCode as FromWarehouse " & vbNewLine &
                       "FROM ODLN T0 " & vbNewLine &
                       "INNER JOIN DLN1 T1 on T0.DocEntry = T1.DocEntry  " & vbNewLine &
                       "INNER JOIN OSHP T2 on T0.TrnspCode = T2.TrnspCode  " & vbNewLine &
                       "INNER JOIN OITM T3 on T3.ItemCode = T1.ItemCode and T3.ItmsGrpCod = 101 " & vbNewLine &
                       "Where T0.DocEntry = @DocEntry and T0.ObjType =@ObjType and T1.U_TYPE_PALETTE = 'EUROPE' " & vbNewLine &
                       "GROUP BY T2.U_SYMETIX_GTS_CardCode , T0.DocDate , T1.WhsCode")
        End If

        If Not ADOTools.FunctionExists(cn, cn.DefaultDatabase, "SYMETIX_GenTS_fnLIGNES", ADOTools.en_DataServerTypes.SQLServer) Then
            ' Returns one aggregated line, because there is no GROUP BY. The quantity sums each
            ' delivery line's ceiling of Quantity divided by cases per pallet: 250/100 gives 3 and
            ' 80/100 gives 1, so 4. An empty @WhsCode matches every warehouse.
            cn.Execute("CREATE function SYMETIX_GenTS_fnLIGNES(@ObjType int, @DocEntry int, @WhsCode nvarchar(50) ) " & vbNewLine &
                       "returns table " & vbNewLine &
                       "as  " & vbNewLine &
                       "--Fonction permettant d'alimenter les données de lignes du transfert de stock.  " & vbNewLine &
                       "--Si besoin, ajouter des champs de retour nommés comme les champs DI API (Cf DTW) ou avec des noms de ZU " & vbNewLine &
                       "--Attention, la casse des nom de champs est importante " & vbNewLine &
                       "return  " & vbNewLine &
                       "SELECT  " & vbNewLine &
                       "'PAL004' as ItemCode, sum(CEILING (T1.Quantity/T1.U_NBRE_ETUIS_PALETTE)) Quantity, 'TRAN' as WarehouseCode  " & vbNewLine &
                       "FROM ODLN T0 " & vbNewLine &
                       "INNER JOIN DLN1 T1 on T0.DocEntry = T1.DocEntry  " & vbNewLine &
                       "INNER JOIN OSHP T2 on T0.TrnspCode = T2.TrnspCode  " & vbNewLine &
                       "INNER JOIN OITM T3 on T3.ItemCode = T1.ItemCode and T3.ItmsGrpCod = 101 " & vbNewLine &
                       "Where T0.DocEntry = @DocEntry and T0.ObjType =@ObjType and T1.U_TYPE_PALETTE = 'EUROPE' and (T1.WhsCode=@WhsCode or @WhsCode='') ")

        End If

        ' Rows are grouped by bin, so each bin yields one allocation. Example: a line with 250
        ' cases whose own pallet count is 0 falls back to a header value of 100, giving
        ' CEILING(2.5) = 3. Cancelled deliveries are excluded here.
        If Not ADOTools.FunctionExists(cn, cn.DefaultDatabase, "SYMETIX_GenTS_fnLIGNES_BIN", ADOTools.en_DataServerTypes.SQLServer) Then
            ' Pallet count and pallet type fall back to the header values when the line value is
            ' null or 0, or null or empty. The bin is found by code, so warehouse 01 maps to bin
            ' 01-PAL. BinActionType 1 marks the source side.
            cn.Execute("CREATE function [SYMETIX_GenTS_fnLIGNES_BIN](@ObjType int, @DocEntry int, @WhsCode nvarchar(50) , @LineNum int)  " & vbNewLine &
                       "returns table  " & vbNewLine &
                       "as   " & vbNewLine &
                       "/*Fonction permettant d'alimenter les données d'affectation d'emplacements par lignes du transfert de stock.   " & vbNewLine &
                       "Si besoin, ajouter des champs de retour nommés comme les champs DI API (Cf DTW) ou avec des noms de ZU  " & vbNewLine &
                       "Attention, la casse des nom de champs est importante  " & vbNewLine &
                       "Note BinActionType est obligatoire : 1 = Emplacement(s) du magasin cédant, 2 = Emplacement(s) du magasin cible.*/ " & vbNewLine &
                       "return   " & vbNewLine &
                       "SELECT   " & vbNewLine &
                       "1 BinActionType, T5.AbsEntry BinAbsEntry ,  " & vbNewLine &
                       "sum(CEILING (T1.Quantity/ (CASE WHEN COALESCE(T1.U_NBRE_ETUIS_PALETTE, 0) <> 0 THEN T1.U_NBRE_ETUIS_PALETTE ELSE T0.U_NBRE_ETUIS_PALETTE END))) as Quantity " & vbNewLine &
                       "FROM ODLN T0  " & vbNewLine &
                       "INNER JOIN DLN1 T1 on T0.DocEntry = T1.DocEntry   " & vbNewLine &
                       "INNER JOIN OSHP T2 on T0.TrnspCode = T2.TrnspCode   " & vbNewLine &
                       "INNER JOIN OITM T3 on T3.ItemCode = T1.ItemCode and T3.ItmsGrpCod = 101  " & vbNewLine &
                       "INNER JOIN OWHS T4 on T4.WhsCode = T1.WhsCode " & vbNewLine &
                       "INNER JOIN OBIN T5 on T5.BinCode = T4.WhsCode+'-PAL' " & vbNewLine &
                       "Where T0.CANCELED = 'N' AND T0.DocEntry = @DocEntry and T0.ObjType =@ObjType  " & vbNewLine &
                       "and CASE WHEN COALESCE(T1.U_TYPE_PALETTE , '') <> '' THEN T1.U_TYPE_PALETTE ELSE T0.U_TYPE_PALETTE END = 'EUROPE' " & vbNewLine &
                       "and (T1.WhsCode=@WhsCode or @WhsCode='')  " & vbNewLine &
                       "GROUP BY T5.AbsEntry ")

        End If

    End Sub

    Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Try
            ' Shares the company with SBOTools, whose transaction and GetSelect helpers are used
            ' below.
            SBOTools.SBOCOMP = oComp
            ' The name is the timestamp, an underscore, the short type and the DocEntry, plus
            ' .txt. A second call within the same second for the same document would write to the
            ' same log.
            tmpfilename = Format(Now, "yyyyMMddHHmmss") & "_" & DocType.TypeCourt & DocEntry.ToString() & ".txt"
            addinfo("Début du traitement")

            Using BOM As New SBOTools.DI.BusinessObjectManager(oComp)
                Dim OWTRs As SAPbobsCOM.Recordset = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim WTR1s As SAPbobsCOM.Recordset = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim WTR12s As SAPbobsCOM.Recordset = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                Dim sbobob As SAPbobsCOM.SBObob = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

                addinfo("Vérification de l'existence du transfert lié au document : " & DocType.TypeLong & " n° " & DocEntry)
                OWTRs.DoQuery("SELECT 1 FROM OWTR where ""U_SYMETIX_GTS_BEntry""='" & SqlEscape(DocEntry) & "' and ""U_SYMETIX_GTS_BType""='" & SqlEscape(DocType.ObjType) & "'")

                If (Not OWTRs.EoF) Then
                    addinfo("Le document " & DocType.TypeLong & " n° " & DocEntry & " à déja un transfert de stock associé")
                    LastErrorString = "Le document " & DocType.TypeLong & " n° " & DocEntry & " à déja un transfert de stock associé"
                    Exit Sub
                End If

                Dim oTransfert As SAPbobsCOM.StockTransfer = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)

                ' Each header row becomes its own transfer. With no rows nothing can be built, and
                ' the exception goes to the Catch, which writes the log and the error.
                OWTRs.DoQuery("SELECT * FROM ""SYMETIX_GenTS_fnENTETE""('" & SqlEscape(DocType.ObjType) & "','" & SqlEscape(DocEntry) & "')")
                If OWTRs.EoF Then
                    Throw New Exception("Impossible de générer le transfert de stock. Aucune donnée trouvée en entête")
                End If

                ' The transaction starts after the header read, so every transfer for this
                ' document commits or rolls back together.
                SBOTools.StartTransaction("")

                While Not OWTRs.EoF

                    Dim success As Boolean = queryToObject(oTransfert, "StockTransfer", OWTRs, sbobob)
                    ' FromWarehouse is read back from the object after mapping, so the line query,
                    ' the bin query and the stock check all use this header row's warehouse.
                    Dim strDepot As String = oTransfert.FromWarehouse

                    WTR1s.DoQuery("SELECT * FROM ""SYMETIX_GenTS_fnLIGNES""('" & SqlEscape(DocType.ObjType) & "','" & SqlEscape(DocEntry) & "','" & Objets.StrClean(strDepot, False) & "')")

                    If (WTR1s.EoF) Then
                        Throw New Exception("Impossible de générer le transfert de stock. Aucune ligne trouvée")
                    End If

                    ' This 1-based counter is passed to the bin function as @LineNum.
                    Dim cptlines As Integer = 0
                    While Not WTR1s.EoF
                        cptlines += 1
                        ' Mapping failures are combined into success rather than thrown here, so
                        ' every line is logged before the check after the loop raises one error.
                        success = success And queryToObject(oTransfert.Lines, "StockTransfer_Lines", WTR1s, sbobob)

                        ' Bin rows for the line just mapped are written into that line's
                        ' BinAllocations collection.
                        WTR12s.DoQuery("SELECT * from [SYMETIX_GenTS_fnLIGNES_BIN]('" & SqlEscape(DocType.ObjType) & "', '" & SqlEscape(DocEntry) & "','" & Objets.StrClean(strDepot, False) & "' , " & cptlines.ToString & ") ")
                        While Not WTR12s.EoF

                            success = success And queryToObject(oTransfert.Lines.BinAllocations, "StockTransferLinesBinAllocations", WTR12s, sbobob)

                            WTR12s.MoveNext()

                            ' DI API collections start with one current row, so a new row is added
                            ' only when another record follows; otherwise an empty row would be
                            ' left at the end.
                            If Not WTR12s.EoF Then
                                oTransfert.Lines.BinAllocations.Add()
                            End If

                        End While

                        WTR1s.MoveNext()

                        If Not WTR1s.EoF Then
                            oTransfert.Lines.Add()
                        End If

                    End While

                    If Not success Then Throw New Exception("Echec lors de la génération du transfert de stock.")

                    ' Totals quantity per item across all lines of this transfer. Two PAL004 lines
                    ' of 3 and 4 need 7 on hand.
                    Dim ListArticlesPieces As New Dictionary(Of String, Double)

                    For i As Integer = 0 To oTransfert.Lines.Count - 1
                        oTransfert.Lines.SetCurrentLine(i)
                        If ListArticlesPieces.ContainsKey(oTransfert.Lines.ItemCode) Then
                            ListArticlesPieces(oTransfert.Lines.ItemCode) += oTransfert.Lines.Quantity
                        Else
                            ListArticlesPieces.Add(oTransfert.Lines.ItemCode, oTransfert.Lines.Quantity)
                        End If
                    Next


                    For Each ItemCode As String In ListArticlesPieces.Keys

                        ' Each item must exist in OITM; otherwise the whole document fails.
                        If SBOTools.GetSelect("SELECT 1 FROM OITM Where ""ItemCode""='" & Objets.StrClean(ItemCode, False) & "'") = "1" Then
                            ' WTR1s is reused because its line rows are no longer needed. OnHand
                            ' is read for the source warehouse only.
                            WTR1s.DoQuery("Select ""OnHand"" from OITW where ""ItemCode""='" & Objets.StrClean(ItemCode, False) &
                             "' and ""WhsCode""='" & Objets.StrClean(strDepot, False) & "'")

                            ' A missing OITW row counts as no stock. OrElse keeps the comparison
                            ' from reading a field when there is no row.
                            If WTR1s.EoF OrElse WTR1s.Fields.Item(0).Value < ListArticlesPieces(ItemCode) Then
                                Throw New Exception("Controles : Stock insuffisant pour l'article '" & ItemCode &
                                                     "' dans le magasin cédant '" & strDepot &
                                                     "' (Dispo : " & WTR1s.Fields.Item(0).Value.ToString & " , Besoin : " & ListArticlesPieces(ItemCode).ToString & ")")
                            End If
                        Else
                            Throw New Exception("Controles : article '" & ItemCode & "' inexistant")
                        End If
                    Next

                    ' These tags are what the duplicate check at the top looks for on a later run.
                    oTransfert.UserFields.Fields.Item("U_SYMETIX_GTS_BEntry").Value = DocEntry
                    oTransfert.UserFields.Fields.Item("U_SYMETIX_GTS_BType").Value = DocType.ObjType
                    addinfo("Ajout du document dans SAP")

                    ' A failed Add throws, and the Catch rolls back any transfers already added
                    ' for this document.
                    If oTransfert.Add() <> 0 Then
                        Throw New Exception("Echec lors de l'ajout du transfert de stock : " & oComp.GetLastErrorDescription())
                    End If

                    OWTRs.MoveNext()
                    ' A fresh object for the next header row, so lines and allocations do not
                    ' carry over.
                    oTransfert = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)
                End While


                ' Reached only after every header row has been added.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                addinfo("Ajout du document dans SAP : Transfert de stock (DocEntry n°" & oComp.GetNewObjectKey().ToString() & ") créer")

                ' Set only on success; on failure the Catch clears File instead.
                Me(0) = tmpfilename
            End Using

        Catch ex As Exception
            ' Only rolls back when a transaction was opened; the duplicate and header checks run
            ' before one exists.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If

            addinfo(ex.Message & ex.StackTrace)
            ' The user message points to the log file, where each step and the stack trace were
            ' written.
            LastErrorString = ex.Message + vbNewLine + "Consulter le fichier " + Dir + "\" + tmpfilename
            File.Clear()
        End Try


    End Sub

    ''' <summary>
    ''' Doubles single quotes for SQL literals and turns Nothing into an empty string; for example,
    ''' a'b becomes a''b.
    ''' </summary>
    Private Function SqlEscape(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    Private Sub addinfo(str As String)
        ' Appends one timestamped line, so the log file grows with each call.
        Objets.FileWrite(Dir & "\" & tmpfilename, Format(Now, "yyyy-MM-dd HH:mm:ss") & " : " & str & vbNewLine, True, False, Nothing)
    End Sub


    Private Function queryToObject(ByRef pObj As Object, ByVal pTypeObjSBO As String, ByRef ptb As SAPbobsCOM.Recordset, ByVal pSbobob As SAPbobsCOM.SBObob) As Boolean
        ' ceci est une boite noire permettant à partir d'un recordset passé en param
        ' d'affecter à un objet DI API ses valeurs sous condition de cohérence pertinente entre le nom du champ du recordset et la propriéte de l'objet DI API correspondant

        'Retour de la fonction : tout va bien (true) ou nom (false)


        Dim pRetour As Boolean = True

        'Exemple : pObj = oTransfert , pTypeObjSBO = StockTransfer, ptb = WTR1s, pSbobob = sbobob

        Dim ProjectClass As Type
        Dim ProjectClassInterface As Type
        'Récupération du type de l'objet COM
        ProjectClass = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)
        ProjectClassInterface = ProjectClass.GetInterface("I" & pTypeObjSBO)

        ' Each recordset column is handled on its own; a failure sets the result to False and
        ' moves to the next column.
        For i As Integer = 0 To ptb.Fields.Count - 1

            Dim strprop As String = ptb.Fields.Item(i).Name

            Dim oProp As System.Reflection.PropertyInfo, oUF As SAPbobsCOM.Field
            ' Null columns are skipped, so the object keeps its default for that property.
            If Not ptb.Fields.Item(i).IsNull = SAPbobsCOM.BoYesNoEnum.tYES Then
                Dim objValue As Object = ptb.Fields.Item(i).Value
                ' Columns prefixed U_ go to user fields; every other column must name a property
                ' of the interface.
                If Not strprop.StartsWith("U_") Then
                    Try
                        addinfo("Récupération de la propriété " & strprop & ".")
                        ' GetProperty matches case-sensitively by default, which is why the SQL
                        ' functions warn that field-name case matters; a missing name returns
                        ' Nothing and is handled just below.
                        oProp = ProjectClassInterface.GetProperty(strprop)
                    Catch ex As Exception
                        addinfo("Récupération de la propriété " & strprop & " : Echec : " & ex.Message & ex.StackTrace)
                        pRetour = False
                        Continue For
                    End Try
                    If oProp Is Nothing Then
                        addinfo("Récupération de la propriété " & strprop & " : Echec : propriété introuvable")
                        pRetour = False
                        Continue For
                    End If

                    'si la valeur traité est une enum associée comme une valid value c'est ici que l'on traduit si besoin la valeur traitée V (selon élaboration XML toujours en anglais)
                    'à la valeur dans la locale de notre base en valeur technique 
                    If oProp.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not TypeOf (objValue) Is Integer Then
                        Try
                            addinfo("Traduction de la valeur " & objValue.ToString & " en type " & oProp.PropertyType.ToString.Replace("SAPbobsCOM.", ""))
                            objValue = pSbobob.ConvertValidValueToEnumValue(oProp.PropertyType.ToString.Replace("SAPbobsCOM.", ""),
                                                                            CStr(objValue.ToUpper.Trim))
                        Catch ex As Exception
                            addinfo("Impossible de traduire la valeur " & objValue.ToString & " en type " & oProp.PropertyType.ToString.Replace("SAPbobsCOM.", ""))
                            pRetour = False
                            Continue For
                        End Try
                    End If
                    Try
                        addinfo("Inscription de la valeur " & objValue.ToString & " dans le champ " & oProp.Name)
                        ' Double and Boolean are converted explicitly because the recordset can
                        ' return another numeric type for computed columns such as a SUM; other
                        ' types are set as they are.
                        Select Case oProp.PropertyType.ToString
                            Case "System.Double"

                                oProp.SetValue(pObj, CType(objValue, Double), Nothing)

                            Case "System.Boolean"

                                oProp.SetValue(pObj, CType(objValue, Boolean), Nothing)

                            Case Else

                                oProp.SetValue(pObj, objValue, Nothing)

                        End Select
                    Catch ex As Exception
                        pRetour = False
                        addinfo("Inscription de la valeur " & objValue.ToString & " dans le champ " & oProp.Name & " : Echec : " & ex.Message & ex.StackTrace)
                    End Try
                Else

                    Try
                        addinfo("Récupération de la ZU " & strprop & ".")
                        ' pObj is typed as Object, so UserFields is resolved at run time; an
                        ' object without user fields fails here and is logged.
                        oUF = pObj.UserFields.Fields.Item(strprop)
                    Catch ex As Exception
                        addinfo("Récupération de la ZU " & strprop & " : Echec : " & ex.Message & ex.StackTrace)
                        pRetour = False
                        Continue For
                    End Try
                    Try
                        addinfo("Inscription de la valeur " & objValue.ToString & " dans le champ " & oUF.Name)
                        oUF.Value = objValue
                    Catch ex As Exception
                        pRetour = False
                        addinfo("Inscription de la valeur " & objValue.ToString & " dans le champ " & oUF.Name & " : Echec : " & ex.Message & ex.StackTrace)
                    End Try
                End If
            Else
                ' Nulls are only logged and do not affect the return value.
                addinfo("Valeure nulle détecté pour le champ " & strprop.ToString & ".")
            End If

        Next
        ' True only when every non-null column was found and written.
        Return pRetour

    End Function

End Class
