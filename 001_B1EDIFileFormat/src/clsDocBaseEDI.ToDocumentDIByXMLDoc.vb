Imports ADODB
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Tools.FileTools.Encoding

Imports SBO = SAPbobsCOM
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.XMLHelper
Imports B1_EDI_FileFormat.Format_BaseEDI
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_SBOClass.clsEcotaxe
Imports B1_EDI_FileFormat.modFileFormatTools
Imports IXVINOR_Waiter

Imports IXVINOR_ClassLib.FromToFormat

Partial Public Class clsDocBaseEDI

#Region "ToDocumentDIByXMLDoc"
    ''' <summary>
    ''' Retourner l'objet XmlDoc prépété pour le DI-API
    ''' </summary>
    Public Function ToDocumentDIByXMLDoc(ByRef ocomp As SBO.Company, ByRef oDoc As SBO.Documents) As clsDocument
        ' Used only as the label in the log messages below.
        Dim sFcName As String = "Base EDI"
        Dim clD As clsDocument
        Dim i, j As Integer
        Dim sSQL, sLink As String
        Dim oParamsEDI As Dictionary(Of String, Object)
        Dim oLine As clsDocBaseEDI_Lines

        Dim oRs As SBO.Recordset ' Variabe courrante utile dans toutes la méthode

        Dim sCardCode As String

        ' sReqUptLineNum is a class-level list that holds only the UPDATE statements from this
        ' run, so it is cleared before any line is built. The statements are built here but never
        ' run here.
        sReqUptLineNum.Clear()

        ' A single recordset serves the partner, contact, carrier, lot and freight queries. Each
        ' DoQuery replaces the previous result, so a value must be read before the next query on
        ' oRs runs.
        oRs = ocomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        sLink = ""

        'Récupération des paramètres EDI
        oParamsEDI = GetParams(ocomp)

        '#################################################################################################
        'Entête
        '#################################################################################################

        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du type de document (" & oDoc.DocType.ToString & ")", 5)
        ' oDoc serves only as a template here: its object code picks the document type, and its
        ' Comments, DocObjectCodeEx and user-field lists are read further down.
        clD = New clsDocument(oDoc.DocObjectCode)

        ' -99 marks "no series given", and in that case clD.Series is left at whatever clsDocument
        ' sets by default.
        If Series <> -99 Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du la série de numérotation", 5)
            clD.Series = Series

        End If
        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du numéro de document client", 5)
        ' NumAtCard and TaxDate come straight from the EDI file, with no check or conversion here.
        clD.SetProp("NumAtCard", DocClientNum)

        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la date de commande client", 5)
        clD.SetProp("TaxDate", DocClientDate)

        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la date de livraison proposé par le client", 5)

        ' An unset Date equals Nothing, so an order without a delivery date is due on the current
        ' date and time.
        If DocClientDueDate = Nothing Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Date de livraison vide => Date du jour", 5)
            clD.SetProp("DocDueDate", Now())
        Else
            clD.SetProp("DocDueDate", DocClientDueDate)
        End If
        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du jeton de test", 5)

        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération des commentaires", 5)
        ' The template's comments, the EDI comment and a CRLF are joined, then cut to 254
        ' characters. A 300-character result therefore loses its last 46 characters, including the
        ' CRLF.
        clD.SetProp("Comments", Left(oDoc.Comments & Commentaire & vbCrLf, 254))

        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du client via EAN", 5)

        'Si on ne connait pas déja le code client, on va le chercher via EAN
        If DocCardCode Is Nothing OrElse DocCardCode = "" Then

            ' The extra condition keeps an empty EAN from matching partners whose EAN is empty.
            sSQL = "SELECT ""CardCode"" " & _
              "FROM OCRD" & _
              " WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(EANDocCardCode) & "' AND '" & StrClean(EANDocCardCode) & "' <> ''"

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, 6)

            oRs.DoQuery(sSQL)

            ' The partner must exist in OCRD with the EDI EAN held in U_IXVINOR_EDI_EAN. If it
            ' does not, the document is not built at all.
            If oRs.EoF Then Throw New Exception("Le partenaire n'est pas dans SAP !")

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Client avec EAN", 5)
            ' When several partners share the EAN, the first row the query returns is used.
            clD.SetProp("CardCode", oRs.Fields.Item("CardCode").Value.ToString)

        Else
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Client avec CardCode", 5)
            clD.SetProp("CardCode", DocCardCode)
        End If
        'Si on ne connait pas déja la valeur du SlpCode
        If SlpCode = -99 Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du commercial du CardCode", 5)
            ' SlpCode is a class field, so the value read from the partner card is written back
            ' into it. It then feeds the header and every line's SalesPersonCode, and a later call
            ' on the same object will not look it up again.
            SlpCode = SBOTools.GetSelect("SELECT ""SlpCode"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(clD.GetProp("CardCode")) & "'")
        End If
        ' The sales employee is set on the header here and again on each line further down.
        clD.SetProp("SalesPersonCode", SlpCode)

        'Récupération du nom du client
        'Place à évaluée pour simplifié le paramétrage
        If oParamsEDI("UseFileCardName") Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du nom du client", 5)

            ' The name from the file is used only when UseFileCardName is on and the name is not
            ' empty. Otherwise CardName is not set here.
            If DocCardClientName <> "" Then clD.SetProp("CardName", DocCardClientName)
        End If

        'La commande est approuver soit YES soit NO dans le fichier TXT soit  
        'donc le document SAP créé est approuvé d'office 
        AddLog(AppName & "->" & sFcName & " : CreateDocument via EDI n°" & _EntryB1EDI.ToString & " : Document approuvé", 5)
        ' Every document built here is marked as approved, whatever the file says.
        clD.SetProp("Confirmed", "Y")

        'Si on gère un buyer par défaut
        If OwnerCode = -99 Then
            'on lit le champs proprioCmd, de la base EDI Settings
            sCardCode = GetSelect("SELECT COALESCE(""U_ProprioCmd"", '') FROM ""@IXVINOR_EDI_PARAMBASE""")
            ' With OwnerCode at -99, the owner comes from U_ProprioCmd in the EDI parameter table.
            ' An empty value, which COALESCE also gives for NULL, leaves DocumentsOwner unset.
            If sCardCode <> "" Then
                clD.SetProp("DocumentsOwner", sCardCode)
            End If
        Else
            ' An explicit OwnerCode takes priority over the parameter table.
            clD.SetProp("DocumentsOwner", GetStr(OwnerCode))
        End If

        'adresse
        If Right(oParamsEDI("MethodeAdrLivr"), 1) = "P" Then    'recup adr par defaut
            '                        adr trouv ds le fichier EDI OK adr par defaut = adr du fichier
            If CodeAddressS = Nothing OrElse CodeAddressS = "" Then
                ' MethodeAdrLivr is read as two characters. A right-hand "P" uses the ship-to code
                ' from the file when there is one, otherwise the partner's default ShipToDef. A
                ' right-hand "F" always uses the file's code, even if it is empty.
                clD.SetProp("ShipToCode", GetSelect("SELECT ""ShipToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(clD.GetProp("CardCode")) & "'"))
            Else
                clD.SetProp("ShipToCode", CodeAddressS)
            End If
        ElseIf Right(oParamsEDI("MethodeAdrLivr"), 1) = "F" Then
            'Modif 2.1 du 09082010 Adresse de livraison par défaut soit celle de la fiche soit celle du fchier EDI 
            clD.SetProp("ShipToCode", CodeAddressS)
        End If
        ' A left-hand "F" also copies the street, block, zip code, city and country from the file
        ' into TaxExtension. With "FP", for example, the address text comes from the file and the
        ' address code comes from the file or the partner's default.
        If Left(oParamsEDI("MethodeAdrLivr"), 1) = "F" Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la rue de livraison", 5)
            ' These TaxExtension values are read back later to build each line's
            ' ShipToDescription, so they must be set before the line loop.
            clD.TaxExtension.SetProp("StreetS", AddressS)
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la 2ème partie de la rue de livraison", 5)
            clD.TaxExtension.SetProp("BlockS", Address2S)

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du code postal de livraison", 5)
            clD.TaxExtension.SetProp("ZipCodeS", ZipCodeS)

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la ville de livraison", 5)
            clD.TaxExtension.SetProp("CityS", CityS)

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du code ISO du pays", 5)
            clD.TaxExtension.SetProp("CountryS", CountryS)
        End If

        ' Works the same way for the bill-to address: MethodeAdrFact's right-hand character picks
        ' where PayToCode comes from (file, or partner default BillToDef).
        If Right(oParamsEDI("MethodeAdrFact"), 1) = "P" Then    'recup adr par defaut
            '                        adr trouv ds le fichier EDI OK adr par defaut = adr du fichier
            If CodeAddressB = Nothing OrElse CodeAddressB = "" Then
                clD.SetProp("PayToCode", GetSelect("SELECT ""BillToDef"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(clD.GetProp("CardCode")) & "'"))
            Else
                clD.SetProp("PayToCode", CodeAddressB)
            End If
        ElseIf Right(oParamsEDI("MethodeAdrFact"), 1) = "F" Then
            'Modif 2.1 du 09082010 Adresse de livraison par défaut soit celle de la fiche soit celle du fchier EDI 
            clD.SetProp("PayToCode", CodeAddressB)
        End If
        ' A left-hand "F" in MethodeAdrFact writes the file's bill-to street, block, zip code,
        ' city and country into TaxExtension. The log messages here repeat the delivery-address
        ' wording.
        If Left(oParamsEDI("MethodeAdrFact"), 1) = "F" Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la rue de livraison", 5)
            clD.TaxExtension.SetProp("StreetB", AddressB)
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la 2ème partie de la rue de livraison", 5)
            clD.TaxExtension.SetProp("BlockB", Address2B)

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du code postal de livraison", 5)
            clD.TaxExtension.SetProp("ZipCodeB", ZipCodeB)

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la ville de livraison", 5)
            clD.TaxExtension.SetProp("CityB", CityB)

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du code ISO du pays", 5)
            clD.TaxExtension.SetProp("CountryB", CountryB)
        End If

        ' The contact is matched on both its name and the resolved CardCode, so a name that
        ' belongs only to another partner does not match.
        If oParamsEDI("GereContact") Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du contact", 5)

            sSQL = "SELECT ""CntctCode"" FROM OCPR WHERE ""Name"" = '" & StrClean(CntctName) & "' AND ""CardCode"" = '" & StrClean(clD.GetProp("CardCode")) & "'"

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, 6)

            oRs.DoQuery(sSQL)

            ' A missing contact stops the whole document instead of leaving ContactPersonCode
            ' empty.
            If oRs.EoF Then Throw New ExceptionSBO("Le contact '" & StrClean(CntctName) & "' n'existe pas dans la fiche partenaire " & clD.GetProp("CardCode") & " !")

            clD.SetProp("ContactPersonCode", GetStr(oRs.Fields.Item("CntctCode").Value))
        End If

        ' The carrier is matched on its name in OSHP. The first matching code is used and an
        ' unknown name raises an error.
        If oParamsEDI("GereTransporteur") Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du transporteur", 5)

            sSQL = "SELECT ""TrnspCode"" FROM OSHP WHERE ""TrnspName"" = '" & StrClean(TrnspName) & "'"

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, 6)

            oRs.DoQuery(sSQL)

            If oRs.EoF Then Throw New ExceptionSBO("Le transporteur '" & StrClean(TrnspName) & "' n'existe pas dans SAP!")

            clD.SetProp("TransportationCode", GetStr(oRs.Fields.Item("TrnspCode").Value))
        End If

        ' Pick remarks are set only when the file gives some, so the object's own value stays in
        ' place otherwise.
        If PickRmrk <> "" Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Alimentation des notes logistiques", 5)

            clD.SetProp("PickRemark", PickRmrk)
        End If

        ' Str always writes a period as the decimal separator, whatever the regional settings. A
        ' 2.5 % footer discount is passed as " 2.5", with Str's leading space for positive
        ' numbers.
        If DiscPrcnt > 0 Then
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Alimentation de la remise en pied de document", 5)

            clD.SetProp("DiscountPercent", Str(DiscPrcnt))
        End If

        'ZUs entete et lignes
        'Alimenation des ZUs visibles
        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération des valeurs pour les ZUs visible", 5)

        ' Header user fields are copied only when oDoc has a field of that name and the EDI
        ' dictionary holds a non-empty value for it. Dictionary keys with no matching field are
        ' ignored.
        For i = 0 To oDoc.UserFields.Fields.Count - 1
            Dim fieldname As String = oDoc.UserFields.Fields.Item(i).Name

            If UserFields.ContainsKey(fieldname) AndAlso UserFields(fieldname).ToString <> "" Then
                Select Case UserFields(fieldname).GetType

                    Case GetType(Double)
                        ' Double values go through Str for the same decimal-point reason as the
                        ' footer discount. Every other type goes through GetStr.
                        clD.UserFields.SetField(fieldname, Str(UserFields(fieldname)))

                    Case Else
                        clD.UserFields.SetField(fieldname, GetStr(UserFields(fieldname)))

                End Select
            End If
        Next

        'Alimentation de l'emetteur dans une UDF dédiée
        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Alimentation du code emetteur dans une UDF dédiée", 5)
        ' The emitter code is written on every document, whether or not the template lists the
        ' field.
        clD.UserFields.SetField("U_SYMETIX_EDI_EmtCode", GetStr(EmetteurCode))

        '#################################################################################################
        'Lignes
        '#################################################################################################

        'Requête de port + Contrôle si la requête suivante renvoie un article connu ou non.
        'Passage du contrôle en requête 
        Dim line_LineNumSAP As String = ""
        ' j is the SAP line number and i is the EDI line index. They drift apart as soon as a
        ' sales BOM adds component lines: a father at j=2 with three components uses 3, 4 and 5,
        ' and the next EDI line gets 6.
        j = 0
        For i = 0 To LineCount() - 1

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Ajout de la ligne n°" & j.ToString, 5)
            ' One document line is added per EDI line. The property calls that follow in this pass
            ' apply to it until BOM components add more lines.
            clD.Lines.Add()

            'ajout du num ligne
            clD.Lines.SetProp("LineNum", GetStr(j))

            ' oLine is the EDI line at index i, taken through the class's default indexer. The
            ' With block changes its ItemCode while the code is being resolved.
            oLine = Me(i)
            With oLine
                'Recupérer le numéro de ligne SAP
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du LineNumEDI pour rappatrier le LineNumSAP dans la base EDI", 5)
                line_LineNumSAP = .LineNum
                ' Builds the statement that writes the SAP line number j back onto the import line
                ' with the same EDI LineNum. The $[EntryB1EDI] marker is left for whoever runs the
                ' list to replace.
                sLink = "UPDATE """ + oParamsEDI("ImportDB_Name") + """.." + """Import_Ligne"" SET ""LineNumSAP"" = " + (j).ToString + " WHERE ""LineNum"" = " + line_LineNumSAP + " AND ""EntryB1EDI"" = $[EntryB1EDI];"
                ' The "db".."table" form is SQL Server's default-schema syntax. On HANA it becomes
                ' "schema"."table", so "EDI".."Import_Ligne" turns into "EDI"."Import_Ligne".
                If ocomp.DbServerType = BoDataServerTypes.dst_HANADB Then sLink = sLink.Replace("..", ".")
                sReqUptLineNum.Add(sLink)

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Validité de l'ItemCode", 5)

                ' A code from the file that is not in OITM is cleared, so the fallbacks below get
                ' a chance to find the item.
                If Not String.IsNullOrEmpty(.ItemCode) AndAlso SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(.ItemCode) & "' ") = "" Then
                    .ItemCode = ""
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Validité via le code barres", 6)

                If String.IsNullOrEmpty(.ItemCode) Then
                    If Not String.IsNullOrEmpty(.ItemEAN) Then
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de l'article via le code barres", 5)

                        ' First fallback: look up the item by the line's EAN through the
                        ' OPT1_fnGetItemCodeByBarCode function. It runs only when no valid code
                        ' was found yet.
                        .ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(.ItemEAN) & "')")
                    End If
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Validité via le catalogue partenaire OSCN", 6)

                If String.IsNullOrEmpty(.ItemCode) Then
                    If Not String.IsNullOrEmpty(.ItemClientCode) Then
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de l'article via le catalogue partenaire", 5)

                        ' Second fallback: look in the partner's catalogue (OSCN) by CardCode and
                        ' the customer's item code.
                        .ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(clD.GetProp("CardCode")) & "' AND ""Substitute"" = '" & StrClean(.ItemClientCode) & "'")
                    End If
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Validité via le catalogue partenaire OITM", 6)

                If String.IsNullOrEmpty(.ItemCode) Then
                    If Not String.IsNullOrEmpty(.ItemClientCode) Then
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de l'article via le catalogue partenaire (OITM)", 5)

                        ' Last fallback: match the customer code against OITM.SuppCatNum. The
                        ' extra condition keeps an empty code from matching items that have no
                        ' catalogue number.
                        .ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""SuppCatNum"" = '" & StrClean(.ItemClientCode) & "' AND '" & StrClean(.ItemClientCode) & "' <> ''")
                    End If
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Alimentation de l'ItemCode", 6)
                ' ItemCode can still be empty here if every lookup failed. It is set anyway, and
                ' the BOM and eco-tax queries below then run with an empty code.
                clD.Lines.SetProp("ItemCode", .ItemCode)

                'Si on connait le code Client sur l'article, on le recup
                'à cause du traitement au-dessus
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Gere Substitue ?", 6)
                ' When GereSubstitute is on, the customer's own code is kept on the line as
                ' SupplierCatNum, separate from the resolved ItemCode.
                If oParamsEDI("GereSubstitute") Then
                    If .ItemClientCode IsNot Nothing AndAlso .ItemClientCode <> "" Then
                        clD.Lines.SetProp("SupplierCatNum", .ItemClientCode)
                    End If
                End If

                'Si on a trouvé l'article via le catalogue fournisseur, on ne met pas à jour la désignation,sinon 
                'meme s'il est mise à jour par l'utilisateur, elle sera écrasée par celle du fichier EDI
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : ItemDescription ?", 6)

                ' A non-empty description from the file replaces the item's own description on
                ' this line.
                If .ItemDescription <> "" Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération de la désignation article", 5)

                    clD.Lines.SetProp("ItemDescription", .ItemDescription)
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération de la quantité", 5)

                ' The quantity goes through Str so it keeps a period decimal separator.
                clD.Lines.SetProp("Quantity", Str(.Quantity))

                'Modif du 11082010 Livraison
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : ShipDate ?", 6)
                ' Ship dates are set only for the "CC" EDI document type. Other types leave
                ' ShipDate unset.
                If DocTypeB1EDI = "CC" Then
                    ' 1900-01-01 stands for "no ship date in the file", and such lines take the
                    ' header due date instead.
                    If .ShipDate = New Date(1900, 1, 1) Then
                        clD.Lines.SetProp("ShipDate", DStr2Date(clD.GetProp("DocDueDate")))
                    Else
                        clD.Lines.SetProp("ShipDate", .ShipDate)
                    End If
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération du prix unitaire et de la remise", 5)
                'Ajout du prix unitaire net
                If oParamsEDI("OptPrixSAP") = "PURem" Then
                    ' With "PURem" the discount is built into the unit price and the line discount
                    ' is set to 0. For example, a price of 10 with a 20 % discount is sent as 10 -
                    ' 10*20/100 = 8, with discount 0.
                    clD.Lines.SetProp("UnitPrice", Str(.UnitPrice - (.UnitPrice * .DiscPrcnt / 100)))
                    clD.Lines.SetProp("DiscountPercent", Str(0))
                Else
                    ' Without UtilPrixStd, _result stays True and the price and discount from the
                    ' file are always written.
                    Dim _result As Boolean = True
                    If oParamsEDI("UtilPrixStd") Then
                        Dim dDocDate As Date = DStr2Date(clD.GetProp("DocDate"))
                        ' The standard price and discount are looked up for the same partner,
                        ' date, item identifiers and quantity. They are then compared with the
                        ' file's values.
                        Dim doub_Price As Double = Format_BaseEDI.GetPrice(ocomp, clD.GetProp("CardCode"), dDocDate, .ItemEAN, .ItemClientCode, .ItemCode, .Quantity, -1)
                        Dim doub_Discount As Double = Format_BaseEDI.GetDiscount(ocomp, clD.GetProp("CardCode"), dDocDate, .ItemEAN, .ItemClientCode, .ItemCode, .Quantity, -1)
                        ' The file's price and discount are written only if one of them differs
                        ' from the standard one after rounding to PriceDec and PercentDec. With
                        ' PriceDec 2, a file price of 10.004 against a standard of 10.001 both
                        ' round to 10.00; if the discounts also match, the line gets no UnitPrice
                        ' or DiscountPercent from the file.
                        _result = Math.Round(.UnitPrice, oParamsEDI("PriceDec")) <> Math.Round(doub_Price, oParamsEDI("PriceDec")) OrElse Math.Round(.DiscPrcnt, oParamsEDI("PercentDec")) <> Math.Round(doub_Discount, oParamsEDI("PercentDec"))
                    End If

                    If _result Then
                        clD.Lines.SetProp("UnitPrice", Str(.UnitPrice))
                        clD.Lines.SetProp("DiscountPercent", Str(.DiscPrcnt))
                    End If
                End If

                If .UoMCode <> "" Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération de l'UM", 5)

                    ' The file's unit-of-measure code is turned into its UomEntry through OUOM
                    ' before it is set on the line.
                    clD.Lines.SetProp("UoMEntry", GetStr(CInt(GetSelect("SELECT ""UomEntry"" FROM OUOM WHERE ""UomCode"" = '" & StrClean(.UoMCode) & "'"))))
                End If

#Region "Code Ecotaxe mis dans une méthode, car réaffecté sur les articles de la nomenclature!"
                'Création des deux modes de gestion d'ecotaxe UDT, UDO (Ajout pour EcoSystem)
                Dim oEcoMgt As clsEcotaxe.en_EcotaxeManagement = clsEcotaxe.GetEcotaxeManagementInCompany(ocomp)

                'Récupération des ecotaxes si besoin!
                Dim treeType As String = ""
                ' TreeType "S" marks a sales BOM. For such an item the line-level eco-tax below is
                ' skipped, and components get their eco-taxes in the BOM region instead.
                treeType = GetSelect("SELECT ""TreeType"" FROM ""OITT"" WHERE ""Code"" = '" & StrClean(.ItemCode) & "'")
                AddLog("TreeType article " & StrClean(.ItemCode) & " = " & treeType, 6)

                'Si l'article n'est pas une nomenclature de ventes alors on gère les ecotaxes
                If treeType <> "S" Then
                    'Ajout du param ApplyFretFor0 : Applicaiton des ecotaxes même si le prix est à zero
                    If (oParamsEDI("ApplyFretFor0") OrElse (Not oParamsEDI("ApplyFretFor0") AndAlso .UnitPrice - .UnitPrice * (.DiscPrcnt / 100) > 0)) Then
                        ' Eco-tax is added only when ApplyFretFor0 is on or the net price is above
                        ' zero. A price of 5 with a 100 % discount nets to 0 and gets no eco-tax
                        ' unless ApplyFretFor0 is set.
                        Select Case oEcoMgt
                            Case clsEcotaxe.en_EcotaxeManagement.EcotaxeUDT
                                'Mode DEEE et SORECOP
                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des taxes DEEE/SORECOP", 5)
                                'Modif pour la DEEE
                                If oParamsEDI("DEEECodeFret") > 0 Then
                                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application de la DEEE", 6)
                                    ' DEEE goes into expense group 0 and SORECOP into group 1.
                                    ' Each is added only when its freight code parameter is above
                                    ' zero.
                                    With clD.Lines.Expenses
                                        .Add()
                                        ' The expense is tied to SAP line j, not to the EDI index
                                        ' i.
                                        .SetProp("LineNumber", GetStr(j))
                                        .SetProp("GroupCode", GetStr(0))
                                        .ExpenseCode = oParamsEDI("DEEECodeFret")
                                        Try
                                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oLine.ItemCode & " : Récupération du montant de la DEEE", 6)
                                            ' Any failure in the DEEE amount calculation is raised
                                            ' again as an ExceptionSBO that names the item, which
                                            ' stops the whole document.
                                            .LineTotal = ParamsStdO1.GetDEEEAmountForItm(oLine.ItemCode, oLine.Quantity)
                                        Catch ex As Exception
                                            Throw New ExceptionSBO("Le calcul de la DEEE est en erreur pour l'article '" & oLine.ItemCode & "' : " & vbCrLf & ex.Message)
                                        End Try
                                    End With
                                End If
                                'Modif pour la SORECOP
                                If oParamsEDI("SORECOPCodeFret") > 0 Then
                                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application de la SORECOP", 6)
                                    ' Same steps as the DEEE block, with group 1, the SORECOP
                                    ' freight code and the SORECOP amount.
                                    With clD.Lines.Expenses
                                        .Add()
                                        .SetProp("LineNumber", GetStr(j))
                                        .SetProp("GroupCode", GetStr(1))

                                        .ExpenseCode = oParamsEDI("SORECOPCodeFret")

                                        Try
                                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oLine.ItemCode & " : Récupération du montant de la SORECOP", 6)
                                            .LineTotal = ParamsStdO1.GetSORECOPAmountForItm(oLine.ItemCode, oLine.Quantity)
                                        Catch ex As Exception
                                            Throw New ExceptionSBO("Le calcul de la SORECOP est en erreur pour l'article '" & oLine.ItemCode & "' : " & vbCrLf & ex.Message)
                                        End Try
                                    End With
                                End If
                            Case clsEcotaxe.en_EcotaxeManagement.EcotaxeUDO
                                'Création des deux modes de gestion d'ecotaxe UDT, UDO (Ajout pour EcoSystem)
                                Dim b_IsExclude As Boolean = clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode"))
                                ' U_OPT1_EcoExclu is a header field, so each line writes the same
                                ' value onto it again.
                                clD.UserFields.SetField("U_OPT1_EcoExclu", IIf(b_IsExclude, "Y", "N"))

                                Dim ecotaxeCode As Integer
                                ' Eco-taxes are numbered 1 to 3 in the clsEcotaxe calls and 0 to 2
                                ' as GroupCode. An expense is added only for the numbers that have
                                ' a freight code above zero.
                                For ecoTaxeNumber As Integer = 0 To 2

                                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application de l'Ecotaxe" & (ecoTaxeNumber + 1).ToString & " pour " & clsEcotaxe.CardCodeIsExclude(DocCardCode).ToString & "/" & CountryS & " / " & CountryB & " / " & DocCardCode & " /DocObjectCode " & CType(oDoc.DocObjectCode, Integer).ToString & " / DocObjectCodeex" & CType(oDoc.DocObjectCodeEx, Integer).ToString, 6)
                                    ' The freight code depends on the item, the eco-tax number,
                                    ' the delivery and billing countries, the exclusion flag and
                                    ' the document's object type.
                                    ecotaxeCode = clsEcotaxe.GetFretCode(.ItemCode, ecoTaxeNumber + 1, CountryS, CountryB, b_IsExclude, oDoc.DocObjectCodeEx)
                                    If ecotaxeCode > 0 Then
                                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application de l'Ecotaxe" & (ecoTaxeNumber + 1).ToString & " : Fret trouvé (n°" & ecotaxeCode.ToString & ")", 6)
                                        With clD.Lines.Expenses
                                            .Add()
                                            .SetProp("LineNumber", GetStr(j))
                                            .SetProp("GroupCode", CStr(ecoTaxeNumber))
                                            .ExpenseCode = ecotaxeCode
                                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oLine.ItemCode & " : Application de l'Ecotaxe" & (ecoTaxeNumber + 1).ToString & " : Calcul du montant", 6)
                                            ' The amount is calculated at the header TaxDate for
                                            ' this line's quantity, so it follows the customer's
                                            ' order date.
                                            .LineTotal = clsEcotaxe.GetAmount(oLine.ItemCode, ecoTaxeNumber + 1, DStr2Date(clD.GetProp("TaxDate")), CountryS, CountryB, b_IsExclude, oLine.Quantity, CType(oDoc.DocObjectCodeEx, Integer))
                                            AddLog("Montant ecotaxe: " & clD.Lines.Expenses.LineTotal.ToString, 6)
                                            ' Each eco-tax expense gets its own VAT group from
                                            ' clsEcotaxe rather than the line's VAT group.
                                            .SetProp("VatGroup", clsEcotaxe.GetVatCode(clD.GetProp("CardCode"), oLine.ItemCode, ecoTaxeNumber + 1, CountryS, CountryB, oDoc.DocObjectCodeEx))
                                        End With
                                    End If
                                Next
                        End Select
                    End If
                End If
#End Region

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération du commercial", 5)

                ' The line takes the same SalesPersonCode that was worked out for the header.
                clD.Lines.SetProp("SalesPersonCode", GetStr(SlpCode))

                If .WhsCode <> "" Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération du magasin", 5)

                    ' Warehouse, distribution rules and item details are set only when the file
                    ' has values for them. The lot block below can still replace the warehouse.
                    clD.Lines.SetProp("WarehouseCode", .WhsCode)
                End If
                If .OcrCode <> "" Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération de la règle de répartition n°1", 5)

                    clD.Lines.SetProp("CostingCode", .OcrCode)
                End If
                If .OcrCode2 <> "" Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération de la règle de répartition n°2", 5)

                    clD.Lines.SetProp("CostingCode2", .OcrCode2)
                End If

                If .Text <> "" Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération de l'extention de ligne", 5)

                    clD.Lines.SetProp("ItemDetails", .Text)
                End If
                ' Application des lots 
                If DocTypeB1EDI = "LC" AndAlso oParamsEDI("bAutoLots") Then
                    ' Batches are picked automatically only for the "LC" EDI type with bAutoLots
                    ' on. They are drawn from the warehouse named by the magasin parameter.
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des lots", 5)
                    AddLog(AppName + "->" + sFcName + " : CreateDocument n°" + _EntryB1EDI.ToString + " - " + .ItemCode + " : Application du magasin " + oParamsEDI("magasin"), 5)

                    ' This replaces any warehouse taken from the file, so the batches and the
                    ' line's warehouse are the same.
                    clD.Lines.SetProp("WarehouseCode", oParamsEDI("magasin"))
                    ' nRestQty is the quantity still to be covered by batches. Each batch used is
                    ' subtracted from it.
                    Dim nRestQty As Double = .Quantity
                    Dim restQty As Double = 0.0
                    If oParamsEDI("bAutoLotsPMX") Then
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des lots PMX", 5)

                        ' Recupération  informations PMX 

                        Dim locationList As String = ""
                        Dim statusList As String = ""
                        Dim statusLot As String = ""
                        Dim batchList As String = ""
                        Dim sStockQty As String = ""
                        Dim ssscc As String = ""
                        Dim sluid As String = ""
                        Dim pmxUDFLuid As String = ""
                        Dim pmxUDFStatusList As String = ""
                        Dim pmxUDFBatc As String = ""
                        Dim pmxUDFPQY2 As String = ""
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération des informations PMX", 5)

                        ' Lists stock rows for the item at the storage location given by emplPMX,
                        ' joined to batch data from pmx_itri. There is no ORDER BY, so rows come
                        ' in the order the database returns them.
                        sSQL = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", ""T0"".""itemcode"", ""T0"".""itemname"" AS ""Description"", " +
                            """T1"".""quantity"" AS ""Quantité"", ""T2"".""Batchnumber"" AS ""N° de Lot n°1"", ""T2"".""InternalBatchnumber"" " +
                            "AS ""N° de Lot n°2"", ""T2"".""BestBeforeDate"", ""T1"".""LogUnitIdentKey"" AS ""LUID"", ""T1"".""SSCC"" AS ""SSCC"" FROM """ &
                            "OITM"" ""T0"" INNER JOIN ""pmx_invt"" ""T1"" ON ""T1"".""itemcode"" = ""T0"".""itemcode"" LEFT JOIN ""pmx_itri"" ""T2"" ON ""T2"".""InternalKey""" +
                            " = ""T1"".""itemtransactionalinfokey"" WHERE ""T0"".""itemcode"" = '" & StrClean(.ItemCode) & "' AND ""T1"".""StorLocCode""" +
                            " = '" & StrClean(oParamsEDI("emplPMX")) & "'"

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Requête = " & sSQL, 6)

                        oRs.DoQuery(sSQL)
                        ' Each stock row adds one batch to the line and one entry to each
                        ' pipe-separated list. The loop stops at the row that covers what is left,
                        ' or when the rows run out.
                        While oRs.EoF = False
                            clD.Lines.BatchNumbers.Add()
                            AddLog(AppName + "->" + sFcName + " : CreateDocument n°" + _EntryB1EDI.ToString + " - " + .ItemCode + " : Ajout de l'emplacement PMX " + oParamsEDI("emplPMX"), 5)

                            ' Separators are added only after the first entry, so a single row
                            ' gives a list with no "|".
                            If Not locationList = "" Then
                                locationList &= "|"
                                pmxUDFPQY2 &= "|"
                            End If
                            locationList += oParamsEDI("emplPMX")

                            statusLot = oRs.Fields.Item("Statut Qualité").Value.ToString
                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout du statut PMX " & statusLot, 5)

                            If Not statusList = "" Then statusList &= "|"
                            statusList &= statusLot

                            batchList = oRs.Fields.Item("N° de Lot n°1").Value.ToString

                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout du lot PMX " & batchList, 5)

                            If Not pmxUDFBatc = "" Then pmxUDFBatc &= "|" 'separe chaque lot dans un champ UDF par lot trouvé
                            pmxUDFBatc &= oRs.Fields.Item("N° de Lot n°1").Value.ToString
                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout du lot SAP " & batchList, 5)

                            clD.Lines.BatchNumbers.BatchNumber = oRs.Fields.Item("N° de Lot n°1").Value.ToString
                            clD.Lines.BatchNumbers.SetProp("BaseLineNumber", GetStr(j))

                            ssscc = oRs.Fields.Item("SSCC").Value.ToString
                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout du SSCC PMX " & ssscc, 5)
                            If Not sStockQty = "" Then pmxUDFStatusList &= "|"
                            pmxUDFStatusList &= ssscc

                            sluid = oRs.Fields.Item("LUID").Value.ToString
                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout du LUID PMX " & sluid, 5)

                            If Not pmxUDFLuid = "" Then pmxUDFLuid &= "|"
                            pmxUDFLuid &= sluid

                            If Not sStockQty = "" Then
                                sStockQty &= "|"
                            End If

                            ' restQty is the quantity available in this stock row, compared below
                            ' with the quantity still needed.
                            restQty = oRs.Fields.Item("Quantité").Value

                            ' A row that does not cover the rest is used in full. For 10 needed
                            ' against rows of 4, 3 and 8, the first two are taken whole (leaving
                            ' 6, then 3), and the third gives only 3, which ends the loop.
                            If (restQty - nRestQty) < 0 Then

                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout de la quantité PMX " & SBOStr(restQty), 5)
                                sStockQty &= SBOStr(restQty)

                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout de la quantité SAP " & SBOStr(restQty), 5)
                                clD.Lines.BatchNumbers.Quantity = CStr(restQty)

                                ' Only full rows reduce nRestQty. The last row ends the loop
                                ' instead.
                                nRestQty -= restQty
                            Else


                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout de la quantité PMX " & SBOStr(nRestQty), 5)
                                sStockQty &= SBOStr(nRestQty)

                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout de la quantité SAP " & SBOStr(nRestQty), 5)
                                clD.Lines.BatchNumbers.Quantity = CStr(nRestQty)

                                ' Leaves any remaining rows unused once the order quantity is
                                ' covered.
                                Exit While
                            End If

                            oRs.MoveNext()
                        End While
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des emplacements PMX", 5)
                        ' The lists built in the loop are written to the line's U_PMX_* fields
                        ' with "|" between entries.
                        clD.Lines.UserFields.SetField("U_PMX_LOCO", locationList)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des status PMX", 5)
                        clD.Lines.UserFields.SetField("U_PMX_QYSC", statusList)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des numéros de lots PMX", 5)
                        clD.Lines.UserFields.SetField("U_PMX_BATC", pmxUDFBatc)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des quantités PMX", 5)
                        clD.Lines.UserFields.SetField("U_PMX_QUAN", sStockQty)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des SSCC PMX", 5)
                        clD.Lines.UserFields.SetField("U_PMX_SSCC", pmxUDFStatusList)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des LUID PMX", 5)
                        clD.Lines.UserFields.SetField("U_PMX_LUID", pmxUDFLuid)


                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Renseignement de PQY2 de PMX avec " & pmxUDFPQY2, 5)
                        clD.Lines.UserFields.SetField("U_PMX_PQY2", pmxUDFPQY2)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Renseignement de BAT2 de PMX avec " & pmxUDFPQY2, 5)
                        clD.Lines.UserFields.SetField("U_PMX_BAT2", pmxUDFPQY2)

                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Renseignement de BBDT de PMX avec " & pmxUDFPQY2, 5)
                        clD.Lines.UserFields.SetField("U_PMX_BBDT", pmxUDFPQY2)
                    Else
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Application des lots SAP", 5)
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)

                        ' Lists the item's batches that still have stock in the warehouse, oldest
                        ' InDate first, so stock is drawn first-in first-out.
                        sSQL = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM ""OBTN"" ""lot"" INNER JOIN ""OBTQ"" ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode""" &
                            " AND ""lot"".""ItemCode"" = '" & StrClean(.ItemCode) &
                            "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" AND ""qLot"".""WhsCode"" = '" & StrClean(oParamsEDI("magasin")) &
                            "' AND ""qLot"".""Quantity"" > 0 ORDER BY ""InDate"""
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Requête = " & sSQL, 6)

                        oRs.DoQuery(sSQL)
                        ' sLot is set again from each row inside the loop. Only the assignments
                        ' made there reach the document.
                        Dim sLot As String = oRs.Fields.Item("DistNumber").Value.ToString
                        'Ajout gestion des quantité et pas forcé prendre le reste du lot
                        While oRs.EoF = False
                            ' Works like the stock-row loop above. Each batch is used up in turn
                            ' until its available quantity covers what is left of the line
                            ' quantity.
                            clD.Lines.BatchNumbers.Add()
                            sLot = oRs.Fields.Item("DistNumber").Value.ToString
                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout du lot " & sLot, 5)
                            clD.Lines.BatchNumbers.BatchNumber = sLot
                            clD.Lines.BatchNumbers.SetProp("BaseLineNumber", GetStr(j))

                            restQty = oRs.Fields.Item("Quantity").Value
                            ' With 10 to deliver and batches of 6 and 7, the first batch gives 6
                            ' (4 left) and the second gives only 4.
                            If restQty - nRestQty < 0 Then 'la quantité restante dans le lot est inférieure à la quantité à sortir
                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout de la quantité " & restQty.ToString, 5)
                                clD.Lines.BatchNumbers.Quantity = restQty
                                nRestQty -= restQty
                            Else
                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Ajout de la quantité " & nRestQty.ToString, 5)
                                clD.Lines.BatchNumbers.Quantity = nRestQty
                                Exit While
                            End If

                            oRs.MoveNext()
                        End While

                    End If
                End If

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Récupération des valeurs pour les ZUs visible", 5)

                ' Line user fields are copied under the same rules as the header ones, using the
                ' field list of oDoc.Lines and the EDI line's own dictionary.
                For x = 0 To oDoc.Lines.UserFields.Fields.Count - 1
                    Dim fieldname As String = oDoc.Lines.UserFields.Fields.Item(x).Name

                    If .UserFields.ContainsKey(fieldname) AndAlso .UserFields(fieldname).ToString <> "" Then
                        Select Case .UserFields(fieldname).GetType

                            Case GetType(Double)
                                clD.Lines.UserFields.SetField(fieldname, Str(.UserFields(fieldname)))

                            Case Else
                                clD.Lines.UserFields.SetField(fieldname, GetStr(.UserFields(fieldname)))

                        End Select
                    End If
                Next
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Fin de Récupération des valeurs pour les ZUs visible", 5)

                'Alimentation de l'adresse de livraison
                '   NOK  UDF EDI ShipTo présente dans le fichier
                '   OK   UDF EDI ShipTo absente du fichier EDI

                'alimente par defaut avec l'adresse de l'entete
                clD.Lines.SetProp("ShipToCode", clD.GetProp("ShipToCode"))

                ' With a left-hand "F", the description is built from the ship-to address text
                ' already copied into TaxExtension. Otherwise it comes from the partner's stored
                ' address unless the right-hand character is "N".
                If Left(oParamsEDI("MethodeAdrLivr"), 1) = "F" Then
                    Dim oAddrFactLin As New clsAddressFormater
                    oAddrFactLin.Rue = clD.TaxExtension.GetProp("StreetS")
                    oAddrFactLin.Batiments = clD.TaxExtension.GetProp("BlockS")
                    oAddrFactLin.Ville = clD.TaxExtension.GetProp("CityS")
                    oAddrFactLin.CP = clD.TaxExtension.GetProp("ZipCodeS")
                    oAddrFactLin.CodeEtatFederal = clD.TaxExtension.GetProp("StateS")
                    oAddrFactLin.CodePays = clD.TaxExtension.GetProp("CountryS") ' Valeurs possible des pays -> voir code OCY_CODE dans la table OCY 
                    clD.Lines.SetProp("ShipToDescription", oAddrFactLin.ToString)
                ElseIf Not Right(oParamsEDI("MethodeAdrLivr"), 1) = "N" Then
                    ' GetAddressDescription is given the partner and the ShipToCode already chosen
                    ' on the header.
                    clD.Lines.SetProp("ShipToDescription", GetAddressDescription(clD.GetProp("CardCode"), clD.GetProp("ShipToCode"), SBO.BoAddressType.bo_ShipTo))
                End If

#Region "Nomenclature de ventes"
                '***************************************************************************************************************************
                'Gestion de la nomenclature de ventes
                '***************************************************************************************************************************

                Dim RefNomenc As String = clD.Lines.GetProp("ItemCode")
                ' Reads the components of the line's item only if it is a sales BOM (TreeType
                ' "S"). Every row also carries the company's TreePricOn and the BOM's HideComp so
                ' the price setup can be checked.
                sSQL = "SELECT (SELECT ""TreePricOn"" FROM ""OADM"") AS ""OADMTreePriceOn"", ""nv"".""HideComp"", " + _
                    """i"".* FROM ""ITT1"" ""i"" INNER JOIN ""OITT"" ""nv"" ON ""nv"".""Code"" = ""i"".""Father"" WHERE ""i"".""Father"" = '" & StrClean(RefNomenc) & "' AND ""nv"".""TreeType"" = 'S'"
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Gestion des ingrédients de nomenclature de ventes : " & vbCrLf & sSQL, 5)

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Création d'une connexion ADODB", 5)
                ' This query uses a separate ADO connection and a DataTable instead of oRs.
                Dim cnn As ADODB.Connection = SBOTools.GetADOcnx()
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Connexion ADODB créée", 5)
                Dim dt As System.Data.DataTable = ADOTools.QueryToDataTable(cnn, sSQL)

                ' An item that is not a sales BOM returns no rows, and the whole component block
                ' is skipped.
                If dt.Rows.Count > 0 Then
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Nomenclature " & dt.Rows.Count.ToString & " articles", 5)

                    ' U_OptEcotaxNomencl set to "Y" means the components' eco-taxes are added
                    ' together onto the father line instead of onto each component.
                    Dim _OptionEcotax As String = GetSelect("SELECT ""U_OptEcotaxNomencl"" FROM ""@IXVINOR_EDI_PARAMBASE""")
                    ' The father's quantity is read back from the line just built. It scales the
                    ' quantity of each component.
                    Dim quantity As Double = xVal(clD.Lines.GetProp("Quantity"))

                    'Envoi du message d'erreur si l'article composant ne respectant pas les conditions de nomenclatures.
                    Dim oFretCode1 As Integer = -1
                    Dim oFretCode2 As Integer = -1
                    Dim oFretCode3 As Integer = -1
                    Dim sumLineFaterAmount1 As Double = 0.0
                    Dim sumLineFaterAmount2 As Double = 0.0
                    Dim sumLineFaterAmount3 As Double = 0.0
                    Dim sumLineFaterVatCode1 As String = ""
                    Dim sumLineFaterVatCode2 As String = ""
                    Dim sumLineFaterVatCode3 As String = ""
                    ' The father's line number is kept before j moves on through the components.
                    ' The combined eco-tax block needs it later.
                    Dim nFatherLine As Integer = j

                    For Each dr As DataRow In dt.Rows
                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " - " & dr("Code").ToString, 5)

                        'Envoi d'une erreur si les conditions des nomenclatures standards ne sont pas respectés
                        If dr("OADMTreePriceOn") = "N" AndAlso dr("HideComp") = "N" Then 'Prix sur la nomenclature, il faut que ce soit l'article principal.
                            ' A BOM whose price is not on the father line and whose components are
                            ' not hidden stops the whole document.
                            Throw New Exception("La nomenclature de ventes """ & RefNomenc & """ n'est pas correctement paramétrée. Veuillez mettre l'application du prix sur l'article supérieur de la nomenclature de ventes (soit par les ""options par document"", soit par la nomenclature)")
                        End If

                        'Article composant
                        clD.Lines.Add()
                        ' Each component becomes its own document line, right after the father,
                        ' with the next SAP line number.
                        j += 1
                        clD.Lines.SetProp("LineNum", GetStr(j))
                        clD.Lines.SetProp("ItemCode", CStr(dr("Code")))
                        ' Component quantity equals the BOM quantity per unit times the father's
                        ' quantity. For example, 2 per kit with 5 kits ordered gives 10.
                        Dim _TempQuantity As Double = (dr("Quantity") * quantity)
                        clD.Lines.SetProp("Quantity", Str(_TempQuantity.ToString))
                        ' TreeType "I" marks the line as a component, and UseBaseUnits sends its
                        ' quantity in the item's base unit.
                        clD.Lines.SetProp("TreeType", "I") 'Détail
                        clD.Lines.SetProp("UseBaseUnits", "Y") 'Quantité en unitée de base

                        'Gestion des ecotaxes dans le cas de nomenclature de ventes
                        Select Case oEcoMgt
                            ' Uniquement UDT
                            Case clsEcotaxe.en_EcotaxeManagement.EcotaxeUDT
                                'Mode DEEE et SORECOP
                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Gestion de l'ecotaxe de nomenclature de ventes : mode UDT", 5)

                                'Modif pour la DEEE
                                If oParamsEDI("DEEECodeFret") > 0 Then
                                    ' In UDT mode each component gets its own DEEE (group 0) and
                                    ' SORECOP (group 1) expense, calculated from the component's
                                    ' code and quantity.
                                    With clD.Lines.Expenses
                                        .Add()
                                        .SetProp("LineNumber", GetStr(j))
                                        .SetProp("GroupCode", GetStr(0))
                                        .ExpenseCode = oParamsEDI("DEEECodeFret")
                                        'Le calcul de l'éco taxe doit se faire sur la ligne mere DEEE en EDI.
                                        .LineTotal = ParamsStdO1.GetDEEEAmountForItm(clD.Lines.GetProp("ItemCode"), _TempQuantity)
                                    End With
                                End If

                                'Modif pour la SORECOP
                                If oParamsEDI("SORECOPCodeFret") > 0 Then

                                    With clD.Lines.Expenses
                                        .Add()
                                        .SetProp("LineNumber", GetStr(j))
                                        .SetProp("GroupCode", GetStr(1))
                                        .ExpenseCode = oParamsEDI("SORECOPCodeFret")
                                        'Le calcul de l'éco taxe doit se faire sur la ligne mere DEEE en EDI.
                                        .LineTotal = ParamsStdO1.GetSORECOPAmountForItm(clD.Lines.GetProp("ItemCode"), _TempQuantity)
                                    End With
                                End If
                            Case clsEcotaxe.en_EcotaxeManagement.EcotaxeUDO
                                'Création des deux modes de gestion d'ecotaxe UDT, UDO (Ajout pour EcoSystem)
                                'Balayer les x ecotaxes et appliquer les frais

                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Gestion de l'ecotaxe de nomenclature de ventes : mode UDO", 5)

                                'Recup ecotaxe si exist, sinon je prends sur la ligne principale qui est forcément calculé!
                                If _OptionEcotax = "Y" Then
                                    ' On rassemble les eco taxes sur la ligne mere
                                    For index As Integer = 0 To 2
                                        ' Additionne la somme des lignes composantes pour la même écotaxe
                                        If index = 0 Then
                                            ' Amounts for each eco-tax number are added up over
                                            ' all components. The first freight code above zero
                                            ' and the first non-empty VAT code found are kept for
                                            ' the father line.
                                            sumLineFaterAmount1 += clsEcotaxe.GetAmount(clD.Lines.GetProp("ItemCode"), index + 1, DStr2Date(clD.GetProp("TaxDate")), CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), _TempQuantity, oDoc.DocObjectCodeEx)

                                            If oFretCode1 <= 0 Then oFretCode1 = clsEcotaxe.GetFretCode(clD.Lines.GetProp("ItemCode"), index + 1, CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), oDoc.DocObjectCodeEx)

                                            If sumLineFaterVatCode1 = "" Then
                                                sumLineFaterVatCode1 = clsEcotaxe.GetVatCode(clD.GetProp("CardCode"), .ItemCode, index + 1, CountryS, CountryB, oDoc.DocObjectCodeEx)
                                            End If
                                        End If

                                        If index = 1 Then
                                            sumLineFaterAmount2 += clsEcotaxe.GetAmount(clD.Lines.GetProp("ItemCode"), index + 1, DStr2Date(clD.GetProp("TaxDate")), CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), _TempQuantity, oDoc.DocObjectCodeEx)

                                            If oFretCode2 <= 0 Then oFretCode2 = clsEcotaxe.GetFretCode(clD.Lines.GetProp("ItemCode"), index + 1, CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), oDoc.DocObjectCodeEx)

                                            If sumLineFaterVatCode2 = "" Then
                                                sumLineFaterVatCode2 = clsEcotaxe.GetVatCode(clD.GetProp("CardCode"), .ItemCode, index + 1, CountryS, CountryB, oDoc.DocObjectCodeEx)
                                            End If
                                        End If

                                        If index = 2 Then
                                            sumLineFaterAmount3 += clsEcotaxe.GetAmount(clD.Lines.GetProp("ItemCode"), index + 1, DStr2Date(clD.GetProp("TaxDate")), CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), _TempQuantity, oDoc.DocObjectCodeEx)

                                            If oFretCode3 <= 0 Then oFretCode3 = clsEcotaxe.GetFretCode(clD.Lines.GetProp("ItemCode"), index + 1, CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), oDoc.DocObjectCodeEx)

                                            If sumLineFaterVatCode3 = "" Then
                                                sumLineFaterVatCode3 = clsEcotaxe.GetVatCode(clD.GetProp("CardCode"), .ItemCode, index + 1, CountryS, CountryB, oDoc.DocObjectCodeEx)
                                            End If
                                        End If
                                    Next

                                    ' Les eco taxes renseignés pour chaque article fils (composants kit) ne sont pas pris en compte!
                                Else

                                    ' With the option off, each component gets its own expense for
                                    ' each eco-tax number that has a freight code above zero.
                                    For index As Integer = 0 To 2
                                        AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " - " & dr("Code").ToString & " : GetFretCode " & index.ToString, 5)
                                        Dim _fretcode As Integer = clsEcotaxe.GetFretCode(clD.Lines.GetProp("ItemCode"), index + 1, CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), oDoc.DocObjectCodeEx)
                                        Dim _amount As Double = 0
                                        Dim _LineVatCode As String = String.Empty
                                        If _fretcode > 0 Then
                                            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " - " & dr("Code").ToString & " : fretCode " & _fretcode.ToString, 5)
                                            With clD.Lines.Expenses
                                                .Add()
                                                .SetProp("LineNumber", GetStr(j))
                                                ' GroupCode is passed here as the Integer loop
                                                ' index. The other eco-tax blocks convert it to a
                                                ' string first.
                                                .SetProp("GroupCode", index)
                                                .ExpenseCode = _fretcode
                                                _amount = clsEcotaxe.GetAmount(clD.Lines.GetProp("ItemCode"), index + 1, DStr2Date(clD.GetProp("TaxDate")), CountryS, CountryB, clsEcotaxe.CardCodeIsExclude(clD.GetProp("CardCode")), _TempQuantity, oDoc.DocObjectCodeEx)
                                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oLine.ItemCode & " - " & dr("Code").ToString & " : LineTotal " & _amount.ToString, 5)
                                                .LineTotal = _amount
                                                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & oLine.ItemCode & " : GetVatCode", 5)
                                                _LineVatCode = clsEcotaxe.GetVatCode(clD.GetProp("CardCode"), clD.Lines.GetProp("ItemCode"), index + 1, CountryS, CountryB, oDoc.DocObjectCodeEx)
                                                .SetProp("VatGroup", _LineVatCode)
                                            End With
                                        End If
                                    Next
                                End If
                        End Select

                    Next

                    'Rajout de l'ecotaxe sur la ligne principale
                    If _OptionEcotax = "Y" Then
                        ' The current line is moved back to the father so the combined eco-taxes
                        ' attach to it and not to the last component added.
                        clD.Lines.SetCurrentLine(nFatherLine)

                        With clD.Lines.Expenses
                            ' A slot gets nothing unless its fret code is above zero: -1 when no component
                            ' went through the UDO branch (UDT mode), 0 when none has that eco-tax.
                            If oFretCode1 > 0 Then
                                ' Each expense added here carries the total over all components
                                ' for its eco-tax number.
                                .Add()
                                .SetProp("LineNumber", GetStr(nFatherLine))
                                .SetProp("GroupCode", CStr(0))
                                .ExpenseCode = oFretCode1
                                .LineTotal = sumLineFaterAmount1
                                .SetProp("VatGroup", sumLineFaterVatCode1)
                            End If

                            If oFretCode2 > 0 Then
                                .Add()
                                .SetProp("LineNumber", GetStr(nFatherLine))
                                .SetProp("GroupCode", CStr(1))
                                .ExpenseCode = oFretCode2
                                .LineTotal = sumLineFaterAmount2
                                .SetProp("VatGroup", sumLineFaterVatCode2)
                            End If

                            If oFretCode3 > 0 Then
                                .Add()
                                .SetProp("LineNumber", GetStr(nFatherLine))
                                .SetProp("GroupCode", CStr(2))
                                .ExpenseCode = oFretCode3
                                .LineTotal = sumLineFaterAmount3
                                .SetProp("VatGroup", sumLineFaterVatCode3)
                            End If
                        End With
                    End If
                End If

                ' j is raised once more after this log line, so the next EDI line follows the last
                ' component.
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " - " & .ItemCode & " : Fin Gestion des nomenclature de ventes", 5)
                '                 Fin gestion des nomenclatures de ventes
                '***************************************************************************************************************************
#End Region
                'On incrémente le compteur
                j += 1
            End With
        Next
        'Gestion des frais
        'REMISE EN PIED A NE PAS PRENDRE EN COMPTE!! (DANS LE CAS D'ITD+1 en EDI)

        'traitement des requêtes
        If ShippingCosts = 0 OrElse oParamsEDI("FretSAPForShippingCosts") = "" Then
            ' The freight query stored in the parameters is used when the file gives no shipping
            ' cost, or when no freight code is set for it.
            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération de la requête de port du paramétrage BaseEDI", 5)

            ' Only a non-empty U_ReqPort counts. The CAST lets the text field be compared on both
            ' database types.
            sSQL = "SELECT ""U_ReqPort"" FROM ""@IXVINOR_EDI_PARAMBASE"" WHERE COALESCE(CAST(""U_ReqPort"" AS NVARCHAR(4000)), '') <> ''"

            AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, 5)
            oRs.DoQuery(sSQL)

            ' Without a stored query, the document gets no freight at all.
            If Not oRs.EoF Then

                ' ocommand holds the EDI header row. getRFToReq receives it, together with the
                ' stored query text, to build the freight query.
                Dim ocommand As SBO.Recordset = ocomp.GetBusinessObject(BoObjectTypes.BoRecordset)

                Try
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du document EDI", 5)
                    ' Loads the import header row for this EDI entry. The ".." is adjusted for
                    ' HANA in the same way as the line UPDATEs.
                    sSQL = "SELECT * FROM """ + oParamsEDI("ImportDB_Name") + """.." + """Import_Entete"" ""ie"" WHERE ""EntryB1EDI"" = " + _EntryB1EDI.ToString
                    ' Same rewrite of "db".."table" into "schema"."table" as in the line UPDATE
                    ' statements.
                    If ocomp.DbServerType = BoDataServerTypes.dst_HANADB Then sSQL = sSQL.Replace("..", ".")
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, 6)
                    ocommand.DoQuery(sSQL)

                Catch ex As Exception
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbCrLf & ex.Message, eTraceType.Erreur)
                    Throw New ExceptionSysteme("Erreur lors de l'exécution de la pré-requête pour la requête du port!" & vbCrLf & ex.Message)
                End Try

                'le résultat de la requête est une requête, il faut l'exec
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Création de la requête en modification les alias", 5)
                ' U_ReqPort must be read from oRs before the next DoQuery reuses oRs for the
                ' freight result.
                sSQL = getRFToReq(oRs.Fields.Item("U_ReqPort").Value.ToString, ocommand, True, "Port", ocomp)

                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sSQL, 6)
                oRs.DoQuery(sSQL)

                ' The freight query must return the freight code in column 0 and the amount in
                ' column 1. Each row becomes one header expense.
                While oRs.EoF = False
                    AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Application sur le fret " & oRs.Fields.Item(0).Value.ToString & " (Requête) avec le montant " & oRs.Fields.Item(1).Value.ToString, 5)

                    clD.Expenses.Add()
                    clD.Expenses.ExpenseCode = oRs.Fields.Item(0).Value
                    clD.Expenses.LineTotal = oRs.Fields.Item(1).Value

                    oRs.MoveNext()
                End While
            Else
                AddLog(AppName & "->" & sFcName & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Pas de requête de port", 5)
            End If
        Else
            AddLog(AppName + "->" + sFcName + " : CreateDocument n°" + _EntryB1EDI.ToString + " : Application sur le fret " + oParamsEDI("FretSAPForShippingCosts") + " (ShippingCosts) avec le montant " + ShippingCosts.ToString, 5)

            ' With a shipping cost in the file and FretSAPForShippingCosts set, one header expense
            ' with that freight code and amount is added, and no query is run.
            clD.Expenses.Add()
            clD.Expenses.ExpenseCode = oParamsEDI("FretSAPForShippingCosts")
            clD.Expenses.LineTotal = ShippingCosts
        End If

        ' The caller gets the filled clsDocument. The UPDATE statements for the line numbers are
        ' left in sReqUptLineNum.
        Return clD
    End Function
#End Region

End Class
