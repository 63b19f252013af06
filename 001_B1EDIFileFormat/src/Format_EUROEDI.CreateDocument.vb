' Turns a fixed-width EUROEDI order file into an EDI sales document through the SAP Business One
' DI API. CreateDocument reads the file record by record in a fixed order (I, E, A, C, then L),
' fills a clsDocBaseEDI header, finds the business partner and its addresses by EAN location code,
' and stages the order lines in a DataTable. A second pass over that table prices each line. The
' price comes either from the item's own weight-banded columns or from the customer group's grid
' in @PRIXREMISE/@LPRIXREMISE, and that choice is made once for the whole document. The summed
' quantity of all lines picks the price band, so every L record must be read before any line is
' priced.
Imports B1_EDI_FileFormat.modFileFormatTools

Partial Public Class Format_EUROEDI
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns Ignore without reading the file when GetDocType does not report an order ("CC").
    ''' Otherwise it returns whatever DocEDI.Save returns. Any failure is rethrown as
    ''' ExceptionSysteme, after its message has been stored in LastErrorString.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType


        ' IIf produces an empty string or "not", so the log reads for example "ocomp is connected"
        ' or "ADOcn is not nothing".
        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn is " & IIf(ADOcn Is Nothing, "", "not") & " nothing)", 4)

        ' Only the order branch assigns this. The other branch returns Ignore directly.
        Dim Result As en_ResultType
        Dim ErrMsg As String = ""
        Dim sql As String = ""
        Dim oRs As SAPbobsCOM.Recordset
        Dim oRsB As SAPbobsCOM.Recordset
        Dim DocEDI As clsDocBaseEDI
        Dim EcotaxeAffichage As IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement
        ' Counts how many price-grid rows were examined when the file supplies a price, so the
        ' code can tell afterwards whether a match was found.
        Dim i As Integer

        ' The outer handler records the message for the caller. The inner handler below wraps
        ' every error again with its stack trace, so a reported message can carry two traces.
        Try

            ' Both recordsets are released in the inner Finally, which also runs on the early
            ' Return for ignored documents. oRs is reused for every query in the method, so each
            ' DoQuery discards the previous result.
            oRs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRsB = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try

                DocEDI = New clsDocBaseEDI(ocomp)

                '----- Recup info -----
                EcotaxeAffichage = IXVINOR_SBOClass.clsEcotaxe.GetEcotaxeManagementInCompany(ocomp)

                Dim Found As Boolean = False
                ' Only the order type is handled. Any other type code falls to Case Else.
                Select Case GetDocType(0, ocomp)

                    Case "CC"

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Commande", 5)

                        ' A freshly parsed order starts as Waiting, with an acknowledgement value
                        ' of 0.
                        DocEDI.StatusB1EDI = clsDocBaseEDI.en_StatusB1EDI.Waiting
                        DocEDI.AccuseB1EDI = 0
                        DocEDI.DocTypeB1EDI = "CC"

                        ' Taxes are subtracted only when the format-level withImportTaxes flag and
                        ' the caller's pSubtractTaxes are both True.
                        DocEDI.SubtractTaxes = withImportTaxes And pSubtractTaxes

                        '****************************************
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", 5)
                        ' OpenFile must run before FileString is wrapped in the reader. Each loop
                        ' below reads one line ahead and tests its first character, which is the
                        ' record type.
                        OpenFile()
                        Dim str As New IO.StringReader(FileString)
                        Dim Ligne As String = str.ReadLine()
                        Dim Enregistrement As String
                        Dim strInfos As String
                        Dim EnteteNonTrouvee As String = String.Empty
                        Dim strLastDateEFile As Date = Now()
                        Dim cardCode As String = ""
                        Dim cardName As String = ""
                        Dim strRef As String = ""
                        Dim ArticleNonTrouve As String = ""

                        '****************************************
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie I", 5)
                        ' Left returns an empty string when ReadLine hits end of file and yields
                        ' Nothing. An empty file therefore fails here with the missing-I message,
                        ' and each later While loop simply stops at end of file.
                        Enregistrement = Left(Ligne, 1)
                        If Enregistrement <> "I" Then
                            Throw New ExceptionSysteme("Il n'y a pas d'enregistrement I.")
                        End If
                        ' The message type sits at 0-based offset 59, six characters long. A line
                        ' shorter than 65 characters throws ArgumentOutOfRangeException, which the
                        ' inner Catch turns into ExceptionSysteme.
                        If Ligne.Substring(59, 6) <> "ORDERS" Then
                            Throw New ExceptionSysteme("Le document n'est pas une commande.")
                        End If

                        ' Any company database whose name contains TEST, in any letter case, marks
                        ' the document as a test. Not (0) evaluates to -1.
                        If ocomp.CompanyDB.ToUpper().Contains("TEST") Then
                            DocEDI.TestCode = Not (0)
                        Else
                            DocEDI.TestCode = 0
                        End If

                        ' The sender code is 13 characters starting at offset 1. The interchange
                        ' number is 14 characters starting at offset 45.
                        DocEDI.EmetteurCode = Ligne.Substring(1, 13) 'CodeEDI Magasin
                        Enregistrement = Ligne.Substring(14, 9)
                        DocEDI.InterchangeCode = Ligne.Substring(45, 14) 'No du Doc

                        '****************************************
                        Dim DocNum As String = ""
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie E", 5)
                        ' The second line must be an E (document header) record, or the import
                        ' stops.
                        Ligne = str.ReadLine()
                        Enregistrement = Left(Ligne, 1)
                        If Enregistrement = "E" Then
                            ' The customer's order number is 35 characters starting at offset 1,
                            ' with spaces trimmed.
                            Enregistrement = Ligne.Substring(1, 35)
                            DocNum = Trim(Enregistrement)

                            DocEDI.DocClientNum = DocNum
                            Enregistrement = Ligne.Substring(40, 3)
                            Enregistrement = Ligne.Substring(43, 3)

                            If Ligne.Substring(46, 8) <> "" Then
                                ' The 8-character date at offset 46 becomes both the interchange
                                ' date and the customer document date.
                                DocEDI.InterchangeDate = IXVINOR_SBOClass.SBOTools.DStr2Date(Ligne.Substring(46, 8))
                                DocEDI.DocClientDate = IXVINOR_SBOClass.SBOTools.DStr2Date(Ligne.Substring(46, 8))
                            Else
                                DocEDI.InterchangeDate = Now()
                                DocEDI.DocClientDate = Now()
                            End If
                            ' The due date is the 8 characters at offset 54, parsed by the same
                            ' DStr2Date helper.
                            DocEDI.DocClientDueDate = IXVINOR_SBOClass.SBOTools.DStr2Date(Ligne.Substring(54, 8))

                        Else
                            Throw New ExceptionSysteme("Il n'y a pas d'enregistrement E.")

                        End If

                        '****************************************
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie A", 5)
                        ' Each A record names a partner role in the trimmed 3 characters at offset
                        ' 40. IV is the billing location, DP the delivery location, and the listed
                        ' other roles are only logged. Any unlisted role aborts the import.
                        Dim TypePartenaire As String = ""
                        Dim CodeEAN_DP As String = ""
                        Dim CodeEAN_IV As String = ""
                        Dim AOBexiste As Boolean = False
                        Dim AIVExiste As Boolean = False
                        Dim WhsCode As String = ""
                        Dim GroupCode As String = ""
                        Ligne = str.ReadLine()
                        Enregistrement = Left(Ligne, 1)
                        ' Addresses are resolved after this loop, using the cardCode found on the
                        ' DP record. The A records can therefore come in any order, but IV and DP
                        ' data only count if a DP record appears. If several DP records appear,
                        ' the last one wins.
                        While Enregistrement = "A"
                            TypePartenaire = Ligne.Substring(40, 3)
                            Select Case Trim(TypePartenaire)
                                Case "IV"
                                    AIVExiste = Not (0)
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Enregistrement & "-" & TypePartenaire, 5)
                                    ' The EAN field is 17 characters at offset 43. It is trimmed
                                    ' and cut to its first 13 characters.
                                    CodeEAN_IV = Left(Trim(Ligne.Substring(43, 17)), 13) 'Code EAN adresse de facturation
                                    ' The whole IV line is kept so its address fields can be used
                                    ' later if no matching bill-to address exists in the database.
                                    EnteteNonTrouvee = Ligne

                                Case "DP"
                                    AOBexiste = Not (0)
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Enregistrement & "-" & TypePartenaire, 5)
                                    CodeEAN_DP = Left(Trim(Ligne.Substring(43, 17)), 13)  'Code EAN livraison A-DP
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du partenaire avec le code EAN : " & CodeEAN_DP & " de la partie A-OB", 5)
                                    ' The partner is first looked up by the location number on its
                                    ' master record (OCRD). Only if that finds nothing is it
                                    ' looked up through any of its addresses (CRD1), taking the
                                    ' first match. Failing both, the import throws ExceptionSBO.
                                    sql = "SELECT ""CardCode"", ""CardName"", COALESCE(""U_WhsCode"",'') AS ""U_WhsCode"", ""GroupCode"" FROM OCRD WHERE ""GlblLocNum"" = '" & IXVINOR_ClassLib.Objets.StrClean(CodeEAN_DP, False) & "'"
                                    AddLog("A-DP partenaire par GlblLocNum principale: " & sql, 6)
                                    oRs.DoQuery(sql)
                                    If Not oRs.EoF Then
                                        cardCode = oRs.Fields.Item("CardCode").Value.ToString()
                                        cardName = oRs.Fields.Item("CardName").Value.ToString()
                                        ' COALESCE turns a NULL warehouse into an empty string, so
                                        ' a partner with no warehouse set, whether NULL or blank,
                                        ' gets the fixed default warehouse code.
                                        If oRs.Fields.Item("U_WhsCode").Value.ToString() = "" Then
                                            WhsCode = "P_ROBINE"
                                        Else
                                            WhsCode = oRs.Fields.Item("U_WhsCode").Value.ToString
                                        End If
                                        GroupCode = oRs.Fields.Item("GroupCode").Value.ToString()
                                    Else
                                        sql = "SELECT top 1 cli.""CardCode"", cli.""CardName"", COALESCE(cli.""U_WhsCode"",'') AS ""U_WhsCode"", "
                                        sql &= "cli.""GroupCode"" FROM OCRD cli "
                                        sql &= "INNER join CRD1 adr ON adr.""CardCode"" = cli.""CardCode"" "
                                        sql &= "WHERE adr.""GlblLocNum"" = '" & Replace(CodeEAN_DP, "'", "''") & "' "
                                        AddLog("A-DP partenaire par GlblLocNum adresse: " & sql, 6)
                                        oRs.DoQuery(sql)
                                        If Not oRs.EoF Then
                                            cardCode = oRs.Fields.Item("CardCode").Value.ToString()
                                            cardName = oRs.Fields.Item("CardName").Value.ToString()
                                            If oRs.Fields.Item("U_WhsCode").Value.ToString() = "" Then
                                                WhsCode = "P_ROBINE"
                                            Else
                                                WhsCode = oRs.Fields.Item("U_WhsCode").Value.ToString()
                                            End If
                                            GroupCode = oRs.Fields.Item("GroupCode").Value.ToString()
                                        Else
                                            Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & CodeEAN_DP & ".")
                                        End If
                                    End If
                                    DocEDI.EANDocCardCode = CodeEAN_DP
                                    DocEDI.DocCardCode = cardCode
                                    DocEDI.DocCardName = cardName
                                    ' The customer name is two 35-character parts at offsets 63
                                    ' and 98. The second part is appended after a space only when
                                    ' it is not blank.
                                    DocEDI.DocCardClientName = Trim(Ligne.Substring(63, 35))
                                    If Trim(Ligne.Substring(98, 35)) <> "" Then
                                        DocEDI.DocCardClientName &= " " & Trim(Ligne.Substring(98, 35))
                                    End If
                                    ' The partner's group code is stored on the document. The
                                    ' group-tariff query further down relies on the same partner
                                    ' group.
                                    DocEDI.UserFields("U_GroupCode") = GroupCode

                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de l'adresse de livraison avec le code EAN : " & CodeEAN_DP & " de la partie A-DP", 5)
                                    ' A ship-to address (type S) of this partner that carries the
                                    ' same EAN is preferred, and only this path sets CodeAddressS.
                                    ' Otherwise the address is copied from the A-DP line: street
                                    ' at offset 133, block at 168, 5-character zip at 203, city at
                                    ' 208, 3-character country at 243, with FR when the country is
                                    ' blank.
                                    sql = "SELECT ""Address"", ""Street"", ""Block"", ""ZipCode"", ""City"", ""Country"" FROM  CRD1 WHERE ""CardCode"" = '" & cardCode & "' AND ""GlblLocNum"" = '" & Replace(CodeEAN_DP, "'", "''") & "' AND ""AdresType"" = 'S'"
                                    AddLog("A-DP: " & sql, 6)
                                    oRs.DoQuery(sql)
                                    If Not oRs.EoF Then
                                        DocEDI.CodeAddressS = oRs.Fields.Item("Address").Value.ToString()
                                        DocEDI.AddressS = oRs.Fields.Item("Street").Value.ToString
                                        DocEDI.Address2S = oRs.Fields.Item("Block").Value.ToString()
                                        DocEDI.ZipCodeS = oRs.Fields.Item("ZipCode").Value.ToString
                                        DocEDI.CityS = oRs.Fields.Item("City").Value.ToString()
                                        DocEDI.CountryS = oRs.Fields.Item("Country").Value.ToString
                                    Else
                                        DocEDI.AddressS = Trim(Ligne.Substring(133, 35))
                                        DocEDI.Address2S = Trim(Ligne.Substring(168, 35))
                                        DocEDI.ZipCodeS = Trim(Ligne.Substring(203, 5))
                                        DocEDI.CityS = Trim(Ligne.Substring(208, 35))
                                        DocEDI.CountryS = Trim(Ligne.Substring(243, 3))
                                        If DocEDI.CountryS = "" Then
                                            DocEDI.CountryS = "FR"
                                        End If
                                    End If
                                Case "OB", "SE", "OF", "PC", "SF", "UD", "LP", "LSP"
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Enregistrement & "-" & TypePartenaire & " : Pas d'écriture", 3)
                                    ' These roles produce no data on the document. The line is
                                    ' only logged.
                                    CodeEAN_DP = Left(Trim(Ligne.Substring(43, 17)), 13)

                                Case Else
                                    Throw New ExceptionSysteme("Le type de partenaire '" & TypePartenaire & "' n'est pas géré par B1-EDI.")

                            End Select


                            Ligne = str.ReadLine()
                            Enregistrement = Left(Ligne, 1)
                        End While


                        ' Without an IV record, the bill-to address is the partner's default one:
                        ' the CRD1 type-B row whose name equals OCRD.BillToDef.
                        If Not (AIVExiste) Then

                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de l'adresse de facturation par défaut du partenaire '" & cardCode & "'", 5)
                            oRs.DoQuery("SELECT par.""CardName"", addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'B' AND addr.""Address"" = par.""BillToDef"" AND par.""CardCode"" = '" & cardCode & "'")
                            DocEDI.AddressB = oRs.Fields.Item("Street").Value.ToString()
                            DocEDI.Address2B = oRs.Fields.Item("Block").Value.ToString()
                            DocEDI.ZipCodeB = oRs.Fields.Item("ZipCode").Value.ToString()
                            DocEDI.CityB = oRs.Fields.Item("City").Value.ToString()
                            DocEDI.CountryB = oRs.Fields.Item("Country").Value.ToString()
                        Else
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de l'adresse de facturation avec le code EAN : " & CodeEAN_IV & " de la partie A-IV", 5)
                            ' With an IV record, a bill-to address (type B) carrying the IV EAN is
                            ' preferred. Otherwise the address is taken from the saved IV line, at
                            ' the same offsets used for the delivery address.
                            sql = "SELECT ""Address"", ""Street"", ""Block"", ""ZipCode"", ""City"", ""Country"" FROM  CRD1 WHERE ""CardCode"" = '" & cardCode & "' AND ""GlblLocNum"" = '" & Replace(CodeEAN_IV, "'", "''") & "' AND ""AdresType"" = 'B'"
                            AddLog("A-IV: " & sql, 6)
                            oRs.DoQuery(sql)
                            If Not oRs.EoF Then
                                DocEDI.CodeAddressB = oRs.Fields.Item("Address").Value.ToString()
                                DocEDI.AddressB = oRs.Fields.Item("Street").Value.ToString()
                                DocEDI.Address2B = oRs.Fields.Item("Block").Value.ToString()
                                DocEDI.ZipCodeB = oRs.Fields.Item("ZipCode").Value.ToString()
                                DocEDI.CityB = oRs.Fields.Item("City").Value.ToString()
                                DocEDI.CountryB = oRs.Fields.Item("Country").Value.ToString()
                            Else
                                DocEDI.AddressB = Trim(EnteteNonTrouvee.Substring(133, 35))
                                DocEDI.Address2B = Trim(EnteteNonTrouvee.Substring(168, 35))
                                DocEDI.ZipCodeB = Trim(EnteteNonTrouvee.Substring(203, 5))
                                DocEDI.CityB = Trim(EnteteNonTrouvee.Substring(208, 35))
                                DocEDI.CountryB = Trim(EnteteNonTrouvee.Substring(243, 3))
                                If DocEDI.CountryB = "" Then
                                    DocEDI.CountryB = "FR"
                                End If
                            End If
                        End If

                        '****************************************
                        While Enregistrement = "C"
                            ' The comment text is 254 characters at offset 43. Each C record
                            ' replaces the previous one, so only the last comment is kept.
                            DocEDI.Commentaire = Trim(Ligne.Substring(43, 254))
                            Ligne = str.ReadLine()
                            Enregistrement = Left(Ligne, 1)
                        End While
                        DocEDI.Commentaire = Left(DocEDI.Commentaire, 254)

                        '****************************************
                        Dim dtLine As New DataTable("dtLine")
                        ' Lines are staged here first because pricing needs the total quantity of
                        ' the whole order, which is only known once every L record has been read.
                        ' The ItemDescription column receives the string variable UnitPrice, not a
                        ' price.
                        dtLine.Columns.Add("LineNum", Type.GetType("System.Int32"))
                        dtLine.Columns.Add("WshCode", Type.GetType("System.String"))
                        dtLine.Columns.Add("ItemEAN", Type.GetType("System.String"))
                        dtLine.Columns.Add("ItemCode", Type.GetType("System.String"))
                        dtLine.Columns.Add("U_ESPECE", Type.GetType("System.String"))
                        dtLine.Columns.Add("ItemDescription", Type.GetType("System.String"))
                        dtLine.Columns.Add("Quantity", Type.GetType("System.Double"))
                        dtLine.Columns.Add("U_TARIF_OITM", Type.GetType("System.Double"))
                        dtLine.Columns.Add("UnitPrice", Type.GetType("System.Double"))
                        ' LineNum comes from this counter, which starts at 1 and counts L records.
                        ' The file's own 4-character line number at offset 36 is used only in
                        ' error messages.
                        Dim LigneFile As Integer = 1
                        Dim poids As Double = 0
                        Dim pal As Double = 0 'nouveauté 02/10/2018
                        Dim nligne As String = ""
                        Dim numligne As Integer = 0
                        Dim ItemEAN As String = ""
                        Dim ItemCode As String = ""
                        Dim ListeItemCode As String = "("
                        Dim CodeEspece As String = ""
                        Dim UnitPrice As String = ""
                        Dim Quantity As Double = -1
                        Dim PrixUnit As Double = -1
                        Dim TarifArticle As Double = 0

                        ' Each L record is parsed inside its own Try, so a bad line is reported
                        ' with its file line number and raw text.
                        While Enregistrement = "L"

                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Enregistrement & "(" & LigneFile.ToString() & ")", 5)
                            nligne = Ligne.Substring(36, 4)


                            Try

                                numligne = LigneFile
                                ' The item EAN is the 13 characters at offset 40.
                                ItemEAN = Ligne.Substring(40, 13)
                                ItemCode = String.Empty
                                UnitPrice = String.Empty
                                CodeEspece = String.Empty
                                TarifArticle = 0

                                ' The item is matched on barcode, either as given or with a
                                ' leading 0 (the 14-digit form). When several items match, the
                                ' first row returned is used.
                                sql = "SELECT ""ItemName"", ""ItemCode"", ""U_ESPECE"", ""U_TARIF"" FROM OITM WHERE ""CodeBars"" in ('" & Replace(ItemEAN, "'", "''") & "','0" & Replace(ItemEAN, "'", "''") & "') "
                                AddLog("L" & numligne.ToString() & ": " & sql, 6)
                                oRs.DoQuery(sql)
                                AddLog("1 : " & numligne.ToString(), 6)
                                ' For an unknown EAN, ItemCode stays empty. The description then
                                ' comes from the 70 characters at offset 53, and the item is left
                                ' out of ListeItemCode and of the pallet count.
                                If oRs.EoF Then
                                    AddLog("EAN '" & ItemEAN & "' non présent dans SAP : " & numligne.ToString(), 6)
                                    UnitPrice = Trim(Ligne.Substring(53, 70)) 'EuroEDI: Code interne article
                                Else
                                    AddLog("EAN '" & ItemEAN & "' présent dans SAP : " & numligne.ToString(), 6)
                                    UnitPrice = oRs.Fields.Item("ItemName").Value.ToString()
                                    ItemCode = oRs.Fields.Item("ItemCode").Value.ToString()
                                    ' This builds an IN list such as ('A1','B2', whose trailing
                                    ' comma is replaced by a closing parenthesis after the loop.
                                    ListeItemCode &= "'" & ItemCode & "',"
                                    CodeEspece = oRs.Fields.Item("U_ESPECE").Value.ToString()
                                    TarifArticle = CDbl(oRs.Fields.Item("U_TARIF").Value.ToString())
                                    AddLog("ItemCode : " & ItemCode & ", LineNum : " & numligne.ToString(), 6)
                                End If

                                ' Quantity is 7 integer digits at offset 123 plus 3 decimals at
                                ' offset 130. For example, "0000012" and "500" give the text
                                ' 12.500 for xVal to convert. CInt drops the leading zeros.
                                Quantity = IXVINOR_ClassLib.Objets.xVal(CInt(Ligne.Substring(123, 7)).ToString & "." & Ligne.Substring(130, 3))
                                ' poids sums the quantity of every line, including unknown items.
                                ' It becomes U_Tonnage and selects the price band for every line.
                                poids += Quantity

                                If ItemCode <> "" Then
                                    AddLog("5 : " & numligne.ToString(), 6)
                                    ' The division by the sales packaging unit is done in SQL, and
                                    ' only for inventory items. InvariantCulture keeps the decimal
                                    ' point a dot whatever the machine's locale. For example, 12.5
                                    ' over a packaging unit of 5 adds 2.5 pallets.
                                    sql = "SELECT " & Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & "/""SalPackUn"" as ""Pal"" FROM OITM WHERE ""ItemCode"" = '" & ItemCode & "' AND ""InvntItem"" = 'Y'"
                                    AddLog("Pal : " & sql, 6)
                                    oRs.DoQuery(sql)
                                    If Not oRs.EoF Then
                                        pal += oRs.Fields.Item("Pal").Value
                                    End If
                                    AddLog("5b : " & numligne.ToString(), 6)
                                End If

                                ' The price field is 16 characters at offset 146. Blank or all
                                ' zeros means no price, stored as 0. Otherwise it is 10 integer
                                ' digits plus 6 decimals; for example, "0000000012" and "345000"
                                ' give 12.345000.
                                If Trim(Ligne.Substring(146, 16)) = "" OrElse Ligne.Substring(146, 16) = "0000000000000000" Then
                                    AddLog("ligne " & numligne.ToString() & " : UnitPrice non présent dans le fichier ", 6)
                                    PrixUnit = 0
                                Else
                                    PrixUnit = IXVINOR_ClassLib.Objets.xVal(CInt(Ligne.Substring(146, 10)).ToString & "." & Ligne.Substring(156, 6))
                                    AddLog("ligne " & numligne.ToString() & " : UnitPrice = " & PrixUnit.ToString(), 6)
                                End If

                            Catch ex As Exception
                                Throw New Exception("ERREUR sur la ligne du fichier " & nligne & " : " & vbCrLf & Ligne & vbCrLf & ex.Message)
                            End Try
                            ' The values follow the column order of dtLine. The string UnitPrice
                            ' goes into ItemDescription, and the numeric PrixUnit goes into
                            ' UnitPrice.
                            dtLine.Rows.Add(numligne, WhsCode, ItemEAN, ItemCode, CodeEspece, UnitPrice, Quantity, TarifArticle, PrixUnit)
                            LigneFile += 1
                            Ligne = str.ReadLine()
                            Enregistrement = Left(Ligne, 1)
                        End While
                        AddLog("9", 6)

                        DocEDI.UserFields("U_Tonnage") = poids
                        DocEDI.UserFields("U_NBPalettes") = Math.Ceiling(pal)

                        '****************************************
                        ' partie GroupeTarif
                        ListeItemCode = Left(ListeItemCode, ListeItemCode.Length - 1) & ")"
                        ' ListeItemCode has been closed by now. With no known items it is just
                        ' ")", since "(" minus its last character is empty, and the group check is
                        ' skipped, leaving IsGroupement empty.
                        Dim IsGroupement As String = String.Empty
                        ' IsGroupement becomes "1" when the partner's group (OCRG.GroupName equal
                        ' to the @PRIXREMISE code) has a grid row for at least one of the order's
                        ' items. The result then applies to every line.
                        If ListeItemCode <> ")" Then
                            sql =   "SELECT 1 AS ""IsGroupement"", T1.""U_ItemCode"", T1.""U_TARIF"" "
                            sql &=  "FROM ""@PRIXREMISE"" T0 "
                            sql &=  "LEFT JOIN ""@LPRIXREMISE"" T1 ON T1.""Code"" = T0.""Code"" "
                            sql &=  "INNER JOIN OCRG T2 ON T2.""GroupName"" = T0.""Code"" "
                            sql &=  "LEFT JOIN OCRD T3 ON T2.""GroupCode"" = T3.""GroupCode"" "
                            sql &=  "WHERE T1.""U_ItemCode"" in " & ListeItemCode & " AND T3.""CardCode"" = '" & cardCode & "'"
                            AddLog("IsGroupement : " & sql, 6)
                            IsGroupement = IXVINOR_SBOClass.SBOTools.GetSelect(sql)
                        End If

                        Dim DataView1 As New DataView(dtLine)
                        ' Lines are priced in the order they were read. Every line gets the single
                        ' warehouse resolved from the DP partner.
                        For Each DataRowView1 As DataRowView In DataView1
                            Dim vLine As clsDocBaseEDI.clsDocBaseEDI_Lines
                            vLine = DocEDI.AddLine()
                            vLine.LineNum = DataRowView1.Item("LineNum")
                            vLine.WhsCode = WhsCode
                            vLine.ItemEAN = DataRowView1.Item("ItemEAN") 'EuroEDI: EAN article
                            vLine.ItemCode = DataRowView1.Item("ItemCode")
                            vLine.UserFields("U_ESPECE") = DataRowView1.Item("U_ESPECE")
                            vLine.ItemDescription = DataRowView1.Item("ItemDescription") 'EuroEDI: Code interne article
                            vLine.Quantity = DataRowView1.Item("Quantity")
                            vLine.UnitPrice = DataRowView1.Item("UnitPrice")

                            ' Without a group grid, prices come from the item's own columns:
                            ' U_TARIF and the bands U_PR1..5, with discount rate U_R1..5 and
                            ' quantity discount U_RQ1..5.
                            If IsGroupement <> "1" Then
                                AddLog("Grille tarif non groupement pour la ligne : " & DataRowView1.Item("LineNum").ToString(), 6)
                                If vLine.UnitPrice = 0 Then
                                    AddLog("prix n'est pas renseigné pour la ligne : " & DataRowView1.Item("LineNum").ToString(), 6)
                                    ' A missing file price takes the band that matches the order's
                                    ' total quantity: up to 500 uses U_TARIF, then 500-800,
                                    ' 800-1500, 1500-3000, 3000-10000 and above 10000 use bands 1
                                    ' to 5. For example, a total of 1200 selects U_PR2, U_R2 and
                                    ' U_RQ2.
                                    If poids <= 500 Then
                                        sql = "SELECT ""U_TARIF"" AS ""U_PRBRUT"", 0 AS ""U_TAUX_R1"", 0 AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                    Else
                                        If poids > 500 And poids <= 800 Then
                                            sql = "SELECT ""U_PR1"" AS ""U_PRBRUT"", ""U_R1"" AS ""U_TAUX_R1"", ""U_RQ1"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                        Else
                                            If poids > 800 And poids <= 1500 Then
                                                sql = "SELECT ""U_PR2"" AS ""U_PRBRUT"", ""U_R2"" AS ""U_TAUX_R1"", ""U_RQ2"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                            Else
                                                If poids > 1500 And poids <= 3000 Then
                                                    sql = "SELECT ""U_PR3"" AS ""U_PRBRUT"", ""U_R3"" AS ""U_TAUX_R1"", ""U_RQ3"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                                Else
                                                    If poids > 3000 And poids <= 10000 Then
                                                        sql = "SELECT ""U_PR4"" AS ""U_PRBRUT"", ""U_R4"" AS ""U_TAUX_R1"", ""U_RQ4"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                                    Else
                                                        If poids > 10000 Then
                                                            sql = "SELECT ""U_PR5"" AS ""U_PRBRUT"", ""U_R5"" AS ""U_TAUX_R1"", ""U_RQ5"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    AddLog("prix renseigné pour la ligne : " & DataRowView1.Item("LineNum").ToString(), 6)
                                    ' With a file price, all six rows are fetched with UNION so
                                    ' the price can be checked against each of them. UNION drops
                                    ' duplicate rows, so identical bands count once.
                                    sql = "SELECT ""U_TARIF"" AS ""U_PRBRUT"", 0 AS ""U_TAUX_R1"", 0 AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "' UNION "
                                    sql &= "SELECT ""U_PR1"" AS ""U_PRBRUT"", ""U_R1"" AS ""U_TAUX_R1"", ""U_RQ1"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "' UNION "
                                    sql &= "SELECT ""U_PR2"" AS ""U_PRBRUT"", ""U_R2"" AS ""U_TAUX_R1"", ""U_RQ2"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "' UNION "
                                    sql &= "SELECT ""U_PR3"" AS ""U_PRBRUT"", ""U_R3"" AS ""U_TAUX_R1"", ""U_RQ3"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "' UNION "
                                    sql &= "SELECT ""U_PR4"" AS ""U_PRBRUT"", ""U_R4"" AS ""U_TAUX_R1"", ""U_RQ4"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "' UNION "
                                    sql &= "SELECT ""U_PR5"" AS ""U_PRBRUT"", ""U_R5"" AS ""U_TAUX_R1"", ""U_RQ5"" AS ""U_R6"" FROM OITM WHERE ""ItemCode"" = '" & DataRowView1.Item("ItemCode") & "'"
                                End If
                            Else
                                AddLog("Grille tarif groupement pour la ligne : " & DataRowView1.Item("LineNum").ToString(), 6)
                                ' The shared join ties the customer's group grid to this line's
                                ' item. Here the quantity-discount columns are named U_R1Q..U_R5Q,
                                ' unlike the item columns.
                                Dim sqlTempo As String = "LEFT JOIN ""@LPRIXREMISE"" T1 ON T1.""Code"" = T0.""Code"" "
                                sqlTempo &= "INNER JOIN OCRG T2 ON T2.""GroupName"" = T0.""Code"" "
                                sqlTempo &= "LEFT JOIN OCRD T3 ON T2.""GroupCode"" = T3.""GroupCode"" "

                                sqlTempo &= "WHERE T1.""U_ItemCode"" = '" & DataRowView1.Item("ItemCode") & "' AND T3.""CardCode"" = '" & cardCode & "'"
                                If vLine.UnitPrice = 0 Then
                                    AddLog("tarif groupement : prix n'est pas renseigné pour la ligne : " & DataRowView1.Item("LineNum").ToString(), 6)
                                    ' These are the same weight thresholds as the item-tariff
                                    ' branch, applied to the group grid's U_TARIF and U_PR1..5
                                    ' columns.
                                    If poids <= 500 Then
                                        sql = "SELECT T1.""U_TARIF"" AS ""U_PRBRUT"", 0 AS ""U_TAUX_R1"", 0 AS ""U_R6"" FROM ""@PRIXREMISE"" T0 "
                                    Else
                                        If poids > 500 And poids <= 800 Then
                                            sql = "SELECT T1.""U_PR1"" AS ""U_PRBRUT"", T1.""U_R1"" AS ""U_TAUX_R1"", T1.""U_R1Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 "
                                        Else
                                            If poids > 800 And poids <= 1500 Then
                                                sql = "SELECT T1.""U_PR2"" AS ""U_PRBRUT"", T1.""U_R2"" AS ""U_TAUX_R1"", T1.""U_R2Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 "
                                            Else
                                                If poids > 1500 And poids <= 3000 Then
                                                    sql = "SELECT T1.""U_PR3"" AS ""U_PRBRUT"", T1.""U_R3"" AS ""U_TAUX_R1"", T1.""U_R3Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 "
                                                Else
                                                    If poids > 3000 And poids <= 10000 Then
                                                        sql = "SELECT T1.""U_PR4"" AS ""U_PRBRUT"", T1.""U_R4"" AS ""U_TAUX_R1"", T1.""U_R4Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 "
                                                    Else
                                                        If poids > 10000 Then
                                                            sql = "SELECT T1.""U_PR5"" AS ""U_PRBRUT"", T1.""U_R5"" AS ""U_TAUX_R1"", T1.""U_R5Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 "
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    sql &= sqlTempo
                                Else
                                    AddLog("tarif groupement : prix renseigné pour la ligne : " & DataRowView1.Item("LineNum").ToString(), 6)
                                    ' With a file price, all six group-grid bands are fetched so
                                    ' the file price can be matched against them.
                                    sql = "SELECT T1.""U_TARIF"" AS ""U_PRBRUT"", 0 AS ""U_TAUX_R1"", 0 AS ""U_R6"" FROM ""@PRIXREMISE"" T0 " & sqlTempo & " UNION "
                                    sql &= "SELECT T1.""U_PR1"" AS ""U_PRBRUT"", T1.""U_R1"" AS ""U_TAUX_R1"", T1.""U_R1Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 " & sqlTempo & " UNION "
                                    sql &= "SELECT T1.""U_PR2"" AS ""U_PRBRUT"", T1.""U_R2"" AS ""U_TAUX_R1"", T1.""U_R2Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 " & sqlTempo & " UNION "
                                    sql &= "SELECT T1.""U_PR3"" AS ""U_PRBRUT"", T1.""U_R3"" AS ""U_TAUX_R1"", T1.""U_R3Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 " & sqlTempo & " UNION "
                                    sql &= "SELECT T1.""U_PR4"" AS ""U_PRBRUT"", T1.""U_R4"" AS ""U_TAUX_R1"", T1.""U_R4Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 " & sqlTempo & " UNION "
                                    sql &= "SELECT T1.""U_PR5"" AS ""U_PRBRUT"", T1.""U_R5"" AS ""U_TAUX_R1"", T1.""U_R5Q"" AS ""U_R6"" FROM ""@PRIXREMISE"" T0 " & sqlTempo

                                End If
                            End If
                            AddLog("Calcul prix et remise : " & sql, 6)
                            oRs.DoQuery(sql)
                            ' U_PxPublic always receives the item's U_TARIF read during line
                            ' parsing, whichever grid supplies the price. It is 0 for unknown
                            ' items.
                            vLine.UserFields("U_PxPublic") = DataRowView1.Item("U_TARIF_OITM")
                            ' With no file price, the first row of the band query becomes the line
                            ' price, and a warning text is put on the line. If the query returns
                            ' no row, the price stays 0.
                            If vLine.UnitPrice = 0 Then
                                AddLog("prix non renseigné ligne " & DataRowView1.Item("LineNum").ToString(), 6)
                                If Not oRs.EoF Then
                                    vLine.UnitPrice = oRs.Fields.Item("U_PRBRUT").Value
                                    vLine.UserFields("U_PRBRUT") = oRs.Fields.Item("U_PRBRUT").Value
                                    vLine.UserFields("U_TAUX_R1") = oRs.Fields.Item("U_TAUX_R1").Value
                                    vLine.UserFields("U_R6") = oRs.Fields.Item("U_R6").Value
                                    vLine.Text = "Le tarif attendu par le client n'était pas renseigné dans le fichier !" 'faire remonter dans l'alerte mail
                                    AddLog("UnitPrice : " & oRs.Fields.Item("U_PRBRUT").Value.ToString() & ", ligne " & DataRowView1.Item("LineNum").ToString(), 6)
                                End If
                            Else
                                AddLog("prix renseigné ligne " & DataRowView1.Item("LineNum").ToString(), 6)
                                ' The file price is compared for exact equality with each band's
                                ' gross price. On a match, the band's price and discounts are
                                ' copied and the scan stops.
                                i = 1
                                While Not oRs.EoF
                                    AddLog("20 : " & DataRowView1.Item("LineNum").ToString(), 6)
                                    If oRs.Fields.Item("U_PRBRUT").Value = DataRowView1.Item("UnitPrice") Then
                                        AddLog("Prix du fichier dans la grille tarifaire: " & DataRowView1.Item("UnitPrice").ToString() & " : " & DataRowView1.Item("LineNum").ToString(), 6)
                                        vLine.UserFields("U_PRBRUT") = oRs.Fields.Item("U_PRBRUT").Value
                                        vLine.UserFields("U_TAUX_R1") = oRs.Fields.Item("U_TAUX_R1").Value
                                        vLine.UserFields("U_R6") = oRs.Fields.Item("U_R6").Value

                                        Exit While
                                    End If
                                    i = i + 1
                                    oRs.MoveNext()
                                End While

                                ' i exceeds RecordCount only when the scan ran past every row. For
                                ' example, with 3 rows and no match, i ends at 4; with 0 rows, i
                                ' stays at 1, which is more than 0. The line keeps the file price
                                ' but gets a not-in-grid warning.
                                If i > oRs.RecordCount Then
                                    AddLog("prix fichier n'est pas dans la grille tarifaire du client : " & DataRowView1.Item("LineNum").ToString(), 6)
                                    vLine.Text = "Le tarif attendu par le client (" & DataRowView1.Item("UnitPrice").ToString() & " EUR) n'est pas dans la grille tarifaire" 'faire remonter dans l'alerte mail
                                End If
                            End If

                            ' The line total uses whichever price was settled above. For example,
                            ' 12.5 × 12.345 gives 154.3125.
                            vLine.LineTotal = vLine.Quantity * vLine.UnitPrice

                            ' The document's total before tax accumulates here. Once every line is
                            ' added, the document is saved and Save's result becomes the method's
                            ' return value.
                            DocEDI.DocTotalHT += vLine.LineTotal
                        Next

                        '****************************************
                        Result = DocEDI.Save(ocomp, False, False, False, False, False, True)


                    ' Non-order documents are skipped. Finally still releases both recordsets
                    ' before this Return completes.
                    Case Else
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Autre document => Ignore", 5)
                        Return en_ResultType.Ignore

                End Select

            Catch ex As Exception
                ' The original exception is replaced by an ExceptionSysteme whose message carries
                ' the original text and stack trace.
                Throw New ExceptionSysteme(ex.Message & vbCrLf & " (" & ex.StackTrace & ")")
            Finally
                ' Releasing the COM recordsets here frees them on every path out of the order
                ' branch, whether it succeeds, fails or ignores the document.
                modFileFormatTools.ReleaseComObject(oRs)
                modFileFormatTools.ReleaseComObject(oRsB)
            End Try

        Catch ex As Exception
            ' The last error is stored on the format object before rethrowing, so it stays
            ' available after the exception propagates.
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        ' This point is reached only after an order was saved, so Result holds Save's outcome.
        Return Result

    End Function


End Class
