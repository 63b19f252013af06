' Fills an SAP Business One DI API document passed in by the caller from the EDI record held by
' this class and its lines; it never calls Add on the document itself. It first reads settings
' from the "@IXVINOR_EDI_PARAMBASE" table and OADM, then sets the header: series, dates, business
' partner, sales employee, owner, addresses, contact, carrier, remarks, discount and user fields.
' Each file line then becomes a document line: the item code is resolved, and the quantity, price,
' DEEE/SORECOP expenses, warehouse, batches and ship-to description are set. For each line an
' UPDATE statement linking the file line to its SAP line index is queued in sReqUptLineNum for
' later execution. Header freight expenses come last, from a configurable query.
Imports B1_EDI_FileFormat.modFileFormatTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools
Imports ADODB
Imports B1_EDI_FileFormat.Format_BaseEDI
Imports IXVINOR_SBOClass.SBOTools

Partial Public Class clsDocBaseEDI

    Public Sub ToDocumentDI(ByVal ocomp As SAPbobsCOM.Company, ByVal oDoc As SAPbobsCOM.Documents)

        ' The list is emptied first so that, when the method finishes, it holds exactly one UPDATE
        ' statement per line processed in this call, in line order.
        sReqUptLineNum.Clear()
        Dim odc As ADODB.Connection = Nothing

        Dim bGereLot As Boolean = False
        Dim bGereLotPMX As Boolean = False
        Dim pLC_Whs As String = ""
        Dim pPMX_Loco As String = ""

        Dim FuncName As String = "Base EDI"
        Dim ODocEDIClientExp As SAPbobsCOM.DocumentsAdditionalExpenses

        Dim bGereContact As Boolean = False
        Dim bGereTrnsp As Boolean = False
        Dim bGereSubst As Boolean = False
        Dim iLineCount As Integer

        Dim oDocLn As SAPbobsCOM.Document_Lines

        'Code article SAP
        Dim sItemCode As String = ""

        Dim iLine As Integer

        Dim FretCode As Integer

        ' This one recordset is reused for almost every query below, and each DoQuery replaces the
        ' previous result. So any field that is still needed must be read before the next query
        ' runs on it.
        Dim rsetADM As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim sSQL As String = ""

        'Récupération du nom de la base d'import
        AddLog(AppName & "->" & FuncName & " : CreateDocument : " & "Récupération du nom du fichier de la BaseEDI", tLogType.LOG_TYPE_DEBUG)
        ' The import database name is used later in the per-line UPDATE statements and in the
        ' freight pre-query on Import_Entete.
        Dim sFileDBName As String = clsFileFormatType.buildImportDBName(ocomp)

        'Récupération du format des prix du fichier et de l'application des frets pour les prix à 0
        Dim i_FrmtVlFile As String = GetSelect("SELECT ""U_OptPrixSAP"" FROM ""@IXVINOR_EDI_PARAMBASE""")
        ' Only the exact string "Y" enables SORECOP on lines whose net price is zero or less. Any
        ' other value, including an empty result, disables it.
        Dim bApplyFretFor0 As Boolean = (GetSelect("SELECT ""U_ApplyFretFor0"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y")

        Dim bUseStdPriceDet As Boolean = False

        ' These default to 2 decimals when OADM returns no row. They set how many decimals prices
        ' and discounts are rounded to before being compared with the standard price
        ' determination.
        Dim iADMpriceFrmtDec As Integer = 2
        Dim iADMpercentFrmtDec As Integer = 2

        rsetADM.DoQuery("SELECT * FROM OADM")

        If Not rsetADM.EoF Then
            iADMpriceFrmtDec = CType(rsetADM.Fields.Item("PriceDec").Value, Integer)
            iADMpercentFrmtDec = CType(rsetADM.Fields.Item("PercentDec").Value, Integer)
        End If

        Dim SelectRequest As String
        Dim LineStringP As String
        Dim sAdrTypDocS As String
        Dim sAdrTypDocB As String

        Dim bGereFuncName As Boolean
        Dim GetDataWhere As String

        'Récupération du paramétrage Base EDI
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage BaseEDI", tLogType.LOG_TYPE_DEBUG)

        ' Only the first row of the parameter table is read. All the switches below are fixed for
        ' the whole document once this block runs.
        sSQL = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_SQL)
        rsetADM.DoQuery(sSQL)

        If Not rsetADM.EoF Then

            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage pour l'automatisation des lots", tLogType.LOG_TYPE_DEBUG)
            ' Each flag is true only when the field is exactly "Y". Blank or any other value turns
            ' the feature off.
            bGereLot = IIf(rsetADM.Fields.Item("U_AutoLots").Value.ToString() = "Y", True, False)
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage pour l'automatisation des lots PMX", tLogType.LOG_TYPE_DEBUG)
            bGereLotPMX = IIf(rsetADM.Fields.Item("U_AutoLotsPMX").Value.ToString() = "Y", True, False)

            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage du magasin par défault", tLogType.LOG_TYPE_DEBUG)
            ' This warehouse replaces any file warehouse on lines that get automatic batches
            ' (document type "LC"). The PMX location limits which pmx_invt stock rows are offered.
            pLC_Whs = rsetADM.Fields.Item("U_Magasin").Value.ToString()
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage de l'emplacement PMX", tLogType.LOG_TYPE_DEBUG)
            pPMX_Loco = rsetADM.Fields.Item("U_EmplPMX").Value.ToString()
            bGereContact = (rsetADM.Fields.Item("U_GereCntct").Value.ToString() = "Y")
            bGereTrnsp = (rsetADM.Fields.Item("U_GereTrnsp").Value.ToString() = "Y")
            bGereSubst = (rsetADM.Fields.Item("U_GereSubstitute").Value.ToString() = "Y")
            ' These address-mode codes are read by their characters. The first character "F"
            ' copies the file's street, block, zip code, city and country. The last character
            ' chooses the address code: "P" takes the partner's default, "F" takes the file code,
            ' and "N" (on the ship-to side) skips the line ship-to description.
            sAdrTypDocS = rsetADM.Fields.Item("U_MetAdrS").Value.ToString()
            sAdrTypDocB = rsetADM.Fields.Item("U_MetAdrB").Value.ToString()
            bGereFuncName = (rsetADM.Fields.Item("U_UseFileCardName").Value.ToString() = "Y")
            bUseStdPriceDet = (rsetADM.Fields.Item("U_UseStdPriceDet").Value.ToString() = "Y")
        Else
            ' Without a parameter row nothing can be configured, so the document is abandoned
            ' before any field of oDoc is set.
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Le paramétrage des numéros de lots automatique n'a pas été fait", tLogType.LOG_TYPE_ERROR)
            Throw New Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

        'Recupération de la connexion ADO
        AddLog("Récupération de la connexion ADO de la DI API", tLogType.LOG_TYPE_DEBUG)
        ' In this method the ADO connection serves only to check that the DEEE and SORECOP item
        ' user fields exist.
        odc = GetADOcnx()

        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification des paramétrages DEEE/SORECOP sur la base SAP", tLogType.LOG_TYPE_DEBUG)

        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification que le fret DEEE est créé sur la base SAP", tLogType.LOG_TYPE_SQL)
        ' FretCode works as a sentinel. It stays -1 if GetFretCode throws, since that exception is
        ' swallowed, and becomes -2 if OITM lacks U_OPT1_DEEE. Otherwise it holds the returned
        ' code. Lines get a DEEE expense only when FretCode is greater than 0.
        FretCode = -1

        ' Any failure here silently turns off DEEE for the whole document instead of stopping the
        ' import.
        Try
            'Récupération du fret DEEE
            FretCode = ParamsStdO1.GetFretCode(ParamsStdO1.en_ParamStdO1Type.DEEE)

            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification que les ZUs DEEE Articles soit créées sur la base SAP", tLogType.LOG_TYPE_SQL)
            'Vérification qu'il y a bien la ZU DEEE
            If ColumnExists(odc, ocomp.CompanyDB, "OITM", "U_OPT1_DEEE", en_DataServerTypes.MSSQL) = False Then
                FretCode = -2
            End If

        Catch ex As Exception

        End Try

        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification des paramétrages que le fret SORECOP est créé sur la base SAP", tLogType.LOG_TYPE_SQL)
        Dim SortCode As Integer
        ' SortCode follows the same sentinel rules as FretCode: -1 when GetFretCode fails, -2 when
        ' U_OPT1_SORECOP is missing on OITM, and a SORECOP expense only when it is greater than 0.
        SortCode = -1

        ' As with DEEE, an exception while reading the SORECOP settings is swallowed, which
        ' disables SORECOP for every line.
        Try
            'Récupération du fret SORECOP
            SortCode = ParamsStdO1.GetFretCode(ParamsStdO1.en_ParamStdO1Type.SORECOP)

            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification que les ZUs SORECOP Articles soit créées sur la base SAP", tLogType.LOG_TYPE_SQL)
            'Vérification qu'il y a bien la ZU SORECOP
            If ColumnExists(odc, ocomp.CompanyDB, "OITM", "U_OPT1_SORECOP", en_DataServerTypes.MSSQL) = False Then
                SortCode = -2
            End If

        Catch ex As Exception

        End Try

        'Récupération des données du fichier
        AddLog(AppName & "->" & FuncName & " : CreateDocument : " & "Récupération des données du fichier à intégrer", tLogType.LOG_TYPE_DEBUG)

        AddLog(AppName & "->" & FuncName & " : CreateDocument : " & "Données récupérées", tLogType.LOG_TYPE_SQL)

        AddLog(AppName & "->" & FuncName & " : CreateDocument : " & "Récupération du numéro de document EDI", tLogType.LOG_TYPE_DEBUG)

        'Récupération du numéro de document
        If Series <> -99 Then
            ' -99 means no series was given, so the document keeps its default numbering series.
            oDoc.Series = Series
        End If

        'Récupération du numéro de document client
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du numéro de document client", tLogType.LOG_TYPE_DEBUG)
        ' The customer's own order reference goes into NumAtCard, and the customer's order date
        ' becomes the tax (document) date.
        oDoc.NumAtCard = DocClientNum

        'Récupération de la date de commande client
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la date de commande client", tLogType.LOG_TYPE_DEBUG)
        oDoc.TaxDate = DocClientDate

        'Récupération de la date de livraison proposé par le client
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la date de livraison proposé par le client", tLogType.LOG_TYPE_DEBUG)

        ' Comparing a Date with Nothing tests for the default date value. When the file gave no
        ' due date, the current date and time are used, and line ship dates fall back to this
        ' value later.
        If DocClientDueDate = Nothing Then
            oDoc.DocDueDate = Now
        Else
            oDoc.DocDueDate = DocClientDueDate
        End If

        'récupération du jeton de test
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du jeton de test", tLogType.LOG_TYPE_DEBUG)
        Dim bTest As Boolean = TestCode

        'Récupération des commentaires
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération des commentaires", tLogType.LOG_TYPE_DEBUG)
        ' The file comment is appended after any existing comment, followed by CR/LF, and the
        ' result is cut to 254 characters. For example, 250 existing characters plus "ABC" plus
        ' CR/LF makes 255, so the final LF is dropped.
        oDoc.Comments = Left(oDoc.Comments & Commentaire & vbCrLf, 254)

        'Récupération du client par EAN
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du client via EAN", tLogType.LOG_TYPE_DEBUG)

        ' The partner is looked up by EAN only when the file gave no card code. A given card code
        ' is assigned as is, without being checked here.
        If DocCardCode Is Nothing OrElse DocCardCode = "" Then

            GetDataWhere = StrClean(EANDocCardCode, False)

            ' The EAN is matched against the partner user field U_IXVINOR_EDI_EAN. If several
            ' partners share an EAN, the first row returned is used.
            sSQL = "SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & GetDataWhere & "'"
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_SQL)

            rsetADM.DoQuery(sSQL)

            If rsetADM.EoF Then
                ' An unknown EAN stops the import, because every later lookup (sales employee,
                ' addresses, contact, catalogue) is keyed on oDoc.CardCode.
                Throw New Exception("Le partenaire n'est pas dans SAP !")
            Else
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Client avec EAN", tLogType.LOG_TYPE_DEBUG)
                oDoc.CardCode = rsetADM.Fields.Item("CardCode").Value.ToString()
            End If
        Else
            'Récupération du client via le cardcode
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Client avec CardCode", tLogType.LOG_TYPE_DEBUG)
            oDoc.CardCode = DocCardCode
        End If

        'Récupération du commercial
        If SlpCode = -99 Then
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du commercial du CardCode", tLogType.LOG_TYPE_DEBUG)
            SlpCode = CInt(GetSelect("SELECT ""SlpCode"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'"))
        End If

        oDoc.SalesPersonCode = SlpCode

        ' The file's customer name replaces the partner name only when the parameter allows it and
        ' the file actually supplies a name.
        If bGereFuncName Then
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du nom du client", tLogType.LOG_TYPE_DEBUG)
            If DocCardClientName <> "" Then
                oDoc.CardName = DocCardClientName
            End If
        End If

        'Document approuvé
        AddLog(AppName & "->" & FuncName & " : CreateDocument via EDI n°" & _EntryB1EDI.ToString & " : Document approuvé", tLogType.LOG_TYPE_DEBUG)
        ' The document is created already approved.
        oDoc.Confirmed = SAPbobsCOM.BoYesNoEnum.tYES

        ' With no owner from the file (-99), the owner comes from the parameter U_ProprioCmd. An
        ' empty value leaves the document owner unchanged. The non-empty text must convert to an
        ' integer.
        If OwnerCode = -99 Then
            'Récupération du owner
            Dim proprio As String = GetSelect("SELECT COALESCE(""U_ProprioCmd"", '') FROM ""@IXVINOR_EDI_PARAMBASE""")
            If proprio <> "" Then
                oDoc.DocumentsOwner = CInt(proprio)
            End If

        Else
            oDoc.DocumentsOwner = OwnerCode
        End If

        'Code client livraison
        If Right(sAdrTypDocS, 1) = "P" Then
            oDoc.ShipToCode = GetSelect("SELECT ""ShipToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'")
        ElseIf Right(sAdrTypDocS, 1) = "F" Then
            oDoc.ShipToCode = CodeAddressS
        End If

        ' When the mode starts with "F", the file's delivery address fields override the address
        ' text. This applies whichever address code was chosen above.
        If Left(sAdrTypDocS, 1) = "F" Then

            'Rue de livraison
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la rue de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.ShipToStreet = AddressS

            '2ème partie rue de livraison
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la 2ème partie de la rue de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.ShipToBlock = Address2S

            'Code postal de livraison
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code postal de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.ShipToZipCode = ZipCodeS

            'Ville de livraison
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la ville de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.ShipToCity = CityS

            'Code ISO Pays
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code ISO du pays", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.ShipToCountry = CountryS

        End If

        'Code adresse de facturation
        If Right(sAdrTypDocB, 1) = "P" Then
            oDoc.PayToCode = GetSelect("SELECT ""BillToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'")
        ElseIf Right(sAdrTypDocB, 1) = "F" Then
            oDoc.PayToCode = CodeAddressB
        End If

        If Left(sAdrTypDocB, 1) = "F" Then

            'Rue de facturation
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la rue de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.BillToStreet = AddressB

            '2ème partie rue de facturation
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la 2ème partie de la rue de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.BillToBlock = Address2B

            'Code postal de facturation
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code postal de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.BillToZipCode = ZipCodeB

            'Ville de facturation
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la ville de livraison", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.BillToCity = CityB

            'Code ISO Pays
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code ISO du pays", tLogType.LOG_TYPE_DEBUG)
            oDoc.AddressExtension.BillToCountry = CountryB

        End If

        'Gestion du contact
        If bGereContact Then

            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du contact", tLogType.LOG_TYPE_DEBUG)

            ' The contact is matched by exact name within the selected partner only. A missing
            ' contact raises an ExceptionSBO naming both the contact and the partner.
            sSQL = "SELECT ""CntctCode"" FROM OCPR WHERE ""Name"" = '" & StrClean(CntctName, False) & "' AND ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'"
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_SQL)

            rsetADM.DoQuery(sSQL)

            If rsetADM.EoF Then
                Throw New ExceptionSBO("Le contact '" & StrClean(CntctName, False) & "' n'existe pas dans la fiche partenaire " & oDoc.CardCode & " !")
            Else
                oDoc.ContactPersonCode = CType(rsetADM.Fields.Item("CntctCode").Value, Integer)
            End If

        End If

        'Gestion du transporteur
        If bGereTrnsp Then
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du transporteur", tLogType.LOG_TYPE_DEBUG)

            ' The carrier is matched by its name in OSHP, and the first match gives
            ' TransportationCode. An unknown name raises an ExceptionSBO.
            sSQL = "SELECT ""TrnspCode"" FROM OSHP WHERE ""TrnspName"" = '" & StrClean(TrnspName, False) & "'"
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_SQL)

            rsetADM.DoQuery(sSQL)

            If rsetADM.EoF Then
                Throw New ExceptionSBO("Le transporteur '" & StrClean(TrnspName, False) & "' n'existe pas dans SAP!")
            Else
                oDoc.TransportationCode = CType(rsetADM.Fields.Item("TrnspCode").Value, Integer)
            End If
        End If

        ' An empty logistics note leaves any existing pick remark untouched.
        If PickRmrk <> "" Then
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Alimentation des notes logistiques", tLogType.LOG_TYPE_DEBUG)
            oDoc.PickRemark = PickRmrk
        End If

        ' The header discount is only set when it is positive. Zero or a negative value keeps
        ' whatever discount SAP applies by default.
        If DiscPrcnt > 0 Then
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Alimentation de la remise en pied de document", tLogType.LOG_TYPE_DEBUG)
            oDoc.DiscountPercent = DiscPrcnt
        End If

        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération des valeurs pour les ZUs visible", tLogType.LOG_TYPE_DEBUG)
        Dim sZuName As String

        ' The loop walks the document's own user fields and copies a value only when Me.UserFields
        ' has a key with the same name and a non-empty value. Dictionary keys with no matching
        ' field are ignored, and blank values never clear a field.
        For i As Integer = 0 To oDoc.UserFields.Fields.Count - 1

            sZuName = oDoc.UserFields.Fields.Item(i).Name
            If Me.UserFields.ContainsKey(sZuName) AndAlso Me.UserFields(sZuName).ToString <> "" Then
                oDoc.UserFields.Fields.Item(i).Value = Me.UserFields(sZuName)
            End If

        Next

        ' oDocLn is the DI API line cursor. Setting properties on it always changes the current
        ' line, which is the line last created by Add.
        oDocLn = oDoc.Lines

        ' iLineCount follows the 0-based position of each line in the SAP document. It is stored
        ' as LineNumSAP so the file line can later be matched to its SAP line.
        iLineCount = 0
        LineStringP = ""

        ' Each file line is read through the class's default indexer, Me(iLine), and LineCount()
        ' gives how many there are.
        For iLine = 0 To LineCount() - 1
            '****Récupération des données***
            With Me(iLine)

                ' The first line already exists on a new document, so Add is only called from the
                ' second line onwards.
                If iLine > 0 Then
                    oDocLn.Add()
                End If

                LineStringP = CStr(.LineNum)

                ' The statement is only queued here, and the $[EntryB1EDI] placeholder is not
                ' replaced in this method. For example, the third line (iLineCount 2) with file
                ' LineNum 10 gives "SET LineNumSAP = 2 WHERE LineNum = 10". The ".." form is SQL
                ' Server database..table syntax; on HANA it is reduced to schema.table.
                SelectRequest = "UPDATE """ & sFileDBName & """..""Import_Ligne"" SET ""LineNumSAP"" = " & iLineCount.ToString & " WHERE ""LineNum"" = " & LineStringP & " AND ""EntryB1EDI"" = $[EntryB1EDI];"
                If ocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                    SelectRequest = SelectRequest.Replace("..", ".")
                End If

                sReqUptLineNum.Add(SelectRequest)

                ' The counter is increased for every file line, even one whose item code is never
                ' resolved, so LineNumSAP stays aligned with the SAP line positions.
                iLineCount += 1

                'Contrôle sur le code article récupéré
                If Not .ItemCode Is Nothing AndAlso .ItemCode <> "" Then

                    'Récupération du code article saisit dans le fichier EDI.
                    sItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(.ItemCode, False) & "' ")

                    ' A file item code that does not exist in OITM is cleared, so that the EAN and
                    ' catalogue lookups below get a chance to find the item.
                    If sItemCode = "" Then
                        .ItemCode = ""
                    End If
                End If

                'Récupération du code article via le code EAN
                If .ItemCode Is Nothing OrElse .ItemCode = "" Then
                    If Not .ItemEAN Is Nothing AndAlso .ItemEAN <> "" Then

                        'Récupération du code article par le code barre principal
                        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de l'article via le code barre", tLogType.LOG_TYPE_DEBUG)
                        ' Second attempt: the EAN is resolved through the database function
                        ' OPT1_fnGetItemCodeByBarCode. It only runs when the item code is still
                        ' empty after the first check.
                        .ItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(.ItemEAN, False) & "')")

                    End If
                End If

                'Récupération du code article via le catalogue client (OSCN)
                If .ItemCode Is Nothing OrElse .ItemCode = "" Then
                    If Not .ItemClientCode Is Nothing AndAlso .ItemClientCode <> "" Then

                        'Récupération du code article par le code client
                        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de l'article via le catalogue partenaire", tLogType.LOG_TYPE_DEBUG)
                        ' Third attempt: the customer's item reference is looked up in this
                        ' partner's business partner catalogue (OSCN.Substitute).
                        .ItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "' AND ""Substitute"" = '" & StrClean(.ItemClientCode, False) & "'")

                    End If

                End If

                'Récupération du code article via le catalogue client (OITM)
                If (.ItemCode Is Nothing OrElse .ItemCode = "") Then
                    If Not .ItemClientCode Is Nothing AndAlso .ItemClientCode <> "" Then

                        'Récupération du code article par le code client (champ standard "Référence par défaut" du modèle article, ajouté dans le cache article.)
                        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de l'article via le catalogue partenaire (OITM)", tLogType.LOG_TYPE_DEBUG)
                        ' Last attempt: the customer reference is matched against the item's
                        ' SuppCatNum column. If every lookup fails, the line is given whatever
                        ' GetSelect returned, possibly an empty code.
                        .ItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""SuppCatNum"" = '" & StrClean(.ItemClientCode, False) & "' AND '" & StrClean(.ItemClientCode, False) & "' <> ''")
                    End If
                End If

                ' The resolved code is also written back into the file line object, so later
                ' price, DEEE and SORECOP calls use the resolved item.
                oDocLn.ItemCode = .ItemCode

                'Gestion des substitutions
                If bGereSubst Then
                    'Renseignement de la référence article client
                    If Not .ItemClientCode Is Nothing AndAlso .ItemClientCode <> "" Then
                        ' The customer's own item reference is kept on the line only when
                        ' substitution handling is switched on.
                        oDocLn.SupplierCatNum = .ItemClientCode
                    End If
                End If

                'Renseignement de la désignation article
                If .ItemDescription <> "" Then
                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération de la désignation article", tLogType.LOG_TYPE_DEBUG)
                    oDocLn.ItemDescription = .ItemDescription
                End If

                'Renseignement de la quantité ligne de document
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération de la quantité", tLogType.LOG_TYPE_DEBUG)
                ' Quantity must be set before the price block and the expenses, because GetPrice,
                ' GetDiscount, DEEE, SORECOP and batch allocation all read oDocLn.Quantity.
                oDocLn.Quantity = .Quantity

                ' Line ship dates are set only for document type "CC". A file date of 1900-01-01
                ' stands for "no date" and is replaced by the header due date set earlier.
                If DocTypeB1EDI = "CC" Then
                    'Renseignement de la date de livraison
                    If .ShipDate = New Date(1900, 1, 1) Then
                        oDocLn.ShipDate = oDoc.DocDueDate
                    Else
                        oDocLn.ShipDate = .ShipDate
                    End If
                End If

                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération du prix unitaire et de la remise", tLogType.LOG_TYPE_DEBUG)

                ' In "PURem" mode the discount is built into the unit price, and the line discount
                ' is set to zero. For example, a price of 20 with 10% becomes a unit price of 18
                ' and a discount of 0.
                If i_FrmtVlFile = "PURem" Then
                    oDocLn.UnitPrice = .UnitPrice - (.UnitPrice * .DiscPrcnt) / 100
                    oDocLn.DiscountPercent = 0.0
                Else

                    ' By default the file's gross price and discount are written to the line. With
                    ' standard price determination on, they are written only when they differ from
                    ' what SAP would apply.
                    Dim bApplyPriceRemList As Boolean = True

                    If bUseStdPriceDet Then

                        ' GetPrice and GetDiscount see oDoc.DocDate, which this method never sets.
                        ' They also see oDocLn.UoMEntry as it is before the file unit is applied
                        ' further down.
                        Dim dStdUnitPrice As Double = Format_BaseEDI.GetPrice(ocomp, oDoc.CardCode, oDoc.DocDate, .ItemEAN, .ItemClientCode, .ItemCode, oDocLn.Quantity, oDocLn.UoMEntry)
                        Dim dStdDiscPrcnt As Double = Format_BaseEDI.GetDiscount(ocomp, oDoc.CardCode, oDoc.DocDate, .ItemEAN, .ItemClientCode, .ItemCode, oDocLn.Quantity, oDocLn.UoMEntry)

                        ' Both values are rounded to the OADM decimals before comparing. For
                        ' example, with 2 price decimals, a file price of 12.3449 and a standard
                        ' price of 12.34 both round to 12.34. With discounts 5.001 and 5 both
                        ' rounding to 5.00, the line keeps SAP's own price and discount.
                        bApplyPriceRemList = If(Math.Round(.UnitPrice, iADMpriceFrmtDec) = Math.Round(dStdUnitPrice, iADMpriceFrmtDec) AndAlso Math.Round(.DiscPrcnt, iADMpercentFrmtDec) = Math.Round(dStdDiscPrcnt, iADMpercentFrmtDec), False, True)

                    End If

                    If bApplyPriceRemList Then
                        'Gestion du prix unitaire
                        oDocLn.UnitPrice = .UnitPrice
                        oDocLn.DiscountPercent = .DiscPrcnt
                    End If
                End If

                'Unité de mesure
                If .UoMCode <> "" Then
                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération de l'UM", tLogType.LOG_TYPE_DEBUG)
                    ' The file's unit-of-measure code is converted to its OUOM entry number. A
                    ' blank code leaves the line's unit unchanged.
                    oDocLn.UoMEntry = CInt(GetSelect("SELECT ""UomEntry"" FROM OUOM WHERE ""UomCode"" = '" & StrClean(.UoMCode, False) & "'"))
                End If

                'Gestion de la DEEE
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des taxes DEEE/SORECOP", tLogType.LOG_TYPE_DEBUG)
                ' The DEEE amount goes on the line's current (first) expense row with GroupCode 0.
                ' It is computed from the item and quantity, and any error is rethrown with the
                ' item code so the failing line can be identified.
                If FretCode > 0 Then
                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application de la DEEE", tLogType.LOG_TYPE_SQL)

                    'Récupération du montant de la DEEE
                    With oDocLn.Expenses
                        .GroupCode = 0
                        .ExpenseCode = FretCode

                        Try
                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération du montant de la DEEE", tLogType.LOG_TYPE_SQL)
                            .LineTotal = ParamsStdO1.GetDEEEAmountForItm(oDocLn.ItemCode, oDocLn.Quantity)

                        Catch ex As Exception
                            Throw New ExceptionSBO("Le calcul de la DEEE est en erreur pour l'article '" & oDocLn.ItemCode & "' : " & vbCrLf & ex.Message)
                        End Try

                    End With
                End If

                'Gestion de la sorecop
                If SortCode > 0 Then
                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application de la DEEE", tLogType.LOG_TYPE_SQL)

                    'Récupération du montant de la SORECOP
                    With oDocLn.Expenses

                        ' When a DEEE row was already filled, a second expense row is added first.
                        ' Without it, SORECOP would overwrite the DEEE row.
                        If FretCode > 0 Then
                            .Add()
                        End If

                        .GroupCode = 1
                        .ExpenseCode = SortCode

                        Try
                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération du montant de la SORECOP", tLogType.LOG_TYPE_SQL)
                            '*** Formule modifiée dans le cadre de l'application des remises dans certains cas
                            If bApplyFretFor0 OrElse (Not bApplyFretFor0 AndAlso oDocLn.UnitPrice - oDocLn.UnitPrice * (oDocLn.DiscountPercent / 100) > 0) Then
                                .LineTotal = ParamsStdO1.GetSORECOPAmountForItm(oDocLn.ItemCode, oDocLn.Quantity)
                            Else
                                .LineTotal = 0.0
                            End If

                        Catch ex As Exception
                            Throw New ExceptionSBO("Le calcul de la SORECOP est en erreur pour l'article '" & oDocLn.ItemCode & "' : " & vbCrLf & ex.Message)
                        End Try

                    End With
                End If

                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération du commercial", tLogType.LOG_TYPE_DEBUG)
                ' Every line carries the same sales employee as the header, including the one
                ' taken from the partner when the file gave none.
                oDocLn.SalesPersonCode = SlpCode

                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération du magasin", tLogType.LOG_TYPE_DEBUG)

                ' A blank warehouse, distribution rule or extended text in the file leaves the
                ' line's default value in place.
                If .WhsCode <> "" Then
                    oDocLn.WarehouseCode = .WhsCode
                End If

                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération de la règle de répartition n°1", tLogType.LOG_TYPE_DEBUG)
                If .OcrCode <> "" Then
                    oDocLn.CostingCode = .OcrCode
                End If

                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération de la règle de répartition n°2", tLogType.LOG_TYPE_DEBUG)
                If .OcrCode2 <> "" Then
                    oDocLn.CostingCode2 = .OcrCode2
                End If

                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération de l'extention de ligne", tLogType.LOG_TYPE_DEBUG)
                If .Text <> "" Then
                    oDocLn.ItemDetails = .Text
                End If

                ' Automatic batch allocation is limited to document type "LC" with U_AutoLots set
                ' to "Y". The warehouse is then forced to the configured one, replacing any
                ' warehouse from the file.
                If DocTypeB1EDI = "LC" Then

                    If bGereLot Then

                        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des lots", tLogType.LOG_TYPE_DEBUG)

                        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application du magasin " & pLC_Whs, tLogType.LOG_TYPE_DEBUG)
                        oDocLn.WarehouseCode = pLC_Whs

                        ' iRestBQty is the quantity still to be allocated to batches. Each stock
                        ' row either takes its full quantity from it or, when the row has enough,
                        ' takes the rest and ends the allocation.
                        Dim iRestBQty As Double = oDocLn.Quantity
                        Dim dQyAv As Double = 0

                        If bGereLotPMX Then

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des lots PMX", tLogType.LOG_TYPE_DEBUG)
                            Dim spmx_Loco As String = ""
                            Dim spmx_QySt As String = ""
                            Dim sQySt As String = ""
                            Dim spmx_Bat2 As String = ""
                            Dim spmx_PQty As String = ""
                            Dim spmx_SSCC As String = ""
                            Dim sSSCC As String = ""
                            Dim spmx_MdDt As String = ""
                            Dim spmx_LUID As String = ""
                            Dim sLUID As String = ""

                            '<------- GESTION DES LIGNES PMX ---------->

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération des informations PMX", tLogType.LOG_TYPE_DEBUG)

                            ' This reads PMX stock for the item at the configured storage
                            ' location, together with quality status, batch numbers, LUID and
                            ' SSCC. No ORDER BY is used, so rows are consumed in the order the
                            ' database returns them.
                            sSQL = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", ""T0"".""itemcode"", ""T0"".""itemname"" AS ""Description"", ""T1"".""quantity"" AS ""Quantité"", ""T2"".""Batchnumber"" AS ""N° de Lot n°1"", ""T2"".""InternalBatchnumber"" AS ""N° de Lot n°2"", ""T2"".""BestBeforeDate"", ""T1"".""LogUnitIdentKey"" AS ""LUID"", ""T1"".""SSCC"" AS ""SSCC"" FROM ""OITM"" ""T0"" INNER JOIN ""pmx_invt"" ""T1"" ON ""T1"".""itemcode"" = ""T0"".""itemcode"" LEFT JOIN ""pmx_itri"" ""T2"" ON ""T2"".""InternalKey"" = ""T1"".""itemtransactionalinfokey"" WHERE ""T0"".""itemcode"" = '" & StrClean(oDocLn.ItemCode, False) & "' AND ""T1"".""StorLocCode"" = '" & StrClean(pPMX_Loco, False) & "'"
                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Requête = " & sSQL, tLogType.LOG_TYPE_SQL)
                            rsetADM.DoQuery(sSQL)

                            While Not rsetADM.EoF
                                ' The line's first batch row is reused. A new row is added only
                                ' when the current one already carries a batch number.
                                If oDocLn.BatchNumbers.BatchNumber <> "" Then
                                    oDocLn.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de l'emplacement PMX " & pPMX_Loco, tLogType.LOG_TYPE_DEBUG)
                                ' The PMX user fields are built as "|"-separated lists, one entry
                                ' per stock row used, so the values are written only after the
                                ' loop.
                                If spmx_Loco <> "" Then
                                    spmx_Loco &= "|"
                                    spmx_MdDt &= "|"
                                End If
                                spmx_Loco &= pPMX_Loco

                                sQySt = rsetADM.Fields.Item("Statut Qualité").Value.ToString()
                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout du statut PMX " & sQySt, tLogType.LOG_TYPE_DEBUG)
                                If spmx_QySt <> "" Then
                                    spmx_QySt &= "|"
                                End If
                                spmx_QySt &= sQySt

                                Dim pLotNum As String = rsetADM.Fields.Item("N° de Lot n°1").Value.ToString()

                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout du lot PMX " & pLotNum, tLogType.LOG_TYPE_DEBUG)
                                If spmx_Bat2 <> "" Then
                                    spmx_Bat2 &= "|"
                                End If
                                spmx_Bat2 &= rsetADM.Fields.Item("N° de Lot n°1").Value.ToString()

                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout du lot SAP " & pLotNum, tLogType.LOG_TYPE_DEBUG)
                                oDocLn.BatchNumbers.BatchNumber = pLotNum
                                oDocLn.BatchNumbers.BaseLineNumber = oDocLn.LineNum

                                sSSCC = rsetADM.Fields.Item("SSCC").Value.ToString()
                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout du SSCC PMX " & sSSCC, tLogType.LOG_TYPE_DEBUG)
                                If spmx_PQty <> "" Then
                                    spmx_SSCC &= "|"
                                End If
                                spmx_SSCC &= sSSCC

                                sLUID = rsetADM.Fields.Item("LUID").Value.ToString()
                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout du LUID PMX " & sLUID, tLogType.LOG_TYPE_DEBUG)
                                If spmx_LUID <> "" Then
                                    spmx_LUID &= "|"
                                End If
                                spmx_LUID &= sLUID

                                If spmx_PQty <> "" Then
                                    spmx_PQty &= "|"
                                End If
                                dQyAv = CType(rsetADM.Fields.Item("Quantité").Value, Double)

                                ' If the row holds less than what remains, all of it is taken and
                                ' allocation moves on; otherwise the remainder is taken and the
                                ' loop stops. For example, with a need of 10 and rows of 4, 3 and
                                ' 5, the allocations are 4, 3 and then 3. If stock runs out first,
                                ' the batch quantities add up to less than the line quantity.
                                If dQyAv - iRestBQty < 0 Then
                                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de la quantité PMX " & SBOStr(dQyAv), tLogType.LOG_TYPE_DEBUG)
                                    spmx_PQty &= SBOStr(dQyAv)

                                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de la quantité SAP " & SBOStr(dQyAv), tLogType.LOG_TYPE_DEBUG)
                                    oDocLn.BatchNumbers.Quantity = dQyAv
                                    iRestBQty -= dQyAv
                                Else
                                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de la quantité PMX " & SBOStr(iRestBQty), tLogType.LOG_TYPE_DEBUG)
                                    spmx_PQty &= SBOStr(iRestBQty)

                                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de la quantité SAP " & SBOStr(iRestBQty), tLogType.LOG_TYPE_DEBUG)
                                    oDocLn.BatchNumbers.Quantity = iRestBQty

                                    Exit While
                                End If

                                rsetADM.MoveNext()
                            End While

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des emplacements PMX", tLogType.LOG_TYPE_DEBUG)
                            ' These line user fields take the lists built in the loop. If no PMX
                            ' stock row was found, they are set to empty strings.
                            oDocLn.UserFields.Fields.Item("U_PMX_LOCO").Value = spmx_Loco

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des status PMX", tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_QYSC").Value = spmx_QySt

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des numéros de lots PMX", tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_BATC").Value = spmx_Bat2

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des quantités PMX", tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_QUAN").Value = spmx_PQty

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des SSCC PMX", tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_SSCC").Value = spmx_SSCC

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des LUID PMX", tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_LUID").Value = spmx_LUID

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Renseignement de PQY2 de PMX avec " & spmx_MdDt, tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_PQY2").Value = spmx_MdDt

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Renseignement de BAT2 de PMX avec " & spmx_MdDt, tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_BAT2").Value = spmx_MdDt

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Renseignement de BBDT de PMX avec " & spmx_MdDt, tLogType.LOG_TYPE_DEBUG)
                            oDocLn.UserFields.Fields.Item("U_PMX_BBDT").Value = spmx_MdDt

                        Else

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Application des lots SAP", tLogType.LOG_TYPE_DEBUG)

                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération des lots SAP avec leur quantités restantes dans le magasin", tLogType.LOG_TYPE_DEBUG)

                            ' Standard SAP batches are read from OBTN and OBTQ for this item in
                            ' the configured warehouse, keeping only positive quantities. They are
                            ' ordered by InDate, so the oldest batches are used first.
                            sSQL = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM ""OBTN"" ""lot"" INNER JOIN ""OBTQ"" ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" AND ""lot"".""ItemCode"" = '" & StrClean(oDocLn.ItemCode, False) & "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" AND ""qLot"".""WhsCode"" = '" & StrClean(pLC_Whs, False) & "' AND ""qLot"".""Quantity"" > 0 ORDER BY ""InDate"""
                            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Requête = " & sSQL, tLogType.LOG_TYPE_SQL)
                            rsetADM.DoQuery(sSQL)

                            Dim pLotNum As String

                            While Not rsetADM.EoF
                                ' As in the PMX branch, the first batch row is filled in place,
                                ' and Add is only called once a batch number is already present.
                                If oDocLn.BatchNumbers.BatchNumber <> "" Then
                                    oDocLn.BatchNumbers.Add()
                                End If

                                pLotNum = rsetADM.Fields.Item("DistNumber").Value.ToString()

                                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout du lot " & pLotNum, tLogType.LOG_TYPE_DEBUG)
                                oDocLn.BatchNumbers.BatchNumber = pLotNum
                                oDocLn.BatchNumbers.BaseLineNumber = oDocLn.LineNum

                                dQyAv = CType(rsetADM.Fields.Item("Quantity").Value, Double)

                                ' The allocation rule is the same as for PMX. Here MoveNext is
                                ' inside the "take all and continue" branch because the loop
                                ' leaves as soon as the remainder is covered.
                                If dQyAv - iRestBQty < 0 Then
                                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de la quantité " & dQyAv.ToString, tLogType.LOG_TYPE_DEBUG)
                                    oDocLn.BatchNumbers.Quantity = dQyAv
                                    iRestBQty -= dQyAv
                                    rsetADM.MoveNext()
                                Else
                                    AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Ajout de la quantité " & iRestBQty.ToString, tLogType.LOG_TYPE_DEBUG)
                                    oDocLn.BatchNumbers.Quantity = iRestBQty
                                    Exit While
                                End If
                            End While

                        End If
                    End If
                End If

                'Gestion des ZU visible
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDocLn.ItemCode & " : " & "Récupération des valeurs pour les ZUs visible", tLogType.LOG_TYPE_DEBUG)
                Dim sLnZuName As String

                ' Line user fields are copied from the file line's dictionary by matching name.
                ' Only keys with non-empty values are copied, and the other fields keep their
                ' defaults.
                For l As Integer = 0 To oDocLn.UserFields.Fields.Count - 1

                    sLnZuName = oDocLn.UserFields.Fields.Item(l).Name
                    If .UserFields.ContainsKey(sLnZuName) AndAlso .UserFields(sLnZuName).ToString <> "" Then
                        oDocLn.UserFields.Fields.Item(l).Value = .UserFields(sLnZuName)
                    End If

                Next

                ' Each line uses the header's ship-to code. The description is built from the
                ' header's address fields when they came from the file, and is otherwise read from
                ' the partner address unless the mode ends in "N".
                oDocLn.ShipToCode = oDoc.ShipToCode
                If Left(sAdrTypDocS, 1) = "F" Then
                    ' ShipToState is never set in this method, so the formatted text uses whatever
                    ' state the header already holds.
                    Dim SaAddr As New IXVINOR_SBOClass.SBOTools.clsAddressFormater
                    With SaAddr
                        .Rue = oDoc.AddressExtension.ShipToStreet
                        .Batiments = oDoc.AddressExtension.ShipToBlock
                        .Ville = oDoc.AddressExtension.ShipToCity
                        .CP = oDoc.AddressExtension.ShipToZipCode
                        .CodeEtatFederal = oDoc.AddressExtension.ShipToState
                        .CodePays = oDoc.AddressExtension.ShipToCountry
                    End With
                    oDocLn.ShipToDescription = SaAddr.ToString
                ElseIf Right(sAdrTypDocS, 1) <> "N" Then
                    ' GetAddressDescription gets the partner, the ship-to code and the ship-to
                    ' address type, and returns the text stored on the line.
                    oDocLn.ShipToDescription = GetAddressDescription(oDoc.CardCode, oDoc.ShipToCode, SAPbobsCOM.BoAddressType.bo_ShipTo)
                End If

            End With
        Next

        ' Header expenses are filled only after all lines, starting from the document's first
        ' expense row.
        ODocEDIClientExp = oDoc.Expenses

        'Récupération du port
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la requête de port du paramétrage BaseEDI", tLogType.LOG_TYPE_DEBUG)
        ' The CAST to NVARCHAR(4000) lets a long text column be compared with an empty string. A
        ' missing or blank query simply means no freight expense is added.
        sSQL = "SELECT ""U_ReqPort"" FROM ""@IXVINOR_EDI_PARAMBASE"" WHERE COALESCE(CAST(""U_ReqPort"" AS NVARCHAR(4000)), '') <> ''"
        AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_DEBUG)
        rsetADM.DoQuery(sSQL)

        If Not rsetADM.EoF Then
            ' The pre-query loads the header row of Import_Entete for this EDI entry. getRFToReq
            ' uses it together with the configured query text to build the freight SQL.
            Dim oRs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'Création des pré-requêtes
            Try
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du document EDI", tLogType.LOG_TYPE_DEBUG)
                sSQL = "SELECT * FROM """ & sFileDBName & """..""Import_Entete"" ""ie"" WHERE ""EntryB1EDI"" = " & _EntryB1EDI.ToString
                If ocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                    sSQL = sSQL.Replace("..", ".")
                End If
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_SQL)
                oRs.DoQuery(sSQL)
            Catch ex As Exception
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbCrLf & ex.Message, tLogType.LOG_TYPE_ERROR)
                ' A failing pre-query stops the document with an ExceptionSysteme that carries the
                ' database message.
                Throw New ExceptionSysteme("Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbCrLf & ex.Message)
            End Try

            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Création de la requête en modification les alias", tLogType.LOG_TYPE_DEBUG)
            ' U_ReqPort is read from rsetADM here before the next DoQuery reuses the same
            ' recordset and discards that row.
            sSQL = Format_BaseEDI.getRFToReq(rsetADM.Fields.Item("U_ReqPort").Value.ToString(), oRs, True, "Port", ocomp)
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, tLogType.LOG_TYPE_SQL)
            rsetADM.DoQuery(sSQL)
            While Not rsetADM.EoF
                AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Application sur le fret " & rsetADM.Fields.Item(0).Value.ToString() & " avec le montant " & rsetADM.Fields.Item(1).Value.ToString(), tLogType.LOG_TYPE_DEBUG)
                ' Each result row supplies the expense code in column 0 and the amount in column
                ' 1. Add is called only when another row follows, so two rows give exactly one Add
                ' and no empty trailing expense row.
                ODocEDIClientExp.ExpenseCode = CInt(rsetADM.Fields.Item(0).Value)
                ODocEDIClientExp.LineTotal = CType(rsetADM.Fields.Item(1).Value, Double)
                rsetADM.MoveNext()
                If Not rsetADM.EoF Then
                    ODocEDIClientExp.Add()
                End If
            End While

        Else
            AddLog(AppName & "->" & FuncName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Pas de requête de port", tLogType.LOG_TYPE_DEBUG)
        End If

    End Sub

End Class
