' Builds an XML-helper document for SAP Business One from the EDI order held on this instance, so
' that it can be applied later through the DI API. The single function first fills the header:
' series, dates, partner, salesperson, owner, addresses, contact, carrier, discount and user
' fields. It then walks the EDI lines in index order, resolving each line's item code, price,
' unit, eco-tax expenses, batches and sales-BOM components, and finally adds freight. The DI
' document passed in is only read, as a template for its object code, comments and the user-field
' names to copy. Besides the returned object, the function refills the shared sReqUptLineNum list
' with one UPDATE per EDI line and may overwrite SlpCode on the instance.
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass.clsEcotaxe
Imports IXVINOR_SBOClass.XMLHelper

Partial Public Class clsDocBaseEDI_Carton

    ''' <summary>
    ''' Récupération du document en DI pour application dans SAP
    ''' </summary>
    ''' <param name="ocomp">Instance de la société intégré</param>
    ''' <param name="oDoc">INSTANCE DU DOCUMENT CREé</param>
    Function ToDocumentDIByXMLDoc(ByRef ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents) As IXVINOR_SBOClass.XMLHelper.clsDocument

        ' sReqUptLineNum is filled below with one UPDATE per EDI line. Clearing it first keeps
        ' statements from an earlier call on the same instance out of this run's list.
        sReqUptLineNum.Clear()

        Dim sActualHead As String = "Base EDI"

        ' iLig is the SAP line number being written. It differs from the EDI line index i because
        ' each sales-BOM component adds an extra SAP line right after its parent.
        Dim iLig As Integer

        Dim sReq As String = ""

        ' One recordset serves most lookups below. Each DoQuery replaces the previous result, so a
        ' value must be read from it before the next query runs on it.
        Dim oRes As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim sVar As String

        ' Settings dictionary keyed by name. Every later BaseEDIParam(...) read goes through this
        ' indexer, so a key missing from what GetParams returns raises KeyNotFoundException at
        ' that point. Values are Object and are tested and converted late-bound, as in the If
        ' BaseEDIParam("GereContact") test.
        Dim BaseEDIParam As Dictionary(Of String, Object) = GetParams(ocomp)

        '	Définition du document 
        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Récupération du type de document (" & oDoc.DocType.ToString & ")", 5)
        ' The helper document takes the object code of the template DI document, so the returned
        ' document has the same document type as oDoc.
        Dim oDocDI As New XMLHelper.clsDocument(oDoc.DocObjectCode)

        '	Entete 
        '	No Série 
        If Me.Series <> -99 Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Récupération du la série de numérotation", 5)
            ' Only reached when Series is not the -99 marker; with -99 the Series property is
            ' never written to the helper document.
            oDocDI.Series = Me.Series
        End If

        '	Document 
        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Récupération du numéro de document client", 5)
        oDocDI.SetProp("NumAtCard", Me.DocClientNum, True, True)

        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Récupération de la date de commande client", 5)
        ' TaxDate gets the customer's order date. The eco-tax amounts further down read TaxDate
        ' back from the helper document, so it must be set before the line loop.
        oDocDI.SetProp("TaxDate", Me.DocClientDate, True, True)

        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Récupération de la date de livraison proposé par le client", 5)
        ' Date.MinValue marks a missing due date, and the current date and time from Now are used
        ' instead. Lines of a CC document later copy DocDueDate as their ShipDate when their own
        ' date is missing.
        If Me.DocClientDueDate = Date.MinValue Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                           & " : Date de livraison vide => Date du jour", 5)
            oDocDI.SetProp("DocDueDate", Now, True, True)
        Else
            oDocDI.SetProp("DocDueDate", Me.DocClientDueDate, True, True)
        End If
        '	Token de test
        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Récupération du jeton de test", 5)

        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Récupération des commentaires", 5)
        ' Appends this instance's Commentaire and a line break to the template's comments and
        ' keeps only the first 254 characters. Example: 200 characters of existing comments plus a
        ' 100-character Commentaire and the break give 302 characters, cut to 254, so the tail of
        ' Commentaire and the break are dropped.
        oDocDI.SetProp("Comments", Left(oDoc.Comments & Commentaire & vbNewLine, 254), True, True)

        '	CardCode 
        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Récupération du client via EAN", 5)
        ' An explicit DocCardCode wins. Otherwise the partner is found through the EAN stored in
        ' its U_IXVINOR_EDI_EAN user field.
        If DocCardCode Is Nothing OrElse DocCardCode = "" Then
            ' The second condition compares the EAN itself with an empty string. An empty EAN
            ' therefore returns no row and leads to the exception below, instead of matching
            ' partners whose EAN field is empty. When several partners share an EAN, the first
            ' returned row is used.
            sReq = "SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(EANDocCardCode) & "' AND '" & StrClean(EANDocCardCode) & "' <> ''"
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Requête = " & sReq, 6)

            oRes.DoQuery(sReq)
            If oRes.EoF Then
                ' A missing partner aborts the whole conversion, and no helper document is
                ' returned.
                Throw New Exception("Le partenaire n'est pas dans SAP !")
            Else
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                    & " : Client avec EAN", 5)
                oDocDI.SetProp("CardCode", oRes.Fields.Item("CardCode").Value.ToString, True, True)
            End If
        Else
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Client avec CardCode", 5)
            oDocDI.SetProp("CardCode", DocCardCode, True, True)
        End If

        '	Dans un premier temps on reprend la paramétrage 
        If SlpCode = -99 Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Récupération du commercial du CardCode", 5)
            ' SlpCode is written back onto the instance, so later reads use the partner's
            ' salesperson, including each parent line's SalesPersonCode. This lookup relies on
            ' CardCode having been set just above.
            SlpCode = SBOTools.GetSelect("SELECT ""SlpCode"" FROM OCRD WHERE ""CardCode"" = '" & Objets.StrClean(oDocDI.GetProp("CardCode", True)) & "'")
        End If
        '	On écrase la valeur avec celle du fichier 
        oDocDI.SetProp("SalesPersonCode", SlpCode, True, True)

        ' When UseFileCardName is off, or the file gives an empty name, CardName is not written.
        If BaseEDIParam("UseFileCardName") Then
            '	CardName 
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Récupération du nom du client", 5)
            If DocCardClientName <> "" Then
                oDocDI.SetProp("CardName", DocCardClientName, True, True)
            End If
        End If

        AddLog(AppName & "->" & sActualHead & " : CreateDocument via EDI n°" & _EntryB1EDI.ToString _
                                            & " : Document approuvé", 5)
        ' Confirmed is set to Y unconditionally, whatever the file contains.
        oDocDI.SetProp("Confirmed", "Y", True, True)

        '	DocumentsOwner 
        If OwnerCode = -99 Then
            ' sReq is reused here to hold the owner value returned by GetSelect, not a query. An
            ' empty result leaves DocumentsOwner unset. In OwnerCode, -99 is the marker for "not
            ' given".
            sReq = GetSelect("SELECT COALESCE(""U_ProprioCmd"", '') FROM ""@IXVINOR_EDI_PARAMBASE""")
            If sReq <> "" Then
                oDocDI.SetProp("DocumentsOwner", sReq, True, True)
            End If
        Else
            oDocDI.SetProp("DocumentsOwner", OwnerCode, True, True)
        End If

        ' MethodeAdrLivr is read as two characters. The last one picks the source of ShipToCode,
        ' and the first one decides whether the street, block, zip, city and country from the file
        ' are written. A last character of P uses the file code, or the partner's ShipToDef when
        ' the file code is empty. F uses the file code even when it is empty, and any other
        ' character leaves ShipToCode unset. Example: FP writes the file address fields and takes
        ' the code from the file or from the partner default.
        If Right(BaseEDIParam("MethodeAdrLivr"), 1) = "P" Then
            If CodeAddressS Is Nothing OrElse CodeAddressS = "" Then
                oDocDI.SetProp("ShipToCode", GetSelect("SELECT ""ShipToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDocDI.GetProp("CardCode", True)) & "'"), True, True)
            Else
                oDocDI.SetProp("ShipToCode", CodeAddressS, True, True)
            End If
        ElseIf Right(BaseEDIParam("MethodeAdrLivr"), 1) = "F" Then
            oDocDI.SetProp("ShipToCode", CodeAddressS, True, True)
        End If

        ' The address parts go onto the TaxExtension sub-object, not onto the header. They are
        ' read back from there later to build each parent line's ShipToDescription.
        If Left(BaseEDIParam("MethodeAdrLivr"), 1) = "F" Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                               & " : Récupération de la rue de livraison", 5)

            oDocDI.TaxExtension.SetProp("StreetS", AddressS, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération de la 2ème partie de la rue de livraison", 5)
            oDocDI.TaxExtension.SetProp("BlockS", Address2S, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération du code postal de livraison", 5)
            oDocDI.TaxExtension.SetProp("ZipCodeS", ZipCodeS, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération de la ville de livraison", 5)
            oDocDI.TaxExtension.SetProp("CityS", CityS, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération du code ISO du pays", 5)
            oDocDI.TaxExtension.SetProp("CountryS", CountryS, True, True)
        End If

        ' The same two-character rule as for delivery, applied with MethodeAdrFact to PayToCode
        ' and the partner's BillToDef.
        If Right(BaseEDIParam("MethodeAdrFact"), 1) = "P" Then
            If CodeAddressB Is Nothing OrElse CodeAddressB = "" Then
                oDocDI.SetProp("PayToCode", GetSelect("SELECT ""BillToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oDocDI.GetProp("CardCode", True)) & "'"), True, True)
            Else
                oDocDI.SetProp("PayToCode", CodeAddressB, True, True)
            End If
        ElseIf Right(BaseEDIParam("MethodeAdrFact"), 1) = "F" Then
            oDocDI.SetProp("PayToCode", CodeAddressB, True, True)
        End If

        ' A first character of F writes the billing street, block, zip, city and country from the
        ' file, again into TaxExtension.
        If Left(BaseEDIParam("MethodeAdrFact"), 1) = "F" Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                               & " : Récupération de la rue de livraison", 5)

            oDocDI.TaxExtension.SetProp("StreetB", AddressB, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération de la 2ème partie de la rue de livraison", 5)
            oDocDI.TaxExtension.SetProp("BlockB", Address2B, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération du code postal de livraison", 5)
            oDocDI.TaxExtension.SetProp("ZipCodeB", ZipCodeB, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération de la ville de livraison", 5)
            oDocDI.TaxExtension.SetProp("CityB", CityB, True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Récupération du code ISO du pays", 5)
            oDocDI.TaxExtension.SetProp("CountryB", CountryB, True, True)
        End If

        '	Contact 
        If BaseEDIParam("GereContact") Then
            ' Contacts are matched by exact name within the partner already set on the helper
            ' document, so CardCode must be resolved before this block runs.
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Récupération du contact", 5)
            sReq = "SELECT ""CntctCode"" FROM OCPR WHERE ""Name"" = '" & Objets.StrClean(CntctName) & "' AND ""CardCode"" = '" & Objets.StrClean(oDocDI.GetProp("CardCode", True)) & "'"
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                & " : Requête = " & sReq, 6)

            oRes.DoQuery(sReq)
            If oRes.EoF Then
                ' An unknown contact aborts the conversion with ExceptionSBO; no default contact
                ' is tried.
                Throw New ExceptionSBO("Le contact '" & Objets.StrClean(CntctName) & "' n'existe pas dans la fiche partenaire " & oDocDI.GetProp("CardCode", True) & " !")
            Else
                oDocDI.SetProp("ContactPersonCode", Objets.GetStr(oRes.Fields.Item("CntctCode").Value), True, True)
            End If
        End If

        '	Transporteur 
        If BaseEDIParam("GereTransporteur") Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Récupération du transporteur", 5)

            ' Carriers are matched by exact name across all OSHP rows. When several share the
            ' name, the first row returned is used.
            sReq = "SELECT ""TrnspCode"" FROM OSHP WHERE ""TrnspName"" = '" & Objets.StrClean(TrnspName) & "'"
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                & " : Requête = " & sReq, 6)

            oRes.DoQuery(sReq)
            If oRes.EoF Then
                ' As with the contact, an unknown carrier name aborts the conversion with
                ' ExceptionSBO.
                Throw New ExceptionSBO("Le transporteur '" & Objets.StrClean(TrnspName) & "' n'existe pas dans SAP!")
            Else
                oDocDI.SetProp("TransportationCode", Objets.GetStr(oRes.Fields.Item("TrnspCode").Value), True, True)
            End If
        End If

        ' An empty PickRmrk leaves PickRemark unset.
        If PickRmrk <> "" Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Alimentation des notes logistiques", 5)
            oDocDI.SetProp("PickRemark", PickRmrk, True, True)
        End If

        '	Récupération de la remise de tête 
        If DiscPrcnt > 0 Then
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Alimentation de la remise en pied de document", 5)
            ' Str writes a period as the decimal separator whatever the current culture, and puts
            ' a leading space before non-negative numbers, so 5.5 becomes a space followed by 5.5.
            ' Zero and negative header discounts are never written.
            oDocDI.SetProp("DiscountPercent", Str(DiscPrcnt), True, True)
        End If

        ' Alimente les UDFs
        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                              & " : Récupération des valeurs pour les ZUs visible", 5)
        ' The loop runs over the user-field names defined on the template document. A value in
        ' Me.UserFields whose name is not among them is never copied, and values whose text is
        ' empty are skipped.
        For i = 0 To oDoc.UserFields.Fields.Count - 1
            sVar = oDoc.UserFields.Fields.Item(i).Name

            If Me.UserFields.ContainsKey(sVar) AndAlso Me.UserFields.Item(sVar).ToString <> "" Then
                ' Doubles go through Str so the decimal separator is a period regardless of
                ' culture. Any other type is turned into text by Objets.GetStr.
                Select Case Me.UserFields.Item(sVar).GetType
                    Case GetType(Double)
                        oDocDI.UserFields.SetField(sVar, Str(Me.UserFields.Item(sVar)))
                    Case Else
                        oDocDI.UserFields.SetField(sVar, Objets.GetStr(Me.UserFields.Item(sVar)))
                End Select
            End If
        Next


        '	Code emetteur 
        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                              & " : Alimentation du code emetteur dans une UDF dédiée", 5)


        '	Code de la base EDI 
        oDocDI.UserFields.SetField("U_SYMETIX_EDI_EmtCode", Objets.GetStr(EmetteurCode))

        ' Holds the EDI line number of the current line as text, as read from the line object.
        Dim LineNumEDI As String = ""

        ' SAP line numbers start at 0 and are assigned in the order lines are added below.
        iLig = 0

        ' LinesByIndex(i) is read for i from 0 to LineCount - 1. Each EDI line is written as one
        ' parent line, directly followed by its sales-BOM component lines when the item has any.
        For i = 0 To Me.LineCount - 1
            ' Ajout de la ligne 
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " : Ajout de la ligne n°" & iLig.ToString, 5)
            ' Lines.Add creates a new line on the helper document, and the later Lines.SetProp and
            ' GetProp calls act on it. Its SAP LineNum is set explicitly to iLig.
            oDocDI.Lines.Add()
            oDocDI.Lines.SetProp("LineNum", Objets.GetStr(iLig), True, True)

            Dim oLig As clsDocBaseEDI_Lines_Carton
            oLig = Me.LinesByIndex(i)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " : Récupération du LineNumEDI pour rappatrier le LineNumSAP dans la base EDI", 5)


            LineNumEDI = oLig.LineNum


            ' The EDI line number is parsed as an integer with the invariant culture. Text such as
            ' 10 works, while an empty or non-numeric value throws FormatException and a value
            ' beyond the Long range throws OverflowException, either of which stops the whole
            ' conversion.
            Dim nLineNumEDI As Long = Long.Parse(LineNumEDI, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture)

            Dim sReqUpt As String = "UPDATE """ & BaseEDIParam("ImportDB_Name") & _
                               """..""Import_Ligne"" SET ""LineNumSAP"" = " & iLig.ToString & " WHERE ""LineNum"" = " & nLineNumEDI.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND ""EntryB1EDI"" = $[EntryB1EDI];"

            ' The db..table form reaches a table in another database under its default schema on
            ' SQL Server. On HANA the same reference is written schema.table, hence the
            ' replacement of .. with a single period.
            If ocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                sReqUpt = sReqUpt.Replace("..", ".")
            End If

            ' One statement per EDI line. Component lines added in the sales-BOM block below get
            ' none.
            sReqUptLineNum.Add(sReqUpt)


            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " : Validité de l'ItemCode", 5)

            'Si le client à changé le code article SAP par le sien, on supprime la valeur.
            If Not oLig.ItemCode Is Nothing AndAlso oLig.ItemCode <> "" _
            AndAlso SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(oLig.ItemCode) & "' ") = "" Then
                ' Only reached when the ItemCode from the file does not exist in OITM. Blanking it
                ' lets the barcode and catalogue lookups below try to find the item.
                oLig.ItemCode = ""
            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Validité via le code barres", 6)
            ' Item resolution is a cascade, and each step runs only while ItemCode is still empty.
            ' The order is the barcode through SYMETIX_fnGetItemCodeByBarCode, then the partner
            ' catalogue OSCN by CardCode and Substitute, then OITM by SuppCatNum. The first step
            ' that returns a non-empty code wins.
            If oLig.ItemCode Is Nothing OrElse oLig.ItemCode = "" Then
                If Not oLig.ItemEAN Is Nothing AndAlso oLig.ItemEAN <> "" Then
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                        & " : Récupération de l'article via le code barres", 5)
                    oLig.ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""SYMETIX_fnGetItemCodeByBarCode""('" _
                                                       & StrClean(oLig.ItemEAN) & "')")
                End If
            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Validité via le catalogue partenaire OSCN", 6)
            If oLig.ItemCode Is Nothing OrElse oLig.ItemCode = "" Then
                If Not oLig.ItemClientCode Is Nothing AndAlso oLig.ItemClientCode <> "" Then
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                        & " : Récupération de l'article via le catalogue partenaire", 5)
                    ' This lookup depends on the CardCode resolved in the header, so the same
                    ' client code can map to different items for different partners.
                    oLig.ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" _
                                                        & StrClean(oDocDI.GetProp("CardCode", True)) & _
                                                       "' AND ""Substitute"" = '" & StrClean(oLig.ItemClientCode) & "'")
                End If
            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Validité via le catalogue partenaire OITM", 6)
            If oLig.ItemCode Is Nothing OrElse oLig.ItemCode = "" Then
                If Not oLig.ItemClientCode Is Nothing AndAlso oLig.ItemClientCode <> "" Then
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                        & " : Récupération de l'article via le catalogue partenaire (OITM)", 5)
                    ' The trailing comparison of the client code with an empty string makes the
                    ' query return no row for an empty code, so it cannot match an item with an
                    ' empty SuppCatNum.
                    oLig.ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""SuppCatNum"" = '" _
                                                        & StrClean(oLig.ItemClientCode) & _
                                                       "' AND '" & StrClean(oLig.ItemClientCode) & "' <> ''")
                End If
            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                & " : Alimentation de l'ItemCode", 6)
            ' After the cascade, ItemCode can still be empty. It is written as it stands, and
            ' nothing in this method raises an error for it.
            oDocDI.Lines.SetProp("ItemCode", oLig.ItemCode, True, True)


            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " : Gere Substitue ?", 6)

            ' With GereSubstitute on, the client's own code is also kept on the line as
            ' SupplierCatNum.
            If BaseEDIParam("GereSubstitute") AndAlso Not oLig.ItemClientCode Is Nothing AndAlso oLig.ItemClientCode <> "" Then
                oDocDI.Lines.SetProp("SupplierCatNum", oLig.ItemClientCode, True, True)
            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                               & " : ItemDescription ?", 6)

            ' Only a non-empty description from the file overrides the line description.
            If oLig.ItemDescription <> "" Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                    & " - " & oLig.ItemCode & _
                                       " : Récupération de la désignation article", 5)
                oDocDI.Lines.SetProp("ItemDescription", oLig.ItemDescription, True, True)
            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                 & " - " & oLig.ItemCode & _
                                  " : Récupération de la quantité", 5)
            ' Quantity goes through Str so the decimal separator is a period. The sales-BOM block
            ' later reads it back from the line to multiply the component quantities.
            oDocDI.Lines.SetProp("Quantity", Str(oLig.Quantity), True, True)

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " : ShipDate ?", 6)


            ' Line ship dates are only handled for the CC document type; other types leave
            ' ShipDate unset.
            If DocTypeB1EDI = "CC" Then 'Si on est en commande Client on rappatrie la Date d'expedition prévue des lignes

                ' 1 January 1900 marks a line without a ship date. Such a line gets the header
                ' DocDueDate, read back from the helper document as text and converted by
                ' DStr2Date; it holds either the file's due date or the current date.
                If oLig.ShipDate = #1/1/1900# Then
                    oDocDI.Lines.SetProp("ShipDate", DStr2Date(oDocDI.GetProp("DocDueDate", True)), True, True)
                Else
                    oDocDI.Lines.SetProp("ShipDate", oLig.ShipDate, True, True)
                End If

            End If

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                 & " - " & oLig.ItemCode & _
                                  " : Récupération du prix unitaire et de la remise", 5)


            ' OptPrixSAP PURem folds the line discount into the unit price and writes a zero
            ' discount. Example: UnitPrice 20 with DiscPrcnt 10 gives 20 - 20 * 10 / 100 = 18 and
            ' DiscountPercent 0.
            If BaseEDIParam("OptPrixSAP") = "PURem" Then
                'on calcul le PU
                oDocDI.Lines.SetProp("UnitPrice", Str(oLig.UnitPrice - (oLig.UnitPrice * oLig.DiscPrcnt / 100)), True, True)
                oDocDI.Lines.SetProp("DiscountPercent", Str(0), True, True)

            Else
                ' By default the file price and discount are written. With UtilPrixStd on, they
                ' are written only when they differ from the standard ones.
                Dim bImportLignePrix As Boolean = True
                If BaseEDIParam("UtilPrixStd") Then
                    'calcul du prix standard
                    Dim dDate As Date = DStr2Date(oDocDI.GetProp("DocDate", True))
                    Dim dPriceStd As Double = Format_BaseEDI_Carton.GetPrice(ocomp, oDocDI.GetProp("CardCode", True), dDate, oLig.ItemEAN, oLig.ItemClientCode, oLig.ItemCode, oLig.Quantity, -1)
                    Dim dPercentStd As Double = Format_BaseEDI_Carton.GetDiscount(ocomp, oDocDI.GetProp("CardCode", True), dDate, oLig.ItemEAN, oLig.ItemClientCode, oLig.ItemCode, oLig.Quantity, -1)


                    ' Both sides are rounded to PriceDec and PercentDec decimals before comparing.
                    ' Example: with PriceDec 2, a file price of 12.50 and a standard price of
                    ' 12.504 both round to 12.50. If the discounts also match, UnitPrice and
                    ' DiscountPercent are not written on the line.
                    bImportLignePrix = Math.Round(oLig.UnitPrice, BaseEDIParam("PriceDec")) <> Math.Round(dPriceStd, BaseEDIParam("PriceDec")) OrElse _
                                       Math.Round(oLig.DiscPrcnt, BaseEDIParam("PercentDec")) <> Math.Round(dPercentStd, BaseEDIParam("PercentDec"))
                End If

                If bImportLignePrix Then
                    oDocDI.Lines.SetProp("UnitPrice", Str(oLig.UnitPrice), True, True)
                    oDocDI.Lines.SetProp("DiscountPercent", Str(oLig.DiscPrcnt), True, True)
                End If
            End If

            '	US 8236 Récupération de l'unité de mesure pour eviter les erreurs SAP 2029
            If oLig.UoMCode <> "" Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                     & " - " & oLig.ItemCode & _
                                      " : Récupération de l'UM", 5)
                ' The UoM code from the file is looked up in OUOM to get its numeric UomEntry, and
                ' CInt converts the returned text.
                oDocDI.Lines.SetProp("UoMEntry", Objets.GetStr(CInt(GetSelect("SELECT ""UomEntry"" FROM OUOM WHERE ""UomCode"" = '" & StrClean(oLig.UoMCode) & "'"))), True, True)
            End If

            '	US 7960 Gestion des ecotaxes
            Dim nModeleGestionEcotaxe As IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement = IXVINOR_SBOClass.clsEcotaxe.GetEcotaxeManagementInCompany(ocomp)

            ' The eco-tax mode is read from the company once per EDI line, just above. An item
            ' with no OITT row returns an empty TreeType and goes through the eco-tax steps.
            ' TreeType S parents skip them, and their components are charged in the sales-BOM
            ' block further down.
            Dim sTreeType As String = ""
            sTreeType = GetSelect("SELECT ""TreeType"" FROM ""OITT"" WHERE ""Code"" = '" & StrClean(oLig.ItemCode) & "'")
            AddLog("TreeType article " & StrClean(oLig.ItemCode) & " = " & sTreeType, 6)
            If sTreeType <> "S" Then 'Pour tenir en compte les nomenclature de ventes 
                ' With ApplyFretFor0 off, eco-tax is only applied when the net price is above
                ' zero. Example: a price of 10 with a 100 percent discount gives 10 - 10 * 1 = 0,
                ' so no eco-tax is added; with ApplyFretFor0 on it is added anyway.
                If BaseEDIParam("ApplyFretFor0") OrElse (Not BaseEDIParam("ApplyFretFor0") AndAlso (oLig.UnitPrice - oLig.UnitPrice * (oLig.DiscPrcnt / 100)) > 0) Then 'Si le prix est différent de 0 => Sinon on ne fait pas la gestion
                    ' Mode 1 uses two fixed expense codes from the settings, and mode 2 asks the
                    ' eco-tax library for up to three codes per item. Any other mode adds no
                    ' eco-tax.
                    Select Case nModeleGestionEcotaxe
                        Case 1 'Gestion via DEEE et SORECOP
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                   & " - " & oLig.ItemCode & " : Application des taxes DEEE/SORECOP", 5)

                            'CAS A: Voir pour la seule application si c'est la valeur est supérieur à 0 dans les options par documents
                            If BaseEDIParam("DEEECodeFret") > 0 Then
                                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                       & " - " & oLig.ItemCode & " : Application de la DEEE", 6)
                                ' A code of 0 or less in DEEECodeFret disables this tax. The
                                ' expense is tied to the current line through LineNumber = iLig
                                ' and uses GroupCode 0; SORECOP below uses GroupCode 1.
                                With oDocDI.Lines.Expenses
                                    .Add()
                                    .SetProp("LineNumber", Objets.GetStr(iLig), True, True)
                                    .SetProp("GroupCode", Objets.GetStr(0), True, True)
                                    .ExpenseCode = BaseEDIParam("DEEECodeFret")
                                    Try
                                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " - " & oLig.ItemCode & " : Récupération du montant de la DEEE", 6)
                                        ' Any failure in the amount calculation is rethrown as
                                        ' ExceptionSBO carrying the item code, which aborts the
                                        ' conversion.
                                        .LineTotal = ParamsStdO1.GetDEEEAmountForItm(oLig.ItemCode, oLig.Quantity)
                                    Catch ex As Exception
                                        Throw New ExceptionSBO("Le calcul de la DEEE est en erreur pour l'article '" & oLig.ItemCode & "' : " & vbNewLine & ex.Message)
                                    End Try
                                End With
                            End If
                            'CAS B: Voir pour la seule application si c'est la valeur est supérieur à 0 dans les options par documents
                            If BaseEDIParam("SORECOPCodeFret") > 0 Then
                                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                       & " - " & oLig.ItemCode & " : Application de la SORECOP", 6)
                                ' Same pattern as the DEEE expense, with SORECOPCodeFret as the
                                ' code and GroupCode 1.
                                With oDocDI.Lines.Expenses
                                    .Add()
                                    .SetProp("LineNumber", Objets.GetStr(iLig), True, True)
                                    .SetProp("GroupCode", Objets.GetStr(1), True, True)
                                    .ExpenseCode = BaseEDIParam("SORECOPCodeFret")
                                    Try
                                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " - " & oLig.ItemCode & " : Récupération du montant de la SORECOP", 6)
                                        .LineTotal = ParamsStdO1.GetSORECOPAmountForItm(oLig.ItemCode, oLig.Quantity)
                                    Catch ex As Exception
                                        Throw New ExceptionSBO("Le calcul de la SORECOP est en erreur pour l'article '" & oLig.ItemCode & "' : " & vbNewLine & ex.Message)
                                    End Try

                                End With
                            End If


                        Case 2 'Gestion via UDO Ecotaxes
                            ' The partner's exclusion flag is fetched once per line and passed to
                            ' every fret and amount lookup of that line. It is also written to the
                            ' header field U_SYMETIX_EcoExclu as Y or N, so each parent line
                            ' writes the same value again.
                            Dim bCardExclude As Boolean = IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True))

                            oDocDI.UserFields.SetField("U_SYMETIX_EcoExclu", IIf(bCardExclude, "Y", "N"))

                            ' There are three eco-tax slots, numbered 1 to 3 for the library and
                            ' stored as GroupCode 0 to 2. A slot gets an expense only when
                            ' GetFretCode returns a code above zero.
                            For ind As Integer = 0 To 2
                                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                       & " - " & oLig.ItemCode & " : Application de l'Ecotaxe" & (ind + 1).ToString & " pour " & IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(DocCardCode).ToString & _
                                                          "/" & CountryS & " / " & CountryB & " / " & DocCardCode & " /DocObjectCode " & CInt(oDoc.DocObjectCode).ToString & " / DocObjectCodeex" & CInt(oDoc.DocObjectCodeEx).ToString, 6)

                                ' GetFretCode takes the slot number (ind + 1), the delivery and
                                ' billing countries, the exclusion flag and the extended object
                                ' code of the template document.
                                Dim nFretCode As Integer = IXVINOR_SBOClass.clsEcotaxe.GetFretCode(oLig.ItemCode, ind + 1, CountryS, CountryB, bCardExclude, oDoc.DocObjectCodeEx)
                                If nFretCode > 0 Then
                                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                   & " - " & oLig.ItemCode & " : Application de l'Ecotaxe" & (ind + 1).ToString & " : Fret trouvé (n°" & nFretCode.ToString & ")", 6)
                                    With oDocDI.Lines.Expenses
                                        .Add()
                                        .SetProp("LineNumber", Objets.GetStr(iLig), True, True)
                                        .SetProp("GroupCode", ind, True, True)
                                        .ExpenseCode = nFretCode
                                        'Calcul du montant
                                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " - " & oLig.ItemCode & " : Application de l'Ecotaxe" & (ind + 1).ToString & " : Calcul du montant", 6)
                                        ' The amount uses the same inputs as the fret code, plus
                                        ' the TaxDate read back from the helper document and the
                                        ' line quantity.
                                        .LineTotal = IXVINOR_SBOClass.clsEcotaxe.GetAmount(oLig.ItemCode, ind + 1,
                                                                                        DStr2Date(oDocDI.GetProp("TaxDate", True)),
                                                                                        CountryS, CountryB,
                                                                                        bCardExclude, oLig.Quantity, oDoc.DocObjectCodeEx)
                                        AddLog("Montant ecotaxe: " & oDocDI.Lines.Expenses.LineTotal.ToString, 6)
                                        ' The VAT group comes from GetVatCode with the partner
                                        ' code and empty or zero remaining arguments, so it
                                        ' depends only on the partner here.
                                        .SetProp("VatGroup", IXVINOR_SBOClass.clsEcotaxe.GetVatCode(oDocDI.GetProp("CardCode", True), "", 0, "", "", 0), True, True)

                                    End With
                                End If
                            Next
                    End Select

                End If

            End If


            'fin US 7960

            '	Responsable 
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                              & " - " & oLig.ItemCode & " : Récupération du commercial", 5)

            ' Each parent line gets the same SlpCode as the header; the component lines added
            ' below are not given one here.
            oDocDI.Lines.SetProp("SalesPersonCode", Objets.GetStr(SlpCode), True, True)

            '	Magasin 
            If oLig.WhsCode <> "" Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Récupération du magasin", 5)
                ' A non-empty warehouse from the file is set here. For LC documents with bAutoLots
                ' it is replaced below by the configured warehouse.
                oDocDI.Lines.SetProp("WarehouseCode", oLig.WhsCode, True, True)
            End If

            '	Règle de répartition n°1 
            If oLig.OcrCode <> "" Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Récupération de la règle de répartition n°1", 5)
                ' Distribution rule codes are copied only when given; empty ones leave the line's
                ' costing codes unset.
                oDocDI.Lines.SetProp("CostingCode", oLig.OcrCode, True, True)
            End If


            '	Règle de répartition n°2 
            If oLig.OcrCode2 <> "" Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Récupération de la règle de répartition n°2", 5)
                oDocDI.Lines.SetProp("CostingCode2", oLig.OcrCode2, True, True)
            End If

            '	Récupération de l'extention de ligne 
            If oLig.Text <> "" Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                    & " - " & oLig.ItemCode & _
                                       " : Récupération de l'extention de ligne", 5)
                ' The line text from the file goes into ItemDetails when it is not empty.
                oDocDI.Lines.SetProp("ItemDetails", oLig.Text, True, True)
            End If


            '	US 7958
            If DocTypeB1EDI = "LC" AndAlso BaseEDIParam("bAutoLots") Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                    & " - " & oLig.ItemCode & _
                                       " : Application des lots", 5)

                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " - " & oLig.ItemCode & " : Application du magasin " & BaseEDIParam("magasin"), 5)
                ' Batches are only assigned for LC documents with bAutoLots on. The warehouse is
                ' forced to the configured one (magasin), overriding the line's own warehouse. The
                ' SAP batch stock below is read from that warehouse, while the pmx branch reads
                ' from the storage location emplPMX.
                oDocDI.Lines.SetProp("WarehouseCode", BaseEDIParam("magasin"), True, True)

                ' rqtty is the quantity still to be covered by batches, and it shrinks as each
                ' batch row is taken. QtyAlreadyDeliv holds the current row's available quantity.
                Dim rqtty As Double = oLig.Quantity
                Dim QtyAlreadyDeliv As Double = 0.0

                '    Ajout de la tolérence PMX
                If BaseEDIParam("bAutoLotsPMX") Then
                    '    Récupération de l'emplacement PMX

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                        & " - " & oLig.ItemCode & _
                                       " : Application des lots PMX", 5)



                    ' These strings collect one value per batch row, joined with |, for the
                    ' U_PMX_* line fields written after the loop. The separator goes before each
                    ' value except the first, so three rows give A|B|C.
                    Dim sPMXPlac As String = ""
                    Dim sPMXStat As String = ""
                    Dim sPMXBatc As String = ""
                    Dim sPMXSSCC As String = ""
                    Dim sPMXBAT2 As String = ""
                    Dim sPMXQuan As String = ""
                    Dim sPMXLUID As String = ""
                    Dim sPMXPQY2 As String = ""
                    Dim sPMXBBDT As String = ""
                    Dim sPMXLUIDs As String = ""
                    Dim sPMXLot As String

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                            & " - " & oLig.ItemCode & _
                                           " : Récupération des informations PMX", 5)


                    ' Returns the stock rows of the item in storage location emplPMX, from
                    ' pmx_invt joined to OITM, with lot data from pmx_itri. The LEFT JOIN keeps
                    ' stock rows that have no lot information. No ORDER BY is given, so rows are
                    ' taken in the order the database returns them.
                    sReq = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", ""T0"".""itemcode"", ""T0"".""itemname"" AS ""Description"", " & _
                           """T1"".""quantity"" AS ""Quantité"", ""T2"".""Batchnumber"" AS ""N° de Lot n°1"", " & _
                           """T2"".""InternalBatchnumber"" AS ""N° de Lot n°2"", ""T2"".""BestBeforeDate"", " & _
                           """T1"".""LogUnitIdentKey"" AS ""LUID"", " & _
                           """T1"".""SSCC"" AS ""SSCC"" FROM ""OITM"" ""T0"" INNER JOIN ""pmx_invt"" ""T1"" " & _
                           "ON ""T1"".""itemcode"" = ""T0"".""itemcode"" LEFT JOIN ""pmx_itri"" ""T2"" ON ""T2"".""InternalKey"" = ""T1"".""itemtransactionalinfokey"" " & _
                           "WHERE ""T0"".""itemcode"" = '" & StrClean(oLig.ItemCode) & _
                           "' AND ""T1"".""StorLocCode"" = '" & StrClean(CStr(BaseEDIParam("emplPMX"))) & "'"

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Requête = " & sReq, 6)

                    oRes.DoQuery(sReq)

                    ' Greedy allocation over the rows. A row whose quantity is below the remainder
                    ' is taken whole and the remainder shrinks, and the first row that covers the
                    ' remainder gets exactly the remainder and ends the loop. Example: a line
                    ' quantity of 10 with rows of 4, 3 and 5 gives batches of 4, 3 and 3. If the
                    ' rows run out first, the batches total less than the line quantity and no
                    ' error is raised here.
                    While Not oRes.EoF

                        ' Each row adds a batch entry on the current line. The BatchNumber,
                        ' BaseLineNumber and Quantity set below apply to that new entry.
                        oDocDI.Lines.BatchNumbers.Add()
                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Ajout de l'emplacement PMX " & BaseEDIParam("emplPMX"), 5)

                        If sPMXPlac <> "" Then
                            sPMXPlac &= "|"
                            sPMXPQY2 &= "|"
                        End If
                        sPMXPlac &= BaseEDIParam("emplPMX")

                        '    Récupération du statut PMX
                        sPMXStat = oRes.Fields.Item("Statut Qualité").Value.ToString

                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " - " & oLig.ItemCode & " : Ajout du statut PMX " & sPMXStat, 5)

                        If sPMXBatc <> "" Then
                            sPMXBatc &= "|"
                        End If
                        sPMXBatc &= sPMXStat

                        ' Récupération du numéro de lot PMX
                        sPMXLot = oRes.Fields.Item("N° de Lot n°1").Value.ToString

                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                               & " - " & oLig.ItemCode & " : Ajout du lot PMX " & sPMXLot, 5)

                        If sPMXBAT2 <> "" Then
                            sPMXBAT2 &= "|"
                        End If
                        sPMXBAT2 &= oRes.Fields.Item("N° de Lot n°1").Value.ToString

                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                               & " - " & oLig.ItemCode & " : Ajout du lot SAP " & sPMXLot, 5)


                        ' The SAP batch number is the first lot number from pmx_itri.
                        ' BaseLineNumber links the batch to SAP line iLig.
                        oDocDI.Lines.BatchNumbers.BatchNumber = sPMXLot
                        oDocDI.Lines.BatchNumbers.SetProp("BaseLineNumber", Objets.GetStr(iLig), True, True)

                        '    Récupération du SSCC
                        sPMXSSCC = oRes.Fields.Item("SSCC").Value.ToString

                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                               & " - " & oLig.ItemCode & " : Ajout du SSCC PMX " & sPMXSSCC, 5)

                        If sPMXQuan <> "" Then
                            sPMXBBDT &= "|"
                        End If
                        sPMXBBDT &= sPMXSSCC

                        '    Récupération du LUID
                        sPMXLUID = oRes.Fields.Item("LUID").Value.ToString

                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                               & " - " & oLig.ItemCode & " : Ajout du LUID PMX " & sPMXLUID, 5)

                        If sPMXLUIDs <> "" Then
                            sPMXLUIDs &= "|"
                        End If
                        sPMXLUIDs &= sPMXLUID

                        If sPMXQuan <> "" Then
                            sPMXQuan &= "|"
                        End If
                        'Renvoit la sous lot de plus
                        QtyAlreadyDeliv = oRes.Fields.Item("Quantité").Value
                        ' A row whose quantity equals the remainder falls into the Else branch, so
                        ' it is taken with the remainder and ends the loop.
                        If QtyAlreadyDeliv - rqtty < 0 Then
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                  & " - " & oLig.ItemCode & " : Ajout de la quantité PMX " & CStr(SBOStr(QtyAlreadyDeliv)), 5)
                            ' SBOStr formats the quantity for the | list, while the batch entry
                            ' itself gets the Double value.
                            sPMXQuan &= CStr(SBOStr(QtyAlreadyDeliv))

                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                  & " - " & oLig.ItemCode & " : Ajout de la quantité SAP " & CStr(SBOStr(QtyAlreadyDeliv)), 5)

                            oDocDI.Lines.BatchNumbers.Quantity = QtyAlreadyDeliv

                            rqtty -= QtyAlreadyDeliv
                        Else
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                  & " - " & oLig.ItemCode & " : Ajout de la quantité PMX " & CStr(SBOStr(rqtty)), 5)
                            sPMXQuan &= CStr(SBOStr(rqtty))

                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                  & " - " & oLig.ItemCode & " : Ajout de la quantité SAP " & CStr(SBOStr(rqtty)), 5)

                            oDocDI.Lines.BatchNumbers.Quantity = rqtty

                            Exit While
                        End If


                        oRes.MoveNext()
                    End While



                    '    On met les valeurs de PMX dans les ZUs
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Application des emplacements PMX", 5)
                    ' The collected lists are written to the current line's user fields after the
                    ' loop, so they only reflect the rows actually taken, including the last
                    ' partial one.
                    oDocDI.Lines.UserFields.SetField("U_PMX_LOCO", sPMXPlac)

                    '    On met les statuts qualité de PMX
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Application des status PMX", 5)
                    oDocDI.Lines.UserFields.SetField("U_PMX_QYSC", sPMXBatc)

                    '    On met les numéros de lots PMX
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Application des numéros de lots PMX", 5)
                    oDocDI.Lines.UserFields.SetField("U_PMX_BATC", sPMXBAT2)

                    '    On met les quantités PMX
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Application des quantités PMX", 5)
                    oDocDI.Lines.UserFields.SetField("U_PMX_QUAN", sPMXQuan)


                    '    On met les SSCC PMX
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Application des SSCC PMX", 5)
                    ' U_PMX_SSCC receives the SSCC values gathered in sPMXBBDT.
                    oDocDI.Lines.UserFields.SetField("U_PMX_SSCC", sPMXBBDT)

                    '    On met les LUID PMX
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Application des LUID PMX", 5)
                    oDocDI.Lines.UserFields.SetField("U_PMX_LUID", sPMXLUIDs)


                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Renseignement de PQY2 de PMX avec " & sPMXPQY2, 5)
                    ' The same sPMXPQY2 text is written to U_PMX_PQY2, U_PMX_BAT2 and U_PMX_BBDT.
                    oDocDI.Lines.UserFields.SetField("U_PMX_PQY2", sPMXPQY2)


                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Renseignement de BAT2 de PMX avec " & sPMXPQY2, 5)
                    oDocDI.Lines.UserFields.SetField("U_PMX_BAT2", sPMXPQY2)

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                            & " - " & oLig.ItemCode & " : Renseignement de BBDT de PMX avec " & sPMXPQY2, 5)
                    oDocDI.Lines.UserFields.SetField("U_PMX_BBDT", sPMXPQY2)
                Else
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                            & " - " & oLig.ItemCode & " : Application des lots SAP", 5)

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)

                    ' Without the pmx option, batches come from OBTN with their per-warehouse
                    ' quantities from OBTQ. Rows are limited to the item, the configured warehouse
                    ' and positive stock, and ordered by InDate so the oldest batches are consumed
                    ' first.
                    sReq = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM " & _
                           """OBTN"" ""lot"" INNER JOIN ""OBTQ"" ""qLot"" " & _
                           "ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" " & _
                           "AND ""lot"".""ItemCode"" = '" & StrClean(oLig.ItemCode) & _
                           "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" " & _
                           "AND ""qLot"".""WhsCode"" = '" & StrClean(CStr(BaseEDIParam("magasin"))) & _
                           "' AND ""qLot"".""Quantity"" > 0 " & _
                           "ORDER BY ""InDate"""

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                    & " - " & oLig.ItemCode & " : Requête = " & sReq, 6)

                    oRes.DoQuery(sReq)

                    Dim sDistNum As String

                    ' Same greedy allocation as the pmx branch: whole batches while they are
                    ' smaller than the remainder, then the remainder from the next one. Example: 7
                    ' needed with batches of 5 and 10 in InDate order gives 5, then 2.
                    While Not oRes.EoF

                        sDistNum = oRes.Fields.Item("DistNumber").Value.ToString

                        oDocDI.Lines.BatchNumbers.Add()
                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                        & " - " & oLig.ItemCode & " : Ajout du lot " & sDistNum, 5)

                        oDocDI.Lines.BatchNumbers.BatchNumber = sDistNum
                        oDocDI.Lines.BatchNumbers.SetProp("BaseLineNumber", Objets.GetStr(iLig), True, True)


                        QtyAlreadyDeliv = oRes.Fields.Item("Quantity").Value
                        If QtyAlreadyDeliv - rqtty < 0 Then
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                         & " - " & oLig.ItemCode & " : Ajout de la quantité " & QtyAlreadyDeliv.ToString, 5)

                            oDocDI.Lines.BatchNumbers.Quantity = QtyAlreadyDeliv

                            rqtty -= QtyAlreadyDeliv
                        Else
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                         & " - " & oLig.ItemCode & " : Ajout de la quantité " & rqtty.ToString, 5)

                            oDocDI.Lines.BatchNumbers.Quantity = rqtty

                            Exit While
                        End If
                        oRes.MoveNext()
                    End While

                End If
            End If


            '	Alimente les UDFs
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                          & " - " & oLig.ItemCode & " : Récupération des valeurs pour les ZUs visible", 5)
            ' Line user fields are copied with the same rules as the header ones, using the field
            ' names of the template's lines.
            For j = 0 To oDoc.Lines.UserFields.Fields.Count - 1
                sVar = oDoc.Lines.UserFields.Fields.Item(j).Name

                If oLig.UserFields.ContainsKey(sVar) AndAlso oLig.UserFields.Item(sVar).ToString <> "" Then
                    Select Case oLig.UserFields.Item(sVar).GetType
                        Case GetType(Double)
                            oDocDI.Lines.UserFields.SetField(sVar, Str(oLig.UserFields.Item(sVar)))
                        Case Else
                            oDocDI.Lines.UserFields.SetField(sVar, Objets.GetStr(oLig.UserFields.Item(sVar)))
                    End Select
                End If
            Next

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                  & " - " & oLig.ItemCode & " : Fin de Récupération des valeurs pour les ZUs visible", 5)


            ' Each parent line takes the header ShipToCode, which may be empty when the address
            ' method set none.
            oDocDI.Lines.SetProp("ShipToCode", oDocDI.GetProp("ShipToCode", True), True, True)

            ' The first character of MethodeAdrLivr is tested before the last one, so a value
            ' starting with F builds the description from the TaxExtension fields even when it
            ' ends in N. A value ending in N with any other first character writes nothing. Every
            ' other combination asks GetAddressDescription for the partner's ship-to address named
            ' by ShipToCode.
            If Left(BaseEDIParam("MethodeAdrLivr"), 1) = "F" Then
                Dim oFormat As New SBOTools.clsAddressFormater
                oFormat.Rue = oDocDI.TaxExtension.GetProp("StreetS")
                oFormat.Batiments = oDocDI.TaxExtension.GetProp("BlockS")
                oFormat.Ville = oDocDI.TaxExtension.GetProp("CityS")
                oFormat.CP = oDocDI.TaxExtension.GetProp("ZipCodeS")
                oFormat.CodeEtatFederal = oDocDI.TaxExtension.GetProp("StateS")
                oFormat.CodePays = oDocDI.TaxExtension.GetProp("CountryS")
                oDocDI.Lines.SetProp("ShipToDescription", oFormat.ToString, True, True)
            ElseIf Right(BaseEDIParam("MethodeAdrLivr"), 1) = "N" Then
                'Pas d'adresse a mettre
            Else
                oDocDI.Lines.SetProp("ShipToDescription", GetAddressDescription(oDocDI.GetProp("CardCode", True), oDocDI.GetProp("ShipToCode", True), SAPbobsCOM.BoAddressType.bo_ShipTo), True, True)
            End If


            '-------------------------------------------------------------------------------------------------
            '	US 8823 Gestion des articles kit
            Dim sItemCodeLig As String
            ' The item code is read back from the current line, so it is the result of the
            ' resolution cascade and may be empty.
            sItemCodeLig = oDocDI.Lines.GetProp("ItemCode")

            'Vérifie que l'article n'est pas une nomenclature de vente
            sReq = "SELECT (SELECT ""TreePricOn"" FROM ""OADM"") AS ""OADMTreePriceOn"", ""nv"".""HideComp"", ""i"".* " & _
                   "FROM ""ITT1"" ""i"" INNER JOIN ""OITT"" ""nv"" ON ""nv"".""Code"" = ""i"".""Father"" " & _
                   "WHERE ""i"".""Father"" = '" & StrClean(sItemCodeLig) & "' " & _
                   "AND ""nv"".""TreeType"" = 'S'"

            ' The query returns one row per component of a TreeType S tree whose father is this
            ' item, with the company's TreePricOn and the tree's HideComp added to each row. An
            ' item that is not such a tree returns no rows, and the kit block is skipped.
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                           & " - " & oLig.ItemCode & " : Gestion des ingrédients de nomenclature de ventes : " & vbNewLine & sReq, 5)
            '-------------------------------------------------------------------------------------------------
            Dim oADOcnx As ADODB.Connection
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                        & " - " & oLig.ItemCode & " : Création d'une connexion ADODB", 5)

            ' A new ADODB connection is obtained through GetADOcnx for each EDI line, and the
            ' component query runs on it rather than on the DI recordset.
            oADOcnx = GetADOcnx()

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                        & " - " & oLig.ItemCode & " : Connexion ADODB créée", 5)
            ' fin US 8823

            Dim resDtTa As System.Data.DataTable
            ' The result is a DataTable, so its columns, including the ITT1 columns selected by
            ' i.*, are read by name as curLig(...) in the loop.
            resDtTa = ADOTools.QueryToDataTable(oADOcnx, sReq, "")
            If Not resDtTa.Rows.Count = 0 Then
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                       & " - " & oLig.ItemCode & " : Nomenclature " & resDtTa.Rows.Count.ToString & " articles", 5)

                ' Read once per kit. Only the value Y changes behaviour, and only in eco-tax mode
                ' 2.
                Dim sOptEcoNomencl As String = GetSelect("SELECT ""U_OptEcotaxNomencl"" FROM ""@IXVINOR_EDI_PARAMBASE""")

                Dim bEcoDiff As Boolean = False

                'First gestion d'une ligne comme un kit pour voir s'il y a lieu d'appliquer un fret avec la nomenclature
                Dim dQuantite As Double = xVal(oDocDI.Lines.GetProp("Quantity"))
                ' dQuantite is read just above, before any component line is added, while the
                ' parent is still the current line. The three fret codes start at -1 so the first
                ' component's code is taken, and the three amounts start at 0 for summing.
                Dim nFretCode1 As Integer = -1
                Dim nFretCode2 As Integer = -1
                Dim nFretCode3 As Integer = -1
                Dim dAmount1 As Double = 0.0
                Dim dAmount2 As Double = 0.0
                Dim dAmount3 As Double = 0.0

                Dim sVteTaxCode As String = ""

                ' iLigKit keeps the parent's SAP line number while iLig advances for each
                ' component, so the summed expenses can be posted back on the parent after the
                ' loop.
                Dim iLigKit As Integer = iLig


                '-------------------------------------------------------------------------------------------------


                For Each curLig As System.Data.DataRow In resDtTa.Rows
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                       & " - " & oLig.ItemCode & " - " & curLig("Code").ToString, 5)

                    ' A component row is rejected when the company does not put the price on the
                    ' parent (TreePricOn N) and the tree does not hide its components (HideComp
                    ' N). The exception aborts the whole conversion.
                    If curLig("OADMTreePriceOn") = "N" AndAlso curLig("HideComp") = "N" Then
                        Throw New Exception("La nomenclature de ventes """ & sItemCodeLig & """ n'est pas correctement paramétrée. Veuillez mettre l'application du prix sur l'article supérieur de la nomenclature de ventes (soit par les ""options par document"", soit par la nomenclature)")
                    End If

                    oDocDI.Lines.Add()

                    iLig += 1
                    oDocDI.Lines.SetProp("LineNum", Objets.GetStr(iLig), True, True)

                    oDocDI.Lines.SetProp("ItemCode", curLig("Code"), True, True)

                    '-------------------------------------------------------------------------------------------------
                    Dim dQtyLine As Double = curLig("Quantity") * dQuantite

                    oDocDI.Lines.SetProp("Quantity", Str(dQtyLine.ToString), True, True)
                    oDocDI.Lines.SetProp("TreeType", "I", True, True)
                    oDocDI.Lines.SetProp("UseBaseUnits", "Y", True, True)
                    Select Case nModeleGestionEcotaxe
                        ' Mode 1 charges DEEE and SORECOP on each component line, computed with
                        ' the component quantity dQtyLine and the component's own item code.
                        Case 1 'Gestion via DEEE et SORECOP
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                       & " - " & oLig.ItemCode & " : Gestion de l'ecotaxe de nomenclature de ventes : mode UDT", 5)
                            If BaseEDIParam("DEEECodeFret") > 0 Then
                                With oDocDI.Lines.Expenses
                                    .Add()
                                    .SetProp("LineNumber", Objets.GetStr(iLig), True, True)
                                    .SetProp("GroupCode", Objets.GetStr(0), True, True)
                                    .ExpenseCode = BaseEDIParam("DEEECodeFret")
                                    .LineTotal = ParamsStdO1.GetDEEEAmountForItm(oDocDI.Lines.GetProp("ItemCode"), dQtyLine)
                                End With
                            End If

                            If BaseEDIParam("SORECOPCodeFret") > 0 Then
                                With oDocDI.Lines.Expenses
                                    .Add()
                                    .SetProp("LineNumber", Objets.GetStr(iLig), True, True)
                                    .SetProp("GroupCode", Objets.GetStr(1), True, True)
                                    .ExpenseCode = BaseEDIParam("SORECOPCodeFret")
                                    .LineTotal = ParamsStdO1.GetSORECOPAmountForItm(oDocDI.Lines.GetProp("ItemCode"), dQtyLine)
                                End With
                            End If
                        Case 2 'Gestion via UDO Ecotaxes
                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                       & " - " & oLig.ItemCode & " : Gestion de l'ecotaxe de nomenclature de ventes : mode UDO", 5)
                            ' With U_OptEcotaxNomencl = "Y", component eco-taxes are not put on
                            ' the components. They are summed per slot and posted once on the kit
                            ' parent after the loop. Example: slot 1 amounts of 0.50 and 1.20 on
                            ' two components give one parent expense of 1.70. The fret code for
                            ' each slot is looked up on the components until one gives a code above
                            ' zero (0 means no eco-tax); the components only add to the amount.
                            If sOptEcoNomencl = "Y" Then
                                For ind As Integer = 0 To 2
                                    Select Case ind
                                        Case 0
                                            dAmount1 += IXVINOR_SBOClass.clsEcotaxe.GetAmount(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                                                           DStr2Date(oDocDI.GetProp("TaxDate", True)), _
                                                                                           CountryS, _
                                                                                           CountryB, _
                                                                                           IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), _
                                                                                           dQtyLine, oDoc.DocObjectCodeEx)
                                            If nFretCode1 <= 0 Then
                                                nFretCode1 = IXVINOR_SBOClass.clsEcotaxe.GetFretCode(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                CountryS, _
                                                CountryB, _
                                                IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), oDoc.DocObjectCodeEx)
                                            End If

                                        Case 1
                                            dAmount2 += IXVINOR_SBOClass.clsEcotaxe.GetAmount(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                                                           DStr2Date(oDocDI.GetProp("TaxDate", True)), _
                                                                                           CountryS, _
                                                                                           CountryB, _
                                                                                           IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), _
                                                                                           dQtyLine, oDoc.DocObjectCodeEx)


                                            If nFretCode2 <= 0 Then
                                                nFretCode2 = IXVINOR_SBOClass.clsEcotaxe.GetFretCode(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                CountryS, _
                                                CountryB, _
                                                IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), oDoc.DocObjectCodeEx)
                                            End If
                                        Case 2
                                            dAmount3 += IXVINOR_SBOClass.clsEcotaxe.GetAmount(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                                                           DStr2Date(oDocDI.GetProp("TaxDate", True)), _
                                                                                           CountryS, _
                                                                                           CountryB, _
                                                                                           IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), _
                                                                                           dQtyLine, oDoc.DocObjectCodeEx)


                                            If nFretCode3 <= 0 Then
                                                nFretCode3 = IXVINOR_SBOClass.clsEcotaxe.GetFretCode(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                CountryS, _
                                                CountryB, _
                                                IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), oDoc.DocObjectCodeEx)
                                            End If



                                    End Select
                                Next

                                ' The VAT code is fetched on the first component only and reused
                                ' for all parent expenses.
                                If sVteTaxCode = "" Then
                                    sVteTaxCode = IXVINOR_SBOClass.clsEcotaxe.GetVatCode(oDocDI.GetProp("CardCode", True), "", 0, "", "", 0)
                                End If

                            Else

                                ' Without the Y option, each component carries its own mode 2
                                ' expenses, one per slot whose fret code is above zero. The VAT
                                ' group is looked up again for each of them.
                                For ind As Integer = 0 To 2
                                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                          & " - " & oLig.ItemCode & " - " & curLig("Code").ToString & " : GetFretCode " & ind.ToString, 5)
                                    Dim fretCode As Integer = IXVINOR_SBOClass.clsEcotaxe.GetFretCode(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                          CountryS, _
                                                          CountryB, _
                                                          IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), oDoc.DocObjectCodeEx)
                                    Dim sLineTotal As Double = 0
                                    Dim sGroupCode As String = String.Empty
                                    If fretCode > 0 Then
                                        AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                        & " - " & oLig.ItemCode & " - " & curLig("Code").ToString & " : fretCode " & fretCode.ToString, 5)

                                        With oDocDI.Lines.Expenses
                                            .Add()
                                            .SetProp("LineNumber", Objets.GetStr(iLig), True, True)
                                            .SetProp("GroupCode", ind, True, True)
                                            .ExpenseCode = fretCode


                                            sLineTotal = IXVINOR_SBOClass.clsEcotaxe.GetAmount(oDocDI.Lines.GetProp("ItemCode"), ind + 1, _
                                                                                          DStr2Date(oDocDI.GetProp("TaxDate", True)), _
                                                                                          CountryS, _
                                                                                          CountryB, _
                                                                                          IXVINOR_SBOClass.clsEcotaxe.CardCodeIsExclude(oDocDI.GetProp("CardCode", True)), _
                                                                                          dQtyLine, oDoc.DocObjectCodeEx)
                                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                          & " - " & oLig.ItemCode & " - " & curLig("Code").ToString & " : LineTotal " & sLineTotal.ToString, 5)
                                            .LineTotal = sLineTotal
                                            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
        & " - " & oLig.ItemCode & " : GetVatCode", 5)
                                            sGroupCode = IXVINOR_SBOClass.clsEcotaxe.GetVatCode(oDocDI.GetProp("CardCode", True), "", 0, "", "", 0)
                                            .SetProp("VatGroup", sGroupCode, True, True)
                                        End With
                                    End If
                                Next

                            End If
                    End Select
                    '-------------------------------------------------------------------------------------------------
                Next
                ' This posts the totals gathered in the component loop onto the parent line
                ' (iLigKit). It uses GroupCode 0 to 2 for slots 1 to 3, the same order as the
                ' per-line eco-tax. A slot is skipped when its fret code is not above zero.
                If sOptEcoNomencl = "Y" Then
                    ' SetCurrentLine moves the helper's current line back to the parent, so the
                    ' Expenses added next belong to it. LineNumber is also set to iLigKit
                    ' explicitly.
                    oDocDI.Lines.SetCurrentLine(iLigKit)
                    With oDocDI.Lines.Expenses
                        If nFretCode1 > 0 Then
                            .Add()
                            .SetProp("LineNumber", Objets.GetStr(iLigKit), True, True)
                            .SetProp("GroupCode", 0, True, True)
                            .ExpenseCode = nFretCode1
                            .LineTotal = dAmount1
                            .SetProp("VatGroup", sVteTaxCode, True, True)
                        End If
                        If nFretCode2 > 0 Then
                            .Add()
                            .SetProp("LineNumber", Objets.GetStr(iLigKit), True, True)
                            .SetProp("GroupCode", 1, True, True)
                            .ExpenseCode = nFretCode2
                            .LineTotal = dAmount2
                            .SetProp("VatGroup", sVteTaxCode, True, True)
                        End If
                        If nFretCode3 > 0 Then
                            .Add()
                            .SetProp("LineNumber", Objets.GetStr(iLigKit), True, True)
                            .SetProp("GroupCode", 2, True, True)
                            .ExpenseCode = nFretCode3
                            .LineTotal = dAmount3
                            .SetProp("VatGroup", sVteTaxCode, True, True)
                        End If
                    End With
                End If
                '-------------------------------------------------------------------------------------------------
            End If
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                   & " - " & oLig.ItemCode & " : Fin Gestion des nomenclature de ventes", 5)
            ' Advances past the parent line, or past its last component, so the next EDI line gets
            ' the following SAP line number.
            iLig += 1
        Next

        'fin US 7983
        If ShippingCosts = 0 OrElse BaseEDIParam("FretSAPForShippingCosts") = "" Then
            ' A non-zero ShippingCosts from the file together with a configured
            ' FretSAPForShippingCosts code wins. Otherwise the stored U_ReqPort query decides the
            ' header freight.
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                               & " : Récupération de la requête de port du paramétrage BaseEDI", 5)

            ' Picks the settings row whose U_ReqPort text is not empty and reads its first
            ' returned row. When no row is returned, no freight is added.
            sReq = "SELECT ""U_ReqPort"" FROM ""@IXVINOR_EDI_PARAMBASE"" WHERE COALESCE(CAST(""U_ReqPort"" AS NVARCHAR(4000)), '') <> ''"

            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                    & " : Requête = " & sReq, 5)
            oRes.DoQuery(sReq)

            If Not oRes.EoF Then
                Dim oRecSet As SAPbobsCOM.Recordset
                ' A second recordset is needed because oRes still holds the U_ReqPort text, which
                ' is only read after this pre-query has run.
                oRecSet = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Try
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                      & " : Récupération du document EDI", 5)
                    ' Loads this document's EDI header row from Import_Entete, so that getRFToReq
                    ' can fill the references in U_ReqPort from its columns. The same rewrite of
                    ' .. to a single period applies on HANA.
                    sReq = "SELECT * FROM """ & BaseEDIParam("ImportDB_Name") & """..""Import_Entete"" ""ie"" WHERE ""EntryB1EDI"" = " & _EntryB1EDI.ToString


                    If ocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                        sReq = sReq.Replace("..", ".")
                    End If

                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                       & " : Requête = " & sReq, 6)
                    oRecSet.DoQuery(sReq)
                Catch ex As Exception
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                      & " : Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbNewLine & ex.Message, 1)
                    ' Any failure of the pre-query is logged at level 1 and rethrown as
                    ' ExceptionSysteme, so no document is returned.
                    Throw New ExceptionSysteme("Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbNewLine & ex.Message)
                End Try

                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                      & " : Création de la requête en modification les alias", 5)
                '    On va remplacer les différents RF de la requête par des colonnes correspondantes
                sReq = Format_BaseEDI_Carton.getRFToReq(oRes.Fields.Item("U_ReqPort").Value.ToString, oRecSet, True, "Port", ocomp)

                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                & " : Requête = " & sReq, 6)
                ' The rewritten query replaces the content of oRes, and each result row is read by
                ' position: column 0 is the expense code and column 1 the amount.
                oRes.DoQuery(sReq)

                While Not oRes.EoF
                    AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                      & " : Application sur le fret " & oRes.Fields.Item(0).Value.ToString & " (Requête) avec le montant " & oRes.Fields.Item(1).Value.ToString, 5)

                    ' Each result row adds one header-level expense, so several rows give several
                    ' freight charges.
                    oDocDI.Expenses.Add()
                    oDocDI.Expenses.ExpenseCode = oRes.Fields.Item(0).Value
                    oDocDI.Expenses.LineTotal = oRes.Fields.Item(1).Value

                    oRes.MoveNext()
                End While
            Else
                AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                                  & " : Pas de requête de port", 5)
            End If
        Else
            AddLog(AppName & "->" & sActualHead & " : CreateDocument n°" & _EntryB1EDI.ToString _
                                            & " : Application sur le fret " & BaseEDIParam("FretSAPForShippingCosts") & _
                                               " (ShippingCosts) avec le montant " & ShippingCosts.ToString, 5)

            ' Exactly one header expense is added, with the configured code and the file amount.
            oDocDI.Expenses.Add()
            oDocDI.Expenses.ExpenseCode = BaseEDIParam("FretSAPForShippingCosts")
            oDocDI.Expenses.LineTotal = ShippingCosts
        End If

        '	Retourne l'objet 	
        Return oDocDI
    End Function


End Class
