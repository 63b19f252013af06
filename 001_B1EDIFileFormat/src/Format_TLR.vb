' Exchanges documents and item data with a warehouse system through XML files for SAP Business
' One. On export, GenereDoc validates a sales order, purchase order or transfer request and has
' GenereXML write files from the views that CheckSQLInstall creates, and GenereMasterData writes
' only items whose tracked fields differ from the values kept in @OPT1_TLR_ITMDATA. On import,
' OpenFile loads the received file into Imp_XmlDoc and ColsOfDoc. The Get* readers and
' TransformeDoc then build a document from its base document and add it in a transaction, and
' ImportMasterData records reported stock. MandatoryFields is read once from Format_TLR.ini and
' shared.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

''' <summary>
''' The received file is always the first entry, Me(0), and its name prefix (REC, CDE, STK) decides
''' how it is read. OpenFile reloads it, and several readers call OpenFile again, so each of those
''' calls sees the file as it is on disk.
''' </summary>
Public Class Format_TLR
    Inherits clsFileFormatType

    ''' <summary>
    ''' GetCoefTolerance reads the tolerance percentage from the first row of this table.
    ''' </summary>
    Const ParamsTableTLR = "@OPT1_B1E_TLR_PARAMS"

    ''' <summary>
    ''' OpenFile loads the received file here. GetLinesCount, GetBasedLineNum, GetQuantity and
    ''' GetTrackingNo read it without reloading, so OpenFile must have run before them.
    ''' </summary>
    Dim Imp_XmlDoc As New XmlDocument
    ''' <summary>
    ''' Holds the distinct document numbers of the received file, keyed by their position as a
    ''' string ("0", "1", …) in the order they first appear. DocCount counts them and Extract walks
    ''' those keys.
    ''' </summary>
    Private ColsOfDoc As New Hashtable

    ''' <summary>
    ''' Maps each ini section name (upper case) to its column names, and each column name to the
    ''' label used in error messages. GenereXML looks it up by its pType and GenereMasterData by
    ''' ARTICLE. It is shared by every instance and filled only once.
    ''' </summary>
    Private Shared MandatoryFields As New Dictionary(Of String, Dictionary(Of String, String))

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Declares the format's identity and what it supports: both export and import, master data, no
    ''' concatenated files, and no updates to closed documents.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        FormatID = "TLR"
        FormatName = "Echanges TLR"
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = True
        updateCloturedDocs = False
    End Sub


    ''' <summary>
    ''' Installs the user fields and tables, an index and a formatted search. It also assigns
    ''' SBOTools.SBOcomp, whose CompanyDB CheckSQLInstall reads, so this has to run first.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        SBOTools.SBOcomp = oCompany
        ' Format_UPS's install runs as well. This class reads U_OPT1_UPS_ fields in the order
        ' header view and in flushToDoc.
        Dim UPSIn As New Format_UPS : UPSIn.CheckInstall(oCompany)

        'Création des zones de fichier
        Try
            ' The definitions come from Format_TLR.o1umd next to the executable. Any failure is
            ' rethrown as ExceptionSysteme with the original message appended.
            SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_TLR.o1umd", True, True, True, True, Nothing, Nothing)
        Catch ex As Exception
            Throw New ExceptionSysteme("Erreur lors de la création des ZU/TU via le fichier o1umd avec le message suivant : " & ex.Message)
        End Try

        'Creation indexs
        If Not SBOTools.IndexExists("@OPT1_TLR_ITMDATA", "IB1E_ID") Then
            ' Creates the index on the per-item reference table that GenereMasterData deletes from
            ' and inserts into by item and field name. It is created only when absent, and a
            ' non-zero return stops the install with the DI error text.
            If SBOTools.CreateIndex("@OPT1_TLR_ITMDATA", "IB1E_ID", "ItemCode,FieldName", True) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer l'index 'IB1E_ID' pour la table 'OPT1_TLR_ITMDATA' : " & oCompany.GetLastErrorDescription)
            End If
        End If


        'Création des requêtes formatées
        SBOTools.CheckFormatedSearch("IXVINOR_B1-EDI", "Ecart de stocks TLR", "SELECT OITM.""ItemCode"" ""Code Article"", OITM.""ItemName"" ""Désigation"", coalesce(OITM.""U_OPT1_TLR_STK"",0) ""Stock TLR"", coalesce(OITM.""U_OPT1_TLR_STKSAP"",0) ""Stock SAP""" & " , OITM.""U_OPT1_TLR_DTESTK"" as ""Date Stock TLR"" " & vbCrLf _
                                            & "FROM OITM  " & vbCrLf _
                                            & vbTab & "WHERE OITM.""U_OPT1_TLR_TOEXP""='Y' AND coalesce(OITM.""U_OPT1_TLR_STK"",0)<>coalesce(OITM.""U_OPT1_TLR_STKSAP"",0) ", Nothing, Nothing, "-1", Nothing, False)

    End Sub

    ''' <summary>
    ''' Creates each export view only when it is missing. A changed SELECT here therefore does not
    ''' reach a database that already has the view until that view is dropped. cn is stored in
    ''' SBOTools.ADO.ADOcnSBO first.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        SBOTools.ADO.ADOcnSBO = cn

        'Creation de la vue proposant les documents d'achats
        If Not SBOTools.ADO.ViewExists(SBOTools.SBOcomp.CompanyDB, "OPT1_TLR_vwExp_AttRec") Then
            ' The export quantity is in inventory UoM: OpenQty × (TUStock.AltQty × TUDoc.BaseQty)
            ' / (TUStock.BaseQty × TUDoc.AltQty). Example: 2 open boxes of 12 (document BaseQty
            ' 12, AltQty 1) against a unit stock UoM give 24. A manual UoM (-1) sends OpenQty
            ' unchanged.
            ' Its rows: the purchase orders' lines and the transfer requests' lines into a TLR warehouse (WhsCode).
            Dim AttRec As String = "SELECT T0.""DocEntry"", T0.""ObjType"", " & vbCrLf _
                       & "'SAP' as ""ACT_CODE"", " & vbCrLf _
                       & "'001' as ""REA_TYPE"", " & vbCrLf _
                       & """DocNum"" as ""REA_RFCE"", " & vbCrLf _
                       & "T1.""LineNum"" as ""REA_RFCL"", " & vbCrLf _
                       & "T1.""ItemCode"" as ""ART_CODE"", " & vbCrLf _
                       & "'STD' as ""QUA_CODE"",  " & vbCrLf _
                       & "Case When T1.""UomEntry"" = -1 then T1.""OpenQty"" else  " & vbCrLf _
                       & "T1.""OpenQty"" * (TUStock.""AltQty"" * TUDoc.""BaseQty"") / (TUStock.""BaseQty"" *TUDoc.""AltQty"" ) end as ""REA_QTRE"", " & vbCrLf _
                       & "T0.""DocDueDate"" as ""REA_DALP"", " & vbCrLf _
                       & "T0.""CardCode"" as ""REA_CTAF"" " & vbCrLf _
                       & "from OPOR T0 " & vbCrLf _
                       & "INNER JOIN POR1 T1 ON T0.""DocEntry""= T1.""DocEntry"" " & vbCrLf _
                       & "inner join OITM T2 ON T1.""ItemCode""= T2.""ItemCode"" " & vbCrLf _
                       & "Left JOIN OUGP T3 on T2.""UgpEntry"" = T3.""UgpEntry""  " & vbCrLf _
                       & "Left JOIN UGP1 TUStock on T2.""UgpEntry"" = TUStock.""UgpEntry"" and TUStock.""UomEntry"" = T2.""IUoMEntry""  " & vbCrLf _
                       & "Left JOIN UGP1 TUDoc on T2.""UgpEntry"" = TUDoc.""UgpEntry"" and TUDoc.""UomEntry"" = T1.""UomEntry""   " & vbCrLf _
                       & "Where T1.""OpenQty"" > 0  And T2.""U_OPT1_TLR_TOEXP""='Y' and T1.""WhsCode"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y')"
            ' The second half reuses the same text with every POR replaced by WTQ, which here
            ' turns only OPOR into OWTQ and POR1 into WTQ1. Any new text containing POR would be
            ' rewritten as well. GenereXML tells the halves apart by ObjType.
            cn.Execute("CREATE VIEW ""OPT1_TLR_vwExp_AttRec"" as " & vbCrLf & AttRec & vbCrLf & "UNION ALL " & AttRec.Replace("POR", "WTQ"), , -1)
        End If

        'Creation de la vue proposant les commandes
        If Not SBOTools.ADO.ViewExists(SBOTools.SBOcomp.CompanyDB, "OPT1_TLR_vwExp_CDE_ENT") Then
            ' The header view covers every order, with no open or warehouse filter, and
            ' GenereDoc's checks decide what is exported. NULLIF turns empty strings into NULL so
            ' that the phone falls back from the order field to the ship-to field, then the
            ' contact's Tel1, then the partner's Phone1. Strings are joined with || when
            ' IsB1HVersion is set and with + otherwise.
            ' Its rows: the orders and the transfer requests (their addresses in WTQ12).
            Dim CdeEnt As String = "SELECT T0.""DocEntry"", T0.""ObjType"", " & vbCrLf _
                        & "'SAP' as ""ACT_CODE"", " & vbCrLf _
                        & """DocNum"" as ""OPE_REDO"", " & vbCrLf _
                        & "T0.""DocDate"" as ""OPE_DACO"", " & vbCrLf _
                        & "T0.""DocDueDate"" as ""OPE_DALI"", " & vbCrLf _
                        & "T0.""U_OPT1_Tansporteur"" as  ""OPE_CTRA"",  " & vbCrLf _
                        & "T0.""PickRmrk"" as ""OPE_COBL"", " & vbCrLf _
                        & "T0.""CardCode"" as ""TIE_CODE"", " & vbCrLf _
                        & "Coalesce(NULLIF(T1.""GlbLocNumS"",''),T0.""CardName"") as ""TIE_NOM"", " & vbCrLf _
                        & "T1.""StreetS"" as ""OPE_ADR1"",  " & vbCrLf _
                        & "T1.""BlockS"" as ""OPE_ADR2"",  " & vbCrLf _
                        & "T1.""CountyS"" as ""OPE_ADR3"",  " & vbCrLf _
                        & "'' as ""OPE_ADR4"",  " & vbCrLf _
                        & "T1.""ZipCodeS""  as ""OPE_ADCP"",  " & vbCrLf _
                        & "T1.""CityS""  as ""OPE_ADVL"",  " & vbCrLf _
                        & "T1.""CountryS""  as ""OPE_CPAY"",  " & vbCrLf _
                        & "Coalesce(NULLIF(T0.""U_OPT1_UPS_Tel"",''), Coalesce(NULLIF(T4.""U_OPT1_UPS_Tel"",''),Coalesce(NULLIF(T5.""Tel1"",''), T3.""Phone1"")))   as ""OPE_TEL"",  " & vbCrLf _
                        & "''  as ""OPE_FAX"",  " & vbCrLf _
                        & "''  as ""OPE_IMEL"",  " & vbCrLf _
                        & "T2.""firstName""" & IIf(IsB1HVersion, "||", "+") & " ' '" & IIf(IsB1HVersion, "||", "+") & "T2.""lastName"" as ""OPE_ALPHA1"", " & vbCrLf _
                        & "Coalesce(NULLIF(T0.""U_OPT1_UPS_CONTACT"",''), Coalesce(NULLIF(T4.""U_OPT1_UPS_CONTACT"",''),T5.""Name"")) as ""OPE_ALPHA2"", " & vbCrLf _
                        & "T6.""TrnspName""  as ""OPE_ALPHA3"", " & vbCrLf _
                        & "Coalesce(NULLIF(T1.""GlbLocNumB"",''),T0.""CardName"") as ""OPE_ALPHA4"", " & vbCrLf _
                        & "T1.""StreetB"" as ""OPE_ALPHA5"", " & vbCrLf _
                        & "T1.""BlockB"" as ""OPE_ALPHA6"", " & vbCrLf _
                        & "T1.""ZipCodeB"" as ""OPE_ALPHA7"", " & vbCrLf _
                        & "T1.""CityB""   as ""OPE_ALPHA8"", " & vbCrLf _
                        & "T1.""CountryB"" as ""OPE_ALPHA9"", " & vbCrLf _
                        & "T3.""LicTradNum""  as ""OPE_ALPHA10"",  " & vbCrLf _
                        & "T2.""branch"" as ""OPE_NUM1""  " & vbCrLf _
                        & "from ORDR T0 " & vbCrLf _
                        & "INNER JOIN RDR12 T1 ON T0.""DocEntry""= T1.""DocEntry"" " & vbCrLf _
                        & "INNER JOIN OCRD T3 ON T0.""CardCode""= T3.""CardCode"" " & vbCrLf _
                        & "LEFT JOIN OHEM T2 ON T0.""SlpCode""= T2.""salesPrson"" " & vbCrLf _
                        & "Left JOIN CRD1 T4 on T0.""CardCode""= T4.""CardCode"" and T0.""ShipToCode""=T4.""Address"" and T4.""AdresType""='S'  " & vbCrLf _
                        & "Left Join OCPR T5 on T0.""CardCode"" = T5.""CardCode"" and T0.""CntctCode"" =T5.""CntctCode"" " & vbCrLf _
                        & "Left Join OSHP T6 on T0.""TrnspCode"" = T6.""TrnspCode""  "
            ' Same reuse: RDR becomes WTQ, so ORDR becomes OWTQ and RDR12 becomes WTQ12. No other
            ' part of this text contains RDR, and added text must not either.
            cn.Execute("CREATE VIEW ""OPT1_TLR_vwExp_CDE_ENT"" as " & vbCrLf & CdeEnt & vbCrLf & "UNION ALL " & CdeEnt.Replace("RDR", "WTQ"), , -1)
        End If
        'Creation de la vue proposant les lignes de commandes
        If Not SBOTools.ADO.ViewExists(SBOTools.SBOcomp.CompanyDB, "OPT1_TLR_vwExp_CDE_LIG") Then
            ' The line view leaves out BOM components (TreeType 'I').
            ' Its rows: the orders' lines and the transfer requests' lines out of a TLR warehouse (FromWhsCod).
            Dim CdeLig As String = "SELECT T0.""DocEntry"", T0.""ObjType"", " & vbCrLf _
                        & "'SAP' as ""ACT_CODE"", " & vbCrLf _
                        & """DocNum"" as ""OPL_RCDO"", " & vbCrLf _
                        & "T1.""LineNum"" as ""OPL_RLDO"", " & vbCrLf _
                        & "T1.""ItemCode"" as ""ART_CODE"", " & vbCrLf _
                        & "Case When T1.""UomEntry"" = -1 then T1.""OpenQty"" else  " & vbCrLf _
                        & "T1.""OpenQty"" * (TUStock.""AltQty"" * TUDoc.""BaseQty"") / (TUStock.""BaseQty"" *TUDoc.""AltQty"" ) end as ""OPL_QTOC"", " & vbCrLf _
                        & "'STD' as ""QUA_CODE"",  " & vbCrLf _
                        & "T2.""SWW"" as ""OPL_ALPHA1"" " & vbCrLf _
                        & "from ORDR T0 " & vbCrLf _
                        & "INNER JOIN RDR1 T1 ON T0.""DocEntry""= T1.""DocEntry"" " & vbCrLf _
                        & "inner join OITM T2 ON T1.""ItemCode""= T2.""ItemCode"" " & vbCrLf _
                        & "Left JOIN OUGP T3 on T2.""UgpEntry"" = T3.""UgpEntry""  " & vbCrLf _
                        & "Left JOIN UGP1 TUStock on T2.""UgpEntry"" = TUStock.""UgpEntry"" and TUStock.""UomEntry"" = T2.""IUoMEntry""  " & vbCrLf _
                        & "Left JOIN UGP1 TUDoc on T2.""UgpEntry"" = TUDoc.""UgpEntry"" and TUDoc.""UomEntry"" = T1.""UomEntry""   " & vbCrLf _
                        & "Where T1.""OpenQty"" > 0 And T1.""TreeType""<>'I' And T2.""U_OPT1_TLR_TOEXP""='Y' and T1.""WhsCode"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y')"
            ' The second Replace only matches while the text keeps T1."WhsCode" in with exactly
            ' that spacing. If it stops matching, the transfer-request half quietly filters on
            ' WhsCode again.
            cn.Execute("CREATE VIEW ""OPT1_TLR_vwExp_CDE_LIG"" as " & vbCrLf & CdeLig & vbCrLf & "UNION ALL " & CdeLig.Replace("RDR", "WTQ").Replace("T1.""WhsCode"" in", "T1.""FromWhsCod"" in"), , -1)
        End If

        'Creation de la vue proposant les articles
        If Not SBOTools.ADO.ViewExists(SBOTools.SBOcomp.CompanyDB, "OPT1_TLR_vwExp_Items") Then
            ' Has one row per item with no filter; GenereMasterData joins it to flagged items.
            ' ART_POIU is IWeight1 × WightInMG / 1000, so 2.5 with WightInMG 1000 gives 2.5. With
            ' no matching weight unit the LEFT JOIN leaves it NULL. ManBtchNum 'Y' gives ART_LOT1
            ' = 1, anything else 0.
            cn.Execute("CREATE VIEW ""OPT1_TLR_vwExp_Items"" as " & vbCrLf _
                        & "SELECT T2.""ItemCode"", " & vbCrLf _
                        & "'SAP' as ""ACT_CODE"", " & vbCrLf _
                        & "T2.""CardCode"" as ""TIE_CODE"",  " & vbCrLf _
                        & "T2.""ItemCode"" as ""ART_CODE"",  " & vbCrLf _
                        & "left(T2.""ItemName"",50) as ""ART_DESL"",  " & vbCrLf _
                        & "left(T2.""ItemName"",15) as ""ART_DESC"",  " & vbCrLf _
                        & "'0' as ""ART_SPCB"",  " & vbCrLf _
                        & "'' as ""ART_QTES"",  " & vbCrLf _
                        & "'0' as ""ART_COLI"",  " & vbCrLf _
                        & "'' as ""ART_QTEC"",  " & vbCrLf _
                        & "CASE WHEN ""ManBtchNum"" ='Y' then 1 else 0 end as ""ART_LOT1"",  " & vbCrLf _
                        & "T2.""CodeBars"" as ""ART_EANU"",  " & vbCrLf _
                        & "T2.""IWeight1""*T3.""WightInMG""/1000  as ""ART_POIU"",  " & vbCrLf _
                        & "'STD' as ""GAB_CODE"",  " & vbCrLf _
                        & "'B' as ""ART_CLAS"",  " & vbCrLf _
                        & "'00001' as ""ART_RSTK"",  " & vbCrLf _
                        & "'STD' as ""ART_QREC"" " & vbCrLf _
                        & "from OITM T2  " & vbCrLf _
                        & "Left JOIN OWGT T3 on t3.""UnitCode"" = T2.""IWght1Unit"" ", , -1)
        End If

    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Reads Format_TLR.ini once per process. A line starting with -- opens a section named by the
    ''' rest of that line, trimmed and upper-cased. Every other line is column;label. For example,
    ''' '-- cden' followed by 'TIE_CODE;Client' gives MandatoryFields("CDEN")("TIE_CODE") =
    ''' "Client".
    ''' </summary>
    Private Shared Sub InitMandatoryFields()
        ' Returns at once when a set is already loaded. A failed load leaves the dictionary empty,
        ' so the next call tries again.
        If MandatoryFields.Count > 0 Then Exit Sub
        MandatoryFields.Clear()
        Dim File As New StreamReader(My.Application.Info.DirectoryPath & "\Format_TLR.ini", Encoding.UTF8)
        Try
            Dim ligne As String = File.ReadLine
            Dim FieldsList As New Dictionary(Of String, String)
            Dim TableName As String = ""
            Dim tmpTable As String()

            Do Until ligne Is Nothing
                ' A new header stores the section being read. Lines read before the first header
                ' are collected but never stored, because TableName is still empty at that point.
                If ligne.StartsWith("--") Then
                    If TableName <> "" Then MandatoryFields.Add(TableName, FieldsList)
                    TableName = ligne.Replace("--", "").Trim.ToUpper
                    FieldsList = New Dictionary(Of String, String)
                Else
                    ' A line without ; (a blank line included) makes tmpTable(1) fail, and a
                    ' column repeated within a section makes Add fail. Both cases end in the Catch
                    ' below.
                    tmpTable = ligne.Split(";")
                    FieldsList.Add(tmpTable(0).Trim(), tmpTable(1).Trim())
                End If
                ligne = File.ReadLine
            Loop
            ' The last section has no following header to store it, so it is stored here.
            If TableName <> "" Then MandatoryFields.Add(TableName, FieldsList)
        Catch
            ' Removes any sections added before the error so that no partial set stays loaded,
            ' then rethrows.
            MandatoryFields.Clear()
            Throw
        Finally
            File.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Exports one document. Errors do not propagate: the Catch clears File and puts the message in
    ''' LastErrorString, so callers must check that property instead of waiting for an exception.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

        ' Loaded before any query so that GenereXML can find its section.
        InitMandatoryFields()

        Dim Retour As String = ""
        Try
            'S'il ne s'agit pas d'un type de document supporté
            If DocType.TypeCourt <> "CC" AndAlso DocType.TypeCourt <> "CF" AndAlso DocType.TypeCourt <> "DTS" Then
                Throw New Exception("Ce type de documents n'est pas géré par ce format : " & DocType.TypeCourt)
            End If

            Dim tmpSel, FirstLineNum, NewDocType, unsyncedItems As String

            'On s'assure que le document contient au moins un article TLR
            tmpSel = ""
            ' First check: at least one non-component line (TreeType other than 'I') whose item
            ' has U_OPT1_TLR_TOEXP = 'Y'. The line table is TableName followed by 1, and the
            ' header table is O followed by TableName.
            tmpSel = "SELECT 1 FROM """ & DocType.TableName & "1"" T1 INNER JOIN OITM T2 On T1.""ItemCode""=T2.""ItemCode"" Where  T1.""TreeType""<>'I' and " & _
                         " T1.""DocEntry"" = " & DocEntry & " and T2.""U_OPT1_TLR_TOEXP""='Y'"
            FirstLineNum = SBOTools.GetSelect(tmpSel)

            If FirstLineNum = "" Then
                Throw New Exception("Ce document ne contient pas d'articles exportés vers TLR")
            End If


            'On s'assure que le document contient au moins une ligne se trouvant sur un entrepôt TLR
            Select Case DocType.TypeCourt
                Case "CC", "CF"
                    ' For orders, the line warehouse must be flagged. For transfer requests, the
                    ' header's Filler or ToWhsCode is checked instead, and either direction is
                    ' enough.
                    tmpSel = "SELECT 1 FROM """ & DocType.TableName & "1"" T1  Where T1.""DocEntry"" = " & DocEntry & " and  T1.""TreeType""<>'I' and T1.""WhsCode"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y')"
                Case "DTS"
                    tmpSel = "SELECT 1 FROM ""O" & DocType.TableName & """ T1  Where T1.""DocEntry"" = " & DocEntry & " and "
                    tmpSel &= "(T1.""Filler"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y') or "
                    tmpSel &= "T1.""ToWhsCode"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y'))"
            End Select
            FirstLineNum = SBOTools.GetSelect(tmpSel)

            If FirstLineNum = "" Then
                Throw New Exception("Ce document ne contient pas de ligne sur le dépot TLR")
            End If

            'On s'assure qu'il ne contient pas de ligne sur un autre type de dépôt
            If DocIsOnlyTLRWhs(DocType.TableName, DocEntry, DocType.TypeCourt) = False Then
                Throw New Exception("Ce document contient des lignes qui ne sont pas sur le dépôt TLR")
            End If

            'On regarde si une ligne du document contient des articles à synchroniser vers TLR
            Dim RecSet As SAPbobsCOM.Recordset = DirectCast(oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Select Case DocType.TypeCourt
                Case "CC", "CF"
                    ' Lists lines on a flagged warehouse whose item is not flagged for export.
                    ' Transfer requests also count lines whose FromWhsCod is flagged.
                    tmpSel = "SELECT T1.""VisOrder"", T1.""ItemCode"" FROM """ & DocType.TableName & "1"" T1 INNER JOIN OITM T2 On T1.""ItemCode""=T2.""ItemCode"" Where T1.""TreeType""<>'I' and " & _
                         "T1.""DocEntry"" = " & DocEntry & " and T2.""U_OPT1_TLR_TOEXP""<>'Y' and  T1.""WhsCode"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y')"
                Case "DTS"
                    tmpSel = "SELECT T1.""VisOrder"", T1.""ItemCode"" FROM """ & DocType.TableName & "1"" T1 INNER JOIN OITM T2 On T1.""ItemCode""=T2.""ItemCode"" Where T1.""TreeType""<>'I' and " & _
                         "T1.""DocEntry"" = " & DocEntry & " and T2.""U_OPT1_TLR_TOEXP""<>'Y' and  (T1.""WhsCode"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y') or "
                    tmpSel &= "T1.""FromWhsCod"" in (Select ""WhsCode"" from OWHS where ""U_OPT1_TLR_WHS""='Y'))"
            End Select


            RecSet.DoQuery(tmpSel)
            unsyncedItems = ""
            Do Until RecSet.EoF
                If unsyncedItems <> "" Then unsyncedItems &= ","
                ' VisOrder is zero-based, so VisOrder 0 and 3 give "A1 (Ligne 1),B2 (Ligne 4)".
                ' Any entry in this list stops the export.
                unsyncedItems &= RecSet.Fields.Item(1).Value.ToString & " (Ligne " & (RecSet.Fields.Item(0).Value + 1).ToString & ")"
                RecSet.MoveNext()
            Loop
            If unsyncedItems <> "" Then Throw New Exception("Certains articles ne sont pas synchronisés vers TLR : " & unsyncedItems)

            'Si c'est une demande de transfert, on va, selon la zone personalisée de l'entrepôt de la ligne 1, déterminer si il s'agit d'une demande de retrait de stock ou une demande d'ajout de stock
            If DocType.TypeCourt = "DTS" Then
                ' The header's Filler warehouse decides the direction. If it is flagged, TypeCourt
                ' becomes DTSC and the request is exported like an order, through the CDE views.
                ' Otherwise it becomes DTSF and goes through the AttRec view, like a purchase
                ' order.
                tmpSel = "SELECT T0.""U_OPT1_TLR_WHS"" FROM OWHS T0 INNER JOIN OWTQ T1 ON T1.""Filler""=T0.""WhsCode"" WHERE T1.""DocEntry"" = " & DocEntry
                RecSet.DoQuery(tmpSel)
                If RecSet.Fields.Item(0).Value.ToString = "Y" Then
                    DocType.TypeCourt = "DTSC"
                Else
                    DocType.TypeCourt = "DTSF"
                End If
            End If

            ' GenereXML filters each UNION ALL view on this ObjType, so it must equal the ObjType
            ' that the chosen document table carries. 1250000001 is also the value GetTypeBaseNum
            ' treats as a transfer request.
            NewDocType = ""
            Select Case DocType.TypeCourt
                Case "CC"
                    NewDocType = "17"
                Case "CF"
                    NewDocType = "22"
                Case Else
                    NewDocType = "1250000001"
            End Select


            Select Case DocType.TypeCourt
                Case "CC", "DTSC"
                    ' DocType is an object shared with the caller, so the temporary DTSC or DTSF
                    ' value is set back to DTS before anything can fail.
                    If DocType.TypeCourt = "DTSC" Then
                        DocType.TypeCourt = "DTS"
                    End If
                    Try
                        ' Orders produce two files, the header (CDEN) and then the lines (CDLG).
                        ' Each returned name is stored at index FileName.Length of the default
                        ' property.
                        Me(FileName.Length) = GenereXML(oComp, DocEntry, "OPT1_TLR_vwExp_CDE_ENT", "CDEN", NewDocType)
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la génération de l'entete : " & ex.Message)
                    End Try
                    Try
                        Me(FileName.Length) = GenereXML(oComp, DocEntry, "OPT1_TLR_vwExp_CDE_LIG", "CDLG", NewDocType)
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la génération des lignes : " & ex.Message)
                    End Try
                Case "CF", "DTSF"
                    If DocType.TypeCourt = "DTSF" Then
                        DocType.TypeCourt = "DTS"
                    End If
                    Try
                        ' Purchase orders and DTSF transfer requests produce a single RECAT file
                        ' from the AttRec view.
                        Me(FileName.Length) = GenereXML(oComp, DocEntry, "OPT1_TLR_vwExp_AttRec", "RECAT", NewDocType)
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la génération des lignes : " & ex.Message)
                    End Try
            End Select

        Catch ex As Exception
            File.Clear()
            Me.LastErrorString = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Writes one XML file for DocEntry from the view pView, filtered on pObjType. The root element
    ''' is pType, each row becomes a &lt;ligne&gt;, and each column becomes a child except DocEntry
    ''' and ObjType. The file is saved under DirectoryName and only its name is returned.
    ''' </summary>
    Private Function GenereXML(ByRef oComp As SAPbobsCOM.Company, ByVal DocEntry As String, ByVal pView As String, ByVal pType As String, ByVal pObjType As String) As String
        Dim RetVal As String
        Using bom As New SBOTools.DI.BusinessObjectManager(oComp)
            Dim RSdatas As SAPbobsCOM.Recordset = DirectCast(bom.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' This is the same Recordset object under a second name: the query runs on it and the
            ' loop reads it.
            Dim RSHdatas As SAPbobsCOM.Recordset = RSdatas
            Dim ColName, ReqFileName, MissingFields As String
            Dim FieldVal As Object
            Dim i As Integer
            Dim UserdefElement As XmlNode


            'Selection des datas sources pour génération de l'xml, on s'assure qu'il y a bien au moins une ligne 
            RSHdatas.DoQuery("Select * from """ & pView & """ where ""DocEntry""=" & DocEntry & " AND ""ObjType""='" & pObjType & "'")
            ' No row means that DocEntry or ObjType matches no branch of the view.
            If RSdatas.EoF Then Throw New Exception("Aucune données trouvées")
            Dim MyXmlDoc As New XmlDocument
            ' The name is pType_ACTCODE_DocEntry_yyyyMMdd_HHmmss, using the first row's ACT_CODE.
            ' Two calls for the same type and document within one second produce the same name.
            ReqFileName = pType & "_" & RSdatas.Fields.Item("ACT_CODE").Value.ToString & "_" & DocEntry & "_" & Format(Now, "yyyyMMdd_HHmmss")
            ' XmlDocument.Save writes the file in the encoding this declaration names.
            Dim xmlDecl As XmlDeclaration = MyXmlDoc.CreateXmlDeclaration("1.0", "ISO-8859-1", "yes")
            ' DocumentElement is still Nothing here, so InsertBefore appends and the declaration
            ' becomes the first node.
            MyXmlDoc.InsertBefore(xmlDecl, MyXmlDoc.DocumentElement)
            MissingFields = ""
            Dim Racine As XmlElement = MyXmlDoc.CreateElement(pType) : MyXmlDoc.AppendChild(Racine)


            'Tant qu'il y a des données, on boucle dessus pour ajouter des noeuds à la racine
            Do While RSdatas.EoF = False
                Dim Node As XmlElement = MyXmlDoc.CreateElement("ligne")

                'Boucle sur toutes les colonnes de la requete pour en faire un noeud de l'xml
                For i = 0 To RSdatas.Fields.Count - 1
                    ColName = RSdatas.Fields.Item(i).Name
                    FieldVal = RSdatas.Fields.Item(i).Value

                    ' MandatoryFields(pType) throws if the ini file has no section for pType.
                    ' Labels are collected over all rows, so one label can repeat, such as
                    ' "Ville,Ville," when two rows lack the same column.
                    If MandatoryFields(pType).ContainsKey(ColName) AndAlso RSdatas.Fields.Item(i).Value.ToString = "" Then
                        MissingFields &= MandatoryFields(pType)(ColName) & ","
                    End If

                    'Les deux premieres colonnes de la vue ne sont pas ajoutés au fichier xml, ils servent a recuperer les documents concernés
                    If Not ColName.ToUpper = "DOCENTRY" And Not ColName.ToUpper = "OBJTYPE" Then
                        UserdefElement = MyXmlDoc.CreateElement(ColName)

                        ' Dates are written as yyyyMMdd. An empty value leaves the element empty
                        ' instead of dropping it, so every column appears in each <ligne>.
                        Select Case RSdatas.Fields.Item(i).Type
                            Case SAPbobsCOM.BoFieldTypes.db_Date
                                UserdefElement.InnerText = Format(FieldVal, "yyyyMMdd")
                            Case Else
                                If Not (FieldVal.ToString = "") Then UserdefElement.InnerText = CStr(FieldVal)
                        End Select
                        Node.AppendChild(UserdefElement)
                    End If
                Next

                RSdatas.MoveNext()
                Racine.AppendChild(Node)
            Loop

            ' This check runs after every row has been read, so the message lists all missing
            ' fields at once and nothing is written to disk.
            If MissingFields <> "" Then
                Throw New Exception("Les zones suivantes sont obligatoires : " & MissingFields)
            End If
            MyXmlDoc.Save(DirectoryName & "/" & ReqFileName & ".xml")
            RetVal = ReqFileName & ".xml"
        End Using
        Return RetVal

    End Function
    Private Sub DoQuery(ByRef tb As SAPbobsCOM.Recordset, ByVal reqsql As String)
        tb.DoQuery(reqsql)
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Dim FileName As String
        Dim RSAdo As ADODB.Recordset
        InitMandatoryFields()
        Dim ChampsES As New Collection
        Dim FieldsTol As New Dictionary(Of String, Dictionary(Of String, String))

        Try
            Dim RecSet As SAPbobsCOM.Recordset, SQLUpdate As SAPbobsCOM.Recordset
            Dim SqlInsert_ITEMDATA As String, SqlCheck_ITEMDATA As String
            Dim IndexFld As Integer


            Using bom As New SBOTools.DI.BusinessObjectManager(oComp)
                RecSet = DirectCast(bom.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                SQLUpdate = DirectCast(bom.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                ' Despite its name, this is a DELETE. Each queued change runs it before the
                ' INSERT, so an item keeps a single row per field name.
                SqlCheck_ITEMDATA = "DELETE FROM ""@OPT1_TLR_ITMDATA"" where ""U_ItemCode""='$[ItemCode]' and  ""U_FieldName"" = '$[FldName]'  "
                ' Code and Name are MAX(Code) + 1 padded to ten digits. With 0000000041 as the
                ' highest, Right('0000000000' joined with '42', 10) gives 0000000042, and on an
                ' empty table coalesce starts from 0. The last column's alias has no effect,
                ' because INSERT…SELECT fills U_Valeur by position.
                SqlInsert_ITEMDATA = "INSERT INTO ""@OPT1_TLR_ITMDATA"" (""Code"", ""Name"", ""U_ItemCode"", ""U_FieldName"", ""U_Valeur"") " & _
                                "SELECT Right('0000000000'" & IIf(IsB1HVersion, "||", "+") & "Cast(Cast(coalesce(MAX(""Code""),'0') as Integer)+1 as nvarchar(10)),10) as ""Code"", " & _
                                "Right('0000000000'" & IIf(IsB1HVersion, "||", "+") & "Cast(Cast(coalesce(MAX(""Code""),'0') as Integer)+1 as nvarchar(10)),10) as ""Name"", " & _
                                "'$[ItemCode]' as ""U_ItemCode"" , '$[FldName]' as ""U_FieldName"" , '$[FldVal]' as ""U_FieldValue"" FROM ""@OPT1_TLR_ITMDATA"" "

                ' Rows whose U_ItemCode is ##TEMPLATE## list the tracked view columns. When there
                ' are none, four are seeded: TIE_CODE, ART_DESL, ART_EANU and ART_POIU. Adding a
                ' template row tracks another column.
                DoQuery(RecSet, "SELECT 1 from ""@OPT1_TLR_ITMDATA"" where ""U_ItemCode""='##TEMPLATE##'")
                If RecSet.EoF Then
                    DoQuery(RecSet, SqlInsert_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean("##TEMPLATE##", False)).Replace("$[FldName]", Objets.StrClean("TIE_CODE", False)).Replace("$[FldVal]", ""))
                    DoQuery(RecSet, SqlInsert_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean("##TEMPLATE##", False)).Replace("$[FldName]", Objets.StrClean("ART_DESL", False)).Replace("$[FldVal]", ""))
                    DoQuery(RecSet, SqlInsert_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean("##TEMPLATE##", False)).Replace("$[FldName]", Objets.StrClean("ART_EANU", False)).Replace("$[FldVal]", ""))
                    DoQuery(RecSet, SqlInsert_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean("##TEMPLATE##", False)).Replace("$[FldName]", Objets.StrClean("ART_POIU", False)).Replace("$[FldVal]", ""))
                End If
                DoQuery(RecSet, "SELECT * from ""@OPT1_TLR_ITMDATA"" where ""U_ItemCode""='##TEMPLATE##'")
                Do Until RecSet.EoF
                    ' A Collection keyed by field name, which the Contains calls below test. A
                    ' repeated template field name makes Add throw.
                    ChampsES.Add(RecSet.Fields.Item("U_FieldName").Value.ToString, RecSet.Fields.Item("U_FieldName").Value.ToString)
                    RecSet.MoveNext()
                Loop


                'Dictionnaire reprenant les valeurs qui ont été exportées TLR pour chaque article
                RSAdo = pAdoCn.Execute("SELECT T2.""U_ItemCode"", T2.""U_FieldName"", T2.""U_Valeur"" FROM OITM T1 INNER JOIN ""@OPT1_TLR_ITMDATA"" T2 on T1.""ItemCode""=T2.""U_ItemCode"" where T1.""U_OPT1_TLR_TOEXP""='Y' order by 1", , -1)
                'PArcours de la recordset des données exportées TLR afin de generer le dictionnaire qui contiendra cette valeur par article
                IndexFld = 1
                ' Rows for one item are grouped while they stay consecutive, which relies on the
                ' ORDER BY item code; an item split across two groups would make FieldsTol.Add
                ' throw. Rows (A,TIE_CODE,x), (A,ART_DESL,y), (B,…) give A → {TIE_CODE:x,
                ' ART_DESL:y}, then B.
                Dim tmpTol As String = ""
                Dim dictTmp As New Dictionary(Of String, String)
                Do While RSAdo.EOF = False
                    If tmpTol = "" Then
                        tmpTol = RSAdo.Fields(0).Value.ToString
                    ElseIf tmpTol <> RSAdo.Fields(0).Value.ToString Then
                        FieldsTol.Add(tmpTol, dictTmp)
                        tmpTol = RSAdo.Fields(0).Value.ToString
                        dictTmp = New Dictionary(Of String, String)
                    End If

                    ' A NULL stored value compares as an empty string.
                    If RSAdo.Fields(2).Value Is DBNull.Value Then
                        dictTmp.Add(RSAdo.Fields(1).Value.ToString, "")
                    Else
                        dictTmp.Add(RSAdo.Fields(1).Value.ToString, RSAdo.Fields(2).Value.ToString)
                    End If

                    RSAdo.MoveNext()
                    IndexFld += 1
                Loop
                ' Stores the last item's group, which no later change of code would close.
                If tmpTol <> "" Then
                    FieldsTol.Add(tmpTol, dictTmp)
                End If
                ' Only flagged items are exported, since the view has no filter of its own.
                RSAdo = pAdoCn.Execute("Select T2.* FROM OITM T1 INNER JOIN ""OPT1_TLR_vwExp_Items"" T2 on T1.""ItemCode""=T2.""ItemCode"" where T1.""U_OPT1_TLR_TOEXP""='Y'", , -1)

                ' With no flagged item the method returns without a file, and Using still disposes
                ' bom.
                If RSAdo.EOF Then Exit Sub
                Dim MyXmlDoc As New XmlDocument
                Dim ColName As String
                Dim FieldVal As Object

                ' The name is ARTICLE_ACTCODE_yyyyMMdd_HHmmss, using the first item's ACT_CODE.
                FileName = "ARTICLE_" & RSAdo.Fields.Item("ACT_CODE").Value.ToString() & "_" & Format(Now, "yyyyMMdd_HHmmss")
                Dim xmlDecl As XmlDeclaration = MyXmlDoc.CreateXmlDeclaration("1.0", "ISO-8859-1", "yes")
                MyXmlDoc.InsertBefore(xmlDecl, MyXmlDoc.DocumentElement)
                Dim Racine As XmlElement = MyXmlDoc.CreateElement("ARTICLE") : MyXmlDoc.AppendChild(Racine)
                Dim i As Integer
                Dim ItemsList As Dictionary(Of Integer, String), CodeArticleCourant As String
                Dim MissingFields As String
                Dim NeedUpdate As Boolean
                Dim UserdefElement As XmlNode

                'Tant qu'il y a des articles dans la recordset
                Do While RSAdo.EOF = False
                    CodeArticleCourant = RSAdo.Fields.Item("ItemCode").Value.ToString
                    ItemsList = New Dictionary(Of Integer, String)
                    MissingFields = ""
                    NeedUpdate = False

                    Dim Node As XmlElement = MyXmlDoc.CreateElement("ligne")
                    'Parcours des champs de la vue pour alimenter la ligne du fichier
                    For i = 0 To RSAdo.Fields.Count - 1
                        ColName = RSAdo.Fields.Item(i).Name
                        FieldVal = RSAdo.Fields.Item(i).Value

                        ' NULL becomes 0 for numeric ADO types and empty text for the others. The
                        ' comparison, the mandatory check and the written value therefore all see
                        ' the same text; a NULL ART_POIU is compared and written as 0.
                        If FieldVal Is DBNull.Value Then
                            Select Case RSAdo.Fields.Item(i).Type
                                Case ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adVarNumeric
                                    FieldVal = 0
                                Case Else
                                    FieldVal = ""
                            End Select
                        End If

                        ' The ini file must have an ARTICLE section, or this throws and ends the
                        ' whole run.
                        If MandatoryFields("ARTICLE").ContainsKey(ColName) AndAlso FieldVal.ToString = "" Then
                            MissingFields &= MandatoryFields("ARTICLE")(ColName) & ","
                        End If

                        'Si le champs actuel n'est pas la clé d'identification de la ligne 
                        If Not ColName.ToUpper = "ITEMCODE" Then

                            If FieldsTol.ContainsKey(CodeArticleCourant) Then
                                ' Both sides are trimmed, so a change only in surrounding spaces
                                ' does not count. Columns outside the template never set
                                ' NeedUpdate, so an item that changed only there is not exported.
                                If FieldsTol(CodeArticleCourant).ContainsKey(ColName) AndAlso FieldsTol(CodeArticleCourant)(ColName).Trim = FieldVal.ToString.Trim Then
                                Else
                                    'Le fichier actuel avec le fichier de référence (précedent) semblent différer, on va updater la table de reférence et exporter la ligne
                                    If ChampsES.Contains(ColName) Then
                                        ' Queues the DELETE and then the INSERT for this field.
                                        ' The keys 0, 1, 2… of ItemsList keep that order for the
                                        ' loop that runs them.
                                        NeedUpdate = True
                                        ItemsList.Add(ItemsList.Count, SqlCheck_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean(CodeArticleCourant, False)).Replace("$[FldName]", Objets.StrClean(ColName, False)))
                                        ItemsList.Add(ItemsList.Count, SqlInsert_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean(CodeArticleCourant, False)).Replace("$[FldName]", Objets.StrClean(ColName, False)).Replace("$[FldVal]", Objets.StrClean(FieldVal.ToString, False)))
                                    End If

                                End If
                            Else
                                'L'article n'est pas du tout dans le fichier de reférence, on importe toutes les lignes 
                                If ChampsES.Contains(ColName) Then
                                    ' An item with no stored values has every tracked field
                                    ' queued, so it is always exported on its first run.
                                    NeedUpdate = True
                                    ItemsList.Add(ItemsList.Count, SqlCheck_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean(CodeArticleCourant, False)).Replace("$[FldName]", Objets.StrClean(ColName, False)))
                                    ItemsList.Add(ItemsList.Count, SqlInsert_ITEMDATA.Replace("$[ItemCode]", Objets.StrClean(CodeArticleCourant, False)).Replace("$[FldName]", Objets.StrClean(ColName, False)).Replace("$[FldVal]", Objets.StrClean(FieldVal.ToString, False)))
                                End If

                            End If
                            ' Every column is written, tracked or not, so each exported <ligne>
                            ' carries the whole item. Dates use yyyyMMdd.
                            UserdefElement = MyXmlDoc.CreateElement(ColName)
                            Select Case RSAdo.Fields.Item(i).Type
                                Case ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate
                                    UserdefElement.InnerText = Format(FieldVal, "yyyyMMdd")
                                Case Else
                                    If Not (FieldVal.ToString = "") Then UserdefElement.InnerText = CStr(FieldVal)
                            End Select
                            Node.AppendChild(UserdefElement)
                        End If
                    Next

                    RSAdo.MoveNext()

                    ' An item with missing mandatory values gets the message in U_OPT1_TLR_STATE
                    ' and is left out of the file. Its reference values stay as they were, so it
                    ' is compared again on the next run.
                    If MissingFields <> "" Then
                        cptErr += 1
                        Me.DoQuery(SQLUpdate, "Update OITM Set ""U_OPT1_TLR_STATE""=N'" & Objets.StrClean("Les zones suivantes sont obligatoires : " & MissingFields, False) & "' where ""ItemCode""=N'" & Objets.StrClean(CodeArticleCourant, False) & "'")
                    ElseIf NeedUpdate Then
                        ' On success, U_OPT1_TLR_STATE is set to OK and U_OPT1_TLR_LAST to the
                        ' time as text in dd/MM/yyyy HH:mm. The queued reference updates then run.
                        Me.DoQuery(SQLUpdate, "Update OITM Set ""U_OPT1_TLR_STATE""=N'OK', ""U_OPT1_TLR_LAST""=N'" & Format(Now, "dd/MM/yyyy HH:mm") & "' where ""ItemCode""=N'" & Objets.StrClean(CodeArticleCourant, False) & "'")
                        For i = 0 To ItemsList.Count - 1
                            Me.DoQuery(SQLUpdate, ItemsList(i))
                        Next
                        CptOk += 1
                        Racine.AppendChild(Node)
                    End If

                Loop
                ' The file is saved only when CptOk, which the caller passes in, ends above zero.
                ' Me.FileName is the class member, while the local FileName holds this run's name.
                If CptOk > 0 Then
                    MyXmlDoc.Save(DirectoryName & "/" & FileName & ".xml")
                    Me(Me.FileName.Length) = FileName & ".xml"
                End If
            End Using
        Catch ex As Exception
            File.Clear()
            Me.LastErrorString = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when no non-component line sits on an unflagged warehouse, checked only if the
    ''' header's U_OPT1_TLR_MULDEP is 'N'. With any other value, NULL included, the query finds
    ''' nothing and the method returns True. An order with lines on a flagged and an unflagged
    ''' warehouse and MULDEP 'N' returns False.
    ''' </summary>
    Public Function DocIsOnlyTLRWhs(ByVal pTableName As String, ByVal pDocEntry As String, ByVal pDocType As String) As Boolean
        Dim tmpSel As String = ""

        Select Case pDocType
            Case "DTS"
                tmpSel = "SELECT 1  " & vbCrLf _
                         & "FROM O" & pTableName & " T0   " & vbCrLf _
                         & "INNER JOIN " & pTableName & "1 T1 ON T0.""DocEntry"" = T1.""DocEntry""  " & vbCrLf _
                         & "WHERE T1.""DocEntry"" = " & pDocEntry & " AND T1.""TreeType"" <> 'I' AND "

                ' For transfer requests the side checked depends on the header. With a flagged
                ' Filler, the lines' FromWhsCod is checked; otherwise their WhsCode is.
                tmpSel &= "CASE WHEN T0.""Filler"" in (SELECT ""WhsCode"" FROM ""OWHS"" WHERE ""U_OPT1_TLR_WHS"" = 'Y') then T1.""FromWhsCod"" ELSE T1.""WhsCode"" END "
                tmpSel &= "IN (SELECT ""WhsCode"" FROM ""OWHS"" WHERE ""U_OPT1_TLR_WHS"" <> 'Y') " & " AND T0.""U_OPT1_TLR_MULDEP""='N'"
            Case Else
                tmpSel = "SELECT 1  " & vbCrLf _
                         & "FROM O" & pTableName & " T0   " & vbCrLf _
                         & "INNER JOIN " & pTableName & "1 T1 ON T0.""DocEntry"" = T1.""DocEntry""  " & vbCrLf _
                         & "WHERE T1.""DocEntry"" = " & pDocEntry & " AND T1.""TreeType"" <> 'I' AND T1.""WhsCode"" IN (SELECT ""WhsCode"" FROM ""OWHS"" WHERE ""U_OPT1_TLR_WHS"" <> 'Y')  " & vbCrLf _
                         & "AND T0.""U_OPT1_TLR_MULDEP""='N'"
        End Select

        Return SBOTools.GetSelect(tmpSel) = ""
    End Function
    ''' <summary>
    ''' Reloads Dir\Me(0) and rebuilds ColsOfDoc. XmlResolver is Nothing, so loading fetches no
    ''' external DTD or entity.
    ''' </summary>
    Protected Overrides Sub OpenFile()
        Imp_XmlDoc.XmlResolver = Nothing
        Imp_XmlDoc.Load(Dir & "\" & Me(0))

        ColsOfDoc.Clear()
        If Me(0).StartsWith("STK") Then
            'Nothing to do here, the file is a list of items
        Else
            ' Only LF (REC files) and LC (CDE files) produce numbers. Any other prefix leaves
            ' ColsOfDoc empty, so DocCount returns 0.
            Dim DocType As String = GetDocType(0, Nothing)
            Dim xmlItem As XmlNode, DocNumber As String
            ' Each child of WINDEV_TABLE is one line, and its NumAttendu or NumCommande names its
            ' document. A child without that element makes SelectSingleNode return Nothing, and
            ' the read throws.
            For Each xmlItem In Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes
                DocNumber = ""
                Select Case DocType
                    Case "LF" : DocNumber = xmlItem.SelectSingleNode("NumAttendu").InnerText
                    Case "LC" : DocNumber = xmlItem.SelectSingleNode("NumCommande").InnerText
                End Select

                ' Keeps the first-seen order: numbers 12, 15, 12 give "0"→12 and "1"→15.
                If DocNumber <> "" AndAlso Not ColsOfDoc.ContainsValue(DocNumber) Then ColsOfDoc.Add(ColsOfDoc.Count.ToString, DocNumber)
            Next
        End If


    End Sub

    'Permet de savoir le nombre de documents contenu dans le fichier 
    Public Overrides Function DocCount() As Integer
        ' Reloads the file on every call.
        OpenFile()
        Return ColsOfDoc.Count
    End Function
    'Permet d'exporter un document du fichier 
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' Splits the received file into one file per document number, each copy keeping only the
        ' children with that number. The path is DirDest, then the source name without extension,
        ' then _number.xml, with no separator added. DirDest therefore needs its trailing one:
        ' CDE_x.xml with number 15 gives CDE_x_15.xml.
        OpenFile()
        Dim i As Integer, DocType As String = GetDocType(0, Nothing)
        For i = 0 To ColsOfDoc.Count - 1
            Dim DocPart As String = CStr(ColsOfDoc.Item(i.ToString))
            ' A number containing characters that file names forbid would change the output path,
            ' so it is refused.
            If DocPart.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then Throw New Exception("Numéro de document invalide : " & DocPart)
            Dim newFile As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "_" & DocPart & ".xml"
            Dim partDoc As New System.Xml.XmlDocument()
            partDoc.XmlResolver = Nothing
            ' Copying through InnerXml gives an independent document to prune.
            partDoc.InnerXml = Imp_XmlDoc.InnerXml
            Dim xmlItem As XmlNode, DocNumber As String
' Removing a child breaks the For Each over ChildNodes. After each removal the scan restarts from
' the first child, until a pass removes nothing.
ReCheck:
            For Each xmlItem In partDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes
                DocNumber = ""
                Select Case DocType
                    Case "LF" : DocNumber = xmlItem.SelectSingleNode("NumAttendu").InnerText
                    Case "LC" : DocNumber = xmlItem.SelectSingleNode("NumCommande").InnerText
                End Select

                If DocNumber <> ColsOfDoc.Item(i.ToString) Then partDoc.SelectSingleNode("/WINDEV_TABLE").RemoveChild(xmlItem) : GoTo ReCheck
            Next
            ' An earlier split with the same name is replaced.
            If System.IO.File.Exists(newFile) Then
                System.IO.File.Delete(newFile)
            End If
            partDoc.Save(newFile)
        Next
    End Sub

    'Permet de récupérer le type de document présent dans le fichier
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' The type comes only from the file name prefix: REC gives LF, CDE gives LC, and anything
        ' else (STK stock files included) gives an empty string. The parameters are not used.
        If Me(0).StartsWith("REC") Then
            Return "LF"
        ElseIf Me(0).StartsWith("CDE") Then
            Return "LC"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Decides whether the file's number belongs to a base document or to a transfer request. The
    ''' number must be digits only before it goes into the SQL. The first row of the UNION decides:
    ''' ObjType 1250000001 gives DTS, and any other value gives CF for REC files or CC for CDE
    ''' files. Other prefixes are handled by the base class.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        If Me(0).StartsWith("REC") Then
            Dim RSTmp As SAPbobsCOM.Recordset

            RSTmp = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Select Case Me.GetDocType(0, Nothing)
                Case "LF"
                    Dim NumAttendu, ReqSql As String
                    ' The first Resultat element supplies the number for the whole file.
                    NumAttendu = Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE/Resultat/NumAttendu").InnerText
                    If Not System.Text.RegularExpressions.Regex.IsMatch(NumAttendu, "^\s*[0-9]+\s*$") Then Throw New Exception("Numéro de document invalide : " & NumAttendu)
                    ReqSql = "SELECT ""ObjType"" FROM OPOR WHERE ""DocNum""=" & NumAttendu
                    ReqSql &= " UNION SELECT ""ObjType"" FROM OWTQ WHERE ""DocNum""=" & NumAttendu

                    RSTmp.DoQuery(ReqSql)
                    If RSTmp.Fields.Item(0).Value.ToString = "1250000001" Then
                        Return "DTS"
                    Else
                        Return "CF"
                    End If
            End Select
        ElseIf Me(0).StartsWith("CDE") Then
            Dim RSTmp As SAPbobsCOM.Recordset

            RSTmp = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Select Case Me.GetDocType(0, Nothing)
                Case "LC"
                    Dim NumCde, ReqSql As String
                    NumCde = Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE/Resultat/NumCommande").InnerText
                    If Not System.Text.RegularExpressions.Regex.IsMatch(NumCde, "^\s*[0-9]+\s*$") Then Throw New Exception("Numéro de document invalide : " & NumCde)
                    ReqSql = "SELECT ""ObjType"" FROM ORDR WHERE ""DocNum""=" & NumCde & " "
                    ReqSql &= "UNION SELECT ""ObjType"" FROM OWTQ WHERE ""DocNum""=" & NumCde

                    RSTmp.DoQuery(ReqSql)
                    If RSTmp.Fields.Item(0).Value.ToString = "1250000001" Then
                        Return "DTS"
                    Else
                        Return "CC"
                    End If
            End Select
        Else
            Return MyBase.GetTypeBaseNum(ocomp)
        End If

    End Function

    'Permet de récupérer le numéro de document attendu
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        ' LF reads NumAttendu. Every other type, an empty one included, reads NumCommande.
        OpenFile()
        Select Case Me.GetDocType(0, ocomp)
            Case "LF"
                Return Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE/Resultat/NumAttendu").InnerText
            Case Else
                Return Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE/Resultat/NumCommande").InnerText
        End Select
    End Function
    'Permet de récupérer le nombre de lignes contenu dans le fichier
    Public Overrides Function GetLinesCount() As Integer
        ' Counts every child of WINDEV_TABLE in the last loaded file without reloading it.
        Return Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Count
    End Function
    'Permet de récupérer le numéro de ligne dans le documents de base d'une ligne du fichier
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        ' Reads NumeroLigne of the child at FileLineNumber. A value ending in X gives -1, which
        ' TransformeDoc skips. A value with _ gives the part after the first _: "10_25" has length
        ' 5 and _ at 2, so Right takes 5 − 2 − 1 = 2 characters, "25". Any other value is used
        ' whole, so "12" gives 12.
        Dim Ligne As String

        Ligne = Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Item(FileLineNumber).SelectSingleNode("./NumeroLigne").InnerText
        If Not Right(Ligne, 1) = "X" Then
            If Ligne.IndexOf("_") = -1 Then
                Return CInt(Ligne)
            Else
                Return CInt(Right(Ligne, Ligne.Length - Ligne.IndexOf("_") - 1))
            End If
        Else
            Return -1
        End If
    End Function

    'Permet de récupérer la quantité (variable dans le fichier TLR) pour la ligne concernée
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        ' REC files give the received quantity and others the delivered quantity. CDbl parses with
        ' the current culture.
        Select Case GetDocType(0, Nothing)
            Case "LF"
                Return CDbl(Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Item(FileLineNumber).SelectSingleNode("./QuantiteReceptionnee").InnerText)
            Case Else
                Return CDbl(Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Item(FileLineNumber).SelectSingleNode("./QuantiteLivree").InnerText)
        End Select
    End Function

    Public Function GetTrackingNo(ByVal FileLineNumber As Integer) As String
        Try
            ' Only CDE files carry Tracking. A missing element throws inside the Try and gives an
            ' empty string, which TransformeDoc treats as no package.
            Select Case GetDocType(0, Nothing)
                Case "LC"
                    Return Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Item(FileLineNumber).SelectSingleNode("./Tracking").InnerText
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds oDocDest from oDocSource and the file. It sums quantities per base line, converts
    ''' them to the line's unit and checks them against the open quantity plus tolerance, then
    ''' writes them back to oDocSource. Lines absent from the file are zeroed. It then copies, dates
    ''' and adds the destination in a transaction. It returns Ignore when oDocSource is not the
    ''' file's document.
    ''' </summary>
    Public Overrides Function TransformeDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, ByRef oDocDest As Object, ByVal ListOfTxtItems As String, Optional ByVal BaseDocOnSource As Boolean = True, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        Dim DocType As String = Me.GetDocType(0, ocomp)
        If DocType <> "LF" AndAlso DocType <> "LC" Then Throw New ExceptionSysteme("Ce type de fichier n'est pas géré en import")

        Dim docSourceInit As DataTable, TolerateMaxQty As Double
        Dim tmpSel As String
        Dim DeliveryCoef As Double

        ' Loaded here because the readers used below do not reload.
        OpenFile()
        docSourceInit = New Data.DataTable("DocSourceInitial")

        ' A snapshot of the source lines before any change, which CopieDocTLR uses for BOM ratios.
        ' Quantities are stored as Integer, so CInt rounds them: 2.6 becomes 3.
        docSourceInit.Columns.Add("LineNum", GetType(Integer))
        docSourceInit.Columns.Add("ItemCode", GetType(String))
        docSourceInit.Columns.Add("Quantity", GetType(Integer))

        Dim Linenum As Integer, LineNumInFile As Integer, QuantityInFile As Double, TrackingNo As String
        Dim incr As Integer, ITMCode As Integer, LgCount As Integer, ExpLgCount As Integer
        Dim IngrQtyfromBillOfMat As Double, IngrQtyDelivered As Double, Totalqty As Double
        Dim typeBaseNum As String, LastLineNum As Integer, CurrIncr As Integer

        'Duplication dans un datatable de la quantité initiale du document 
        Dim drSourceDoc As DataRow
        For incr = 0 To oDocSource.Lines.Count - 1

            oDocSource.Lines.SetCurrentLine(incr)
            drSourceDoc = docSourceInit.NewRow
            drSourceDoc.Item(0) = CInt(oDocSource.Lines.LineNum)
            drSourceDoc.Item(1) = CStr(oDocSource.Lines.ItemCode)
            drSourceDoc.Item(2) = CInt(oDocSource.Lines.Quantity)
            docSourceInit.Rows.Add(drSourceDoc)
        Next incr

        ' DocNum is compared as text with the element's InnerText.
        If oDocSource.DocNum.ToString <> Me.GetBaseNum(ocomp) Then Return en_ResultType.Ignore

        'On récupère le pourcentage de tolérance s'il y en a un sur la base de la table des paramètres (un par société)
        DeliveryCoef = 0
        ' A value of 5 in the parameters table gives 0.05.
        DeliveryCoef = Me.GetCoefTolerance()

        Dim tmpClassColis As New clsPackage_Details

        ' Sums quantities per base line and tracking number, skipping X lines. File lines (3,A,2),
        ' (3,A,3), (3,B,1) give 3 → {A:5, B:1}. Lines without tracking share the key "".
        Dim dictTrackNo As New Dictionary(Of Integer, Dictionary(Of String, Double))
        For i As Integer = 0 To Me.GetLinesCount - 1
            LineNumInFile = Me.GetBasedLineNum(i)
            If LineNumInFile <> -1 Then
                TrackingNo = Me.GetTrackingNo(i)
                QuantityInFile = Me.GetQuantity(i)
                If Not dictTrackNo.ContainsKey(LineNumInFile) Then dictTrackNo.Add(LineNumInFile, New Dictionary(Of String, Double))
                If Not dictTrackNo(LineNumInFile).ContainsKey(TrackingNo) Then dictTrackNo(LineNumInFile).Add(TrackingNo, 0)
                dictTrackNo(LineNumInFile)(TrackingNo) += QuantityInFile

            End If
        Next
        ' For each base line named in the file, finds the source line with that LineNum. Source
        ' lines missing from the dictionary are handled after this loop.
        For Each Linenum In dictTrackNo.Keys

            For incr = 0 To oDocSource.Lines.Count - 1
                oDocSource.Lines.SetCurrentLine(incr)
                LastLineNum = CInt(oDocSource.Lines.LineNum)
                If LastLineNum = Linenum Then

                    TolerateMaxQty = CDbl(oDocSource.Lines.Quantity)
                    CurrIncr = 0

                    'Pour chacun des lot/numéros de série de la ligne en cours.....
                    IngrQtyDelivered = 0
                    For Each TrackingNo In dictTrackNo(Linenum).Keys
                        QuantityInFile = dictTrackNo(Linenum)(TrackingNo)
                        CurrIncr = CurrIncr + QuantityInFile
                        tmpSel = ""
                        typeBaseNum = ""
                        ' Each GetTypeBaseNum call reloads the file and queries the database, and
                        ' this happens several times per tracking number.
                        If GetTypeBaseNum(ocomp) = "DTS" Then typeBaseNum = "WTQ1" Else typeBaseNum = IIf(DocType = "LF", "POR1", "RDR1")
                        ' Divides by the same factor the export views multiply by, turning the
                        ' file's stock-unit quantity back into the line's unit. For 24 units
                        ' against a line in boxes of 12 (TUDoc BaseQty 12, AltQty 1; stock unit
                        ' 1/1), the factor is 12 and the result 2. A manual unit (-1) divides by
                        ' 1.00.
                        tmpSel = "select  " & vbCrLf _
                                    & Objets.ValClean(QuantityInFile, False, True) & " / (Case When T0.""UomEntry"" = -1 then 1.00 else  " & vbCrLf _
                                    & "(TUStock.""AltQty"" * TUDoc.""BaseQty"") / (TUStock.""BaseQty"" *TUDoc.""AltQty"" ) end) " & vbCrLf _
                                    & "from " & typeBaseNum & " T0 " & vbCrLf _
                                    & "Inner JOIN  OITM T2 on T0.""ItemCode"" = T2.""ItemCode"" " & vbCrLf _
                                    & "Left JOIN UGP1 TUStock on T2.""UgpEntry"" = TUStock.""UgpEntry"" and TUStock.""UomEntry"" = T2.""IUoMEntry""  " & vbCrLf _
                                    & "Left JOIN UGP1 TUDoc on T2.""UgpEntry"" = TUDoc.""UgpEntry"" and TUDoc.""UomEntry"" = T0.""UomEntry""   " & vbCrLf _
                                    & "Where T0.""DocEntry""=" & oDocSource.DocEntry.ToString & " and T0.""LineNum"" =" & oDocSource.Lines.LineNum.ToString

                        ' IngrQtyDelivered sums the converted quantities of every tracking number
                        ' on this line. Packages receive each tracking number's amount, but only
                        ' outside transfers and only when the tracking number is not empty.
                        IngrQtyfromBillOfMat = CDbl(SBOTools.GetSelect(tmpSel))
                        IngrQtyDelivered += IngrQtyfromBillOfMat

                        'Ajout de la quantité dans la classe qui va calculer les nouvelles quantités ac
                        If Me.GetTypeBaseNum(ocomp) <> "DTS" AndAlso TrackingNo <> "" Then tmpClassColis.Add(TrackingNo, oDocSource.Lines, IngrQtyfromBillOfMat)
                    Next

                    ' QuantityInFile is reused to hold the line's quantity before it is
                    ' overwritten, because the component scaling below divides by it.
                    QuantityInFile = CDbl(oDocSource.Lines.Quantity)

                    ' The ceiling is the open quantity plus tolerance. Open 10 with 0.05 gives
                    ' 10.5, so a file total of 10.5 passes and 11 throws.
                    Totalqty = CDbl(oDocSource.Lines.RemainingOpenQuantity + (oDocSource.Lines.RemainingOpenQuantity * DeliveryCoef))

                    ' For transfer requests only the check runs, and the line quantity is left
                    ' unchanged.
                    If Me.GetTypeBaseNum(ocomp) = "DTS" Then
                        If Totalqty < IngrQtyDelivered Then
                            Throw New ExceptionSBO("La quantité du fichier dépasse la quantité tolérée (Ligne " & oDocSource.Lines.LineNum.ToString & " : " & oDocSource.Lines.ItemCode & " ; En cours : " & oDocSource.Lines.RemainingOpenQuantity.ToString & "; Toléré : " & Totalqty.ToString & " ; Fichier : " & IngrQtyDelivered.ToString & "(" & CurrIncr.ToString & "))")
                        End If
                    Else
                        If (Totalqty >= IngrQtyDelivered) Then
                            ' The line now carries the delivered quantity, and non-BOM lines stop
                            ' here. For a sales BOM parent, the component lines that follow are
                            ' scaled by delivered / original parent quantity: parent 4 with
                            ' component 8, delivered 2, makes the component 8 / 4 × 2 = 4.
                            oDocSource.Lines.Quantity = IngrQtyDelivered
                            If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iSalesTree Then Exit For

                            For ITMCode = incr + 1 To oDocSource.Lines.Count - 1
                                oDocSource.Lines.SetCurrentLine(ITMCode)
                                If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then Exit For 'We've parsed all components (Article > Composant > Substitut) and keep only the father and then update the quantity
                                oDocSource.Lines.Quantity = CDbl(oDocSource.Lines.Quantity / QuantityInFile * IngrQtyDelivered)
                            Next

                            Exit For
                        Else
                            Throw New ExceptionSBO("La quantité du fichier dépasse la quantité tolérée (Ligne " & oDocSource.Lines.LineNum.ToString & " : " & oDocSource.Lines.ItemCode & " ; En cours : " & oDocSource.Lines.RemainingOpenQuantity.ToString & "; Toléré : " & Totalqty.ToString & " ; Fichier : " & IngrQtyDelivered.ToString & "(" & CurrIncr.ToString & "))")
                        End If
                    End If
                End If
            Next
        Next

        'S'il y avait un coeff de tolérance et qu'on n'a pas traité toutes les lignes dans le fichier, les lignes non-traitées doivent être remise a 0 
        For incr = 0 To oDocSource.Lines.Count - 1
            oDocSource.Lines.SetCurrentLine(incr)
            ExpLgCount = CInt(oDocSource.Lines.LineNum)
            Dim founded As Boolean = False
            For ITMCode = 0 To Me.GetLinesCount - 1
                LgCount = Me.GetBasedLineNum(ITMCode)
                If ExpLgCount = LgCount Then founded = True : Exit For
            Next

            ' Source lines without a matching file line, including those whose file lines all end
            ' in X, drop to 0. The copy routines then leave out zero-quantity lines, apart from
            ' the lines CopieDocTLR forces.
            If Not founded Then oDocSource.Lines.Quantity = 0

        Next

        ' Transfers are copied through CopieDocTransfert and other documents through CopieDocTLR,
        ' with ListOfTxtItems as the semicolon-separated list of text items.
        If Me.GetTypeBaseNum(ocomp) = "DTS" Then
            Me.CopieDocTransfert(oDocSource, oDocDest)
        Else
            Me.CopieDocTLR(DocType, docSourceInit, oDocSource, oDocDest, True, , , ListOfTxtItems)
        End If
        ' The date comes only from the first file line: DateReception for REC files,
        ' DateValidation for CDE files.
        If DocType = "LF" Then
            oDocDest.DocDate = SBOTools.DStr2Date(Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Item(0).SelectSingleNode("./DateReception").InnerText)
        Else
            oDocDest.DocDate = SBOTools.DStr2Date(Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes.Item(0).SelectSingleNode("./DateValidation").InnerText)
        End If
        oDocDest.TaxDate = oDocDest.DocDate

        ' oDocDest is late-bound: a stock transfer has DueDate, while marketing documents have
        ' DocDueDate.
        If Me.GetTypeBaseNum(ocomp) = "DTS" Then
            oDocDest.DueDate = oDocDest.DocDate
        Else
            oDocDest.DocDueDate = oDocDest.DocDate
        End If

        ' Packages are built only for CDE files whose base is an order, not a transfer request.
        If DocType = "LC" And Me.GetTypeBaseNum(ocomp) = "CC" Then
            tmpClassColis.flushToDoc(oDocDest)
        End If
        Try
            ' Adding the document, reloading it, updating its addresses and fixing its units all
            ' run in one transaction. Any failure rolls back and rethrows.
            Call SBOTools.StartTransaction("")

            If oDocDest.Add <> 0 Then
                Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)
            End If
            ' Reloading by the new key makes DocEntry and the lines available to the address
            ' update and to the SQL below.
            If oDocDest.GetByKey(ocomp.GetNewObjectKey) = False Then
                Throw New ExceptionSysteme("Impossible d'accéder au document créé")
            End If

            If Me.GetTypeBaseNum(ocomp) <> "DTS" Then
                ' Except for transfers, the document's addresses are updated from the base
                ' document after creation, and the document is then reloaded.
                Dim ErrCode As Integer = SBOTools.DI.Documents.UpdateAdressesfromBaseDocument(oDocSource, oDocDest, True, True)

                If ErrCode <> 0 Then Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)
                If oDocDest.GetByKey(oDocDest.DocEntry) = False Then
                    Throw New ExceptionSysteme("Impossible d'accéder au document aprés modification ")
                End If

                'Mise à jour manuelle des unités de mesure de stockage réelles afin d'afficher la même unité d'article sous le même code de livraison
                If DocType = "LC" Then
                    ' The first statement names real units from OUOM. The second gives manual-unit
                    ' lines (UomEntry -1) the unitMsr of the first line by VisOrder with the same
                    ' item and NumPerMsr, taken from the delivery with the highest DocEntry in
                    ' ODLN.
                    SBOTools.SQLExec("UPDATE DLN8 SET DLN8.""unitMsr"" = OUOM.""UomName"" FROM DLN8 INNER JOIN OUOM on OUOM.""UomEntry""=DLN8.""UomEntry"" where DLN8.""DocEntry"" = " & oDocDest.DocEntry.ToString & " and DLN8.""UomEntry""<>-1")
                    SBOTools.SQLExec("UPDATE DLN8 SET DLN8.""unitMsr"" = V.""unitMsr"" " _
                                     & "FROM DLN8 " _
                                     & "INNER JOIN (" & vbTab & "SELECT DISTINCT ""ItemCode"", ""NumPerMsr"", First_Value(""unitMsr"") over ( PARTITION BY  ""ItemCode"", ""NumPerMsr"" order by ""VisOrder"") ""unitMsr""" & vbTab _
                                     & "FROM DLN1 " & vbTab _
                                     & "WHERE ""DocEntry""= (SELECT Max(""DocEntry"") from ODLN)" & vbTab _
                                     & ") V on V.""ItemCode""= DLN8.""ItemCode"" and V.""NumPerMsr""= DLN8.""NumPerMsr"" where DLN8.""DocEntry"" = " & oDocDest.DocEntry.ToString & " and DLN8.""UomEntry""" & vbTab & "=-1 ")
                End If
            End If
            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        Catch ex As Exception
            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw
        End Try

        Return en_ResultType.Done
    End Function

    ''' <summary>
    ''' Copies oDocSource into oDocDest line by line, linking each copied line to its base line.
    ''' Text items named in pListStdTextLines follow the line before them: they are copied when that
    ''' line was copied or when they open the document, and dropped otherwise. xDict maps source
    ''' line index to destination position for the special lines. L2Cpy turns False when something
    ''' stays open.
    ''' </summary>
    Sub CopieDocTLR(ByRef sDoctype As String, ByRef pDtDocSourceInitial As DataTable, ByRef oDocSource As SAPbobsCOM.Documents, ByRef oDocDest As SAPbobsCOM.Documents, Optional ByVal pDoCopyAltTextLines As Boolean = False, Optional ByVal pDoCopyAltSubTotalLines As Boolean = False, Optional ByVal pDoCopyStdTextLines As Boolean = False, Optional ByVal pListStdTextLines As String = "")

        'copy essential document data
        oDocDest.CardCode = oDocSource.CardCode
        Dim DoLoop As Boolean = True
        Dim DoCopyIngredientLines As Boolean
        Dim i, lineCount, pos As Integer
        Dim List2Process As New Collection
        ' Items are trimmed and upper-cased. Collection.Add throws on a repeated key, so the list
        ' must not name an item twice.
        For i = 0 To pListStdTextLines.Split(";").Length - 1
            List2Process.Add(pListStdTextLines.Split(";")(i).Trim.ToUpper, pListStdTextLines.Split(";")(i).Trim.ToUpper)
        Next
        lineCount = 0
        Dim xDict As Hashtable = New Hashtable
        Dim MaxChildLevel As Integer = 0, L2Cpy As Boolean = True
        Dim IsCompleteIngrLine As Boolean
        Dim FromWhsChgd As Boolean = True

        Const sMsgstring As String = "Le document ne contient pas de ligne"

        Do While lineCount <= oDocSource.Lines.Count - 1

            'First copy all lines before the first occurence of the base document
            If DoLoop = True Then
                ' Copies consecutive text-item lines. Open ones are linked to the base with their
                ' remaining open quantity. Closed ones are added unlinked, with quantity 1 and
                ' their description.
                Do While lineCount <= oDocSource.Lines.Count - 1
                    oDocSource.Lines.SetCurrentLine(lineCount)
                    If Not List2Process.Contains(oDocSource.Lines.ItemCode.ToUpper) Then Exit Do
                    oDocSource.Lines.SetCurrentLine(lineCount)
                    ' The destination starts with one empty line, so Add is called only from the
                    ' second copied line on.
                    If pos <> 0 Then oDocDest.Lines.Add()
                    xDict.Add(lineCount.ToString, pos.ToString)
                    pos = pos + 1
                    If oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                        oDocDest.Lines.BaseType = oDocSource.DocObjectCode
                        oDocDest.Lines.BaseLine = oDocSource.Lines.LineNum
                        oDocDest.Lines.BaseEntry = oDocSource.DocEntry
                        oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode
                        oDocDest.Lines.Quantity = IIf(FromWhsChgd, oDocSource.Lines.RemainingOpenQuantity, 0)
                    Else
                        oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode
                        oDocDest.Lines.ItemDescription = oDocSource.Lines.ItemDescription
                        oDocDest.Lines.Quantity = 1
                    End If
                    SBOTools.DI.UserFieldsCopy(oDocSource.Lines, oDocDest.Lines, True)

                    lineCount = lineCount + 1
                Loop
            End If
            If lineCount <= oDocSource.Lines.Count - 1 Then
                oDocSource.Lines.SetCurrentLine(lineCount)
                'Then, based on the line package, we'll see what part of the document we will copy from the source

                'Once the basedoc has been found, i will take care of knowing if the source doc needs to handle open first parts or only closed part
                If Not List2Process.Contains(oDocSource.Lines.ItemCode.ToUpper) Then
                    Dim ForceIngLn As Boolean = False
                    ' For CDE files, a sales BOM parent counts its component lines. If any
                    ' component has a non-zero quantity, the parent is forced and MaxChildLevel
                    ' holds the count, which then forces each following component while counting
                    ' down. Components with quantities 0 and 3 are therefore both copied, the zero
                    ' one included.
                    If sDoctype = "LC" Then 'Pour les réceptions
                        If oDocSource.Lines.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree Then
                            For i = lineCount + 1 To oDocSource.Lines.Count - 1
                                oDocSource.Lines.SetCurrentLine(i)
                                If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                                    Exit For 'We've parsed all components (Article > Composant > Substitut) and keep only the father and then update the quantity
                                Else
                                    If oDocSource.Lines.Quantity <> 0 Then ForceIngLn = True
                                    MaxChildLevel += 1
                                End If
                            Next
                            If Not ForceIngLn Then MaxChildLevel = 0
                        Else
                            ForceIngLn = False
                        End If
                        oDocSource.Lines.SetCurrentLine(lineCount)
                        If oDocSource.Lines.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient AndAlso MaxChildLevel > 0 Then
                            ForceIngLn = True
                            MaxChildLevel = MaxChildLevel - 1
                        End If

                    End If

                    ' A line is copied when it is open with a non-zero quantity, or when it is
                    ' forced. DoLoop = True lets the text-item lines right after it be copied too.
                    If (oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close And oDocSource.Lines.Quantity <> 0) OrElse ForceIngLn Then
                        DoLoop = True
                        'then, copy the lines 
                        oDocSource.Lines.SetCurrentLine(lineCount)
                        If pos <> 0 Then oDocDest.Lines.Add()
                        xDict.Add(lineCount.ToString, pos.ToString)
                        pos = pos + 1
                        oDocDest.Lines.BaseType = oDocSource.DocObjectCode
                        oDocDest.Lines.BaseLine = oDocSource.Lines.LineNum
                        oDocDest.Lines.BaseEntry = oDocSource.DocEntry
                        oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode

                        ' L2Cpy turns False when a copied line has more open than its new
                        ' quantity, which is a partial delivery: open 10 against quantity 6 turns
                        ' it False. For a BOM parent, its components are checked instead.
                        If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iSalesTree Then
                            If oDocSource.Lines.RemainingOpenQuantity <= oDocSource.Lines.Quantity Then FromWhsChgd = True Else L2Cpy = False
                        Else
                            Dim X As Integer = lineCount + 1
                            IsCompleteIngrLine = False
                            Do While X <= oDocSource.Lines.Count - 1
                                oDocSource.Lines.SetCurrentLine(X)
                                If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then Exit Do
                                If oDocSource.Lines.RemainingOpenQuantity <= oDocSource.Lines.Quantity Then
                                    IsCompleteIngrLine = True
                                Else
                                    IsCompleteIngrLine = False
                                    Exit Do
                                End If
                                X = X + 1
                            Loop
                            If IsCompleteIngrLine Then FromWhsChgd = True Else L2Cpy = False
                        End If

                        ' Copied lines take the Quantity that TransformeDoc left on the source
                        ' line.
                        oDocDest.Lines.Quantity = oDocSource.Lines.Quantity
                        SBOTools.DI.UserFieldsCopy(oDocSource.Lines, oDocDest.Lines, True)

                        'Copy the Additional expenses of the doc src line
                        Dim Ctr As Integer = 0, lineCnt2 As Integer
                        ' Line expenses with a non-zero code are copied by group, and the first
                        ' uses the expense row that already exists.
                        For lineCnt2 = 0 To oDocSource.Lines.Expenses.Count - 1
                            oDocSource.Lines.Expenses.SetCurrentLine(lineCnt2)

                            'Copy Line AddionalExpences if needed
                            If oDocSource.Lines.Expenses.ExpenseCode <> 0 Then
                                If Ctr <> 0 Then oDocDest.Lines.Expenses.Add()
                                oDocDest.Lines.Expenses.LineNumber = oDocDest.Lines.LineNum
                                oDocDest.Lines.Expenses.BaseGroup = oDocSource.Lines.Expenses.GroupCode
                                oDocDest.Lines.Expenses.GroupCode = oDocSource.Lines.Expenses.GroupCode
                                Ctr = Ctr + 1
                            End If
                        Next

                    Else
                        ' A skipped line stops the text-item lines after it from being copied. If
                        ' that line is still open, it also marks the document as partial.
                        DoLoop = False
                        If oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then L2Cpy = False
                    End If
                End If
            End If

            lineCount = lineCount + 1
        Loop

        'First check all items that has components and copy ingredients so that obsolete components are removed from the document
        If sDoctype = "LC" Then
            ' For CDE files, each sales BOM parent's destination quantity is recomputed from its
            ' components. A component's ratio is its initial quantity over the parent's initial
            ' quantity from pDtDocSourceInitial, and its current quantity divided by that ratio
            ' gives a number of parent sets.
            Dim QtyInNomenclature As Integer, ItemCodeIn2Pack As String, incr As Integer, FatherOpenQty As Integer, dicRowDelivL As Integer, dicRowDelivQty As Integer, IngrLgNum1 As Integer
            Dim IngrLgNum2 As Integer, ComanQty As Integer, DeliveredQty As Integer, tmpQtyExp As Integer, tmpItmCode As String, incr2 As Integer
            Dim drMyRow As DataRow, ItemCode As String, MinChildQty As Integer
            Using DtTest As New DataTable("Ingrediant")

                ' The ratio column is Double, so ratios are not rounded: 8 / 3 stays 2.67 and 1 / 3
                ' stays 0.33. Parent 2 and component 8 give ratio 4, and 4 delivered makes the
                ' parent 1.
                DtTest.Columns.Add("QtyInNomenclature", GetType(Double))
                DtTest.Columns.Add("QtyDelivered", GetType(Integer))

                For lineCount = 0 To oDocSource.Lines.Count - 1
                    oDocSource.Lines.SetCurrentLine(lineCount)
                    If oDocSource.Lines.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree Then

                        incr = lineCount + 1
                        ' The parent's own open quantity caps the result below.
                        FatherOpenQty = CInt(oDocSource.Lines.RemainingOpenQuantity)
                        ' Looks up the parent's initial quantity in the snapshot by LineNum;
                        ' DeliveredQty holds that initial value, not a delivery.
                        For Each drMyRow In pDtDocSourceInitial.Rows
                            dicRowDelivQty = oDocSource.Lines.LineNum
                            dicRowDelivL = CInt(drMyRow("Linenum"))
                            If oDocSource.Lines.LineNum = drMyRow("Linenum") Then
                                tmpQtyExp = CInt(drMyRow("Quantity"))
                                DeliveredQty = CInt(drMyRow("Quantity"))
                            End If
                        Next

                        MinChildQty = 0
                        DoCopyIngredientLines = False
                        DtTest.Rows.Clear()

                        'Get the items into the bom
                        Do While incr <= oDocSource.Lines.Count - 1
                            oDocSource.Lines.SetCurrentLine(incr)
                            ItemCodeIn2Pack = oDocSource.Lines.ItemCode

                            If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                                Exit Do
                            Else
                                For Each drMyRow In pDtDocSourceInitial.Rows
                                    IngrLgNum1 = oDocSource.Lines.LineNum
                                    IngrLgNum2 = drMyRow("Linenum")
                                    If oDocSource.Lines.LineNum = drMyRow("Linenum") Then
                                        ComanQty = CInt(drMyRow("Quantity"))
                                        QtyInNomenclature = CInt(drMyRow("Quantity"))
                                    End If
                                Next
                            End If

                            drMyRow = DtTest.NewRow()
                            drMyRow(0) = QtyInNomenclature / DeliveredQty
                            drMyRow(1) = oDocSource.Lines.Quantity
                            DtTest.Rows.Add(drMyRow)
                            ' The parent is recomputed only when at least one component still has
                            ' a quantity.
                            If drMyRow(1) <> 0 Then DoCopyIngredientLines = True
                            incr += 1
                        Loop


                        If DoCopyIngredientLines Then
                            For Each drMyRow In DtTest.Rows
                                ' Keeps the largest quotient, rounded by CInt. With ratios 4 and 2
                                ' and components now at 8 and 2, the quotients are 2 and 1, so the
                                ' result is 2; a parent open quantity of 1 then sets the
                                ' destination parent to 1.
                                If MinChildQty < drMyRow(1) / drMyRow(0) Then MinChildQty = CInt(drMyRow(1) / drMyRow(0))
                            Next

                            'Restore the value of the father to the RemQty
                            oDocSource.Lines.SetCurrentLine(lineCount)
                            tmpItmCode = oDocSource.Lines.ItemCode
                            ' Every destination line with the parent's item code receives the
                            ' value, not only the line copied from this parent.
                            For incr2 = 0 To oDocDest.Lines.Count - 1
                                oDocDest.Lines.SetCurrentLine(incr2)
                                ItemCode = oDocDest.Lines.ItemCode
                                If ItemCode = tmpItmCode Then
                                    If MinChildQty < FatherOpenQty Then oDocDest.Lines.Quantity = MinChildQty Else oDocDest.Lines.Quantity = FatherOpenQty
                                End If
                            Next

                        End If
                    End If
                Next
            End Using
        End If

        ' When anything stayed partial, the linked text-item lines at the top of the destination
        ' get quantity 0. The loop stops at the first line that is not a text item.
        If Not L2Cpy Then
            'S'il y a eu une rupture de stock partielle entraînant une ouverture de document initial

            lineCount = 0
            Do While lineCount <= oDocDest.Lines.Count - 1
                oDocDest.Lines.SetCurrentLine(lineCount)
                If Not List2Process.Contains(oDocDest.Lines.ItemCode.ToUpper) Then Exit Do
                If oDocDest.Lines.BaseType > 0 Then
                    oDocDest.Lines.Quantity = 0
                End If
                lineCount = lineCount + 1
            Loop
        End If

        'copy all elements of sptext based on the base document
        Dim FirstPass As Boolean = False
        If pDoCopyAltTextLines OrElse pDoCopyAltSubTotalLines Then

            With oDocSource.SpecialLines
                If Not (.Count = 1 And .AfterLineNumber = 0 And .LineText = "" And .LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text) Then
                    For lineCount = 0 To .Count - 1
                        .SetCurrentLine(lineCount)
                        ' Lines at the top (-1) are kept. Other lines are kept only when the line
                        ' they follow was copied, and are then reattached after that line's new
                        ' position from xDict.
                        If .AfterLineNumber = -1 Then
                        Else
                            'Test if base document has been copy to the new document. avoid copy if not
                            If Not xDict.ContainsKey(.AfterLineNumber.ToString) Then Continue For
                        End If

                        If ((pDoCopyAltTextLines AndAlso .LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text) OrElse (pDoCopyAltSubTotalLines And .LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Subtotal)) Then
                            If FirstPass Then oDocDest.SpecialLines.Add()
                            FirstPass = True
                            If .AfterLineNumber = -1 Then
                                oDocDest.SpecialLines.AfterLineNumber = -1
                            Else
                                oDocDest.SpecialLines.AfterLineNumber = CInt(xDict(.AfterLineNumber.ToString))
                            End If
                            oDocDest.SpecialLines.LineType = .LineType
                            oDocDest.SpecialLines.LineText = .LineText
                        End If
                    Next
                End If
            End With
        End If

        'Document user fields copy
        SBOTools.DI.UserFieldsCopy(oDocSource, oDocDest, True)
        ' pos counts the copied lines, and zero means there is nothing to add.
        If pos = 0 Then Throw New ExceptionSysteme(sMsgstring)

        pos = 0
        ' Open header expenses with a non-zero code are linked to the base document, line by line.
        For lineCount = 0 To oDocSource.Expenses.Count - 1
            oDocSource.Expenses.SetCurrentLine(lineCount)
            'Copy Doc AddionalExpences if needed
            If oDocSource.Expenses.Status = SAPbobsCOM.BoStatus.bost_Open AndAlso oDocSource.Expenses.ExpenseCode <> 0 Then
                If pos <> 0 Then oDocDest.Expenses.Add()
                pos = pos + 1
                oDocDest.Expenses.BaseDocEntry = oDocSource.DocEntry
                oDocDest.Expenses.BaseDocLine = oDocSource.Expenses.LineNum
                oDocDest.Expenses.BaseDocType = oDocSource.DocObjectCode
            End If
        Next lineCount

    End Sub

    ''' <summary>
    ''' Copies the transfer request's warehouses and each open line with a non-zero quantity, linked
    ''' to its base line. Quantities come from the source as TransformeDoc left them, so zeroed
    ''' lines are left out.
    ''' </summary>
    Sub CopieDocTransfert(ByRef oDocSource As SAPbobsCOM.StockTransfer, ByRef oDocDest As SAPbobsCOM.StockTransfer)

        'copy essential document data
        oDocDest.CardCode = oDocSource.CardCode
        oDocDest.ToWarehouse = oDocSource.ToWarehouse
        oDocDest.FromWarehouse = oDocSource.FromWarehouse

        'Then copy all lines of the base document
        Dim lineCount, pos As Integer
        lineCount = 0
        pos = 0
        Do While lineCount <= oDocSource.Lines.Count - 1
            If lineCount <= oDocSource.Lines.Count - 1 Then
                oDocSource.Lines.SetCurrentLine(lineCount)
                If oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close And oDocSource.Lines.Quantity <> 0 Then
                    oDocSource.Lines.SetCurrentLine(lineCount)
                    If pos <> 0 Then oDocDest.Lines.Add()
                    pos = pos + 1
                    oDocDest.Lines.BaseType = CType(5, SAPbobsCOM.InvBaseDocTypeEnum)
                    oDocDest.Lines.BaseLine = oDocSource.Lines.LineNum
                    oDocDest.Lines.BaseEntry = oDocSource.DocEntry
                    oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode
                    oDocDest.Lines.Quantity = oDocSource.Lines.Quantity
                    SBOTools.DI.UserFieldsCopy(oDocSource.Lines, oDocDest.Lines, True)
                End If
                lineCount = lineCount + 1
            End If
        Loop

        'Document user fields copy
        SBOTools.DI.UserFieldsCopy(oDocSource, oDocDest, True)

        'Check if at least one line will be copied to the new doc
        If pos = 0 Then Throw New ExceptionSysteme("Le document ne contient pas de ligne")

    End Sub

    ''' <summary>
    ''' Applies a stock file: each child sets the item's U_OPT1_TLR_STK and U_OPT1_TLR_DTESTK, then
    ''' recomputes U_OPT1_TLR_STKSAP, which feeds the formatted search from CheckInstall. CptOk is
    ''' reset but cptErr is not. A failing item only adds to cptErr, and LastErrorString keeps the
    ''' last message.
    ''' </summary>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

        Dim oRecSet As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            OpenFile()

            CptOk = 0

            For Each xmlItem As XmlNode In Imp_XmlDoc.SelectSingleNode("/WINDEV_TABLE").ChildNodes
                Try
                    Dim CardCode As String = xmlItem.SelectSingleNode("CodeArticle").InnerText
                    Dim DateStock As String = xmlItem.SelectSingleNode("DateInventaire").InnerText
                    Dim QteStock As String = xmlItem.SelectSingleNode("QuantiteStock").InnerText

                    ' The quantity goes into the SQL unchanged, so it must be a plain number with
                    ' an optional minus sign and a dot decimal, such as -3 or 12.50.
                    If Not System.Text.RegularExpressions.Regex.IsMatch(QteStock, "^\s*-?[0-9]+(\.[0-9]+)?\s*$") Then Throw New Exception("Quantité invalide : " & QteStock)
                    ' Item codes match regardless of case. The stock is overwritten only when no
                    ' date is stored or the stored one is not after the file's DateInventaire in
                    ' the SQL comparison, so an older file does not replace newer figures.
                    oRecSet.DoQuery("UPDATE OITM SET ""U_OPT1_TLR_STK""=" & QteStock & " , ""U_OPT1_TLR_DTESTK""='" & Objets.StrClean(DateStock, False) & "' where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CardCode, False) & "') and (""U_OPT1_TLR_DTESTK"" is null or ""U_OPT1_TLR_DTESTK""<='" & Objets.StrClean(DateStock, False) & "')")
                    ' The stock on the SAP side is the sum of OnHand over flagged warehouses. An
                    ' item with no such row gets NULL through the LEFT JOIN.
                    oRecSet.DoQuery("UPDATE T1  " & vbCrLf _
                                    & "SET T1.""U_OPT1_TLR_STKSAP""=V.""STOCKSAP"" " & vbCrLf _
                                    & "FROM OITM T1 " & vbCrLf _
                                    & vbTab & "LEFT JOIN ( " & vbCrLf _
                                    & vbTab & vbTab & "SELECT ""ItemCode"", Sum(coalesce(""OnHand"",0)) AS STOCKSAP from OITW T0 " & vbCrLf _
                                    & vbTab & vbTab & vbTab & "INNER JOIN OWHS T1 ON T0.""WhsCode""=T1.""WhsCode"" " & vbCrLf _
                                    & vbTab & vbTab & vbTab & "WHERE T1.""U_OPT1_TLR_WHS""='Y'  " & vbCrLf _
                                    & vbTab & vbTab & vbTab & "GROUP BY ""ItemCode"" " & vbCrLf _
                                    & vbTab & vbTab & ") V ON T1.""ItemCode""= V.""ItemCode"" " & vbCrLf _
                                    & "where UPPER(T1.""ItemCode"")=UPPER('" & Objets.StrClean(CardCode, False) & "')")

                    CptOk += 1
                Catch ex As Exception
                    Me.LastErrorString = ex.Message
                    cptErr += 1
                End Try
            Next

            modFileFormatTools.ReleaseComObject(oRecSet)

        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRecSet)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Turns the percentage from the first row of the parameters table into a fraction: 5 gives
    ''' 0.05 and NULL gives 0. Any error is logged and returns 0, so the import then allows no
    ''' overrun.
    ''' </summary>
    Public Function GetCoefTolerance() As Double
        Try
            Dim ReqSql As String = "SELECT TOP 1 COALESCE(""P"".""U_CoefTolerance"", 0) " & _
                                   "FROM """ & ParamsTableTLR & """ ""P"""
            Return Objets.xVal(SBOTools.GetSelect(ReqSql)) / 100
        Catch ex As Exception
            AddLog("Erreur lors de la récupération du coefficent de tolérance (" & ParamsTableTLR & "), ce coefficent sera à 0 : " & vbCrLf & ex.Message, 3)
            AddLog("StackTrace : " & ex.StackTrace, 6)
            Return 0
        End Try
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Function GetExtNum() As String

    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String

    End Function


    ''' <summary>
    ''' Collects package contents during TransformeDoc as tracking number → item code → UoMEntry →
    ''' running total. flushToDoc then writes them as the destination's packages.
    ''' </summary>
    Private Class clsPackage_Details
        Private ListOfColis As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, clsPackageItem_Details)))
        ''' <summary>
        ''' Empty tracking numbers are ignored. The unit name and factor come from the first line
        ''' seen for a given tracking, item and unit, and later calls only add quantity. Two lines
        ''' of item A in the same unit under tracking T, with 2 and 1, give one entry of 3.
        ''' </summary>
        Public Sub Add(ByVal TrackingNo As String, ByRef docLines As SAPbobsCOM.Document_Lines, ByVal UomQty As Double)
            If TrackingNo <> "" Then
                If Not Me.ListOfColis.ContainsKey(TrackingNo) Then Me.ListOfColis.Add(TrackingNo, New Dictionary(Of String, Dictionary(Of Integer, clsPackageItem_Details)))
                If Not Me.ListOfColis.Item(TrackingNo).ContainsKey(docLines.ItemCode) Then Me.ListOfColis.Item(TrackingNo).Add(docLines.ItemCode, New Dictionary(Of Integer, clsPackageItem_Details))
                If Not Me.ListOfColis.Item(TrackingNo).Item(docLines.ItemCode).ContainsKey(docLines.UoMEntry) Then Me.ListOfColis.Item(TrackingNo).Item(docLines.ItemCode).Add(docLines.UoMEntry, New clsPackageItem_Details(docLines.UoMEntry, docLines.MeasureUnit, docLines.UnitsOfMeasurment))
                Me.ListOfColis(TrackingNo)(docLines.ItemCode)(docLines.UoMEntry).add(UomQty)
            End If
        End Sub

        ''' <summary>
        ''' Writes one package per tracking number, numbered 1, 2, … with U_OPT1_UPS_TRACK set, and
        ''' inside it one item per item and unit pair. The first package, and the first item of each
        ''' package, use the row the DI object already holds, so Add is called only from the second.
        ''' </summary>
        Public Sub flushToDoc(ByRef odocDest As SAPbobsCOM.Documents)
            Dim pckNumber As Integer = 1
            For Each ColisName As String In Me.ListOfColis.Keys
                If pckNumber > 1 Then odocDest.Packages.Add()
                odocDest.Packages.Number = pckNumber
                odocDest.Packages.UserFields.Fields.Item("U_OPT1_UPS_TRACK").Value = ColisName
                Dim pckelt As Integer = 1
                For Each ItemCode As String In Me.ListOfColis(ColisName).Keys
                    For Each ItemUomEntry As Integer In Me.ListOfColis(ColisName)(ItemCode).Keys
                        If pckelt > 1 Then odocDest.Packages.Items.Add()
                        odocDest.Packages.Items.ItemCode = ItemCode

                        Me.ListOfColis(ColisName)(ItemCode)(ItemUomEntry).flushDetails(odocDest.Packages.Items)

                        pckelt += 1
                    Next
                Next
                pckNumber += 1
            Next
        End Sub
        ''' <summary>
        ''' Holds the total of one item in one unit within one package, together with the unit
        ''' entry, name and factor that flushDetails writes.
        ''' </summary>
        Private Class clsPackageItem_Details
            Private UOMEntry As Integer
            Private UnitMsr As String
            Private UnitOfMesurement As Double
            Private TotalQuantity As Double = 0

            Public Sub New(ByVal pUoMEntry As Integer, ByVal pMeasureUnit As String, ByVal pUnitsOfMeasurment As Double)
                Me.UOMEntry = pUoMEntry
                Me.UnitMsr = pMeasureUnit
                Me.UnitOfMesurement = pUnitsOfMeasurment
            End Sub
            Public Sub add(ByVal pQuantity As Double)
                Me.TotalQuantity += pQuantity
            End Sub
            Public Sub flushDetails(ByRef odocItemsPackages As SAPbobsCOM.DocumentPackageItems)
                odocItemsPackages.UoMEntry = Me.UOMEntry
                odocItemsPackages.UnitsOfMeasurement = Me.UnitOfMesurement
                odocItemsPackages.Quantity = Me.TotalQuantity
            End Sub
        End Class
    End Class
End Class
