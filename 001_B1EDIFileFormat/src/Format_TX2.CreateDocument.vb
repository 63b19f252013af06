' Reads a fixed-width TX2 order file and turns it into an EDI sales document that is saved through
' clsDocBaseEDI. CreateDocument first checks the document type. It then walks the file once with a
' single StringReader: the UNB and BGM headers, DTM dates, NAD partner and delivery records, a run
' of skipped header segments, and finally one LIN block per ordered item. Each record is
' identified by its first five characters, and its fields are fixed-width substrings. Every loop
' therefore relies on fileLine already holding the next unread record when it starts. Partners,
' addresses, prices, discounts, ecotax deductions, weights and free items are looked up in the
' company database through one shared recordset. The document is saved at the end, and any failure
' is rethrown as ExceptionSysteme carrying the message and stack trace.
Imports sboTools = IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports System.IO
Imports IXVINOR_SBOClass
Imports IXVINOR_ExcelLibrary
Imports EDI = IXVINOR_SBOClass.clsEcotaxe


Partial Public Class Format_TX2
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns Ignore for every document type except "CC". For "CC" it returns whatever objDoc.Save
    ''' reports. pSubtractTaxes is used in two places: together with withImportTaxes it sets
    ''' objDoc.SubtractTaxes, and on its own it switches on the ecotax deduction from each line's
    ''' unit price.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        Dim PriceDate As Date

        ' Each IIf inserts "not" only when its test is false. For example, a Nothing oDoc is
        ' logged as "oDoc is  nothing", and any other oDoc as "oDoc is not nothing".
        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn is " & IIf(ADOcn Is Nothing, "", "not") & " nothing)")

        Dim returnVal As en_ResultType
        ' Filled from the first row of @MG2S_EDI_PARAMTX2. It stays empty when that table has no
        ' rows, and then the STDKS dispatch lookup further down never runs.
        Dim DispatchMode As String = ""
        Dim sSQL As String = ""
        ' One recordset is reused by every DoQuery in the method, so each query replaces the
        ' previous result. Fields must be read before the next query runs, and the free-items loop
        ' depends on no other query running while it iterates.
        Dim oRs As SAPbobsCOM.Recordset
        Dim bIsDevotionProvider As Boolean
        Dim objDoc As clsDocBaseEDI
        ' Decides how ecotax is taken out of line prices when pSubtractTaxes is set: by
        ' country-based DEEE/SORECOP amounts (Standard), by up to three fret-coded amounts
        ' (Advanced), or not at all for any other value.
        Dim EcotaxeManagement As EDI.en_EcotaxeManagement
        ' Grouping and sub-grouping of the buyer, read when the NAD01 BY record is handled. They
        ' are passed to the free-items function for every line and stay empty if the file has no
        ' BY record.
        Dim strGrpmt As String = ""
        Dim strSsGrpmt As String = ""
        ' Running net weight of all ordered lines, written to U_IXVINOR_PoidsDoc just before
        ' saving.
        Dim dblNetW As Double
        Dim LineNum As Integer

        ' The inner try wraps every error, and its message already contains the first stack trace
        ' in parentheses. This outer catch stores that wrapped message in LastErrorString and
        ' throws again with its own stack trace appended. As a result, ExceptionSBO and
        ' ExceptionPrestataire both leave the method as ExceptionSysteme.
        Try
            oRs = CType(ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Only the first row is read, so a table holding several rows still yields a single
            ' option value.
            oRs.DoQuery("SELECT ""U_OptionFormat"" FROM ""@MG2S_EDI_PARAMTX2""")
            If oRs.EoF = False Then
                DispatchMode = oRs.Fields.Item("U_OptionFormat").Value.ToString()
            End If
            Try
                objDoc = New clsDocBaseEDI(ocomp)
                EcotaxeManagement = EDI.GetEcotaxeManagementInCompany(ocomp)

                bIsDevotionProvider = False

                ' Only "CC" is parsed. Any other type returned by GetDocType falls through to
                ' Ignore without the file being read.
                Select Case GetDocType(0, ocomp)
                    Case "CC"
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Commande", en_MsgType.Debug)

                        objDoc.StatusB1EDI = clsDocBaseEDI.en_StatusB1EDI.Waiting
                        objDoc.AccuseB1EDI = False
                        objDoc.DocTypeB1EDI = "CC"
                        ' The flag becomes 1 only when the format allows import taxes and the
                        ' caller asked to subtract them. For example, pSubtractTaxes True with
                        ' withImportTaxes False stores 0.
                        objDoc.SubtractTaxes = If(Me.withImportTaxes AndAlso pSubtractTaxes, 1, 0)

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", en_MsgType.Debug)

                        ' The reader is built over Me.FileString right after OpenFileUTF8, so
                        ' parsing works on that in-memory string and never touches the disk again.
                        ' When ReadLine returns Nothing at the end of input, that value matches no
                        ' tag, so every loop below stops.
                        OpenFileUTF8()
                        Dim fileReader As New StringReader(Me.FileString)
                        Dim fileLine As String
                        Dim CardCode As String = ""
                        Dim CardName As String = ""

                        ' The very first record must be UNB01, otherwise the import aborts.
                        ' Position 0 holds the tag, and the sender code is the 35 characters at
                        ' offsets 5 to 39.
                        fileLine = fileReader.ReadLine()
                        Dim objLine As clsDocBaseEDI.clsDocBaseEDI_Lines

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie UNB", en_MsgType.Debug)

                        Select Case Left(fileLine, 5)
                            Case "UNB01"
                                objDoc.TestCode = False
                                ' A record shorter than 40 characters makes Substring throw
                                ' ArgumentOutOfRangeException, which ends up in the catch blocks
                                ' like every other parse error in this method.
                                objDoc.EmetteurCode = fileLine.Substring(5, 35)
                            Case Else
                                Throw New ExceptionSysteme("Il n'y a pas d'enregistrement UNB.")
                        End Select

                        ' La partie BGM
                        Dim sOrderID As String = ""
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie BGM", en_MsgType.Debug)

                        ' BGM01 must immediately follow UNB01. The order number sits at offsets 8
                        ' to 42, and the selects on offsets 43 and 46 still evaluate, so the
                        ' record must be at least 49 characters long.
                        fileLine = fileReader.ReadLine()
                        Select Case Left(fileLine, 5)
                            Case "BGM01"
                                'Document Code Classification
                                Select Case fileLine.Substring(5, 3)
                                End Select
                                'N° de document
                                sOrderID = fileLine.Substring(8, 35)
                                ' The trimmed order number is reused later as U_RefCde on every
                                ' line and as the key for the STDKS dispatch lookup. For example,
                                ' "4711" padded with spaces gives InterchangeCode
                                ' "CmdTALLEZA-4711".
                                sOrderID = Trim(sOrderID)
                                objDoc.InterchangeCode = "CmdTALLEZA-" & sOrderID
                                objDoc.DocClientNum = sOrderID

                                'Document Status
                                Select Case fileLine.Substring(43, 3)
                                End Select
                                ' Qualifieur Réception
                                Select Case fileLine.Substring(46, 3)
                                End Select
                            Case Else
                                Throw New ExceptionSysteme("Il n'y a pas d'enregistrement BGM.")
                        End Select
                        ' La partie DTM 
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie DTM", en_MsgType.Debug)

                        fileLine = fileReader.ReadLine()
                        ' Any number of DTM01 records may follow. The trimmed 3-character
                        ' qualifier picks the target field, and the 8 characters from offset 8 are
                        ' converted by DStr2Date. Other qualifiers are skipped, and a repeated
                        ' qualifier overwrites the earlier date.
                        While Left(fileLine, 5) = "DTM01"
                            ' Qualifiante
                            Select Case Trim(fileLine.Substring(5, 3))
                                Case "2" 'Date de livraison
                                    objDoc.DocClientDueDate = sboTools.DStr2Date(fileLine.Substring(8, 8))
                                Case "137" 'Date de la Commande
                                    objDoc.InterchangeDate = sboTools.DStr2Date(fileLine.Substring(8, 8))
                            End Select
                            ' Ligne suivante
                            fileLine = fileReader.ReadLine()
                        End While

                        ' La partie RFF
                        While Left(fileLine, 5) = "RFF01"
                            ' RFF01 and DTM02 records are consumed without being read. Each loop
                            ' leaves fileLine on the first record of a different type.
                            fileLine = fileReader.ReadLine()
                        End While

                        ' La partie DTM 
                        While Left(fileLine, 5) = "DTM02"
                            fileLine = fileReader.ReadLine()
                        End While

                        Dim TypePartenaire As String = ""
                        ' La partie NAD
                        Dim lblnNeedToIgnore As Boolean = True
                        ' Becomes True only when a DP record is seen. Otherwise the partner's
                        ' default ship-to address is loaded after the loop.
                        Dim blnShipToFound As Boolean = False
                        Dim CSTMRCountry As String = ""
                        Dim sNETEAN As String

                        ' CTA01 and COM01 records reach the Case Else branch and are only logged.
                        ' An RFF02 that reaches this loop directly makes it throw, because RFF02
                        ' is only accepted when a NAD01 branch reads it itself.
                        While Left(fileLine, 5) = "NAD01" Or Left(fileLine, 5) = "RFF02" Or Left(fileLine, 5) = "CTA01" Or Left(fileLine, 5) = "COM01"
                            lblnNeedToIgnore = True
                            Select Case Left(fileLine, 5)
                                Case "NAD01"
                                    ' The qualifier is compared after trimming, so "BY " and "BY"
                                    ' both match.
                                    TypePartenaire = fileLine.Substring(5, 3)
                                    Select Case Trim(TypePartenaire)
                                        Case "BY" 'Partenaire
                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Left(fileLine, 5) & "-" & TypePartenaire, en_MsgType.Debug)

                                            ' The partner key is at most 13 characters, taken from
                                            ' the trimmed 35-character field at offset 8.
                                            sNETEAN = Left(Trim(fileLine.Substring(8, 35)), 13)

                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du partenaire avec le code EAN : " & sNETEAN & " de la partie " & "NAD01", en_MsgType.Debug)

                                            ' First the buyer is looked up by its EAN in
                                            ' U_IXVINOR_EDI_EAN, and the first matching row is
                                            ' used. When the EAN matches, no RFF02 may follow this
                                            ' NAD01, because the loop would later meet it and
                                            ' throw.
                                            oRs.DoQuery("SELECT ""CardCode"", ""CardName"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & Objets.StrClean(sNETEAN, False) & "'")
                                            If oRs.EoF Then
                                                'Chercher le partenaire suivant l'AddID
                                                Dim PartnerLine As String = fileReader.ReadLine()
                                                Select Case Left(PartnerLine, 5)
                                                    Case "RFF02" 'Partenaire
                                                        lblnNeedToIgnore = True
                                                        sNETEAN = Trim(PartnerLine.Substring(8, 35))

                                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du partenaire avec le code EAN : " & sNETEAN & " de la partie " & "RFF02", en_MsgType.Debug)

                                                        ' Spaces are removed from the stored AddID, and each
                                                        ' space in the cleaned file value becomes a LIKE
                                                        ' wildcard. For example, a value "123 456" becomes
                                                        ' LIKE '123%456', which matches a stored "123 456"
                                                        ' or "123456".
                                                        oRs.DoQuery("SELECT ""CardCode"", ""CardName"" FROM OCRD WHERE REPLACE(""AddID"", ' ', '') LIKE '" & Objets.StrClean(sNETEAN, False).Replace(" ", "%") & "'")
                                                        If oRs.EoF Then
                                                            Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code Siret = " & sNETEAN & ".")
                                                        Else
                                                            CardCode = oRs.Fields.Item("CardCode").Value.ToString
                                                            CardName = oRs.Fields.Item("CardName").Value.ToString
                                                        End If
                                                    Case Else
                                                        Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & sNETEAN & ".")
                                                End Select
                                            Else
                                                CardCode = oRs.Fields.Item("CardCode").Value.ToString
                                                CardName = oRs.Fields.Item("CardName").Value.ToString
                                            End If

                                            ' Holds whichever identifier actually matched: the
                                            ' 13-character EAN, or the RFF02 value when the AddID
                                            ' fallback was used.
                                            objDoc.EANDocCardCode = sNETEAN

                                            objDoc.DocCardCode = CardCode
                                            objDoc.DocCardName = CardName

                                            ' A non-blank street at offset 116 means the file
                                            ' supplies the whole billing address. The fields are
                                            ' street (116), second line (151), city (186), zip
                                            ' (230, 9 characters) and country (239, 3 characters),
                                            ' so the record must be at least 242 characters long.
                                            ' A blank country defaults to "FR".
                                            If Trim(fileLine.Substring(116, 35)) <> "" Then
                                                objDoc.AddressB = Trim(fileLine.Substring(116, 35))
                                                objDoc.Address2B = Trim(fileLine.Substring(151, 35))
                                                objDoc.ZipCodeB = Trim(fileLine.Substring(230, 9))
                                                objDoc.CityB = Trim(fileLine.Substring(186, 35))
                                                objDoc.CountryB = Trim(fileLine.Substring(239, 3))
                                                If objDoc.CountryB = "" Then
                                                    objDoc.CountryB = "FR"
                                                End If
                                            Else
                                                ' With no street in the file, the partner's default
                                                ' bill-to row in CRD1 (AdresType 'B' matching
                                                ' BillToDef) supplies the address.
                                                oRs.DoQuery("SELECT addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'B' AND addr.""Address"" = par.""BillToDef"" AND par.""CardCode"" = '" & Objets.StrClean(CardCode, False) & "'")
                                                objDoc.AddressB = oRs.Fields.Item("Street").Value.ToString
                                                objDoc.Address2B = oRs.Fields.Item("Block").Value.ToString
                                                objDoc.ZipCodeB = oRs.Fields.Item("ZipCode").Value.ToString
                                                objDoc.CityB = oRs.Fields.Item("City").Value.ToString
                                                objDoc.CountryB = oRs.Fields.Item("Country").Value.ToString
                                            End If

                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de la hiérarchie et du transporteur du partenaire '" & CardCode & "'", en_MsgType.Debug)

                                            If CardCode <> "" Then
                                                ' The INNER JOIN with @PMX_PLTY means a partner
                                                ' whose U_PMX_PLTY has no matching Code yields no
                                                ' row. A null U_TRANSPORT is returned as 'TTN'.
                                                oRs.DoQuery("SELECT ""U_IXVINOR_Grpmt"", ""U_IXVINOR_nGrpmt"", ""U_IXVINOR_SsGrpmt"", ""U_IXVINOR_nSsGrpmt"", ""U_IXVINOR_Enseigne"", ""U_IXVINOR_nEnseigne"", COALESCE(""U_TRANSPORT"", 'TTN') AS ""Trsprt"", plty.""U_PMX_KST_APLC"", ""U_NOTES"", ""U_1BLPARFT"", ""U_BL_CHIFFRE"", ""U_PMX_PLTY""" & _
                                                                    " FROM OCRD INNER JOIN ""@PMX_PLTY"" plty ON plty.""Code"" = ""U_PMX_PLTY"" AND ""CardCode"" = '" & Objets.StrClean(CardCode, False) & "'")
                                                ' The grouping values are kept in locals as well as
                                                ' header fields, because the free-items query for
                                                ' each line needs them.
                                                strGrpmt = oRs.Fields.Item("U_IXVINOR_Grpmt").Value.ToString
                                                strSsGrpmt = oRs.Fields.Item("U_IXVINOR_SsGrpmt").Value.ToString
                                                ' Initier les valeurs utilisateurs à l'entête
                                                objDoc.UserFields("U_IXVINOR_Grpmt") = strGrpmt
                                                objDoc.UserFields("U_IXVINOR_nGrpmt") = oRs.Fields.Item("U_IXVINOR_nGrpmt").Value.ToString
                                                objDoc.UserFields("U_IXVINOR_SsGrpmt") = strSsGrpmt
                                                objDoc.UserFields("U_IXVINOR_nSsGrpmt") = oRs.Fields.Item("U_IXVINOR_nSsGrpmt").Value.ToString
                                                objDoc.UserFields("U_IXVINOR_Enseigne") = oRs.Fields.Item("U_IXVINOR_Enseigne").Value.ToString
                                                objDoc.UserFields("U_IXVINOR_nEnseigne") = oRs.Fields.Item("U_IXVINOR_nEnseigne").Value.ToString
                                                objDoc.UserFields("U_IXVINOR_Trsprt") = oRs.Fields.Item("Trsprt").Value.ToString

                                                objDoc.UserFields("U_PMX_KST_APLC") = oRs.Fields.Item("U_PMX_KST_APLC").Value.ToString
                                                objDoc.PickRmrk = oRs.Fields.Item("U_NOTES").Value.ToString

                                                ' These two header flags are always forced to "N",
                                                ' whatever the partner record holds.
                                                objDoc.UserFields("U_PMX_ISMP") = "N"
                                                objDoc.UserFields("U_PMX_INFC") = "N"

                                                objDoc.UserFields("U_1BLPARFT") = oRs.Fields.Item("U_1BLPARFT").Value.ToString
                                                objDoc.UserFields("U_BL_CHIFFRE") = oRs.Fields.Item("U_BL_CHIFFRE").Value.ToString
                                                objDoc.UserFields("U_PMX_PLTY") = oRs.Fields.Item("U_PMX_PLTY").Value.ToString
                                            Else
                                                Throw New ExceptionSBO("Il n'y a pas de partenaire dans SAP avec le code EAN : " & sNETEAN)
                                            End If
                                        ' The delivery party's code is stored only as a client
                                        ' code; it does not change the business partner of the
                                        ' document.
                                        Case "DP" 'Client
                                            blnShipToFound = True

                                            Dim CLTEAN As String

                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Left(fileLine, 5) & "-" & TypePartenaire, en_MsgType.Debug)

                                            CLTEAN = Trim(fileLine.Substring(8, 35))

                                            ' A blank code at offset 8 makes the branch read one
                                            ' more record. Whatever that record is gets consumed
                                            ' here, and only an RFF02 supplies the code, taken
                                            ' from offsets 8 to 42.
                                            If CLTEAN = "" Then
                                                Dim sClientLine As String = fileReader.ReadLine()
                                                Select Case Left(sClientLine, 5)
                                                    Case "RFF02"
                                                        lblnNeedToIgnore = True
                                                        CLTEAN = Trim(sClientLine.Substring(8, 35))
                                                End Select
                                            End If

                                            ' The client code is cut to 20 characters. The name is
                                            ' the buyer's CardName, which only a BY record sets,
                                            ' so a DP that comes before BY leaves it empty.
                                            objDoc.DocCardClientCode = Left(CLTEAN, 20)
                                            objDoc.DocCardClientName = CardName

                                            If Trim(fileLine.Substring(116, 35)) <> "" Then
                                                objDoc.AddressS = Trim(fileLine.Substring(116, 35))
                                                objDoc.Address2S = Trim(fileLine.Substring(151, 35))
                                                objDoc.ZipCodeS = Trim(fileLine.Substring(230, 9))
                                                objDoc.CityS = Trim(fileLine.Substring(186, 35))
                                                ' The ship-to country is kept in CSTMRCountry and
                                                ' objDoc.CountryS. Later, CountryS decides whether
                                                ' the Standard ecotax is deducted, which happens
                                                ' only for "FR".
                                                CSTMRCountry = Trim(fileLine.Substring(239, 3))
                                                If CSTMRCountry = "" Then
                                                    CSTMRCountry = "FR"
                                                End If
                                                objDoc.CountryS = CSTMRCountry
                                            Else
                                                ' The fallback uses the buyer's CardCode, so it only
                                                ' finds the default ship-to row when BY was
                                                ' processed before DP.
                                                oRs.DoQuery("SELECT addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'S' AND addr.""Address"" = par.""ShipToDef"" AND par.""CardCode"" = '" & Objets.StrClean(CardCode, False) & "'")
                                                objDoc.AddressS = oRs.Fields.Item("Street").Value.ToString
                                                objDoc.Address2S = oRs.Fields.Item("Block").Value.ToString
                                                objDoc.ZipCodeS = oRs.Fields.Item("ZipCode").Value.ToString
                                                objDoc.CityS = oRs.Fields.Item("City").Value.ToString
                                                CSTMRCountry = oRs.Fields.Item("Country").Value.ToString
                                                objDoc.CountryS = CSTMRCountry
                                            End If

                                        ' These parties are accepted but not stored. The branch
                                        ' reads ahead itself: one RFF02 or CTA01 is skipped, and a
                                        ' CTA01 after that sets the flag so the bottom read skips
                                        ' it too. For example, NAD01 SU, RFF02, CTA01, NAD01 DP
                                        ' leaves fileLine on NAD01 DP for the next pass.
                                        Case "SU", "OY", "UC", "FG", "IC", "UD", "SF", "IV", "CN"
                                            ' Fournisseur, point de rencontre, bénéficiaire ultime, fabricant, bénéficiaire de la facture,
                                            ' utilisateur final, point de ramassage, facturé à, consigné
                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Left(fileLine, 5) & "-" & TypePartenaire & " : Pas d'écriture", en_MsgType.Info)
                                            fileLine = fileReader.ReadLine()
                                            lblnNeedToIgnore = False
                                            If Left(fileLine, 5) = "RFF02" Or Left(fileLine, 5) = "CTA01" Then
                                                fileLine = fileReader.ReadLine()
                                                lblnNeedToIgnore = False
                                                If Left(fileLine, 5) = "CTA01" Then
                                                    lblnNeedToIgnore = True
                                                End If
                                            End If
                                        Case Else
                                            ' Any qualifier not listed above aborts the whole
                                            ' import instead of being skipped.
                                            Throw New ExceptionSysteme("Le type de partenaire '" & TypePartenaire & "' n'est pas géré par B1-EDI.")
                                    End Select

                                Case "RFF02"
                                    Throw New ExceptionSBO("La partie RFF02 doit être lu à partir de la partie NAD01 !")

                                Case Else
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Left(fileLine, 5) & " : Pas d'écriture", en_MsgType.Warning)
                            End Select

                            ' Ligne suivante
                            If lblnNeedToIgnore Then
                                ' Advances past the record just handled. Branches that already
                                ' read ahead clear the flag so the loop test sees their record
                                ' instead.
                                fileLine = fileReader.ReadLine()
                            End If

                        End While

                        'Récupérer l'adresse par défaut
                        If Not blnShipToFound Then
                            ' Without a DP record, the buyer's default ship-to address from CRD1
                            ' is used, and DocCardClientName becomes the buyer's name from the
                            ' same query.
                            oRs.DoQuery("SELECT par.""CardName"", addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'S' AND addr.""Address"" = par.""ShipToDef"" AND par.""CardCode"" = '" & Objets.StrClean(CardCode, False) & "'")
                            objDoc.DocCardClientName = oRs.Fields.Item("CardName").Value.ToString
                            objDoc.AddressS = oRs.Fields.Item("Street").Value.ToString
                            objDoc.Address2S = oRs.Fields.Item("Block").Value.ToString
                            objDoc.ZipCodeS = oRs.Fields.Item("ZipCode").Value.ToString
                            objDoc.CityS = oRs.Fields.Item("City").Value.ToString
                            CSTMRCountry = oRs.Fields.Item("Country").Value.ToString
                            objDoc.CountryS = CSTMRCountry
                        End If

                        ' In STDKS mode the order number is looked up in SYMETIX_AVAREQ_tHEAD.
                        ' When its first row has DispatchMode "Normal", the ship-to street gets a
                        ' suffix; for example, "12 RUE X" becomes "12 RUE X\DEPANNAGE".
                        If DispatchMode = "STDKS" Then
                            sSQL = "select ""DispatchMode"" FROM ""SYMETIX_AVAREQ_tHEAD"" WhERE ""OrderId"" = '" & Objets.StrClean(sOrderID, False) & "' "
                            oRs.DoQuery(sSQL)
                            If Not oRs.EoF Then
                                If oRs.Fields.Item("DispatchMode").Value.ToString = "Normal" Then
                                    objDoc.AddressS = objDoc.AddressS & "\DEPANNAGE"
                                End If
                            End If
                        End If

                        ' La partie CUX
                        If Left(fileLine, 5) = "CUX01" Then
                            ' Ligne suivante
                            fileLine = fileReader.ReadLine()
                        End If

                        ' La partie TOD
                        If Left(fileLine, 5) = "TOD01" Then
                            ' CUX01, TOD01, LOC04 and the ALC01 group carry nothing used here and
                            ' are consumed in this fixed order. A record out of this order stops
                            ' the skipping, and the LIN loop then only starts if that record is
                            ' LIN01.
                            fileLine = fileReader.ReadLine()
                        End If

                        ' La partie LOC
                        While Left(fileLine, 5) = "LOC04"
                            fileLine = fileReader.ReadLine()
                        End While
                        ' La partie ALC
                        If Left(fileLine, 5) = "ALC01" Then
                            ' After ALC01, a PCD03 is consumed if present, and a MOA03 only when
                            ' it directly follows that PCD03.
                            fileLine = fileReader.ReadLine()
                            Select Case Left(fileLine, 5)
                                Case "PCD03"
                                    fileLine = fileReader.ReadLine()
                                    Select Case Left(fileLine, 5)
                                        Case "MOA03"
                                            fileLine = fileReader.ReadLine()
                                    End Select
                            End Select
                        End If
                        ' La partie LIN

                        Dim lblnInserStatuB1 As Boolean

                        ' Line numbers start at 1. Free-item lines take numbers in between, so
                        ' numbering stays consecutive across ordered and free lines.
                        LineNum = 1

                        ' A partner with U_MG2S_EDI_IgnDsc = 'Y' makes this False. The IMD
                        ' descriptions from the file are then not copied to the lines.
                        lblnInserStatuB1 = Not (sboTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & Objets.StrClean(CardCode, False) & "' AND ""U_MG2S_EDI_IgnDsc"" = 'Y'") = "1")

                        ' The weight total is reset right before the LIN loop, so only ordered
                        ' quantities from this file are summed.
                        dblNetW = 0

                        '-------------------------------------------------
                        ' Initialisation de la variable qui sert à savoir si le fournisseur appelle la fonction de gestion de dévotion
                        '-------------------------------------------------

                        bIsDevotionProvider = sboTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & Objets.StrClean(CardCode, False) & "' AND ""U_SYMETIX_EDI_GrtDvt"" = 'Y'") = "1"

                        ' The shared BASEEDI format instance is fetched from the FileTypes
                        ' registry. Its GetWeight is called on the instance, while GetPrice,
                        ' GetDiscount and GetValueForPriceReq are called on the class.
                        Dim oBaseEDI As Format_BaseEDI = CType(clsFormatTypeDefinition.FileTypes("BASEEDI"), Format_BaseEDI)

                        ' These values are not reset between LIN blocks, and the free-items loop
                        ' overwrites the item code and quantity. A block without its own PIA01
                        ' SA/IN or QTY03 21 record therefore runs its lookups with the values left
                        ' from earlier.
                        Dim strItemEAN As String = ""
                        Dim strItemClientCode As String = ""
                        Dim strItemCode As String = ""
                        Dim strItemQty As Double = -1
                        Dim strItemPrice As Double = -1
                        Dim strRemise As Double = -1

                        Dim PriceBase As String = ""
                        ' Free-item group number, starting at 1. The ordered line and the free
                        ' lines it produced carry the same value, and it grows by one only after a
                        ' line that produced at least one free item.
                        Dim IDGrt As Integer = 1

                        Dim sEcoItemCode As String
                        Dim sCauseRemise As String
                        Dim sRefItemCode As String
                        Dim sLastFreeItem As String
                        Dim blnHasFreeItems As Boolean
                        Dim intFretCode As Integer
                        Dim intCpt As Integer

                        ' Each pass handles one LIN01 block and must leave fileLine on the record
                        ' after that block. The loop ends at the first record that is not LIN01,
                        ' and the document is then saved with the lines read so far.
                        While Left(fileLine, 5) = "LIN01"

                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & Left(fileLine, 5) & "(" & LineNum.ToString & ")", en_MsgType.Debug)

                            Select Case Left(fileLine, 5)
                                Case "LIN01"
                                    objLine = objDoc.AddLine

                                    ' The 6 characters at offset 5 are used only to identify the
                                    ' file line in the error message if this block fails.
                                    PriceBase = fileLine.Substring(5, 6)

                                    Try

                                        objLine.LineNum = LineNum

                                        ' The item EAN comes from the 35-character field at offset
                                        ' 8 + 3, is cut to 20 characters and then trimmed.
                                        strItemEAN = Trim(Left(fileLine.Substring(11, 35), 20))
                                        objLine.ItemEAN = strItemEAN

                                        ' Récupérer le numéro de l'article
                                        fileLine = fileReader.ReadLine()
                                        While Left(fileLine, 5) = "PIA01"
                                            ' The PIA qualifier sits at offset 43. SA gives the
                                            ' supplier item code and IN gives the customer's code,
                                            ' each at most 20 characters. OEN and MF are read
                                            ' past, and any other qualifier aborts with
                                            ' ExceptionPrestataire.
                                            Select Case Trim(fileLine.Substring(43, 3))
                                                Case "SA"
                                                    strItemCode = Trim(Left(fileLine.Substring(8, 35), 20))
                                                    objLine.ItemCode = strItemCode
                                                Case "IN"
                                                    strItemClientCode = Trim(Left(fileLine.Substring(8, 35), 20))
                                                    objLine.ItemClientCode = strItemClientCode
                                                Case "OEN", "MF"
                                                Case Else
                                                    Throw New ExceptionPrestataire("La partie '" & Trim(fileLine.Substring(43, 3)) & "' de la partie '" & Left(fileLine, 5) & "' n'est pas géré!")
                                            End Select
                                            fileLine = fileReader.ReadLine()
                                        End While

                                        ' Description de l'article
                                        While Left(fileLine, 5) = "IMD02"
                                            ' Only an IMD02 record with type "F" and code "DSC"
                                            ' provides a description, and only when the partner
                                            ' does not ignore descriptions. The text is the
                                            ' untrimmed 70 characters at offset 31, so such a
                                            ' record must be at least 101 characters long.
                                            If Trim(fileLine.Substring(5, 3)) = "F" And Trim(fileLine.Substring(8, 3)) = "DSC" Then
                                                If lblnInserStatuB1 Then
                                                    objLine.ItemDescription = fileLine.Substring(31, 70)
                                                End If
                                            End If
                                            fileLine = fileReader.ReadLine()
                                        End While

                                        ' Quantité commandée
                                        While Left(fileLine, 5) = "QTY03"
                                            ' Only qualifier "21" sets the quantity. CInt converts
                                            ' the 15-character field, so "000000000000012" gives
                                            ' 12.
                                            If Trim(fileLine.Substring(5, 3)) = "21" Then
                                                strItemQty = CInt(fileLine.Substring(8, 15))
                                                objLine.Quantity = strItemQty
                                            End If
                                            fileLine = fileReader.ReadLine()
                                        End While

                                        While Left(fileLine, 5) = "DTM13"
                                            fileLine = fileReader.ReadLine()
                                        End While

                                        ' The item code used for ecotax lookups comes from
                                        ' whichever query in the UNION ALL returns a value: direct
                                        ' code or barcode first, then the partner's substitute
                                        ' code from OSCN.
                                        sEcoItemCode = sboTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & Objets.StrClean(strItemCode, False) & "' OR ""CodeBars"" = '" & Objets.StrClean(strItemEAN, False) & "' UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & Objets.StrClean(CardCode, False) & "' AND ""Substitute"" = '" & Objets.StrClean(strItemClientCode, False) & "'")

                                        ' The unit price comes from the BASEEDI pricing, and any
                                        ' ecotax is taken out of it before it is stored on the
                                        ' line.
                                        strItemPrice = Format_BaseEDI.GetPrice(ocomp, CardCode, PriceDate, strItemEAN, strItemClientCode, strItemCode, strItemQty, -1)
                                        If pSubtractTaxes Then
                                            Select Case EcotaxeManagement
                                                Case EDI.en_EcotaxeManagement.Standard
                                                    ' Standard mode deducts only for a French ship-to.
                                                    ' For example, a price of 20 with DEEE 0.5 and
                                                    ' SORECOP 1 leaves 18.5.
                                                    If objDoc.CountryS = "FR" Then
                                                        strItemPrice -= sboTools.ParamsStdO1.GetDEEEPriceForItm(sEcoItemCode) + sboTools.ParamsStdO1.GetSORECOPPriceForItm(sEcoItemCode)
                                                    End If
                                                Case EDI.en_EcotaxeManagement.Advanced
                                                    ' Advanced mode checks ecotax slots 1 to 3 in turn.
                                                    ' Each slot with a fret code above zero subtracts
                                                    ' its amount, which is computed from the line
                                                    ' quantity, both countries and whether the partner
                                                    ' is excluded.
                                                    For intCpt = 0 To 2
                                                        intFretCode = EDI.GetFretCode(sEcoItemCode, intCpt + 1, objDoc.CountryS, objDoc.CountryB, EDI.CardCodeIsExclude(CardCode), objDoc.DocTypeB1EDI)
                                                        If intFretCode > 0 Then
                                                            strItemPrice -= EDI.GetAmount(sEcoItemCode, intCpt + 1, objDoc.DocClientDate, objDoc.CountryS, objDoc.CountryB, EDI.CardCodeIsExclude(CardCode), objLine.Quantity, objDoc.DocTypeB1EDI)
                                                        End If
                                                    Next
                                            End Select
                                        End If

                                        ' Discount percentage for the same item and quantity,
                                        ' applied to the already reduced unit price.
                                        strRemise = Format_BaseEDI.GetDiscount(ocomp, CardCode, PriceDate, strItemEAN, strItemClientCode, strItemCode, strItemQty, -1)
                                        objLine.UnitPrice = strItemPrice
                                        objLine.PriceBase = 1
                                        objLine.DiscPrcnt = strRemise
                                        ' The line total is (price − price × discount / 100) ×
                                        ' quantity. For example, price 10, discount 15 and
                                        ' quantity 4 give (10 − 1.5) × 4 = 34. The Expected_
                                        ' fields keep the same price and discount for later
                                        ' comparison.
                                        objLine.LineTotal = (strItemPrice - strItemPrice * strRemise / 100) * strItemQty
                                        objLine.Expected_UnitPrice = strItemPrice
                                        objLine.Expected_DiscPrcnt = strRemise

                                        ' The optional PRI01, RFF06, DTM16, PAC02, LOC05 group and
                                        ' ALC02 group are read past in this exact order. A record
                                        ' out of sequence is left in fileLine and, unless it is
                                        ' LIN01, ends the line loop.
                                        If Left(fileLine, 5) = "PRI01" Then
                                            fileLine = fileReader.ReadLine()
                                        End If

                                        If Left(fileLine, 5) = "RFF06" Then
                                            fileLine = fileReader.ReadLine()
                                        End If

                                        While Left(fileLine, 5) = "DTM16"
                                            fileLine = fileReader.ReadLine()
                                        End While

                                        If Left(fileLine, 5) = "PAC02" Then
                                            fileLine = fileReader.ReadLine()
                                        End If

                                        If Left(fileLine, 5) = "LOC05" Then
                                            fileLine = fileReader.ReadLine()
                                            ' QTY05 is only consumed directly after LOC05, and
                                            ' DTM20 records only after that QTY05.
                                            If Left(fileLine, 5) = "QTY05" Then
                                                fileLine = fileReader.ReadLine()
                                                While Left(fileLine, 5) = "DTM20"
                                                    fileLine = fileReader.ReadLine()
                                                End While
                                            End If
                                        End If

                                        If Left(fileLine, 5) = "ALC02" Then
                                            fileLine = fileReader.ReadLine()
                                            ' Within ALC02, QTY06, PCD06 and MOA08 are each
                                            ' consumed only if the one before them was present.
                                            If Left(fileLine, 5) = "QTY06" Then
                                                fileLine = fileReader.ReadLine()
                                                If Left(fileLine, 5) = "PCD06" Then
                                                    fileLine = fileReader.ReadLine()
                                                    If Left(fileLine, 5) = "MOA08" Then
                                                        fileLine = fileReader.ReadLine()
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Every ordered line and every free line carries the order
                                        ' number from the BGM01 record.
                                        objLine.UserFields("U_RefCde") = sOrderID

                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de la cause de remise '" & strItemEAN & "'/'" & strItemClientCode & "'/'" & strItemCode & "'", en_MsgType.Debug)
                                        ' When the price request returns Nothing, the cause
                                        ' becomes "Pas de prix GT-One".
                                        sCauseRemise = CStr(Format_BaseEDI.GetValueForPriceReq(ocomp, CardCode, PriceDate, strItemEAN, strItemClientCode, strItemCode, strItemQty, 2, -1))
                                        objLine.UserFields("U_IXVINOR_CauseRemise") = IIf(sCauseRemise Is Nothing, "Pas de prix GT-One", sCauseRemise)
                                        ' These three flags get the same fixed values on ordered
                                        ' lines and on free lines.
                                        objLine.UserFields("U_PMX_AMBA") = "Y"
                                        objLine.UserFields("U_PMX_ISLC") = "N"
                                        objLine.UserFields("U_PMX_ISWA") = "N"

                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du poids de l'article '" & strItemEAN & "'/'" & strItemClientCode & "'/'" & strItemCode & "'", en_MsgType.Debug)
                                        ' The weight of each ordered line is added to the document
                                        ' total. Free lines added below are not weighed.
                                        dblNetW += oBaseEDI.GetWeight(ocomp, CardCode, strItemEAN, strItemClientCode, strItemCode, strItemQty)

                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Contrôle de gratuité de l'article '" & strItemEAN & "'/'" & strItemClientCode & "'/'" & strItemCode & "'", en_MsgType.Debug)
                                        ' The reference item for free goods is the first row of
                                        ' the union: exact code first, then barcode, then the
                                        ' partner's substitute code.
                                        sSQL = "SELECT TOP 1 ""ItemCode"" FROM (SELECT ""ItemCode"" FROM OITM WHERE ""ItemCode"" = '" & Objets.StrClean(strItemCode, False) & _
                                               "' UNION ALL SELECT ""ItemCode"" FROM OITM WHERE ""CodeBars"" = '" & Objets.StrClean(strItemEAN, False) & _
                                               "' UNION ALL SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & Objets.StrClean(CardCode, False) & _
                                               "' AND ""Substitute"" = '" & Objets.StrClean(strItemClientCode, False) & "') v"
                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête de récupération du code article référent de gratuit : " & sSQL, en_MsgType.Verbose)
                                        sRefItemCode = sboTools.GetSelect(sSQL)

                                        Dim blnFreeItemsFunction As Boolean = True
                                        ' Any exception from the table-function query, for example
                                        ' when SYMETIX_fn_DVTC_FreeItems does not exist in the
                                        ' database, is logged at debug level. Free items for this
                                        ' line are then skipped, but the line itself is kept.
                                        Try
                                            sSQL = "SELECT ""U_ArtGratuit"", ""QteGrt"" FROM ""SYMETIX_fn_DVTC_FreeItems""('" & Objets.StrClean(sRefItemCode, False) & "', " & Objets.ValClean(strItemQty, False, True) & ", " & _
                                                   IIf(sboTools.IsB1HVersion, "NOW()", "GETDATE()") & ", '" & Objets.StrClean(CardCode, False) & "', '" & Objets.StrClean(strGrpmt, False) & "', '" & Objets.StrClean(strSsGrpmt, False) & "')"
                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête de récupération des gratuits du code article référent '" & strItemCode & "' : " & sSQL, en_MsgType.Verbose)
                                            oRs.DoQuery(sSQL)
                                        Catch exFreeItems As Exception
                                            AddLog("La fonction 'SYMETIX_fn_DVTC_FreeItems' n'est pas créé dans la base de données pour appliquer des gratuits", en_MsgType.Debug)
                                            blnFreeItemsFunction = False
                                        End Try

                                        If blnFreeItemsFunction Then
                                            sLastFreeItem = ""
                                            blnHasFreeItems = False
                                            While Not oRs.EoF
                                                blnHasFreeItems = True
                                                ' The first free row tags the ordered line with the
                                                ' group number before objLine is replaced by a new
                                                ' line. Each later row adds another line right after
                                                ' it.
                                                If sLastFreeItem = "" Then
                                                    objLine.UserFields("U_IXVINOR_DVTC_IDGRT") = IDGrt
                                                End If
                                                objLine = objDoc.AddLine
                                                LineNum = LineNum + 1
                                                strItemCode = oRs.Fields.Item("U_ArtGratuit").Value.ToString
                                                strItemQty = CDbl(oRs.Fields.Item("QteGrt").Value)
                                                ' The free item is priced by item code alone at its
                                                ' own quantity. It is then given a 100 % discount
                                                ' and a zero total, so it appears on the document at
                                                ' no charge.
                                                strItemPrice = Format_BaseEDI.GetPrice(ocomp, CardCode, PriceDate, "", "", strItemCode, strItemQty, -1)
                                                objLine.LineNum = LineNum
                                                objLine.ItemEAN = ""
                                                objLine.ItemClientCode = ""
                                                objLine.ItemCode = strItemCode
                                                ' Free lines take their description from
                                                ' OITM.ItemName instead of the file, whatever the
                                                ' partner's description setting.
                                                objLine.ItemDescription = sboTools.GetSelect("SELECT ""ItemName"" FROM OITM WHERE ""ItemCode"" = '" & Objets.StrClean(strItemCode, False) & "'")
                                                objLine.Quantity = strItemQty
                                                objLine.UnitPrice = strItemPrice
                                                objLine.PriceBase = 1
                                                objLine.DiscPrcnt = 100
                                                objLine.LineTotal = 0
                                                objLine.UserFields("U_RefCde") = sOrderID
                                                objLine.UserFields("U_IXVINOR_CauseRemise") = "Article Gratuit"
                                                objLine.UserFields("U_PMX_AMBA") = "Y"
                                                objLine.UserFields("U_PMX_ISLC") = "N"
                                                objLine.UserFields("U_PMX_ISWA") = "N"
                                                objLine.UserFields("U_IXVINOR_DVTC_IDGRT") = IDGrt
                                                ' Advances the shared recordset. No other query may
                                                ' run in this loop, or the remaining free rows would
                                                ' be lost.
                                                oRs.MoveNext()
                                            End While
                                            If blnHasFreeItems Then
                                                ' Only a line that really produced free items uses
                                                ' up a group number, so group numbers have no gaps.
                                                IDGrt = IDGrt + 1
                                            End If
                                        End If
                                    Catch exLine As Exception
                                        ' The message shows the 6-character field from the LIN01
                                        ' record and the record being read when the error
                                        ' happened. That record can be later than the LIN01
                                        ' itself.
                                        Throw New Exception("ERREUR sur la ligne du fichier " & PriceBase & " : " & vbCrLf & fileLine & vbCrLf & exLine.Message)
                                    End Try
                            End Select
                            ' Closes the numbering for this ordered line and any free lines it
                            ' added.
                            LineNum = LineNum + 1
                        End While

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Application du poids total des articles", en_MsgType.Debug)
                        objDoc.UserFields("U_IXVINOR_PoidsDoc") = dblNetW
                        ' DocClientDate is set to the import time just before saving, after all
                        ' lines have been priced.
                        objDoc.DocClientDate = Now
                        ' The result of Save becomes the return value for a "CC" document.
                        returnVal = objDoc.Save(ocomp, False, False, False, False, False, True)

                    Case Else
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Autre document => Ignore", en_MsgType.Debug)
                        ' Any type other than "CC" is skipped without error, and the file is not
                        ' read.
                        returnVal = clsFileFormatType.en_ResultType.Ignore
                End Select
            Catch ex As Exception
                ' Wraps any parse or database error together with its stack trace. The outer catch
                ' then records the message and wraps it once more.
                Throw New ExceptionSysteme(ex.Message & vbCrLf & " (" & ex.StackTrace & ")")
            End Try
        Catch ex As Exception
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        ' Returns the value set in either case branch. An exception leaves the method before this
        ' point.
        Return returnVal
    End Function
End Class
