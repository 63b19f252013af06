' Fills a DI API Documents object from the EDI document held by clsDocBaseEDI_Carton; the method
' never calls Add on it. Settings are read first from the @IXVINOR_EDI_PARAMBASE row and from
' OADM. Then the header is filled: series, dates, partner, sales person, owner, addresses,
' contact, carrier, discount and user fields. Each EDI line then becomes a document line with its
' item resolved, its price, DEEE/SORECOP expenses and warehouse, and a batch allocation for LC
' documents. One SAP recordset serves almost every query, so each result must be read before the
' next DoQuery. Header freight from a stored query is added last, and UPDATE statements linking
' import lines to SAP line positions are queued in sReqUptLineNum.
Imports B1_EDI_FileFormat.modFileFormatTools
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools

Partial Public Class clsDocBaseEDI_Carton
    ''' <summary>
    ''' oDoc is expected to be a Documents object from ocomp that has not been added yet. Any Throw
    ''' below ends the method with the document only partly filled, so the caller should discard
    ''' oDoc on error.
    ''' </summary>
    Public Sub ToDocumentDI(ByVal ocomp As SAPbobsCOM.Company, ByVal oDoc As SAPbobsCOM.Documents)

        ' Each call rebuilds the queued line-number updates from scratch, so a second call on the
        ' same object does not keep statements from an earlier run.
        Me.sReqUptLineNum.Clear()

        Dim cnxADO As ADODB.Connection

        Dim bAutoLotsB1E As Boolean
        Dim bAutoLotsPMX As Boolean
        Dim sNomMagasinDefaut As String
        Dim sNomBaseEDI As String

        Dim sFuncTitle As String = "Base EDI"

        Dim bCFAttendu As Boolean

        Dim oDI_Lines As SAPbobsCOM.Document_Lines
        Dim iLine As Integer
        Dim oEDI_Line As clsDocBaseEDI_Lines_Carton
        Dim nLineNum As Integer
        Dim sReq As String

        'Gestion DEEE/SORECOP
        Dim iDEEECode As Integer
        Dim iSORECOPCode As Integer

        ' This single recordset is reused by the settings, partner, contact, carrier, PMX, batch
        ' and freight queries. Every DoQuery replaces the previous result, so values must be read
        ' from it before the next query runs.
        Dim oRset As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim sQuery As String = ""
        Dim sEmplPMX As String
        Dim sMetAdrB As String
        Dim sMetAdrS As String

        Dim bGereCntct As Boolean
        Dim bGereTrnsp As Boolean
        Dim bGereSubstitute As Boolean

        'Parcours R&F
        Dim sTable As String
        Dim sLine As String

        Dim i As Integer

        Dim dQuantity, dQuantityPMX As Double

        Dim dUnitPrice As Double
        Dim dDiscount As Double

        Dim iPriceDec As Integer
        Dim iPercentDec As Integer

        Dim sDeliveryStatus As String

        Dim bFindPrice As Boolean

        Dim bFDN0V As Boolean

        '========================================================================================
        'LECTURE OU CREATION DE LA BDD SOURCE
        '========================================================================================
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument : Récupération du nom du fichier de la BaseEDI", 5)
        ' The import database name is built from the company. It is later put, quoted, in front of
        ' Import_Ligne and Import_Entete as database..table, or database.table on HANA.
        sNomBaseEDI = clsFileFormatType.buildImportDBName(ocomp)

        'Récupération du moyen de valorisation
        sDeliveryStatus = SBOTools.GetSelect("SELECT ""U_OptPrixSAP"" FROM ""@IXVINOR_EDI_PARAMBASE""")

        ' When "Y", the SORECOP amount is applied even to lines whose net price is zero or below.
        ' Otherwise such lines get a SORECOP total of 0.
        bFDN0V = SBOTools.GetSelect("SELECT ""U_ApplyFretFor0"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"

        Dim bUseStdPriceDetermination As Boolean = False
        bGereSubstitute = False

        ' Fallback precision used only when OADM returns no row. Both values feed the Math.Round
        ' comparison between the file's price and the standard price.
        iPercentDec = 2
        iPriceDec = 2

        ' PriceDec and PercentDec are the company's display precisions. The price comparison is
        ' rounded to them, so differences below that precision count as equal.
        oRset.DoQuery("SELECT * FROM OADM")
        If Not oRset.EoF Then
            iPriceDec = oRset.Fields.Item("PriceDec").Value
            iPercentDec = oRset.Fields.Item("PercentDec").Value
        End If

        '========================================================================================
        'GESTION DU PARAMETRAGE
        '========================================================================================

        Dim bUseFileCardName As Boolean

        'Récupération du paramétrage pour les No lots
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage BaseEDI", 5)
        ' The settings table is expected to hold one row. Only the first row returned is read, and
        ' its absence stops the import.
        sQuery = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 6)
        oRset.DoQuery(sQuery)

        ' These defaults apply only until the row is read; the Else branch throws, so they never
        ' reach the document on their own.
        bAutoLotsB1E = False
        bAutoLotsPMX = False
        sEmplPMX = ""
        sNomMagasinDefaut = ""
        If Not oRset.EoF Then

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage pour l'automatisation des lots", 5)
            ' U_AutoLots turns on batch allocation for LC documents, and U_AutoLotsPMX chooses the
            ' PMX inventory source instead of SAP batch quantities.
            bAutoLotsB1E = IIf(oRset.Fields.Item("U_AutoLots").Value.ToString = "Y", True, False)
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            bAutoLotsPMX = IIf(oRset.Fields.Item("U_AutoLotsPMX").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage du magasin par défault", 5)
            ' The default warehouse replaces the line warehouse when automatic batches apply, and
            ' it is the warehouse whose batch quantities are queried.
            sNomMagasinDefaut = oRset.Fields.Item("U_Magasin").Value.ToString
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du paramétrage de l'emplacement PMX", 5)
            sEmplPMX = oRset.Fields.Item("U_EmplPMX").Value.ToString

            ' Contact and carrier lookups are done only when their flag is "Y", and each lookup
            ' throws if the name from the file is not found.
            bGereCntct = oRset.Fields.Item("U_GereCntct").Value.ToString = "Y"
            bGereTrnsp = oRset.Fields.Item("U_GereTrnsp").Value.ToString = "Y"
            bGereSubstitute = oRset.Fields.Item("U_GereSubstitute").Value.ToString = "Y"

            ' Each address method is read as two characters. The first is "F" to copy the street
            ' fields from the file. The last is "P" for the partner's default address code, "F"
            ' for the code from the file, or "N" for no line description.
            sMetAdrS = oRset.Fields.Item("U_MetAdrS").Value.ToString
            sMetAdrB = oRset.Fields.Item("U_MetAdrB").Value.ToString

            ' When set, a non-empty partner name from the file overwrites the name the DI API
            ' takes from the partner record.
            bUseFileCardName = (oRset.Fields.Item("U_UseFileCardName").Value.ToString = "Y")

            ' Turns on the comparison with GetPrice/GetDiscount, which can leave the line price to
            ' SAP instead of the file.
            bUseStdPriceDetermination = (oRset.Fields.Item("U_UseStdPriceDet").Value.ToString = "Y")

        Else
            ' The missing row is logged at level 1 and raised before oDoc is touched, so no header
            ' field has been set yet.
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            Throw New Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If
        bCFAttendu = False

        '================================================================================
        ' Vérification des paramétrages des frais
        '================================================================================
        AddLog("Récupération de la connexion ADO de la DI API", 5)
        ' The ADO connection is used only to check that the item user columns exist.
        cnxADO = SBOTools.GetADOcnx()

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification des paramétrages DEEE/SORECOP sur la base SAP", 5)

        'Récupération du paramétrage DEEE
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification que le fret DEEE est créé sur la base SAP", 6)

        ' Code convention used later: -1 means the freight code could not be read, -2 means the
        ' OITM column is missing. Only a value above 0 adds the expense on lines.
        iDEEECode = -1
        Try
            ' If GetFretCode throws, the empty Catch keeps -1. If only ColumnExists throws, the
            ' code already returned is kept.
            iDEEECode = SBOTools.ParamsStdO1.GetFretCode(SBOTools.ParamsStdO1.en_ParamStdO1Type.en_DEEE)

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification que les ZUs DEEE Articles soit créées sur la base SAP", 6)
            If Not ADOTools.ColumnExists(cnxADO, ocomp.CompanyDB, "OITM", "U_SYMETIX_DEEE", ADOTools.en_DataServerTypes.en_MSSQL) Then
                iDEEECode = -2
            End If
        Catch ex As Exception
        End Try

        'Récupération du paramétrage SORECOP
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification des paramétrages que le fret SORECOP est créé sur la base SAP", 6)
        ' Same convention as DEEE: -1 if the freight code cannot be read, -2 if U_SYMETIX_SORECOP
        ' is missing from OITM.
        iSORECOPCode = -1
        Try
            iSORECOPCode = SBOTools.ParamsStdO1.GetFretCode(SBOTools.ParamsStdO1.en_ParamStdO1Type.en_SORECOP)

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Vérification que les ZUs SORECOP Articles soit créées sur la base SAP", 6)
            If Not ADOTools.ColumnExists(cnxADO, ocomp.CompanyDB, "OITM", "U_SYMETIX_SORECOP", ADOTools.en_DataServerTypes.en_MSSQL) Then
                iSORECOPCode = -2
            End If
        Catch ex As Exception
        End Try

        '========================================================================================
        ' CREATION DE L'EN-TETE DU DOCUMENT
        '========================================================================================
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument : " & "Récupération des données du fichier à intégrer", 5)

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument : " & "Données récupérées", 6)
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument : " & "Récupération du numéro de document EDI", 5)

        ' -99 marks "no series given", which leaves the series oDoc already has.
        If Series <> -99 Then oDoc.Series = Series
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du numéro de document client", 5)
        oDoc.NumAtCard = DocClientNum
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la date de commande client", 5)
        oDoc.TaxDate = DocClientDate
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la date de livraison proposé par le client", 5)
        ' A due date left at its default value, midnight of 1/1/0001, means none was supplied. The
        ' current date and time is used instead, and this due date later feeds line ship dates.
        If DocClientDueDate = #12:00:00 AM# Then
            oDoc.DocDueDate = Now()

        Else
            oDoc.DocDueDate = DocClientDueDate
        End If

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du jeton de test", 5)
        'Test de valeur
        bCFAttendu = TestCode

        '=========================================================================================================
        'GESTION DES COMMENTAIRES.

        '=========================================================================================================

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération des commentaires", 5)
        ' The file comment is appended to any existing comments plus a line break, then cut to 254
        ' characters. For example, 200 existing characters plus a 100-character comment keep only
        ' the first 52 of it and drop the line break.
        oDoc.Comments = Left(oDoc.Comments & Commentaire & vbCrLf, 254)

        '=========================================================================================================
        'GESTION DES CLIENTS VIA EAN :
        '=========================================================================================================

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du client via EAN", 5)
        ' Without a CardCode, the partner is found through U_IXVINOR_EDI_EAN; no match stops the
        ' import. Values are passed through StrClean before they are put into SQL text, as in
        ' every lookup here.
        If DocCardCode Is Nothing OrElse DocCardCode = "" Then

            ' The second condition compares the cleaned EAN with an empty string. An empty EAN
            ' therefore returns no row instead of matching partners whose EAN field is blank.
            sQuery = "SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(EANDocCardCode, False) & "' AND '" & StrClean(EANDocCardCode, False) & "' <> ''"


            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 6)

            oRset.DoQuery(sQuery)

            ' No partner row stops the import. With several matches, the first row returned is
            ' used.
            If oRset.EoF Then

                'Erreur Partenaire non trouvé dans SAP !
                Throw New Exception("Le partenaire n'est pas dans SAP !")
            Else

                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Client avec EAN", 5)
                ' CardCode must be set here before the sales person, address, contact and
                ' catalogue lookups below, which all filter on oDoc.CardCode.
                oDoc.CardCode = oRset.Fields.Item("CardCode").Value.ToString

            End If
        Else

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Client avec CardCode", 5)
            oDoc.CardCode = DocCardCode

        End If

        '=========================================================================================================
        'GESTION DU COMMERCIAL

        '=========================================================================================================

        If SlpCode = -99 Then
            'Récupération du code commercial associé au tiers
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du commercial du CardCode", 5)
            ' The partner's sales person is written back into SlpCode itself, not into a local.
            ' The same value is then also given to every line below.
            SlpCode = SBOTools.GetSelect("SELECT ""SlpCode"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'")
        End If

        ' At this point SlpCode is either the value from the file or the partner's default.
        oDoc.SalesPersonCode = SlpCode

        '=========================================================================================================

        'Géstion du nom du client

        '=========================================================================================================

        If bUseFileCardName Then
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du nom du client", 5)
            ' An empty name from the file is ignored, so the partner's own name stays.
            If DocCardClientName <> "" Then
                oDoc.CardName = DocCardClientName
            End If
        End If


        '=========================================================================================================

        'GESTION DE L'APPROBATION.

        '=========================================================================================================

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument via EDI n°" & _EntryB1EDI.ToString & " : " & "Document approuvé", 5)
        ' The document is always marked as confirmed.
        oDoc.Confirmed = SAPbobsCOM.BoYesNoEnum.tYES


        '=========================================================================================================

        'GESTION DU VISA DU PROPRIETAIRE DU DOCUMENT.

        '=========================================================================================================
        If OwnerCode = -99 Then
            ' COALESCE turns a null setting into an empty string, so an unset owner leaves
            ' DocumentsOwner untouched.
            Dim sProprioCmd As String = SBOTools.GetSelect("SELECT COALESCE(""U_ProprioCmd"", '') FROM ""@IXVINOR_EDI_PARAMBASE""")
            If sProprioCmd <> "" Then
                ' CInt throws if the setting holds non-numeric text, which ends the import.
                oDoc.DocumentsOwner = CInt(sProprioCmd)
            End If
        Else
            oDoc.DocumentsOwner = OwnerCode
        End If


        '=========================================================================================================

        'GESTION DES ADRESSES.

        '=========================================================================================================
        If Microsoft.VisualBasic.Right(sMetAdrS, 1) = "P" Then
            oDoc.ShipToCode = SBOTools.GetSelect("SELECT ""ShipToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'")
        ElseIf Microsoft.VisualBasic.Right(sMetAdrS, 1) = "F" Then
            oDoc.ShipToCode = CodeAddressS
        End If

        ' These fields are copied as they come, including empty values, so an "F" setting can
        ' blank out parts of the address SAP would have filled.
        If Microsoft.VisualBasic.Left(sMetAdrS, 1) = "F" Then
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la rue de livraison", 5)
            oDoc.AddressExtension.ShipToStreet = AddressS
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la 2ème partie de la rue de livraison", 5)
            oDoc.AddressExtension.ShipToBlock = Address2S
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code postal de livraison", 5)
            oDoc.AddressExtension.ShipToZipCode = ZipCodeS
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la ville de livraison", 5)
            oDoc.AddressExtension.ShipToCity = CityS
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code ISO du pays", 5)
            oDoc.AddressExtension.ShipToCountry = CountryS
        End If

        'ADRESSE DE FACTURATION.
        If Microsoft.VisualBasic.Right(sMetAdrB, 1) = "P" Then
            oDoc.PayToCode = SBOTools.GetSelect("SELECT ""BillToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'")
        ElseIf Microsoft.VisualBasic.Right(sMetAdrB, 1) = "F" Then
            oDoc.PayToCode = CodeAddressB
        End If

        ' With "F" as first character, the bill-to fields from the file overwrite the address
        ' extension, empty values included.
        If Microsoft.VisualBasic.Left(sMetAdrB, 1) = "F" Then
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la rue de livraison", 5)
            oDoc.AddressExtension.BillToStreet = AddressB
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la 2ème partie de la rue de livraison", 5)
            oDoc.AddressExtension.BillToBlock = Address2B
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code postal de livraison", 5)
            oDoc.AddressExtension.BillToZipCode = ZipCodeB
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la ville de livraison", 5)
            oDoc.AddressExtension.BillToCity = CityB
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du code ISO du pays", 5)
            oDoc.AddressExtension.BillToCountry = CountryB
        End If

        '====================================================================================================================================================================

        '   GESTION DU CONTACT PARTENAIRE.

        '====================================================================================================================================================================
        If bGereCntct Then

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du contact", 5)
            ' The contact is matched by exact name within the document's partner only.
            sQuery = "SELECT ""CntctCode"" FROM OCPR WHERE ""Name"" = '" & StrClean(CntctName, False) & "' AND ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "'"
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 6)

            oRset.DoQuery(sQuery)


            ' Si le nom du contact ne correspond à rien on renvoit une erreur :

            If oRset.EoF Then

                ' An unknown contact raises ExceptionSBO with the cleaned name and the partner
                ' code.
                Throw New ExceptionSBO("Le contact '" & StrClean(CntctName, False) & "' n'existe pas dans la fiche partenaire " & oDoc.CardCode & " !")

            Else

                ' With several contacts of the same name, the first row returned is used.
                oDoc.ContactPersonCode = oRset.Fields.Item("CntctCode").Value

            End If
        End If

        '====================================================================================================================================================================

        'GESTION DES TRANSPORTEURS.

        '====================================================================================================================================================================
        If bGereTrnsp Then

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du transporteur", 5)

            ' Carriers are matched by exact name across all of OSHP.
            sQuery = "SELECT ""TrnspCode"" FROM OSHP WHERE ""TrnspName"" = '" & StrClean(TrnspName, False) & "'"

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 6)
            oRset.DoQuery(sQuery)

            If oRset.EoF Then

                ' An unknown carrier raises ExceptionSBO, which ends the import like the contact
                ' case.
                Throw New ExceptionSBO("Le transporteur '" & StrClean(TrnspName, False) & "' n'existe pas dans SAP!")

            Else

                oDoc.TransportationCode = oRset.Fields.Item("TrnspCode").Value

            End If
        End If

        'Note logistique
        If PickRmrk <> "" Then

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Alimentation des notes logistiques", 5)
            ' Only a non-empty remark is written, so an empty one keeps any existing pick remark.
            oDoc.PickRemark = PickRmrk
        End If

        'GESTION DE LA REMISE GLOBALE EN PIED DE DOCUMENT
        If DiscPrcnt > 0 Then
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Alimentation de la remise en pied de document", 5)
            ' Only a positive discount is applied; zero or negative values leave the document
            ' discount unchanged.
            oDoc.DiscountPercent = DiscPrcnt
        End If


        '=========================================================================================================
        'Géstion des ZU VISIBLE non dans le template

        '=========================================================================================================
        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération des valeurs pour les ZUs visible", 5)
        ' Each user field on the document is looked up by name in the UserFields dictionary.
        ' Missing keys and empty values are skipped, so defaults already on oDoc are not
        ' overwritten with blanks.
        For i = 0 To oDoc.UserFields.Fields.Count - 1

            sTable = oDoc.UserFields.Fields.Item(i).Name
            If UserFields.ContainsKey(sTable) Then
                If UserFields.Item(sTable).ToString <> "" Then
                    oDoc.UserFields.Fields.Item(i).Value = UserFields.Item(sTable)
                End If
            End If
        Next

        '========================================================================================
        ' CREATION DES LIGNES DU DOCUMENT DANS SAP
        '========================================================================================

        oDI_Lines = oDoc.Lines
        ' iLine counts DI lines from 0 in the order they are filled. It is the value queued as
        ' LineNumSAP for the matching import line.
        iLine = 0

        'On boucle sur les lignes pour les intégrer dans la DI-API
        sLine = ""

        ' The EDI lines are read through the default indexer Me(n), from 0 to LineCount() - 1. An
        ' empty document produces no lines and no queued updates.
        For nLineNum = 0 To LineCount() - 1

            oEDI_Line = Me(nLineNum)

            ' A new Document_Lines object already has one line, so Add is called only from the
            ' second EDI line on. Calling it for the first line would leave an empty first line.
            If nLineNum > 0 Then oDI_Lines.Add()

            ' Parsing LineNum as an integer with the invariant culture and printing it back makes
            ' sLine contain only digits and an optional sign before it goes into SQL. A value that
            ' is not an integer raises FormatException here.
            sLine = Long.Parse(CStr(oEDI_Line.LineNum), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)

            sReq = "UPDATE """ & sNomBaseEDI & """..""Import_Ligne"" SET ""LineNumSAP"" = " & iLine.ToString & " WHERE ""LineNum"" = " & sLine & " AND ""EntryB1EDI"" = $[EntryB1EDI];"
            ' HANA addresses schema objects as schema.table, so the SQL Server style ".." is
            ' replaced.
            If ocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then sReq = sReq.Replace("..", ".")
            Me.sReqUptLineNum.Add(sReq)
            ' Incremented right after queuing, so the next EDI line is mapped to the next DI line
            ' index.
            iLine = iLine + 1

            'GESTION DES CONTROLES ARTICLE************************************************************
            'GESTION DES CONTROLES ARTICLE************************************************************
            'GESTION DES CONTROLES ARTICLE************************************************************
            'GESTION DES CONTROLES ARTICLE************************************************************

            'Contrôle si l'article est renseigné et qu'il est dans SAP
            If Not oEDI_Line.ItemCode Is Nothing AndAlso _
                oEDI_Line.ItemCode <> "" AndAlso _
                SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(oEDI_Line.ItemCode, False) & "' ") = "" Then
                ' An item code from the file that is not in OITM is blanked, so it goes through
                ' the same fallback lookups as a line with no code.
                oEDI_Line.ItemCode = ""
            End If

            'On traite la recherche par itemcode car l'itemcode n'est pas spécifié ou on le met à vide.
            If oEDI_Line.ItemCode Is Nothing OrElse oEDI_Line.ItemCode = "" Then
                'Cherche via le code barre

                If Not oEDI_Line.ItemEAN Is Nothing AndAlso oEDI_Line.ItemEAN <> "" Then
                    AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de l'article via le code barre", 5)
                    ' The first fallback resolves the item from the EAN through the database
                    ' function SYMETIX_fnGetItemCodeByBarCode. An empty result passes control to
                    ' the next fallback.
                    oEDI_Line.ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""SYMETIX_fnGetItemCodeByBarCode""('" & StrClean(oEDI_Line.ItemEAN, False) & "')")
                End If

            End If


            'GESTION DES ALIAS CODE ARTICLE************************************************************
            'GESTION DES ALIAS CODE ARTICLE************************************************************
            'GESTION DES ALIAS CODE ARTICLE************************************************************
            'GESTION DES ALIAS CODE ARTICLE************************************************************

            'GESTION DES CONTROLES ARTICLE************************************************************
            If oEDI_Line.ItemCode Is Nothing OrElse oEDI_Line.ItemCode = "" Then

                'Cherche via le Catalogue de l'article
                If Not oEDI_Line.ItemClientCode Is Nothing AndAlso oEDI_Line.ItemClientCode <> "" Then

                    AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de l'article via le catalogue partenaire", 5)
                    ' The second fallback is the partner catalogue (OSCN), matching the client
                    ' item code for this document's partner only.
                    oEDI_Line.ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(oDoc.CardCode, False) & "' AND ""Substitute"" = '" & StrClean(oEDI_Line.ItemClientCode, False) & "'")

                End If
            End If

            ' Cherche en référence fournisseur de l'article :
            If oEDI_Line.ItemCode Is Nothing OrElse oEDI_Line.ItemCode = "" Then

                ' Cherche avec l'article avec la référence fournisseur .
                ' C'est le ItemClientCode.
                If Not oEDI_Line.ItemClientCode Is Nothing AndAlso oEDI_Line.ItemClientCode <> "" Then

                    AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de l'article via le catalogue partenaire (OITM)", 5)
                    ' The last fallback matches the client code against the supplier catalogue
                    ' number on OITM. If every step fails, ItemCode stays empty and is still
                    ' assigned to the line.
                    oEDI_Line.ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""SuppCatNum"" = '" & StrClean(oEDI_Line.ItemClientCode, False) & "' AND '" & StrClean(oEDI_Line.ItemClientCode, False) & "' <> ''")

                End If
            End If

            'GESTION DES CONTROLES ARTICLE************************************************************
            oDI_Lines.ItemCode = oEDI_Line.ItemCode

            'GESTION DES ALIAS CODE ARTICLE************************************************************
            If bGereSubstitute Then
                If Not oEDI_Line.ItemClientCode Is Nothing AndAlso oEDI_Line.ItemClientCode <> "" Then
                    ' With substitutes enabled, the client's item code is stored on the line as
                    ' SupplierCatNum. An empty code is skipped.
                    oDI_Lines.SupplierCatNum = oEDI_Line.ItemClientCode
                End If
            End If
            'GESTION DES ALIAS CODE ARTICLE************************************************************

            If oEDI_Line.ItemDescription <> "" Then
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération de la désignation article", 5)
                ' A description from the file replaces the one SAP takes from the item. It is
                ' applied after ItemCode is set, so the item's own description does not overwrite
                ' it.
                oDI_Lines.ItemDescription = oEDI_Line.ItemDescription
            End If

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération de la quantité", 5)
            ' Quantity must be set before pricing, because GetPrice/GetDiscount and the
            ' DEEE/SORECOP amounts all read oDI_Lines.Quantity.
            oDI_Lines.Quantity = oEDI_Line.Quantity

            'GESTION DE LA DATE DE LIVRAISON

            'Si n'est pas un CF
            If DocTypeB1EDI = "CC" Then
                ' For CC documents only, 1/1/1900 means no line date, and the header due date set
                ' earlier is used. For other types the line ship date is not set here.
                If oEDI_Line.ShipDate = #1/1/1900# Then
                    oDI_Lines.ShipDate = oDoc.DocDueDate
                Else
                    oDI_Lines.ShipDate = oEDI_Line.ShipDate
                End If
            End If


            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération du prix unitaire et de la remise", 5)

            If sDeliveryStatus = "PURem" Then
                ' With "PURem" the discount is folded into the price and the line discount is
                ' forced to 0. For example, price 20 with 15 % gives UnitPrice 17 and
                ' DiscountPercent 0.
                oDI_Lines.UnitPrice = oEDI_Line.UnitPrice - oEDI_Line.UnitPrice * oEDI_Line.DiscPrcnt / 100
                oDI_Lines.DiscountPercent = 0
            Else
                ' By default the price and discount from the file are written to the line. The
                ' standard-price check below can only turn this off.
                bFindPrice = True

                If bUseStdPriceDetermination Then
                    ' The standard price and discount are worked out for this partner, the
                    ' document date, the item identifiers and the quantity. The UoMEntry passed is
                    ' the line's value before the UoM from the file is applied further down.
                    dUnitPrice = Format_BaseEDI_Carton.GetPrice(ocomp, oDoc.CardCode, oDoc.DocDate, oEDI_Line.ItemEAN, oEDI_Line.ItemClientCode, oEDI_Line.ItemCode, oDI_Lines.Quantity, oDI_Lines.UoMEntry)
                    dDiscount = Format_BaseEDI_Carton.GetDiscount(ocomp, oDoc.CardCode, oDoc.DocDate, oEDI_Line.ItemEAN, oEDI_Line.ItemClientCode, oEDI_Line.ItemCode, oDI_Lines.Quantity, oDI_Lines.UoMEntry)

                    ' bFindPrice becomes False only when both the price and the discount equal the
                    ' standard values after rounding. For example, with 2 decimals, 12.341 against
                    ' 12.339 both give 12.34. The line then keeps the price SAP determined rather
                    ' than the file's values.
                    bFindPrice = Not (Math.Round(oEDI_Line.UnitPrice, iPriceDec) = Math.Round(dUnitPrice, iPriceDec) AndAlso _
                        Math.Round(oEDI_Line.DiscPrcnt, iPercentDec) = Math.Round(dDiscount, iPercentDec))

                End If

                If bFindPrice Then
                    ' Reached when price determination is off or either value differs, so the
                    ' file's price and discount are written over SAP's.
                    oDI_Lines.UnitPrice = oEDI_Line.UnitPrice
                    oDI_Lines.DiscountPercent = oEDI_Line.DiscPrcnt
                End If

            End If

            If oEDI_Line.UoMCode <> "" Then
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération de l'UM", 5)
                ' The unit of measure code is turned into its entry number. If no row matches,
                ' GetSelect's result for an empty query is what gets assigned.
                oDI_Lines.UoMEntry = SBOTools.GetSelect("SELECT ""UomEntry"" FROM OUOM WHERE ""UomCode"" = '" & StrClean(oEDI_Line.UoMCode, False) & "'")
            End If

            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************
            'GESTION DES FRAIS(SORECOP/DEEE)************************************************************

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des taxes DEEE/SORECOP", 5)

            'si iDEEECode = 0 alors ça signifie que le paramétrage de la DEEE n'a pas été fait dans PRITEVO
            If iDEEECode > 0 Then
                ' The DEEE expense goes into the first expense slot of the line, with GroupCode 0.
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application de la DEEE", 6)
                With oDI_Lines.Expenses
                    .GroupCode = 0
                    .ExpenseCode = iDEEECode
                    Try
                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération du montant de la DEEE", 6)
                        ' The amount comes from the item and line quantity. Any failure is
                        ' re-raised as ExceptionSBO naming the item, which stops the whole import.
                        .LineTotal = SBOTools.ParamsStdO1.GetDEEEAmountForItm(oDI_Lines.ItemCode, oDI_Lines.Quantity)

                    Catch ex As Exception
                        Throw New ExceptionSBO("Le calcul de la DEEE est en erreur pour l'article '" & oDI_Lines.ItemCode & "' : " & vbCrLf & ex.Message)
                    End Try
                End With
            End If

            'si iSORECOPCode = 0 alors ça signifie que le paramétrage de la SORECOP n'a pas été fait dans PRITEVO
            If iSORECOPCode > 0 Then
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application de la DEEE", 6)
                With oDI_Lines.Expenses
                    ' When DEEE already filled the first expense slot, a new slot is added so that
                    ' SORECOP does not overwrite it. Without DEEE, SORECOP uses the first slot.
                    If iDEEECode > 0 Then
                        .Add()
                    End If
                    ' SORECOP uses GroupCode 1, against 0 for DEEE.
                    .GroupCode = 1
                    .ExpenseCode = iSORECOPCode

                    Try
                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération du montant de la SORECOP", 6)

                        ' The net price is UnitPrice minus its discount. For example, 10 at 100 %
                        ' gives 0, so SORECOP is set to 0 unless bFDN0V. 10 at 20 % gives 8 and
                        ' the amount is computed.
                        If (bFDN0V OrElse (Not bFDN0V AndAlso (oDI_Lines.UnitPrice - (oDI_Lines.UnitPrice * (oDI_Lines.DiscountPercent / 100))) > 0)) Then
                            .LineTotal = SBOTools.ParamsStdO1.GetSORECOPAmountForItm(oDI_Lines.ItemCode, oDI_Lines.Quantity)
                        Else
                            ' A line with a net price of 0 or less still gets the SORECOP expense
                            ' code, but with a total of 0.
                            .LineTotal = 0
                        End If

                    Catch ex As Exception
                        Throw New ExceptionSBO("Le calcul de la SORECOP est en erreur pour l'article '" & oDI_Lines.ItemCode & "' : " & vbCrLf & ex.Message)
                    End Try

                End With
            End If

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération du commercial", 5)
            ' Every line gets the header sales person resolved earlier.
            oDI_Lines.SalesPersonCode = SlpCode

            'Géstion du magasin
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération du magasin", 5)
            ' An empty warehouse, OcrCode, OcrCode2 or text from the file leaves SAP's default
            ' value on the line.
            If oEDI_Line.WhsCode <> "" Then oDI_Lines.WarehouseCode = oEDI_Line.WhsCode

            'Gestion de la règle de répartition n°1
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération de la règle de répartition n°1", 5)
            If oEDI_Line.OcrCode <> "" Then oDI_Lines.CostingCode = oEDI_Line.OcrCode

            'Gestion de la règle de répartition n°2
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération de la règle de répartition n°2", 5)
            If oEDI_Line.OcrCode2 <> "" Then oDI_Lines.CostingCode2 = oEDI_Line.OcrCode2

            'GESTION DES LIGNES DE TEXTE LIBRE.
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération de l'extention de ligne", 5)
            If oEDI_Line.Text <> "" Then oDI_Lines.ItemDetails = oEDI_Line.Text

            ' Automatic batch allocation applies only to LC documents with U_AutoLots set. Other
            ' types never get batch numbers here.
            If DocTypeB1EDI = "LC" Then

                'GESTION DES LOTS
                If bAutoLotsB1E Then
                    AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des lots", 5)

                    AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application du magasin " & sNomMagasinDefaut, 5)
                    ' The default warehouse overrides any warehouse set from the file, so the
                    ' batches chosen below match the warehouse the line takes stock from.
                    oDI_Lines.WarehouseCode = sNomMagasinDefaut


                    ' dQuantity is the quantity still to allocate, starting from the full line
                    ' quantity and reduced by each batch taken.
                    dQuantity = oDI_Lines.Quantity
                    dQuantityPMX = 0

                    If bAutoLotsPMX Then

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des lots PMX", 5)

                        Dim sPMX_PlacementLst As String = ""
                        Dim sPMX_BatchLst As String = ""
                        Dim sPMX_QYSC_Lst As String = ""
                        Dim sPMX_QUAN_Lst As String = ""
                        Dim sPMX_SSCC_Lst As String = ""
                        Dim sPMX_LUID_Lst As String = ""
                        Dim sPMX_PQY2_Lst As String = ""

                        Dim sStatutPMX As String = ""
                        Dim sSSCCPMX As String = ""
                        Dim sLUIDPMX As String = ""

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération des informations PMX", 5)
                        ' PMX inventory rows for the item at the configured storage location. The
                        ' query has no ORDER BY, so rows are used in the order the database
                        ' returns them.
                        sQuery = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", ""T0"".""itemcode"", ""T0"".""itemname"" AS ""Description"", ""T1"".""quantity"" AS ""Quantité"", " & _
                                    """T2"".""Batchnumber"" AS ""N° de Lot n°1"", ""T2"".""InternalBatchnumber"" AS ""N° de Lot n°2"", ""T2"".""BestBeforeDate"", ""T1"".""LogUnitIdentKey"" AS ""LUID"", " & _
                                    """T1"".""SSCC"" AS ""SSCC"" " & _
                                    "FROM ""OITM"" ""T0"" " & _
                                    "INNER JOIN ""pmx_invt"" ""T1"" ON ""T1"".""itemcode"" = ""T0"".""itemcode"" " & _
                                    "LEFT JOIN ""pmx_itri"" ""T2"" ON ""T2"".""InternalKey"" = ""T1"".""itemtransactionalinfokey"" " & _
                                    "WHERE ""T0"".""itemcode"" = '" & StrClean(oDI_Lines.ItemCode, False) & "' AND ""T1"".""StorLocCode"" = '" & StrClean(sEmplPMX, False) & "'"

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Requête = " & sQuery, 6)
                        oRset.DoQuery(sQuery)
                        ' Each row adds one entry to every pipe-separated list and one batch to
                        ' the line, until the remaining quantity is covered or the rows run out.
                        Do While Not oRset.EoF

                            ' The line's first batch slot already exists. A new slot is added only
                            ' once the current one holds a batch number, so the first row fills
                            ' the slot that is already there.
                            If oDI_Lines.BatchNumbers.BatchNumber <> "" Then
                                oDI_Lines.BatchNumbers.Add()
                            End If

                            'Emplacement PMX pour ligne
                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de l'emplacement PMX " & sEmplPMX, 5)
                            If sPMX_PlacementLst <> "" Then
                                ' The PQY2 list only ever receives separators, never values. Three
                                ' rows therefore give "||", and the same string is written to
                                ' PQY2, BAT2 and BBDT below.
                                sPMX_PlacementLst = sPMX_PlacementLst & "|"
                                sPMX_PQY2_Lst = sPMX_PQY2_Lst & "|"
                            End If

                            ' The same storage location is repeated once per row, so the list has
                            ' as many entries as the other PMX lists.
                            sPMX_PlacementLst = sPMX_PlacementLst & sEmplPMX

                            'Statut qualité PMX pour ligne
                            sStatutPMX = oRset.Fields.Item("Statut Qualité").Value.ToString
                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout du statut PMX " & sStatutPMX, 5)
                            If sPMX_QYSC_Lst <> "" Then sPMX_QYSC_Lst = sPMX_QYSC_Lst & "|"
                            sPMX_QYSC_Lst = sPMX_QYSC_Lst & sStatutPMX

                            'Numéro de lot PMX pour ligne
                            Dim sPMXBatch As String = oRset.Fields.Item("N° de Lot n°1").Value.ToString
                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout du lot PMX " & sPMXBatch, 5)
                            If sPMX_BatchLst <> "" Then sPMX_BatchLst = sPMX_BatchLst & "|"
                            sPMX_BatchLst = sPMX_BatchLst & oRset.Fields.Item("N° de Lot n°1").Value.ToString

                            'Numéro de lots à ajouter à la ligne de document.
                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout du lot SAP " & sPMXBatch, 5)
                            ' Batch number 1 from pmx_itri becomes the SAP batch number. With the
                            ' LEFT JOIN, a row without tracking info gives an empty batch number.
                            oDI_Lines.BatchNumbers.BatchNumber = sPMXBatch
                            ' The batch is tied to the current DI line through its LineNum.
                            oDI_Lines.BatchNumbers.BaseLineNumber = oDI_Lines.LineNum

                            'Récupération du SSCC PMX pour ligne
                            sSSCCPMX = oRset.Fields.Item("SSCC").Value.ToString
                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout du SSCC PMX " & sSSCCPMX, 5)
                            If sPMX_SSCC_Lst <> "" Then sPMX_SSCC_Lst = sPMX_SSCC_Lst & "|"
                            sPMX_SSCC_Lst = sPMX_SSCC_Lst & sSSCCPMX


                            'Récupération du LUID pour ligne
                            sLUIDPMX = oRset.Fields.Item("LUID").Value.ToString
                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout du LUID PMX " & sLUIDPMX, 5)
                            If sPMX_LUID_Lst <> "" Then sPMX_LUID_Lst = sPMX_LUID_Lst & "|"
                            sPMX_LUID_Lst = sPMX_LUID_Lst & sLUIDPMX

                            If sPMX_QUAN_Lst <> "" Then sPMX_QUAN_Lst = sPMX_QUAN_Lst & "|"

                            ' Example with a line of 10 and PMX rows of 4, 3 and 5: 4 is taken (6
                            ' left), then 3 (3 left). The third row covers the rest, gets 3 and
                            ' ends the loop.
                            dQuantityPMX = oRset.Fields.Item("Quantité").Value
                            If (dQuantityPMX - dQuantity) < 0 Then
                                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de la quantité PMX " & SBOTools.SBOStr(dQuantityPMX), 5)
                                sPMX_QUAN_Lst = sPMX_QUAN_Lst & SBOTools.SBOStr(dQuantityPMX)

                                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de la quantité SAP " & SBOTools.SBOStr(dQuantityPMX), 5)
                                oDI_Lines.BatchNumbers.Quantity = dQuantityPMX

                                ' A row smaller than what remains is taken whole, and the
                                ' remainder carries over to the next row.
                                dQuantity = dQuantity - dQuantityPMX
                            Else
                                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de la quantité PMX " & SBOTools.SBOStr(dQuantity), 5)
                                sPMX_QUAN_Lst = sPMX_QUAN_Lst & SBOTools.SBOStr(dQuantity)

                                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de la quantité SAP " & SBOTools.SBOStr(dQuantity), 5)
                                ' A row equal to or larger than what remains gets exactly the
                                ' remainder and ends the loop. If rows run out first, the batches
                                ' total less than the line quantity.
                                oDI_Lines.BatchNumbers.Quantity = dQuantity
                                Exit Do
                            End If

                            oRset.MoveNext()
                        Loop

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des emplacements PMX", 5)
                        ' The lists are written even when the query returned no rows, in which
                        ' case every PMX field gets an empty string.
                        oDI_Lines.UserFields.Fields.Item("U_PMX_LOCO").Value = sPMX_PlacementLst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des status PMX", 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_QYSC").Value = sPMX_QYSC_Lst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des numéros de lots PMX", 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_BATC").Value = sPMX_BatchLst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des quantités PMX", 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_QUAN").Value = sPMX_QUAN_Lst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des SSCC PMX", 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_SSCC").Value = sPMX_SSCC_Lst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des LUID PMX", 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_LUID").Value = sPMX_LUID_Lst


                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Renseignement de PQY2 de PMX avec " & sPMX_PQY2_Lst, 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_PQY2").Value = sPMX_PQY2_Lst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Renseignement de BAT2 de PMX avec " & sPMX_PQY2_Lst, 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_BAT2").Value = sPMX_PQY2_Lst

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Renseignement de BBDT de PMX avec " & sPMX_PQY2_Lst, 5)
                        oDI_Lines.UserFields.Fields.Item("U_PMX_BBDT").Value = sPMX_PQY2_Lst

                    Else

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Application des lots SAP", 5)
                        Dim sNumBatch As String

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)
                        ' SAP batches of the item with positive stock in the default warehouse,
                        ' ordered by InDate so the earliest-received batches are taken first.
                        sQuery = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM ""OBTN"" ""lot"" " & _
                                    "INNER JOIN ""OBTQ"" ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" " & _
                                                                    "AND ""lot"".""ItemCode"" = '" & StrClean(oDI_Lines.ItemCode, False) & "' " & _
                                                                    "AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" " & _
                                                                    "AND ""qLot"".""WhsCode"" = '" & StrClean(sNomMagasinDefaut, False) & "' " & _
                                                                    "AND ""qLot"".""Quantity"" > 0 " & _
                                    "ORDER BY ""InDate"""

                        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Requête = " & sQuery, 6)
                        oRset.DoQuery(sQuery)

                        ' Same allocation as the PMX branch. For example, a line of 10 against
                        ' batches of 4, 3 and 5 gets 4, 3 and 3.
                        Do While Not oRset.EoF

                            sNumBatch = oRset.Fields.Item("DistNumber").Value.ToString

                            If oDI_Lines.BatchNumbers.BatchNumber <> "" Then
                                oDI_Lines.BatchNumbers.Add()
                            End If

                            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout du lot " & sNumBatch, 5)
                            oDI_Lines.BatchNumbers.BatchNumber = sNumBatch
                            oDI_Lines.BatchNumbers.BaseLineNumber = oDI_Lines.LineNum

                            ' dQuantityPMX holds the batch's available quantity here, not PMX
                            ' data.
                            dQuantityPMX = oRset.Fields.Item("Quantity").Value

                            'Récupération de la quantité et quantité restante de la ligne.
                            If (dQuantityPMX - dQuantity) < 0 Then

                                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de la quantité " & dQuantityPMX.ToString, 5)
                                oDI_Lines.BatchNumbers.Quantity = dQuantityPMX

                                ' The whole batch is used and the loop moves on with what is still
                                ' missing.
                                dQuantity = dQuantity - dQuantityPMX

                            Else
                                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Ajout de la quantité " & dQuantity.ToString, 5)
                                oDI_Lines.BatchNumbers.Quantity = dQuantity
                                ' The last batch gets only the remaining quantity. If batches run
                                ' out first, the allocated total stays below the line quantity.
                                Exit Do
                            End If

                            oRset.MoveNext()
                        Loop

                    End If
                End If
            End If

            '=========================================================================================================
            '   Remplit les ZU's visibles non dans le template
            '=========================================================================================================

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oDI_Lines.ItemCode & " : " & "Récupération des valeurs pour les ZUs visible", 5)
            ' Line user fields are filled from the EDI line's own dictionary after the PMX fields.
            ' A matching non-empty key can therefore overwrite a U_PMX_* value written above.
            For i = 0 To oDI_Lines.UserFields.Fields.Count - 1

                sTable = oDI_Lines.UserFields.Fields.Item(i).Name
                If oEDI_Line.UserFields.ContainsKey(sTable) Then
                    If oEDI_Line.UserFields.Item(sTable).ToString <> "" Then
                        oDI_Lines.UserFields.Fields.Item(i).Value = oEDI_Line.UserFields.Item(sTable)
                    End If
                End If
            Next

            'Ajout du ShipToCode au niveau de la ligne
            oDI_Lines.ShipToCode = oDoc.ShipToCode


            ' Each line takes the header's ShipToCode. With "F" as first address character, the
            ' description is built from the ship-to fields already on oDoc. Otherwise, unless the
            ' last character is "N", it is read from the partner's address for that code.
            If Microsoft.VisualBasic.Left(sMetAdrS, 1) = "F" Then
                'Génération de la descriptioin de la ligne
                Dim oAddrFormat As New SBOTools.clsAddressFormater

                ' The address extension is read back from oDoc, so these values are the ones set
                ' from the file in the header step.
                oAddrFormat.Rue = oDoc.AddressExtension.ShipToStreet
                oAddrFormat.Batiments = oDoc.AddressExtension.ShipToBlock
                oAddrFormat.Ville = oDoc.AddressExtension.ShipToCity
                oAddrFormat.CP = oDoc.AddressExtension.ShipToZipCode
                oAddrFormat.CodeEtatFederal = oDoc.AddressExtension.ShipToState
                oAddrFormat.CodePays = oDoc.AddressExtension.ShipToCountry

                ' The formatter's string output becomes the line's ship-to description.
                oDI_Lines.ShipToDescription = oAddrFormat.ToString

            ElseIf Microsoft.VisualBasic.Right(sMetAdrS, 1) <> "N" Then
                ' This branch also runs when sMetAdrS is empty, because both Left and Right of an
                ' empty string differ from "F" and "N".
                oDI_Lines.ShipToDescription = SBOTools.GetAddressDescription(oDoc.CardCode, oDoc.ShipToCode, SAPbobsCOM.BoAddressType.bo_ShipTo)
            End If

        Next

        '========================================================================================
        ' PORT DES DOCUMENTS
        '========================================================================================
        'Gestion des frais à l'en-tête
        Dim oExpensesHead As SAPbobsCOM.DocumentsAdditionalExpenses = oDoc.Expenses


        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération de la requête de port du paramétrage BaseEDI", 5)
        ' The freight query text is stored in U_ReqPort. The CAST lets the long-text column be
        ' compared with an empty string, and an empty or null setting returns no row.
        sQuery = "SELECT ""U_ReqPort"" FROM ""@IXVINOR_EDI_PARAMBASE"" WHERE COALESCE(CAST(""U_ReqPort"" AS NVARCHAR(4000)), '') <> ''"

        AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 5)
        oRset.DoQuery(sQuery)

        ' Without a stored freight query, the header gets no expenses from this method.
        If Not oRset.EoF Then

            Dim oRsetRP As SAPbobsCOM.Recordset

            ' A second recordset is needed because oRset still holds the U_ReqPort row that is
            ' read after this query.
            oRsetRP = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Récupération du document EDI", 5)
                ' The import header row for this entry is loaded so that getRFToReq can build the
                ' freight query from its values.
                sQuery = "SELECT * FROM """ & sNomBaseEDI & """..""Import_Entete"" ""ie"" WHERE ""EntryB1EDI"" = " & _EntryB1EDI.ToString
                If ocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then sQuery = sQuery.Replace("..", ".")
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 6)
                oRsetRP.DoQuery(sQuery)
            Catch ex As Exception
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbCrLf & ex.Message, 1)
                ' A failure to read the import header is logged and raised as ExceptionSysteme,
                ' which ends the import.
                Throw New ExceptionSysteme("Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbCrLf & ex.Message)
            End Try

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Création de la requête en modification les alias", 5)
            ' U_ReqPort must be read from oRset here, before the next DoQuery replaces its result
            ' with the freight rows.
            sQuery = Format_BaseEDI_Carton.getRFToReq(oRset.Fields.Item("U_ReqPort").Value.ToString, oRsetRP, True, "Port", ocomp)

            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Requête = " & sQuery, 6)
            ' The freight query is expected to return the expense code in column 0 and the amount
            ' in column 1.
            oRset.DoQuery(sQuery)

            Do While Not oRset.EoF
                AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Application sur le fret " & oRset.Fields.Item(0).Value.ToString & " avec le montant " & oRset.Fields.Item(1).Value.ToString, 5)

                ' Each row fills the current header expense slot. The first row uses the slot the
                ' Documents object already has.
                oExpensesHead.ExpenseCode = oRset.Fields.Item(0).Value
                oExpensesHead.LineTotal = oRset.Fields.Item(1).Value
                oRset.MoveNext()
                ' A slot is added only when another row follows, so no empty expense is left at
                ' the end. For example, two rows fill slot 0, add slot 1 and fill it.
                If Not oRset.EoF Then oExpensesHead.Add()
            Loop

        Else
            ' Only logged; header expenses keep whatever oDoc already had.
            AddLog(AppName & "->" & sFuncTitle & " : CreateDocument n°" & _EntryB1EDI.ToString & " : " & "Pas de requête de port", 5)

        End If

    End Sub

End Class
