' Imports LOGWIN Excel files into SAP Business One, producing one sales or returns document per
' file; export is not supported. CheckInstall creates the OPT1_LOGWIN_FILES user table, which
' links each file name to a type, a customer and a discount. It also adds a file-price field on
' invoice lines and registers a formatted search that checks imported documents. Extract makes a
' Tmp_ copy of the file, and every file-name lookup strips that prefix to find the table row.
' CreateDocument loads column mappings from Format_Logwin.ini into shared dictionaries once, reads
' the sheet, fills the document lines and adds the document.
Imports SAPbobsCOM
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib
Imports Microsoft.VisualBasic

Public Class Format_Logwin
    Inherits clsFileFormatType



    ''' <summary>
    ''' Declares the format as import-only, with one document per file and no master data.
    ''' </summary>
    Sub New()
        FormatID = "LOGWIN"
        FormatName = "Import LOGWIN"
        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
        updateCloturedDocs = False
    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Each table or field is created only when missing, so calling this again on an installed
    ''' company changes nothing but the formatted search.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        Dim oUdtTable As SAPbobsCOM.UserTablesMD
        Dim oUdf As SAPbobsCOM.UserFieldsMD
        MyBase.CheckInstall(oCompany)
        SBOTools.SBOcomp = oCompany
        SBOTools.InitLogTable()
        SBOTools.LoadSettings("")

        If Not SBOTools.UDTExists("OPT1_LOGWIN_FILES") Then
            oUdtTable = oCompany.GetBusinessObject(BoObjectTypes.oUserTables)
            oUdtTable.TableName = "OPT1_LOGWIN_FILES"
            oUdtTable.TableDescription = "B1-EDI : Def. Fic. LOGWIN"
            oUdtTable.TableType = BoUTBTableType.bott_NoObject

            ' When Add fails, the COM object is released before throwing, so the exception carries
            ' the company's last error text.
            If oUdtTable.Add() <> 0 Then modFileFormatTools.ReleaseComObject(oUdtTable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            modFileFormatTools.ReleaseComObject(oUdtTable)
        End If
        If Not SBOTools.UDFExists("OPT1_LOGWIN_FILES", "FileName") Then
            oUdf = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUdf.TableName = "OPT1_LOGWIN_FILES"
            oUdf.Name = "FileName"
            oUdf.Description = "Nom du fichier"
            oUdf.Type = BoFieldTypes.db_Alpha
            oUdf.Size = 250
            If oUdf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            modFileFormatTools.ReleaseComObject(oUdf)
        End If
        If Not SBOTools.UDFExists("OPT1_LOGWIN_FILES", "Type") Then
            oUdf = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUdf.TableName = "OPT1_LOGWIN_FILES"
            oUdf.Name = "Type"
            oUdf.Description = "Type"
            oUdf.Type = BoFieldTypes.db_Alpha
            oUdf.Size = 2
            ' AC (returns) and FC (sales) are the only values GetDocType can read back.
            ' ValidValues.Add commits AC and opens a new entry, and FC is kept when the field
            ' itself is added.
            oUdf.ValidValues.Value = "AC"
            oUdf.ValidValues.Description = "Retours"
            oUdf.ValidValues.Add()
            oUdf.ValidValues.Value = "FC"
            oUdf.ValidValues.Description = "Ventes"
            oUdf.Mandatory = BoYesNoEnum.tYES
            oUdf.DefaultValue = "FC"
            If oUdf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            modFileFormatTools.ReleaseComObject(oUdf)
        End If
        If Not SBOTools.UDFExists("OPT1_LOGWIN_FILES", "CardCode") Then
            oUdf = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUdf.TableName = "OPT1_LOGWIN_FILES"
            oUdf.Name = "CardCode"
            oUdf.Description = "Code client"
            oUdf.Type = BoFieldTypes.db_Alpha
            oUdf.Size = 250
            If oUdf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            modFileFormatTools.ReleaseComObject(oUdf)
        End If
        If Not SBOTools.UDFExists("OPT1_LOGWIN_FILES", "Discount") Then
            oUdf = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUdf.TableName = "OPT1_LOGWIN_FILES"
            oUdf.Name = "Discount"
            oUdf.Description = "Remise"
            oUdf.Type = BoFieldTypes.db_Float
            oUdf.SubType = BoFldSubTypes.st_Percentage
            If oUdf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            modFileFormatTools.ReleaseComObject(oUdf)
        End If
        ' The file's unit price goes into this field rather than into the line price, so the
        ' formatted search below can compare the two.
        If Not SBOTools.UDFExists("INV1", "OPT1_LOG_PRICE") Then
            oUdf = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUdf.TableName = "INV1"
            oUdf.Name = "OPT1_LOG_PRICE"
            oUdf.Description = "Logwin : Prix"
            oUdf.Type = BoFieldTypes.db_Float
            oUdf.SubType = BoFldSubTypes.st_Price
            If oUdf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            modFileFormatTools.ReleaseComObject(oUdf)
        End If
        ' Lists lines of open invoice (13) and credit note (14) drafts stamped 'Importé par
        ' B1-EDI', optionally filtered by date [%0] and DocEntry [%1]. It keeps only rows whose
        ' price differs from the file price, or whose stock would go negative. The subquery totals
        ' movements per item and warehouse: invoices subtract, and credit notes with stock
        ' movement add. Example: OnHand 5 plus invoice drafts totalling 8 gives 5 + (-8) = -3,
        ' which is flagged 'Stock insufisant'.
        SBOTools.CheckFormatedSearch("IXVINOR_B1-EDI", "Contrôles des documents LOGWIN", _
"Select CASE When T0.""ObjType"" ='13' then 'Factures' else 'Avoir' end As ""Type"", " & vbCrLf & _
"T0.""DocEntry"" , T0.""VisOrder""+1 as ""Ligne"", T0.""ItemCode"" as ""Article"" , T0.""Dscription"" ""Désignation"",  " & vbCrLf & _
"T0.""Price"" ""Prix SAP"" , T0.""U_OPT1_LOG_PRICE"" ""Prix Fichier"",  " & vbCrLf & _
"Case when T0.""Price"" <> T0.""U_OPT1_LOG_PRICE"" then 'Ecart de prix' else  'OK' end as ""Statut Tarifs"",  " & vbCrLf & _
"Case When T2.""InvntItem""='Y' then 'Oui' else 'Non' end as ""Géré en stock"", " & vbCrLf & _
"CASE When T0.""ObjType"" ='14' and T0.""NoInvtryMv""='Y'  then 'Oui' else 'Non' end as ""Sans mouvement de stock"", " & vbCrLf & _
"T0.""Quantity"" as ""Quantité"", " & vbCrLf & _
"coalesce(T1.""OnHand"",0) ""Stock Magasin"" , V.""Quantity"" ""Somme des mouvement"",  " & vbCrLf & _
"Case when T2.""InvntItem"" ='Y' and coalesce(T1.""OnHand"",0) +V.""Quantity"" < 0 then 'Stock insufisant' else 'OK' end as ""Statut stock"" " & vbCrLf & _
" from DRF1 T0 " & vbCrLf & _
" INNER JOIN ODRF T3 on T0.""DocEntry"" = T3.""DocEntry""  " & vbCrLf & _
" Inner JOIN OITM T2 on T2.""ItemCode"" = T0.""ItemCode""  " & vbCrLf & _
" inner JOIN OITW T1 on T0.""ItemCode"" = T1.""ItemCode"" and T0.""WhsCode"" = T1.""WhsCode"" " & vbCrLf & _
" LEFT JOIN (SELECT ""ItemCode"", ""WhsCode"", Sum(case when T0.""ObjType"" = 13 then -""Quantity"" when T0.""ObjType"" = 14 and ""NoInvtryMv"" ='N' then ""Quantity"" else 0 end ) as ""Quantity"" " & vbCrLf & _
vbTab & "FROM DRF1 T0 " & vbCrLf & _
vbTab & "INNER JOIN ODRF T1 on T0.""DocEntry"" = T1.""DocEntry""  " & vbCrLf & _
vbTab & "Where  T0.""ObjType"" in (13,14) and T1.""U_IXVINOR_B1E_STEXP"" ='Importé par B1-EDI' and T1.""DocStatus"" ='O' " & vbCrLf & _
"                and (T0.""DocDate"" = [%0] or [%0]<'19800101' or '[%0]' = '' ) and (T0.""DocEntry""=[%1] or [%1]=0 or '[%1]' ='') " & vbCrLf & _
vbTab & "Group by ""ItemCode"", ""WhsCode"")V on T0.""ItemCode"" = V.""ItemCode""  And T0.""WhsCode""= V.""WhsCode"" " & vbCrLf & _
"where T0.""ObjType"" in (13,14) and T3.""U_IXVINOR_B1E_STEXP"" ='Importé par B1-EDI' and T3.""DocStatus"" ='O' " & vbCrLf & _
"and (T0.""DocDate"" = [%0] or [%0]<'19800101' or '[%0]' = '' ) and (T0.""DocEntry""=[%1] or [%1]=0 or '[%1]' ='') " & vbCrLf & _
"and ( (T2.""InvntItem"" ='Y' and coalesce(T1.""OnHand"",0) +V.""Quantity"" < 0 ) or  T0.""Price"" <> T0.""U_OPT1_LOG_PRICE"" ) ", Nothing, Nothing, "-1", Nothing, False)

    End Sub
    ''' <summary>
    ''' One file always yields exactly one document.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
    ''' <summary>
    ''' Any previous Tmp_ copy is deleted first because File.Copy without overwrite fails when the
    ''' target exists. The original file stays untouched.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As Encoding = Nothing)
        Dim t As String = DirDest & "Tmp_" & Me(0)
        If IO.File.Exists(t) Then IO.File.Delete(t)
        IO.File.Copy(DirDest & Me(0), t)
    End Sub

    ''' <summary>
    ''' Only reached if something tries to export, which isExportable rules out.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Throw New ExceptionSysteme("L'export de document n'est pas géré pour ce format")
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    ''' <summary>
    ''' No base document is linked, so the base line, number, quantity, item and line count
    ''' overrides all return empty or zero values.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return 0
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return ""
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

    ''' <summary>
    ''' The result depends only on the current file name, not on i. The Tmp_ prefix is removed and
    ''' the comparison ignores case, so "Tmp_Stock.xlsx" matches a row for "STOCK.XLSX". A file with
    ''' no row in the table stops the import.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef ocomp As SAPbobsCOM.Company) As String
        Using oDi As New SBOTools.DI.BusinessObjectManager(ocomp)
            Dim oRset As Recordset = oDi.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRset.DoQuery("Select ""U_Type"" from ""@OPT1_LOGWIN_FILES"" where UPPER(""U_FileName"")=Upper('" & StrClean(Me(0).Replace("Tmp_", ""), False) & "')")
            If oRset.EoF Then Throw New Exception("Définition du fichier " & StrClean(Me(0).Replace("Tmp_", ""), False) & " introuvable.")
            GetDocType = oRset.Fields.Item(0).Value.ToString
        End Using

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
        Return 0
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Shared across instances and filled lazily by InitMapps. The Catch below sets both back to
    ''' Nothing so a failed load is retried on the next call.
    ''' </summary>
    Private Shared MappVentes As Dictionary(Of String, String)
    Private Shared MappRetours As Dictionary(Of String, String)
    ''' <summary>
    ''' A line starting with "--" switches the target dictionary: "--VENTES" (any case) selects
    ''' MappVentes, and every other header selects MappRetours. Other lines are key=value pairs,
    ''' stored uppercased and trimmed. For example, "Quantity = Qte" becomes QUANTITY → QTE. A
    ''' header must come before any pair, and a repeated key within one section makes Add throw.
    ''' </summary>
    Private Shared Sub InitMapps()
        Dim currDic As Dictionary(Of String, String)
        Dim s As New IO.StreamReader(My.Application.Info.DirectoryPath() & "\Format_Logwin.ini", System.Text.Encoding.UTF8)
        Dim l As String
        Try
            l = s.ReadLine
            MappVentes = New Dictionary(Of String, String)
            MappRetours = New Dictionary(Of String, String)
            While l IsNot Nothing
                If l.StartsWith("--") Then
                    currDic = IIf(l.Replace("--", "").ToUpper = "VENTES", MappVentes, MappRetours)
                Else
                    Dim t() As String = l.Split("=")
                    currDic.Add(t(0).ToUpper.Trim, t(1).ToUpper.Trim)
                End If
                l = s.ReadLine
            End While
        Catch
            MappVentes = Nothing
            MappRetours = Nothing
            Throw
        Finally
            s.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Fonction permettant de créer un document à partir du fichier.
    ''' </summary>
    ''' <param name="ocomp">Company SBO</param>
    ''' <param name="oDoc">Document à mettre à jour</param>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtract As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType

        Dim oLine As Document_Lines
        Dim l As Integer
        Dim curLine As Dictionary(Of String, Object)
        Dim disc As Double
        Dim oRset As Recordset

        ' Both mappings must be loaded before CurrDic is chosen, so the ini file is read on the
        ' first import only.
        If MappRetours Is Nothing OrElse MappVentes Is Nothing Then InitMapps()
        ' Only .xls or .xlsx names are accepted, in any case; XLS_Read fills XLS_fileLines, where
        ' each row maps column names to cell values.
        If Me(0).ToLower.EndsWith("xls") OrElse Me(0).ToLower.EndsWith("xlsx") Then
            XLS_Read(0)
        Else
            Throw New ExceptionPrestataire("Le fichier d'import n'est pas au format Excel")
        End If
        Dim DocType As String = GetDocType(0, ocomp)
        Dim CurrDic As Dictionary(Of String, String)

        ' Any type other than FC uses the returns mapping.
        If DocType = "FC" Then CurrDic = MappVentes Else CurrDic = MappRetours

        disc = 0
        oRset = ocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' The customer must both exist in OCRD and be the one set on the file's table row;
        ' otherwise the import stops. The row's discount applies to every line.
        oRset.DoQuery("Select ""CardCode"", ""U_Discount"" from OCRD T0 INNER JOIN ""@OPT1_LOGWIN_FILES"" T1 on T0.""CardCode"" = T1.""U_CardCode"" Where Upper(T1.""U_FileName"")=Upper('" & StrClean(Me(0).Replace("Tmp_", ""), False) & "')")
        If Not oRset.EoF Then
            oDoc.CardCode = oRset.Fields.Item(0).Value
            disc = oRset.Fields.Item(1).Value
        Else
            Throw New ExceptionSBO("Le partenaire définis n'est pas valide pour le fichier " & Me(0).Replace("Tmp_", ""))
        End If
        oDoc.UserFields.Fields.Item("U_" & LA_ZU_ETATEXPORT).Value = "Importé par B1-EDI"

        oLine = oDoc.Lines
        ' Column checks run on the first row only. A mapping key missing from the ini makes the
        ' CurrDic lookup itself throw. With no rows, the loop is skipped and the document is added
        ' without filled lines.
        For l = 0 To XLS_fileLines.Count - 1 Step 1
            curLine = XLS_fileLines(l)
            If l = 0 Then
                'Vérifications colones.
                'Vérification: il doit y avoir une colonnes ARTICLE et une colonne QUANTITE
                If Not curLine.ContainsKey(CurrDic("ITEMCODE")) Then
                    Throw New ExceptionPrestataire("Colonne Article Introuvable")
                End If
                If Not (curLine.ContainsKey(CurrDic("QUANTITY"))) Then
                    Throw New ExceptionPrestataire("Colonne Quantité Introuvable")
                End If
                If Not (curLine.ContainsKey(CurrDic("UNITPRICE"))) Then
                    Throw New ExceptionPrestataire("Colonne prix Introuvable")
                End If
                ' Invoices need a discount column and returns need a stock-impact column; this
                ' repeats the same file-type lookup as above.
                If GetDocType(0, ocomp) = "FC" Then
                    If Not (curLine.ContainsKey(CurrDic("DISCOUNT"))) Then
                        Throw New ExceptionPrestataire("Colonne remise Introuvable")
                    End If
                Else
                    If Not (curLine.ContainsKey(CurrDic("ISSTOCK"))) Then
                        Throw New ExceptionPrestataire("Colonne Impact Stock Introuvable")
                    End If
                End If
            End If
            oLine.ItemCode = curLine(CurrDic("ITEMCODE")).ToString
            ' An item that does not exist or is not marked as sold returns something other than
            ' "Y" and stops the whole document.
            If SBOTools.GetSelect("Select ""SellItem"" from OITM where ""ItemCode"" = '" & StrClean(oLine.ItemCode, False) & "'") <> "Y" Then
                Throw New ExceptionSBO("Article '" & oLine.ItemCode & "' inexistant ou non vendu.")
            End If
            oLine.Quantity = xVal(curLine(CurrDic("QUANTITY")).ToString)
            oLine.UserFields.Fields.Item("U_OPT1_LOG_PRICE").Value = xVal(curLine(CurrDic("UNITPRICE")).ToString)
            'Selon le type de doc: 
            '- facture : prix et remise
            '- avoir: prix et impact stock
            If DocType = "FC" Then
            Else
                ' "YES" in any case means the return moves stock (WithoutInventoryMovement = No);
                ' any other value, including blank, leaves stock untouched.
                oLine.WithoutInventoryMovement = IIf(curLine(CurrDic("ISSTOCK")).ToString.ToUpper = "YES", BoYesNoEnum.tNO, BoYesNoEnum.tYES)
            End If
            ' A zero discount leaves the line's own discount as SAP sets it.
            If disc <> 0 Then
                oLine.DiscountPercent = disc
            End If
            ' Lines already holds one line, so Add appends the next blank line only between rows;
            ' three rows give two Add calls and no empty trailing line.
            If l < XLS_fileLines.Count - 1 Then oLine.Add()
        Next
        oLine = Nothing
        ' A non-zero result stops the import with the company's last error message.
        If SBOTools.DI.Documents.Add(oDoc, False) <> 0 Then Throw New ExceptionSBO(ocomp.GetLastErrorDescription())
        ' Reloads oDoc from the new key so the caller sees the saved document, including its
        ' DocEntry.
        If oDoc.GetByKey(ocomp.GetNewObjectKey) Then
            Return en_ResultType.Done
        Else
            Throw New ExceptionSysteme("Impossible d'acceder au document qui vient d'être créer : DocEntry = " & ocomp.GetNewObjectKey)
        End If

    End Function
End Class
