Imports IXVINOR_ClassLib
Imports SAPbobsCOM
Imports System.Text
Imports System.Environment
Imports IXVINOR_SBOClass
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.Collections.ObjectModel
Imports IXVINOR_ExcelLibrary



''' <summary>
''' Imports semicolon-separated reception-order files in which each non-blank line is one received
''' unit: an order number, a delivery date, an item code, a supplier catalogue number, a supplier
''' lot, an SSCC and a quantity. OpenFile caches the lines in ColLines, and every reader goes
''' through ReadProperty, so the file is split only when its path changes. DocCount and Extract
''' split a multi-order file into one file per distinct order number, numbered by first appearance.
''' UpdateDoc checks one order's lines against the open lines of the matching purchase order and
''' writes a header, one row per order line and one row per SSCC into three user tables inside a
''' single transaction. CheckSQLInstall must have run first, because UpdateDoc and GetBaseNum call
''' the SQL function and procedure it creates.
''' </summary>
Public Class FormatB1POrdreReception
    Inherits clsFileFormatType
    ''' <summary>
    ''' Non-blank lines of the loaded file, keyed by consecutive 0-based positions (0, 1, 2…);
    ''' filled by OpenFile and read by ReadProperty and Extract.
    ''' </summary>
    Dim ColLines As New Hashtable
    ''' <summary>
    ''' Path whose lines are currently in ColLines; OpenFile compares it with Dir + "\" + Me(0) to
    ''' avoid reloading the same file.
    ''' </summary>
    Dim LoadedFile As String = ""

    Sub New()
        MyBase.New
        Me.isExportable = False
        Me.isMasterDataEnabled = False
        Me.isImportable = True
        Me.isConcatenable = False
        Me.FormatID = "B1P_OR"
        Me.FormatName = "Ordres réception B1-Picking"
        Me.ShowButtonTreatment = False
        Me.updateCloturedDocs = True
    End Sub

    ''' <summary>
    ''' Fails with an error if the B1-Picking reception view is missing; each SQL object is created
    ''' only when absent, so running this again leaves existing or customised versions untouched.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        If Not ADOTools.ViewExists(cn, SBOTools.SBOcomp.CompanyDB, "IXVINOR_vwB1P_ReceptionHA", SBOTools.SBOcomp.DbServerType) Then
            Throw New Exception("Impossible d'installer le flux : vous devez installer et lancer B1-Picking sur la société pour l'initialiser.")
        End If
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_EDIB1P_fnGetBaseInfo", SBOTools.SBOcomp.DbServerType) Then
            ' Returns the purchase order whose DocNum equals the input or ends it, longest DocNum
            ' first; for example, input "CMD1234" matches both 1234 and 234, and the length
            ' ordering returns 1234.
            cn.Execute("CREATE FUNCTION OPT1_EDIB1P_fnGetBaseInfo(@BaseNum nvarchar(20))  " + vbCrLf +
" RETURNS TABLE AS  " + vbCrLf +
" RETURN SELECT TOP 1 '22' as ObjType, DocNum FROM OPOR where Cast(DocNum as nvarchar(20)) = @BaseNum OR @BaseNum Like ('%'+Cast(DocNum as nvarchar(20))) ORDER BY LEN(Cast(DocNum as nvarchar(20))) DESC")
        End If
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_EDIB1P_fnGetItemCode", SBOTools.SBOcomp.DbServerType) Then
            ' Unions three lookups: exact item code, the business partner's catalogue substitute,
            ' then the item's supplier catalogue number. UNION drops duplicate rows, so one item
            ' found twice counts once; UpdateDoc rejects zero or several results.
            cn.Execute("CREATE FUNCTION OPT1_EDIB1P_fnGetItemCode(@SapItemCode nvarchar(100), @SuppCatNum nvarchar(100), @CardCode nvarchar(100))  " + vbCrLf +
" RETURNS TABLE AS  " + vbCrLf +
" RETURN  " + vbCrLf +
"SELECT ItemCode FROM OITM where ItemCode = @SapItemCode  " + vbCrLf +
"UNION  " + vbCrLf +
"SELECT ItemCode FROM OSCN where CardCode = @CardCode  and Substitute = @SuppCatNum  " + vbCrLf +
"UNION  " + vbCrLf +
"SELECT ItemCode FROM OITM where SuppCatNum = @SuppCatNum  " + vbCrLf)
        End If
        If Not ADOTools.ProcedureExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_EDIB1P_spPostActionAndChecks", SBOTools.SBOcomp.DbServerType) Then
            ' The default body returns no rows; UpdateDoc treats any returned row as a failure and
            ' shows its first column as the message, so added checks only need to SELECT an error
            ' text.
            cn.Execute("CREATE PROCEDURE OPT1_EDIB1P_spPostActionAndChecks(@ORNum nvarchar(50))  " + vbCrLf +
" AS  " + vbCrLf +
" BEGIN " + vbCrLf +
" --Personalisation de la création de l'OR" + vbCrLf +
" --Effectuer un certain nombre de controle " + vbCrLf +
" SELECT 'ERR' Where 1 = 2 " + vbCrLf +
" END ")
        End If
    End Sub

    ''' <summary>
    ''' Loads the file if needed, splits the cached line on ";" and returns the field at the enum's
    ''' ordinal; a line with fewer fields raises an index error.
    ''' </summary>
    Private Function ReadProperty(pLineNum As Integer, pProp As enB1P_Prop) As String
        OpenFile()
        ReadProperty = ColLines(pLineNum).ToString.Split(";"c)(pProp)
    End Function

    ''' <summary>
    ''' Field positions in a file line, from 0 (order number) to 6 (quantity).
    ''' </summary>
    Private Enum enB1P_Prop
        Commande
        LivrDate
        SAPItemCode
        SupCatNum
        LotFrs
        SSCC
        Quantity
    End Enum

    ''' <summary>
    ''' Splitting on CR and LF separately turns each CRLF into an empty entry, which the blank test
    ''' then drops; using Count as the key keeps the keys consecutive after skipped lines.
    ''' </summary>
    Protected Overrides Sub OpenFile()
        If LoadedFile <> Dir + "\" + Me(0) Then
            MyBase.OpenFile()
            ColLines.Clear()
            Dim dls = FileString.Split(New Char() {ControlChars.Cr, ControlChars.Lf})
            For i = 0 To dls.Length - 1
                If dls(i).Replace(vbCr, "").Replace(vbLf, "").Trim <> "" Then ColLines.Add(ColLines.Count, dls(i).Replace(vbCr, "").Replace(vbLf, ""))
            Next
            LoadedFile = Dir + "\" + Me(0)
        End If
    End Sub

    ''' <summary>
    ''' Counts distinct values in the first field; the Collection is keyed by the value so repeats
    ''' are skipped, for example orders A, A, B give 2.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        OpenFile()
        Dim Col As New Collection
        Dim cmd As String
        For i = 0 To ColLines.Count - 1
            cmd = ReadProperty(i, enB1P_Prop.Commande)
            If Not Col.Contains(cmd) Then Col.Add(cmd, cmd)
        Next
        DocCount = Col.Count
    End Function

    ''' <summary>
    ''' Numbers the distinct order numbers "0", "1"… by first appearance, the same way DocCount
    ''' counts them, so docNum is a 0-based index. The output is DirDest + file base name + "-" +
    ''' order + ".csv", and DirDest must already end with a separator. For example, rec.txt holding
    ''' orders A then B with docNum 1 gives rec-B.csv.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        OpenFile()
        Dim pHash As New Hashtable
        For i = 0 To ColLines.Count - 1
            Dim key As String = ReadProperty(i, enB1P_Prop.Commande)
            If Not pHash.ContainsValue(key) Then pHash.Add(pHash.Count.ToString, key)
        Next
        ' The first write, with append False, creates or empties the target; the loop below then
        ' appends the matching raw lines in ISO-8859-1.
        FileWrite(DirDest + Me(0).Substring(0, Me(0).LastIndexOf(".")) + "-" + pHash(docNum.ToString) + ".csv", "", False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        Dim codeCommande As String
        For i = 0 To ColLines.Count - 1
            codeCommande = ReadProperty(i, enB1P_Prop.Commande)
            If codeCommande = pHash(docNum.ToString) Then
                FileWrite(DirDest + Me(0).Substring(0, Me(0).LastIndexOf(".")) + "-" + pHash(docNum.ToString) + ".csv", ColLines(i) + vbCrLf, True, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
            End If
        Next
    End Sub

    Public Overrides Function GetDocType(i As Integer, ByRef oComp As Company) As String
        Return "LF"
    End Function

    Public Overrides Function GetTypeBaseNum(ByRef ocomp As Company) As String
        Return "CF"
    End Function

    ''' <summary>
    ''' Resolves the first line's order number through fnGetBaseInfo; if that does not give exactly
    ''' one row, it falls back to the non-cancelled purchase order with the lowest DocEntry.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As Company) As String
        Dim rp As Recordset = ocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        rp.DoQuery("Select ObjType,DocNum from OPT1_EDIB1P_fnGetBaseInfo ('" + StrClean(ReadProperty(0, enB1P_Prop.Commande), False) + "')")
        If Not rp.EoF AndAlso rp.RecordCount = 1 Then
            GetBaseNum = rp.Fields.Item(1).Value.ToString
        Else
            GetBaseNum = SBOTools.GetSelect("SELECT Top 1 DocNum from OPOR where CANCELED = 'N' Order by DocEntry")
        End If
        modFileFormatTools.ReleaseComObject(rp)
    End Function

    ''' <summary>
    ''' Validates every file line against the open purchase-order lines, then writes the reception
    ''' order. Any failure raises an exception, and nothing remains in the user tables after the
    ''' rollback.
    ''' </summary>
    Public Overrides Function UpdateDoc(ocomp As Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        Dim DocObj As Documents = oDocSource
        Dim DocEntry As Integer
        Dim DocObjectCode As Integer
        DocEntry = DocObj.DocEntry
        DocObjectCode = DocObj.DocObjectCode
        OpenFile()
        If DocObj.DocNum.ToString <> StrOnlyNums(ReadProperty(0, enB1P_Prop.Commande), False, False, False) Then
            Throw New ExceptionSBO("Le numéro de commande """ + ReadProperty(0, enB1P_Prop.Commande) + """ est invalide.")
        End If
        Dim oDI As New SBOTools.DI.BusinessObjectManager(ocomp)
        Try
            Dim RsModif As Recordset = oDI.GetBusinessObject(BoObjectTypes.BoRecordset)

            'Controles
            Dim ColItems As New Dictionary(Of String, Dictionary(Of Integer, Double))
            ' ColItems maps each upper-cased item code to LineNum → remaining open quantity, for
            ' the document lines the view lists as open. Removing and re-adding an entry just
            ' updates it.
            Dim LineItems As Dictionary(Of Integer, Double)
            For i = 0 To DocObj.Lines.Count - 1
                DocObj.Lines.SetCurrentLine(i)
                ' Lines missing from the view are left out of ColItems, so file items that match
                ' only such lines are rejected further down.
                RsModif.DoQuery("Select 1 from IXVINOR_vwB1P_ReceptionHA where DocStatus='O' and DocEntry =" + DocEntry.ToString + " and ObjType =" + DocObjectCode.ToString + " and LineNum =" + DocObj.Lines.LineNum.ToString)
                If Not RsModif.EoF Then
                    LineItems = New Dictionary(Of Integer, Double)
                    If ColItems.ContainsKey(DocObj.Lines.ItemCode.ToUpper) Then
                        LineItems = ColItems(DocObj.Lines.ItemCode.ToUpper)
                        ColItems.Remove(DocObj.Lines.ItemCode.ToUpper)
                    End If
                    LineItems.Add(DocObj.Lines.LineNum, DocObj.Lines.RemainingOpenQuantity)
                    ColItems.Add(DocObj.Lines.ItemCode.ToUpper, LineItems)
                End If
            Next

            Dim declaredLines As New Dictionary(Of Integer, Double)
            Dim receipt As New Dictionary(Of Integer, Dictionary(Of String, StrDetailLot))
            Dim distNumbers As New Dictionary(Of String, Collection)
            For i = 0 To ColLines.Count - 1
                RsModif.DoQuery("Select ItemCode from OPT1_EDIB1P_fnGetItemCode ('" + StrClean(ReadProperty(i, enB1P_Prop.SAPItemCode), False) + "','" + StrClean(ReadProperty(i, enB1P_Prop.SupCatNum), False) + "', '" + StrClean(DocObj.CardCode, False) + "')")
                If RsModif.EoF Then Throw New ExceptionSBO("Impossible de trouver l'articles correspondant à l'article du fichier EDI """ + ReadProperty(i, enB1P_Prop.SAPItemCode) + """ ou """ + ReadProperty(i, enB1P_Prop.SupCatNum) + """")
                If RsModif.RecordCount > 1 Then Throw New ExceptionSBO("Plusieurs articles SAP correspondent à l'article du fichier EDI """ + ReadProperty(i, enB1P_Prop.SAPItemCode) + """ ou """ + ReadProperty(i, enB1P_Prop.SupCatNum) + """")

                Dim ItemCode As String = RsModif.Fields.Item(0).Value
                If Not ColItems.ContainsKey(ItemCode.ToUpper) Then Throw New ExceptionSBO("L'article SAP " + ItemCode + " ne peut pas être inclus dans un ordre de réception. Ceci est dû à une commande/ligne cloturé, un article livré différent de la commande ou à l'existence d'un ordre de réception sur la ligne.")
                Dim pLineItems As Dictionary(Of Integer, Double) = ColItems(ItemCode.ToUpper)
                Dim dQty As Double = StrOnlyNums(ReadProperty(i, enB1P_Prop.Quantity), False, False, False)

                Dim pLn As Integer = -1
                For Each Ln In pLineItems.Keys
                    If Not declaredLines.ContainsKey(Ln) Then declaredLines.Add(Ln, 0.0)
                    If pLineItems(Ln) - declaredLines(Ln) > 0 Then
                        pLn = Ln
                        Exit For
                    End If
                Next
                If pLn = -1 Then
                    pLn = pLineItems.Keys.First()
                End If

                ' An SSCC may appear only once per item in the whole file; the error gives the
                ' 1-based file line.
                If Not distNumbers.ContainsKey(ItemCode) Then distNumbers.Add(ItemCode, New Collection)
                If distNumbers(ItemCode).Contains(ReadProperty(i, enB1P_Prop.SSCC)) Then Throw New ExceptionPrestataire("Le numéro SSCC """ + ReadProperty(i, enB1P_Prop.SSCC) + """ n'est pas unique pour l'article """ + ItemCode + """ (Ligne " + (i + 1).ToString + ")")
                distNumbers(ItemCode).Add(ReadProperty(i, enB1P_Prop.SSCC), ReadProperty(i, enB1P_Prop.SSCC))

                declaredLines(pLn) += dQty

                ' Lots are grouped per document line and keyed by SSCC. Because each SSCC is
                ' unique per item, each entry gets the values of a single row, and LotNumber stays
                ' empty.
                If Not receipt.ContainsKey(pLn) Then receipt.Add(pLn, New Dictionary(Of String, StrDetailLot))
                If Not receipt(pLn).ContainsKey(ReadProperty(i, enB1P_Prop.SSCC)) Then receipt(pLn).Add(ReadProperty(i, enB1P_Prop.SSCC), New StrDetailLot)
                With receipt(pLn)(ReadProperty(i, enB1P_Prop.SSCC))
                    .Distnumber = ReadProperty(i, enB1P_Prop.SSCC)
                    .Mnfserial = ReadProperty(i, enB1P_Prop.LotFrs)
                    .WaitQty += dQty
                End With
            Next

            Try
                SBOTools.StartTransaction("")
                ' declaredLines is empty only when the file has no lines; then nothing is written
                ' and the function returns the default en_ResultType value.
                If declaredLines.Count > 0 Then
                    Dim Code As String
                    Dim compteLigneOR As Integer
                    Dim compteLigneLot As Integer

                    ' Each key is the largest numeric Code plus one. The "0" prefix makes an empty
                    ' result count as 0, so the first header is 00000001; the header Code is
                    ' padded to 8 digits.
                    Code = (CInt("0" + SBOTools.GetSelect("SELECT MAX(CAST(Code as integer)) from [@IXVINOR_B1P_OREC] where  isnumeric(code)=1")) + 1).ToString.PadLeft(8, "0"c)
                    compteLigneOR = CInt("0" + SBOTools.GetSelect("SELECT MAX(CAST(Code as integer)) from [@IXVINOR_B1P_REC1] where  isnumeric(code)=1")) + 1
                    compteLigneLot = CInt("0" + SBOTools.GetSelect("SELECT MAX(CAST(Code as integer)) from [@IXVINOR_B1P_REC2] where  isnumeric(code)=1")) + 1

                    RsModif.DoQuery("Insert into [@IXVINOR_B1P_OREC] (Code, Name, U_CardCode, U_ID, U_Date) values ('" + Code + "','" + Code + "','" + StrClean(DocObj.CardCode, False) + "', '" + StrClean(ReadProperty(0, enB1P_Prop.Commande), False) + "', '" + StrClean(ReadProperty(0, enB1P_Prop.LivrDate), False) + "')")
                    For Each Ln As Integer In declaredLines.Keys
                        ' One REC1 row per document line, holding the summed declared quantity.
                        ' Each REC2 row points to the padded REC1 code written just before it, and
                        ' both counters advance once per row.
                        RsModif.DoQuery("Insert into [@IXVINOR_B1P_REC1] (Code, Name, U_OR, U_BaseType, U_BaseEntry, U_BaseLine, U_QteAttendue) values ('" + compteLigneOR.ToString.PadLeft(8, "0"c) + "','" + compteLigneOR.ToString.PadLeft(8, "0"c) + "','" + Code + "','" + DocObjectCode.ToString + "','" + DocEntry.ToString + "','" + Ln.ToString + "'," + Double2SQL(declaredLines(Ln)) + ")")
                        For Each DetailLot As StrDetailLot In receipt(Ln).Values
                            RsModif.DoQuery("Insert INTO [@IXVINOR_B1P_REC2] (Code,Name,U_Ligne_OR,U_DistNumber , U_MnfSerial , U_LotNumber , U_QteAttendue ) Values ('" + compteLigneLot.ToString.PadLeft(8, "0"c) + "','" + compteLigneLot.ToString.PadLeft(8, "0"c) + "','" + StrClean(compteLigneOR.ToString.PadLeft(8, "0"c), False) + "','" + StrClean(DetailLot.Distnumber, False) + "' ,'" + StrClean(DetailLot.Mnfserial, False) + "', '" + StrClean(DetailLot.LotNumber, False) + "'," + Double2SQL(DetailLot.WaitQty) + ")")
                            compteLigneLot += 1
                        Next
                        compteLigneOR += 1
                    Next

                    ' The rows just inserted are read back through the view by their new number,
                    ' and a spread over several warehouses aborts through the rollback below.
                    RsModif.DoQuery("SELECT DISTINCT WhsCode from IXVINOR_vwB1P_ReceptionHA where OR_Num ='" + StrClean(Code, False) + "'")
                    If Not RsModif.EoF AndAlso RsModif.RecordCount > 1 Then Throw New ExceptionSBO("Impossible de générer un ordre de réception sur plusieurs magasins")

                    'Checks applicatifs (à personnaliser)
                    RsModif.DoQuery("EXEC OPT1_EDIB1P_spPostActionAndChecks '" + Code + "' ")
                    If Not RsModif.EoF Then Throw New ExceptionSBO(RsModif.Fields.Item(0).Value)

                    SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                    Return en_ResultType.Done
                End If
            Catch ex As Exception
                ' Rolls back only if the transaction is still open, then rethrows the original
                ' exception.
                If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw
            End Try
        Finally
            ' Runs on every exit, including validation errors raised before the transaction
            ' starts.
            oDI.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This member and the per-line, generation and master-data members below always throw, because
    ''' this format is handled only through UpdateDoc and Extract.
    ''' </summary>
    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Throw New Exception("La fonction GetBaseQuantity n'est pas implémenté pour ce format")
    End Function

    Public Overrides Sub GenereDoc(ByRef oComp As Company, DocType As clsDocTypeDefinition, DocEntry As String)
        Throw New Exception("La fonction GenereDoc n'est pas implémenté pour ce format")
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New Exception("La fonction GenereMasterData n'est pas implémenté pour ce format")
    End Sub

    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Throw New Exception("La fonction GetBasedLineNum n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Throw New Exception("La fonction GetItemCode n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Throw New Exception("La fonction GetLinesCount n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Throw New Exception("La fonction GetQuantity n'est pas implémenté pour ce format")
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New Exception("La fonction ImportMasterData n'est pas implémenté pour ce format")
    End Sub

    ''' <summary>
    ''' One SSCC on a reception-order line: SSCC, supplier lot and expected quantity. LotNumber is
    ''' never assigned in this class, so it is written empty.
    ''' </summary>
    Private Class StrDetailLot
        Public Distnumber As String = ""
        Public Mnfserial As String = ""
        Public LotNumber As String = ""
        Public WaitQty As Double = 0
    End Class

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

End Class
