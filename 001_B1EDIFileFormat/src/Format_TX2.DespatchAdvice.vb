' Builds a despatch advice message for one delivery document and returns it as upper-cased text,
' or throws an exception with a French message when mandatory data is missing. GenereDESADV first
' reads the company record, the delivery header, its addresses, the partner and the buyer contact
' over one ADO connection, then loads pallet, parcel and line rows from three table functions. It
' writes fixed-layout segment lines into one StringBuilder: interchange and document headers,
' dates, order references, parties and contact, then a packaging hierarchy of CPS groups, each
' followed by its item lines through DESADVCreateLIN. Packaging takes one of three paths:
' pallet-grouped or parcel-grouped assemblies when DESADVTX2BOM_Ignore_Ingredient is set and
' assembly rows exist, otherwise plain pallets, parcels and loose lines. The counters numCPS and
' lineNum are shared by every path.
Partial Public Class Format_TX2
    Inherits clsFileFormatType


#Region "DESADV"


#Region "DESADV callback"

    ''' <summary>
    ''' Takes the delivery DocEntry as text and either returns the whole message or throws; it never
    ''' returns a partial or empty string. Every query uses cnADO, obtained once here. All mandatory
    ''' lookups run before the first segment is written.
    ''' </summary>
    Function GenereDESADV(pDocEntry As String) As String

        ' funcBuffer collects the segments in write order; AppendLine closes each segment, so one
        ' segment is one text line.
        Dim funcBuffer As New System.Text.StringBuilder("")
        Dim cnADO As ADODB.Connection = Nothing
        cnADO = IXVINOR_SBOClass.SBOTools.GetADOcnx()
        Dim oTable As System.Data.DataTable
        Dim oCurrRow As System.Data.DataRow

        'DocEntry numérique pour les requêtes SQL
        Dim docEntryNumber As Integer = 0
        ' TryParse leaves docEntryNumber at 0 when pDocEntry is not an integer. The SQL below only
        ' receives this integer's rendering, never the raw parameter, while error messages still
        ' quote pDocEntry as given.
        Integer.TryParse(pDocEntry, docEntryNumber)
        Dim sqlDocEntry As String = docEntryNumber.ToString

        'Récupération du filecode (FreeZoneNo)

        Dim filecode As String = ""
        ' The first OADM row supplies filecode. It is used later in the interchange reference and
        ' as the supplier's RFF value.
        oTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, _
                                                        "SELECT ""FreeZoneNo"" " _
                                                        & "FROM OADM", _
                                                        "OADM")
        ' An empty OADM result stops generation before any segment is built.
        If oTable.Rows.Count = 0 Then
            Throw New Exception("Aucune information dans la table OADM")
        Else
            oCurrRow = oTable.Rows(0)
            filecode = oCurrRow("FreeZoneNo").ToString()
        End If

        'récupération des informations de l'entete (BL DESADV)
        Dim strQuery As String = "SELECT top 1 l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""CntctCode"", l.""CardName"", l.""DocDueDate"", l.""U_SYMETIX_EDI_EmtCode"", c.""DocDate"" " _
                                    & "FROM ODLN l "
        ' The header joins delivery lines to orders through BaseRef = DocNum, so DocDate comes
        ' from an order the lines were drawn from. TOP 1 keeps a single row even when the lines
        ' reference several orders, and no ORDER BY fixes which order supplies it.
        strQuery += "INNER JOIN DLN1 ll ON ll.""DocEntry""=l.""DocEntry"""
        strQuery += "INNER JOIN ORDR c ON c.""DocNum""=ll.""BaseRef"""
        ' Only the integer form of the DocEntry is concatenated into the statement.
        strQuery += "WHERE l.""DocEntry"" = " & sqlDocEntry
        Dim DelieveryTable As System.Data.DataTable
        DelieveryTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, strQuery, "ODLN")

        ' Because of TOP 1 the count is 0 or 1, so this rejects a DocEntry with no delivery, no
        ' line, or no matching order.
        If DelieveryTable.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le BL SAP avec le DocEntry = " & pDocEntry)
        End If

        'Récupération du nombre de commandes lié au BL
        strQuery = "SELECT DISTINCT lbl.""BaseAtCard"" " _
            & "FROM DLN1 lbl " _
            & "INNER JOIN RDR1 lc ON lbl.""BaseEntry""= lc.""DocEntry"" AND lbl.""BaseLine""=lc.""LineNum"" AND lbl.""BaseType""=lc.""ObjType"" " _
            & "WHERE lbl.""DocEntry"" = " & sqlDocEntry
        ' Holds the distinct BaseAtCard values of delivery lines linked to order lines by entry,
        ' line number and object type. Its row count decides whether order references are written.
        ' Example: lines from two orders with different BaseAtCard give 2 rows, so numBL stays ""
        ' and the RFF/DTM02 block is skipped.
        Dim COFromDLN1 As System.Data.DataTable
        COFromDLN1 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, strQuery, "NbCommandesODLN")

        Dim cardCode = ""
        Dim docNum = ""
        Dim contactCodeSap = ""
        Dim cardName = ""
        Dim docDueDatesap As Date
        Dim nadSU = ""
        Dim numBL = ""
        Dim dateCommande As Date

        With DelieveryTable.Rows(0)
            cardCode = .Item("CardCode").ToString
            ' numBL is filled only for a single-order delivery; otherwise it stays "".
            If COFromDLN1.Rows.Count = 1 Then
                numBL = .Item("NumAtCard").ToString
            End If
            docNum = .Item("DocNum").ToString
            contactCodeSap = .Item("CntctCode").ToString
            cardName = .Item("CardName").ToString
            ' CDate converts the database values directly, so a null DocDueDate or DocDate fails
            ' here, before any output.
            docDueDatesap = CDate(.Item("DocDueDate"))
            nadSU = .Item("U_SYMETIX_EDI_EmtCode").ToString
            dateCommande = CDate(.Item("DocDate"))
            ' The emitter code is mandatory because it becomes the sender identifier of the UNB
            ' line.
            If nadSU = "" Then
                Throw New Exception("Le BL SAP n'a pas de code émeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
            End If
        End With


        ''-------DELIVERY---------
        'Récupération des adresses
        oTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, _
            "SELECT * FROM DLN12 WHERE ""DocEntry"" = " & sqlDocEntry, _
            "DLN12")

        ' The address table must hold exactly one row for the delivery; zero rows and several rows
        ' both abort.
        If oTable.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim adr1 As String = ""
        Dim blocS As String = ""
        Dim adr2 As String = ""
        Dim zipCodeS As String = ""
        Dim countryS As String = ""
        Dim adr1B As String = ""
        Dim blocB As String = ""
        Dim adr2B As String = ""
        Dim zipCodeB As String = ""
        Dim countryB As String = ""


        ' The S columns feed the DP party and the B columns feed the optional IV party.
        With oTable.Rows(0)
            adr1 = .Item("StreetS").ToString
            blocS = .Item("BlockS").ToString
            adr2 = .Item("CityS").ToString
            zipCodeS = .Item("ZipCodeS").ToString
            countryS = .Item("CountryS").ToString
            adr1B = .Item("StreetB").ToString
            blocB = .Item("BlockB").ToString
            adr2B = .Item("CityB").ToString
            zipCodeB = .Item("ZipCodeB").ToString
            countryB = .Item("CountryB").ToString

        End With

        ''''' adresse DP
        oTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, _
            "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE " _
            & "a.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(cardCode, False) & "'", _
            "OCRD")

        ' Exactly one partner row is expected. The LEFT JOIN keeps that row when the partner has
        ' no father card; then FatherCardName and FatherAddID are DBNull, and ToString turns them
        ' into "".
        If oTable.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim DPAddID As String = ""
        Dim codeDP As String = ""
        Dim codeEU As String = ""

        With oTable.Rows(0)
            DPAddID = .Item("AddID").ToString
            ' An empty codeDP, meaning no father card, suppresses the whole IV party block later.
            codeDP = .Item("FatherCardName").ToString
            codeEU = .Item("FatherAddID").ToString
        End With

        ''''' Contact Acheteur
        oTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, _
            "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(cardCode, False) & "' AND ""CntctCode"" = " & contactCodeSap, _
            "OCPR")

        ' The contact must exist for this card code with the delivery's CntctCode. That value is
        ' placed in the SQL without quotes, so it has to hold a number.
        If oTable.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim contactName As String = ""

        With oTable.Rows(0)
            contactName = .Item("Name").ToString
        End With


        'GÉNÉRATION DU DESADV

        Dim oTable2 As System.Data.DataTable
        Dim oTable3 As System.Data.DataTable

        'Récupération des Palettes
        oTable3 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, _
            "SELECT * FROM ""SYMETIX_fn_EDI_TX2_ODLNPalettes""(" & sqlDocEntry & ")", _
            "ODLNPal")

        ' PalList keeps each pallet SSCC once, in first-seen order. It serves as the membership
        ' set when pallets are grouped in ingredient mode.
        Dim PalList As New List(Of String)

        For Each oCurrRow In oTable3.Rows
            ' Two pallet rows carrying the same SSCC add a single entry.
            If Not PalList.Contains(oCurrRow("SSCCPal").ToString) Then
                PalList.Add(oCurrRow("SSCCPal").ToString)
            End If
        Next

        'récupération des Colis

        oTable2 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(cnADO, _
            "SELECT * FROM ""SYMETIX_fn_EDI_TX2_ODLNColis""(" & sqlDocEntry & ")", _
            "ODLNCol")

        ' ColList plays the same role for parcel SSCCs in the parcel grouping.
        Dim ColList As New List(Of String)

        For Each oCurrRow In oTable2.Rows
            If Not ColList.Contains(oCurrRow("SSCCCol").ToString) Then
                ColList.Add(oCurrRow("SSCCCol").ToString)
            End If
        Next

        'récupération des articles de l'entree du BL
        strQuery = "SELECT DISTINCT * " _
                   & "FROM ""SYMETIX_fn_EDI_TX2_DESADVDLN1""(" & sqlDocEntry & ") " _
                   & "ORDER BY ""VisOrder"""
        ' The 1800 argument is passed to the timeout variant of the query helper. DISTINCT removes
        ' identical rows. The VisOrder sort is what the later "VisOrder > artSubOrder" scans and
        ' ingredient ranges rely on.
        oTable = IXVINOR_ClassLib.ADOTools.QueryToDataTableTimeout(strQuery, cnADO, 1800, "DLN1")

        ' A delivery without line rows aborts. Every output path lies in the Else branch.
        If oTable.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        Else
            Dim typeMsg As String
            Dim referenceMsg As String
            Dim identifiantEmetteur As String

            ' Example: filecode "ABC" gives referenceMsg "0002ABCGI".
            referenceMsg = "0002" & filecode & "GI" 'ref message

            ''--- debut des generation de la trame ------
            ''UNB
            funcBuffer.Append("UNB01")
            ' The interchange line holds the reference in 35 characters, two blank slots of 4 and
            ' 14, the sender identifier in 35 characters, two more blank slots and one trailing
            ' blank.
            funcBuffer.Append(StrToXCar(referenceMsg, 35, " ", True))
            funcBuffer.Append(Space(4))
            funcBuffer.Append(Space(14))
            ' The sender identifier is the emitter code checked at the header step.
            identifiantEmetteur = nadSU
            funcBuffer.Append(StrToXCar(identifiantEmetteur, 35, " ", True))
            funcBuffer.Append(Space(4))
            funcBuffer.Append(Space(14))
            funcBuffer.AppendLine(Space(1))

            ''BGM
            funcBuffer.Append("BGM01")
            ' After the fixed codes "351" and "9  ", the delivery's DocNum is the document number,
            ' followed by typeMsg "9" in a 3-character field.
            funcBuffer.Append("351")
            funcBuffer.Append("9  ")
            funcBuffer.Append(StrToXCar(docNum, 35, " ", True))
            typeMsg = "9"
            funcBuffer.AppendLine(StrToXCar(typeMsg, 3, " ", True))

            ''DTM1
            funcBuffer.Append("DTM01")
            funcBuffer.Append("137")
            ' The first date is the generation date from the local clock at call time. It is
            ' formatted yyyyMMdd in a 12-wide field and followed by the format code "102".
            funcBuffer.Append(StrToXCar(Now().ToString("yyyyMMdd"), 12, " ", True))
            funcBuffer.AppendLine("102")

            ''DTM2
            funcBuffer.Append("DTM01")
            funcBuffer.Append("64 ")
            ' The second date carries the delivery's DocDueDate in the same layout under "64 ".
            funcBuffer.Append(StrToXCar(docDueDatesap.ToString("yyyyMMdd"), 12, " ", True))
            funcBuffer.AppendLine("102")

            ''RFF et DTM2
            If COFromDLN1.Rows.Count = 1 Then
                'RFF
                If numBL <> "" Then
                    ' In the single-order case, RFF ON is skipped when NumAtCard is empty, but
                    ' DTM02 is still written.
                    funcBuffer.Append("RFF01")
                    funcBuffer.Append("ON ")
                    funcBuffer.AppendLine(StrToXCar(numBL, 35, " ", True))
                End If

                'DTM
                funcBuffer.Append("DTM02")
                ' dateCommande is the joined order's DocDate, not a delivery date.
                funcBuffer.Append("171")
                funcBuffer.Append(StrToXCar(dateCommande.ToString("yyyyMMdd"), 12, " ", True))
                funcBuffer.AppendLine("102")

            End If


            ''NAD1 acheteur

            funcBuffer.Append("NAD01")
            ' The DP party leaves its identifier blank. It places the customer name, shipping
            ' street, city, a blank 9-character slot, zip code and country in fields of 70, 70,
            ' 35, 9, 9 and 3. Its RFF API line carries the partner's AddID.
            funcBuffer.Append("DP ")
            funcBuffer.Append(StrToXCar("", 35, " ", True))
            funcBuffer.Append(Space(3))
            funcBuffer.Append(StrToXCar(cardName, 70, " ", True))
            funcBuffer.Append(StrToXCar(adr1, 70, " ", True))
            funcBuffer.Append(StrToXCar(adr2, 35, " ", True))
            funcBuffer.Append(StrToXCar("", 9, " ", True))
            funcBuffer.Append(StrToXCar(zipCodeS, 9, " ", True))
            funcBuffer.AppendLine(StrToXCar(countryS, 3, " ", True))

            funcBuffer.Append("RFF02")
            funcBuffer.Append("API")
            funcBuffer.AppendLine(StrToXCar(DPAddID, 35, " ", True))

            ''NAD2 fournisseur

            funcBuffer.Append("NAD01")
            ' The SU and BY parties have every field blank. Only their RFF API lines carry data:
            ' filecode for SU, and for BY the partner AddID, the same value as DP.
            funcBuffer.Append("SU ")
            funcBuffer.Append(StrToXCar("", 35, " ", True))
            funcBuffer.Append(Space(3))
            funcBuffer.Append(StrToXCar("", 70, " ", True))
            funcBuffer.Append(StrToXCar("", 70, " ", True))
            funcBuffer.Append(StrToXCar("", 35, " ", True))
            funcBuffer.Append(StrToXCar("", 9, " ", True))
            funcBuffer.Append(StrToXCar("", 9, " ", True))
            funcBuffer.AppendLine(StrToXCar("", 3, " ", True))

            funcBuffer.Append("RFF02")
            funcBuffer.Append("API")
            funcBuffer.AppendLine(StrToXCar(filecode, 35, " ", True))

            'NAD3 distributeur
            funcBuffer.Append("NAD01")
            funcBuffer.Append("BY ")
            funcBuffer.Append(StrToXCar("", 35, " ", True))
            funcBuffer.Append(Space(3))
            funcBuffer.Append(StrToXCar("", 70, " ", True))
            funcBuffer.Append(StrToXCar("", 70, " ", True))
            funcBuffer.Append(StrToXCar("", 35, " ", True))
            funcBuffer.Append(StrToXCar("", 9, " ", True))
            funcBuffer.Append(StrToXCar("", 9, " ", True))
            funcBuffer.AppendLine(StrToXCar("", 3, " ", True))
            funcBuffer.Append("RFF02")
            funcBuffer.Append("API")
            funcBuffer.AppendLine(StrToXCar(DPAddID, 35, " ", True))

            'CTA
            funcBuffer.Append("CTA01")
            ' The contact line uses "IC " with a blank 17-character slot, followed by the Name
            ' read from OCPR.
            funcBuffer.Append("IC ")
            funcBuffer.Append(StrToXCar("", 17, " ", True))
            funcBuffer.AppendLine(StrToXCar(contactName, 35, " ", True))

            'IV
            If codeDP <> "" Then
                ' The IV party exists only when the partner has a father card. It holds the
                ' father's name, the billing address columns, and an RFF API line with the
                ' father's AddID.
                funcBuffer.Append("NAD01")
                funcBuffer.Append("IV ")
                funcBuffer.Append(StrToXCar("", 35, " ", True))
                funcBuffer.Append(Space(3))
                funcBuffer.Append(StrToXCar(codeDP, 70, " ", True))
                funcBuffer.Append(StrToXCar(adr1B, 70, " ", True))
                funcBuffer.Append(StrToXCar(adr2B, 35, " ", True))
                funcBuffer.Append(StrToXCar("", 9, " ", True))
                funcBuffer.Append(StrToXCar(zipCodeB, 9, " ", True))
                funcBuffer.AppendLine(StrToXCar(countryB, 3, " ", True))

                funcBuffer.Append("RFF02")
                funcBuffer.Append("API")
                funcBuffer.AppendLine(StrToXCar(codeEU, 35, " ", True))
            End If

            ''LIN + BARRE GTIN + REFERENCE FABRICANT
            'lignes regroupée par article

            'récupération des lignes du document DESADV, classée par VisOrder
            Dim lineNum As Integer = 1
            ' numCPS numbers the CPS groups across every path below, and lineNum is handed to
            ' DESADVCreateLIN for each item line. CPS 1 is the shipment-level group.
            Dim numCPS As Integer = 1

            '----génération des CPS-----

            ' On compte le nombre de palettes, puis le nombre de colis directement lié à la DN1 qui sont sur des palettes, puis ceux directement lié à la DN1 qui n'ont pas de palette (ils auront un numéro de colis)
            Dim pNumPal As Integer = 0
            ' pNumColSansPal counts parcels that are not on a pallet; pNumArtSansPal counts line
            ' rows with neither a pallet nor a parcel.
            Dim pNumColSansPal As Integer = 0
            Dim pNumArtSansPal As Integer = 0

            Dim oTableSscc As System.Data.DataView
            Dim oTableN1 As System.Data.DataView

            ' This is the row count of the pallet table, not of PalList. A pallet SSCC returned
            ' twice is therefore counted twice in the PAC quantity.
            pNumPal = oTable3.Rows.Count

            ' IS NULL matches DBNull only; a parcel whose SSCCPal is an empty string is not
            ' counted here.
            oTableSscc = New DataView(oTable2, "[SSCCPal] IS NULL", "", DataViewRowState.CurrentRows)
            pNumColSansPal = oTableSscc.Count

            ' Lines packed neither on a pallet nor in a parcel. Outside the assembly path they are
            ' written under the shipment-level CPS 1.
            oTableN1 = New DataView(oTable, "[SSCCPal] IS NULL AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
            pNumArtSansPal = oTableN1.Count

            ' When all three counts are 0, nothing below is written, the Return is never reached,
            ' and control falls to the final exception.
            If pNumPal > 0 OrElse pNumColSansPal > 0 OrElse pNumArtSansPal > 0 Then

                ' CPS 1 leaves its parent field blank; every later CPS names a parent.
                funcBuffer.Append("CPS01")
                funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                funcBuffer.AppendLine(StrToXCar("", 12, " ", True))

                If pNumPal > 0 Then
                    funcBuffer.Append("PAC01")
                    ' Quantities are passed with "0" as pad character and False as the last
                    ' argument, unlike the text fields. Pallets are typed "201" and parcels "PK",
                    ' both followed by "91 ".
                    funcBuffer.Append(StrToXCar(pNumPal.ToString, 8, "0", False))
                    funcBuffer.Append(StrToXCar("201", 17, " ", True))
                    funcBuffer.Append("91 ")
                    funcBuffer.AppendLine(StrToXCar("", 35, " ", True))
                End If

                If pNumColSansPal > 0 Then
                    funcBuffer.Append("PAC01")
                    funcBuffer.Append(StrToXCar(pNumColSansPal.ToString, 8, "0", False))
                    funcBuffer.Append(StrToXCar("PK", 17, " ", True))
                    funcBuffer.Append("91 ")
                    funcBuffer.AppendLine(StrToXCar("", 35, " ", True))
                End If

                ' numCPS becomes 2, so the first pallet or parcel group below is CPS 2.
                numCPS += 1

                ''Debut Generation DESADV niveau palette
                'Determination du nombre de composant E 
                'Ignorer les ingrédients
                Dim oTableDLN1BOM As System.Data.DataView
                Dim isTreeTypeBOM As Boolean = False
                ' Ingredient mode needs at least one assembly ('S') row. Without one, the plain
                ' path in the Else branch runs even when the flag is set.
                oTableDLN1BOM = New DataView(oTable, "[TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                If oTableDLN1BOM.Count > 0 Then
                    isTreeTypeBOM = True
                End If

                ' In ingredient mode, component ('I') rows are attached to their assembly, and
                ' pallets or parcels are grouped assembly by assembly.
                If DESADVTX2BOM_Ignore_Ingredient AndAlso isTreeTypeBOM Then
                    'Mise à jour du VisOrderFather
                    For Each oCurrRow In oTable.Rows
                        ' A component row is tied to the first assembly whose range covers it:
                        ' VisOrder above the assembly's and at most the assembly's VisOrder plus
                        ' NbIngredient. Example: an assembly at VisOrder 4 with NbIngredient 3
                        ' claims rows 5, 6 and 7, while row 8 stays unattached.
                        If oCurrRow("TreeType") = "I" Then
                            For Each oCurrRowB As DataRow In oTableDLN1BOM.ToTable.Rows
                                'Racourcis si on veut vraiment ingnorer les ingrédients 
                                If oCurrRow("VisOrder") <= oCurrRowB("VisOrder") + oCurrRowB("NbIngredient") AndAlso _
                                     oCurrRow("VisOrder") > oCurrRowB("VisOrder") Then
                                    ' The values are written into oTable itself, because oCurrRow
                                    ' comes from oTable.Rows; the ToTable copy is only read. All
                                    ' later matching between an assembly and its components
                                    ' compares ItemCode with Father and VisOrder with
                                    ' VisOrderFather.
                                    oCurrRow("Father") = oCurrRowB("ItemCode")
                                    oCurrRow("VisOrderFather") = oCurrRowB("VisOrder")
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                    'Si gestion palette
                    If oTable3.Rows.Count > 0 Then
                        Dim oPalListUsedAsPal As New List(Of String)
                        Dim oTableDLN1FatherWithoutCol As DataView
                        Dim artCode As String
                        Dim artOrder As Integer

                        ''determine Liste des palettes utilise pour les palettes
                        oTableDLN1FatherWithoutCol = New DataView(oTable, "[TreeType] = 'I' AND [SSCCPal] IS NOT NULL AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
                        For Each oCurrRow In oTable.Rows
                            oPalListUsedAsPal.Clear()
                            If oCurrRow("TreeType") = "S" Then
                                For Each oCurrRowB As DataRow In oTableDLN1FatherWithoutCol.ToTable.Rows
                                    If oCurrRow("ItemCode") = oCurrRowB("Father") AndAlso oCurrRow("VisOrder") = oCurrRowB("VisOrderFather") Then
                                        If Not oPalListUsedAsPal.Contains(oCurrRowB("SSCCPal").ToString) Then
                                            oPalListUsedAsPal.Add(oCurrRowB("SSCCPal").ToString)
                                        End If
                                    End If
                                Next
                            End If

                            ' oPalListUsedAsPal is emptied at every row and filled at an assembly
                            ' ('S') row only: when the unparcelled components of that assembly lie
                            ' on exactly one pallet, the assembly takes it. Other rows keep their
                            ' own.
                            If oPalListUsedAsPal.Count = 1 Then
                                ' The pallet is written into the assembly's row in oTable, so
                                ' every later view and filter sees the assembly on that pallet.
                                oCurrRow("SSCCPal") = oPalListUsedAsPal(0).ToString
                                artCode = CStr(oCurrRow("ItemCode"))
                                artOrder = CInt(oCurrRow("VisOrder"))

                                ''determine Liste des palettes utilise pour les palettes
                                If oCurrRow("TreeType") = "I" And artCode = oCurrRow("Father") And artOrder = oCurrRow("VisOrderFather") Then
                                    oCurrRow.Delete()
                                End If
                            End If
                        Next

                        'D'abord traiter les sous colis et articles des ensembles
                        Dim oTableDLN1C As System.Data.DataView
                        ' The view stays live on oTable. Each ToTable call below takes a fresh
                        ' snapshot that includes the Father, VisOrderFather and SSCCPal values set
                        ' above.
                        oTableDLN1C = New DataView(oTable, "[TreeType] = 'I'", "", DataViewRowState.CurrentRows)

                        ' Each LotSSCC gathers the pallets of one assembly plus any assemblies
                        ' merged into it. nSSCCOrder numbers the lots from 1 in creation order.
                        Dim oColUsedForPal As LotSSCC
                        Dim oLotSSCCListUsedForPal As List(Of LotSSCC)
                        oLotSSCCListUsedForPal = New List(Of LotSSCC)()

                        Dim nSSCCOrder As Integer
                        nSSCCOrder = 1
                        Dim artSubOrder As Integer = -1
                        Dim newSSCCOrderRecorded As Boolean
                        Dim addColMulti As Boolean = False

                        '1 faire la liste des colis
                        For Each oCurrRow In oTable.Rows
                            ' Rows are in VisOrder order, so each assembly not yet merged
                            ' (MultiSSCC "N") opens a new lot. artSubOrder keeps the VisOrder of
                            ' the opening assembly, and only later assemblies can be merged into
                            ' that lot.
                            If oCurrRow("TreeType") = "S" And oCurrRow("VisOrder") > artSubOrder And oCurrRow("MultiSSCC") = "N" Then

                                artSubOrder = oCurrRow("VisOrder")
                                artCode = oCurrRow("ItemCode").ToString
                                artSubOrder = oCurrRow("VisOrder")

                                oColUsedForPal = New LotSSCC(nSSCCOrder)

                                'si cela est le premier ssl-l-CPS
                                If String.IsNullOrEmpty(oCurrRow("SSCCPal").ToString) Then
                                    For Each oCurrRowC As DataRow In oTableDLN1C.ToTable.Rows
                                        If (artCode = oCurrRowC("Father") AndAlso oCurrRow("VisOrder") = oCurrRowC("VisOrderFather")) And PalList.Contains(oCurrRowC("SSCCPal").ToString) AndAlso Not String.IsNullOrEmpty(oCurrRowC("SSCCPal").ToString) Then
                                            oColUsedForPal.Add(oCurrRowC("SSCCPal").ToString)
                                        End If
                                    Next
                                End If

                                newSSCCOrderRecorded = True
                                ' This loop repeats until a full pass merges nothing. Any later
                                ' unmerged assembly with a component on a pallet already in the
                                ' lot is marked "Y", and all its components' pallets join the lot.
                                ' Example: A on P1, B on P1 and P2, C on P2: B joins through P1
                                ' and brings P2, then C joins through P2, and the next pass stops.
                                While newSSCCOrderRecorded
                                    newSSCCOrderRecorded = False
                                    For Each oCurrRowB As DataRow In oTable.Rows
                                        If oCurrRowB("TreeType") = "S" And oCurrRowB("VisOrder") > artSubOrder And oCurrRowB("MultiSSCC") = "N" Then
                                            For Each oCurrRowC As DataRow In oTableDLN1C.ToTable.Rows
                                                If oCurrRowB("ItemCode") = oCurrRowC("Father") AndAlso oCurrRowB("VisOrder") = oCurrRowC("VisOrderFather") AndAlso oColUsedForPal.Liste.Contains(oCurrRowC("SSCCPal").ToString) Then
                                                    addColMulti = True
                                                    ' Marking the row "Y" in oTable stops a merged
                                                    ' assembly from opening its own lot in the outer
                                                    ' loop and from being merged again.
                                                    oCurrRowB("MultiSSCC") = "Y"
                                                    newSSCCOrderRecorded = True
                                                    Exit For
                                                End If
                                            Next
                                            If addColMulti Then
                                                For Each oCurrRowC As DataRow In oTableDLN1C.ToTable.Rows
                                                    If oCurrRowB("ItemCode") = oCurrRowC("Father") AndAlso oCurrRowB("VisOrder") = oCurrRowC("VisOrderFather") Then
                                                        ' Every component pallet of the merged assembly is
                                                        ' added, not only the shared one, which is how the
                                                        ' lot grows from pass to pass.
                                                        oColUsedForPal.Add(oCurrRowC("SSCCPal").ToString)
                                                    End If
                                                Next
                                            End If
                                            addColMulti = False
                                        End If
                                    Next
                                End While

                                ' The lot is stored even when its list stayed empty. Such a lot
                                ' writes no pallet CPS but still runs the line steps below.
                                oLotSSCCListUsedForPal.Add(oColUsedForPal)

                                nSSCCOrder += 1
                            End If
                        Next

                        'Passe les PAL qui ont des colis
                        Dim colListLotString As String = ""

                        'construire la liste des colis sous forme de string pour la clause IN
                        For Each oLot As LotSSCC In oLotSSCCListUsedForPal
                            For Each sCol As String In oLot.Liste
                                ' Example: lots {P1, P2} and {P3} build "'P1','P2','P3',", which
                                ' becomes "('P1','P2','P3')" once the trailing comma is cut.
                                colListLotString += "'" & sCol & "',"
                            Next
                        Next

                        If colListLotString.Length > 0 Then
                            ' Both outcomes are logged at level 5 with the list text.
                            AddLog("TX2 GENEREDESADV ColListLotString non vide:" & colListLotString, 5)
                            colListLotString = "(" & Left(colListLotString, colListLotString.Length - 1) & ")"
                        Else
                            AddLog("TX2 GENEREDESADV ColListLotString vide:" & colListLotString, 5)
                            ' When no lot holds a pallet, "('')" keeps the IN and NOT IN filters
                            ' below valid, and every non-empty pallet then counts as outside the
                            ' lots.
                            colListLotString = "('')"
                        End If

                        ' For each lot, every pallet gets a CPS under parent 1 with one "201"
                        ' package, PCI "33E" and GIN "BJ" holding the SSCC. The lot's item lines
                        ' follow after its last pallet group.
                        For Each oLot As LotSSCC In oLotSSCCListUsedForPal
                            For Each sPal As String In oLot.Liste
                                funcBuffer.Append("CPS01")
                                funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                                funcBuffer.AppendLine(StrToXCar("1", 12, " ", True))

                                funcBuffer.Append("PAC01")
                                funcBuffer.Append(StrToXCar("1", 8, "0", False))
                                funcBuffer.Append(StrToXCar("201", 17, " ", True))
                                funcBuffer.Append("91 ")
                                funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                                funcBuffer.Append("PCI01")
                                funcBuffer.AppendLine("33E")

                                funcBuffer.Append("GIN01")
                                funcBuffer.Append("BJ ")
                                funcBuffer.AppendLine(StrToXCar(sPal, 70, " ", True))

                                numCPS += 1
                            Next

                            'ajouter les articles sur la palette qui sont directement liés à la DN1
                            Dim oTableN1Alone As DataView
                            ' A loose assembly, with no pallet and no parcel, is listed under this
                            ' lot when at least one of its components lies on one of the lot's
                            ' pallets. Exit For writes it at most once per lot.
                            oTableN1Alone = New DataView(oTable, "[SSCCCol] IS NULL AND [SSCCPal] IS NULL AND [TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                            For Each oCurrRow In oTableN1Alone.ToTable.Rows
                                artCode = oCurrRow("ItemCode").ToString
                                artOrder = CInt(oCurrRow("VisOrder"))
                                For Each oCurrRowB As DataRow In oTableDLN1C.ToTable.Rows
                                    If (oCurrRowB("Father") = artCode AndAlso oCurrRowB("VisOrderFather") = artOrder) And oLot.Liste.Contains(oCurrRowB("SSCCPal").ToString) Then
                                        DESADVCreateLIN(funcBuffer, oCurrRow, lineNum)
                                        Exit For
                                    End If
                                Next
                            Next
                            'puis on ajoute les articles qui ne sont pas des ingrédients et les articles sans sous colis, ils font alors leur propre CPS
                            Dim oTableDLN1 As DataView
                            ' The filter keeps non-component rows on any lot's pallet, and the
                            ' Contains test narrows them to this lot. Component rows themselves
                            ' are never listed in this step.
                            oTableDLN1 = New DataView(oTable, "[TreeType] <> 'I' AND [SSCCPal] IN " & colListLotString, "", DataViewRowState.CurrentRows)
                            For Each oCurrRow In oTableDLN1.ToTable.Rows
                                If oLot.Liste.Contains(CStr(oCurrRow("SSCCPal"))) Then
                                    DESADVCreateLIN(funcBuffer, oCurrRow, lineNum)
                                End If
                            Next
                        Next

                        'on passe les lignes palettes sans colis ou articles sur palettes ou colis
                        Dim oTableDLNPALx As DataView
                        ' Pallets from the pallet table that belong to no lot come next, one CPS
                        ' each. Each is followed by every line row on that pallet, whatever its
                        ' TreeType.
                        oTableDLNPALx = New DataView(oTable3, "[SSCCPal] NOT IN " & colListLotString, "", DataViewRowState.CurrentRows)
                        If oTableDLNPALx.Count > 0 Then
                            For Each oCurrRowC As DataRow In oTableDLNPALx.ToTable.Rows
                                'SSCC dernier colis trouve
                                Dim sPalTemp As String = oCurrRowC("SSCCPal").ToString

                                'rupture de CPS 
                                funcBuffer.Append("CPS01")
                                funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                                funcBuffer.AppendLine(StrToXCar("1", 12, " ", True))

                                funcBuffer.Append("PAC01")
                                funcBuffer.Append(StrToXCar("1", 8, "0", False))
                                funcBuffer.Append(StrToXCar("201", 17, " ", True))
                                funcBuffer.Append("91 ")
                                funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                                funcBuffer.Append("PCI01")
                                funcBuffer.AppendLine("33E")

                                funcBuffer.Append("GIN01")
                                funcBuffer.Append("BJ ")
                                funcBuffer.AppendLine(StrToXCar(sPalTemp, 70, " ", True))

                                'Ajouter pour traitement final
                                Dim oTableN1QPAL As DataView
                                ' StrClean is applied to the SSCC before it enters the filter
                                ' text.
                                oTableN1QPAL = New DataView(oTable, "[SSCCPAL] = '" & IXVINOR_ClassLib.Objets.StrClean(sPalTemp, False) & "'", "", DataViewRowState.CurrentRows)
                                For Each oCurrRowB As DataRow In oTableN1QPAL.ToTable.Rows
                                    DESADVCreateLIN(funcBuffer, oCurrRowB, lineNum)
                                Next

                                ' Each pallet outside the lots consumes one CPS number after its
                                ' lines.
                                numCPS += 1
                            Next

                        End If

                        'fin genration ligne niveau palette
                    Else
                        'fin gen ligne niveau palette
                        Dim oColListAlreadyUsedColl As New List(Of String)
                        'Déterminer si peut faire ligne niveau colis
                        Dim oTableDLN1FatherWithoutPal As DataView
                        ' The parcel branch repeats the pallet branch step by step. It is keyed on
                        ' SSCCCol, ColList and the parcel table, and uses package type "PK" for
                        ' each group.
                        Dim artCode As String
                        Dim artOrder As Integer

                        'determine Liste des colis utilises pour les colis
                        oTableDLN1FatherWithoutPal = New DataView(oTable, "[TreeType] = 'I' AND [SSCCCol] IS NOT NULL AND [SSCCPal] IS NULL", "", DataViewRowState.CurrentRows)
                        ' Only components in a parcel and without a pallet can pass their parcel
                        ' up; the assembly row takes it when exactly one parcel is found.
                        For Each oCurrRow In oTable.Rows
                            oColListAlreadyUsedColl.Clear()
                            If oCurrRow("TreeType") = "S" Then
                                For Each oCurrRowB As DataRow In oTableDLN1FatherWithoutPal.ToTable.Rows
                                    If oCurrRow("ItemCode") = oCurrRowB("Father") AndAlso oCurrRow("VisOrder") = oCurrRowB("VisOrderFather") Then
                                        If Not oColListAlreadyUsedColl.Contains(oCurrRowB("SSCCCol").ToString) Then
                                            oColListAlreadyUsedColl.Add(oCurrRowB("SSCCCol").ToString)
                                        End If
                                    End If
                                Next
                            End If

                            ' As in the pallet branch, an assembly takes the parcel of its
                            ' components when they lie in exactly one.
                            If oColListAlreadyUsedColl.Count = 1 Then
                                oCurrRow("SSCCCol") = oColListAlreadyUsedColl(0).ToString
                                artCode = CStr(oCurrRow("ItemCode"))
                                artOrder = CInt(oCurrRow("VisOrder"))

                                'determine Liste des colis utilises pour les colis
                                If oCurrRow("TreeType") = "I" And artCode = oCurrRow("Father") And artOrder = oCurrRow("VisOrderFather") Then
                                    oCurrRow.Delete()
                                End If
                            End If
                        Next

                        'D'abord traiter les sous colis et articles des ensembles
                        Dim oTableDLN1C As System.Data.DataView
                        oTableDLN1C = New DataView(oTable, "[TreeType] = 'I'", "", DataViewRowState.CurrentRows)

                        Dim oColUsedForPal As LotSSCC
                        Dim oLotSSCCListUsedForPal As List(Of LotSSCC)
                        oLotSSCCListUsedForPal = New List(Of LotSSCC)()

                        Dim nSSCCOrder As Integer
                        nSSCCOrder = 1
                        Dim artSubOrder As Integer = -1
                        Dim newSSCCOrderRecorded As Boolean
                        Dim addColMulti As Boolean = False

                        '1 faire la liste des colis
                        For Each oCurrRow In oTable.Rows
                            ' Here lots group parcels. Each unmerged assembly opens one, and
                            ' merging follows shared parcels instead of shared pallets.
                            If oCurrRow("TreeType") = "S" And oCurrRow("VisOrder") > artSubOrder And oCurrRow("MultiSSCC") = "N" Then

                                artSubOrder = oCurrRow("VisOrder")
                                artCode = oCurrRow("ItemCode").ToString
                                artSubOrder = oCurrRow("VisOrder")

                                oColUsedForPal = New LotSSCC(nSSCCOrder)

                                'si cela est le premier ssl-l-CPS
                                If String.IsNullOrEmpty(oCurrRow("SSCCPal").ToString) Then
                                    For Each oCurrRowC As DataRow In oTableDLN1C.ToTable.Rows
                                        If (artCode = oCurrRowC("Father") AndAlso oCurrRow("VisOrder") = oCurrRowC("VisOrderFather")) And ColList.Contains(oCurrRowC("SSCCCol").ToString) AndAlso Not String.IsNullOrEmpty(oCurrRowC("SSCCCol").ToString) Then
                                            oColUsedForPal.Add(oCurrRowC("SSCCCol").ToString)
                                        End If
                                    Next
                                End If

                                newSSCCOrderRecorded = True
                                ' Same fixed-point merge as in the pallet branch: assemblies
                                ' sharing a parcel with the lot are marked "Y" and bring in all
                                ' their component parcels.
                                While newSSCCOrderRecorded
                                    newSSCCOrderRecorded = False
                                    For Each oCurrRowB As DataRow In oTable.Rows
                                        If oCurrRowB("TreeType") = "S" And oCurrRowB("VisOrder") > artSubOrder And oCurrRowB("MultiSSCC") = "N" Then
                                            For Each oCurrRowC As DataRow In oTableDLN1C.ToTable.Rows
                                                If oCurrRowB("ItemCode") = oCurrRowC("Father") AndAlso oCurrRowB("VisOrder") = oCurrRowC("VisOrderFather") AndAlso oColUsedForPal.Liste.Contains(oCurrRowC("SSCCCol").ToString) Then
                                                    addColMulti = True
                                                    oCurrRowB("MultiSSCC") = "Y"
                                                    newSSCCOrderRecorded = True
                                                    Exit For
                                                End If
                                            Next
                                            If addColMulti Then
                                                For Each oCurrRowC As DataRow In oTableDLN1C.ToTable.Rows
                                                    If oCurrRowB("ItemCode") = oCurrRowC("Father") AndAlso oCurrRowB("VisOrder") = oCurrRowC("VisOrderFather") Then
                                                        oColUsedForPal.Add(oCurrRowC("SSCCCol").ToString)
                                                    End If
                                                Next
                                            End If
                                            addColMulti = False
                                        End If
                                    Next
                                End While

                                oLotSSCCListUsedForPal.Add(oColUsedForPal)

                                nSSCCOrder += 1
                            End If
                        Next

                        'Passe les PAL qui ont des colis
                        Dim colListLotString As String = ""

                        'construire la liste des colis sous forme de string pour la clause IN
                        For Each oLot As LotSSCC In oLotSSCCListUsedForPal
                            For Each sCol As String In oLot.Liste
                                colListLotString += "'" & sCol & "',"
                            Next
                        Next

                        If colListLotString.Length > 0 Then
                            AddLog("TX2 GENEREDESADV ColListLotString non vide:" & colListLotString, 5)
                            ' Example: parcels C1 and C2 give "('C1','C2')".
                            colListLotString = "(" & Left(colListLotString, colListLotString.Length - 1) & ")"
                        Else
                            AddLog("TX2 GENEREDESADV ColListLotString vide:" & colListLotString, 5)
                            colListLotString = "('')"
                        End If

                        ' Each parcel of a lot gets its own CPS under parent 1 with one "PK"
                        ' package. The lot's loose assemblies and its parcelled non-component rows
                        ' follow.
                        For Each oLot As LotSSCC In oLotSSCCListUsedForPal
                            For Each sCol As String In oLot.Liste
                                funcBuffer.Append("CPS01")
                                funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                                funcBuffer.AppendLine(StrToXCar("1", 12, " ", True))

                                funcBuffer.Append("PAC01")
                                funcBuffer.Append(StrToXCar("1", 8, "0", False))
                                funcBuffer.Append(StrToXCar("PK", 17, " ", True))
                                funcBuffer.Append("91 ")
                                funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                                funcBuffer.Append("PCI01")
                                funcBuffer.AppendLine("33E")

                                funcBuffer.Append("GIN01")
                                funcBuffer.Append("BJ ")
                                funcBuffer.AppendLine(StrToXCar(sCol, 70, " ", True))

                                numCPS += 1
                            Next

                            'ajouter les articles sur la palette qui sont directement liés à la DN1
                            Dim oTableN1Alone As DataView
                            oTableN1Alone = New DataView(oTable, "[SSCCCol] IS NULL AND [SSCCPal] IS NULL AND [TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                            For Each oCurrRow In oTableN1Alone.ToTable.Rows
                                artCode = oCurrRow("ItemCode").ToString
                                artOrder = CInt(oCurrRow("VisOrder"))
                                For Each oCurrRowB As DataRow In oTableDLN1C.ToTable.Rows
                                    If (oCurrRowB("Father") = artCode AndAlso oCurrRowB("VisOrderFather") = artOrder) And oLot.Liste.Contains(oCurrRowB("SSCCCol").ToString) Then
                                        DESADVCreateLIN(funcBuffer, oCurrRow, lineNum)
                                        Exit For
                                    End If
                                Next
                            Next
                            'puis on ajoute les articles qui ne sont pas des ingrédients et les articles sans sous colis, ils font alors leur propre CPS
                            Dim oTableDLN1 As DataView
                            ' Rows are matched on SSCCCol, and again only those in this lot's
                            ' parcels are written.
                            oTableDLN1 = New DataView(oTable, "[TreeType] <> 'I' AND [SSCCCol] IN " & colListLotString, "", DataViewRowState.CurrentRows)
                            For Each oCurrRow In oTableDLN1.ToTable.Rows
                                If oLot.Liste.Contains(CStr(oCurrRow("SSCCCol"))) Then
                                    DESADVCreateLIN(funcBuffer, oCurrRow, lineNum)
                                End If
                            Next
                        Next

                        'on passe les lignes colis non utilisés sur palette
                        Dim oTableDLNCOLx As DataView
                        ' NOT IN runs over the whole parcel table. Every parcel outside the lots,
                        ' on a pallet or not, gets its own CPS with all line rows in that parcel.
                        oTableDLNCOLx = New DataView(oTable2, "[SSCCCol] NOT IN " & colListLotString, "", DataViewRowState.CurrentRows)

                        If oTableDLNCOLx.Count > 0 Then
                            For Each oCurrRowC As DataRow In oTableDLNCOLx.ToTable.Rows
                                'SSCC dernier colis trouve
                                Dim sColTemp As String = oCurrRowC("SSCCCol").ToString

                                'rupture de CPS 
                                funcBuffer.Append("CPS01")
                                funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                                funcBuffer.AppendLine(StrToXCar("1", 12, " ", True))

                                funcBuffer.Append("PAC01")
                                funcBuffer.Append(StrToXCar("1", 8, "0", False))
                                funcBuffer.Append(StrToXCar("PK", 17, " ", True))
                                funcBuffer.Append("91 ")
                                funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                                funcBuffer.Append("PCI01")
                                funcBuffer.AppendLine("33E")

                                funcBuffer.Append("GIN01")
                                funcBuffer.Append("BJ ")
                                funcBuffer.AppendLine(StrToXCar(sColTemp, 70, " ", True))

                                'Ajouter pour traitement final
                                Dim oTableN1QCOL As DataView
                                ' Only SSCCCol is filtered, so a line is listed under its parcel
                                ' whatever its pallet value.
                                oTableN1QCOL = New DataView(oTable, "[SSCCCol] = '" & IXVINOR_ClassLib.Objets.StrClean(sColTemp, False) & "'", "", DataViewRowState.CurrentRows)
                                For Each oCurrRowB As DataRow In oTableN1QCOL.ToTable.Rows
                                    DESADVCreateLIN(funcBuffer, oCurrRowB, lineNum)
                                Next

                                numCPS += 1
                            Next

                        End If
                        'fin gen niveau colis


                    End If
                    'fin csp sup niveau palette
                Else
                    'Articles ni sur palette ni en colis : sous le CPS 1
                    For Each oCurrRow In oTableN1.ToTable.Rows
                        ' These lines come right after the CPS 1 header and its PAC totals, before
                        ' any pallet or parcel group.
                        DESADVCreateLIN(funcBuffer, oCurrRow, lineNum)
                    Next

                    'Si palettes existent

                    For Each oCurrRowA0 As DataRow In oTable3.Rows
                        'SSCC dernier colis trouve
                        Dim sPal As String = oCurrRowA0("SSCCPal").ToString
                        ' Counts the parcels lying on pallet sPal according to the parcel table.
                        Dim pColSansPal As Integer
                        ' pOld keeps this pallet's CPS number so its parcels can name it as their
                        ' parent.
                        Dim pOld As Integer
                        'rupture de CPS 
                        pOld = numCPS

                        funcBuffer.Append("CPS01")
                        ' Each pallet gets a CPS under parent 1 and a PAC with one "201" package.
                        funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                        funcBuffer.AppendLine(StrToXCar("1", 12, " ", True))

                        funcBuffer.Append("PAC01")
                        funcBuffer.Append(StrToXCar("1", 8, "0", False))
                        funcBuffer.Append(StrToXCar("201", 17, " ", True))
                        funcBuffer.Append("91 ")
                        funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                        funcBuffer.Append("PCI01")
                        funcBuffer.AppendLine("33E")

                        funcBuffer.Append("GIN01")
                        funcBuffer.Append("BJ ")
                        funcBuffer.AppendLine(StrToXCar(sPal, 70, " ", True))

                        Dim oCurrRowView As DataView
                        oCurrRowView = New DataView(oTable2, "[SSCCPal] = '" & IXVINOR_ClassLib.Objets.StrClean(sPal, False) & "'", "", DataViewRowState.CurrentRows)
                        ' The parcels of this pallet are read from the parcel table, not from the
                        ' line rows.
                        pColSansPal = oCurrRowView.Count

                        If pColSansPal > 0 Then
                            funcBuffer.Append("PAC01")
                            ' A second PAC on the pallet's CPS gives the parcel count as "PK"
                            ' packages. numCPS then advances, so the parcel groups are numbered
                            ' after the pallet.
                            funcBuffer.Append(StrToXCar(pColSansPal.ToString, 8, "0", False))
                            funcBuffer.Append(StrToXCar("PK", 17, " ", True))
                            funcBuffer.Append("91 ")
                            funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                            numCPS += 1

                            ''Parcours des colis
                            For Each oCurrRowB As DataRow In oCurrRowView.ToTable.Rows
                                'SSCC  du colis trouve
                                Dim sCol As String = oCurrRowB("SSCCCol").ToString
                                Dim pArtSansCol As Integer
                                Dim oTableQCOL As DataView
                                ' The parcel's lines are those carrying both this pallet and this
                                ' parcel.
                                oTableQCOL = New DataView(oTable, "[SSCCPal] = '" & IXVINOR_ClassLib.Objets.StrClean(sPal, False) & "' AND [SSCCCol] = '" & IXVINOR_ClassLib.Objets.StrClean(sCol, False) & "'", "", DataViewRowState.CurrentRows)
                                pArtSansCol = oTableQCOL.Count
                                If pArtSansCol > 0 Then
                                    funcBuffer.Append("CPS01")
                                    funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                                    ' The parcel CPS names pOld as parent, which nests it under
                                    ' the pallet. Example: a pallet at CPS 2 with parcels C1 and
                                    ' C2 gives CPS 2 with parent 1, CPS 3 and CPS 4 both with
                                    ' parent 2, and numCPS ends at 5.
                                    funcBuffer.AppendLine(StrToXCar(CStr(pOld), 12, " ", True))

                                    funcBuffer.Append("PAC01")
                                    funcBuffer.Append(StrToXCar("1", 8, "0", False))
                                    ' The type text here is "PK " with a trailing blank, padded to
                                    ' 17 like the others.
                                    funcBuffer.Append(StrToXCar("PK ", 17, " ", True))
                                    funcBuffer.Append("91 ")
                                    funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                                    funcBuffer.Append("PCI01")
                                    funcBuffer.AppendLine("33E")

                                    funcBuffer.Append("GIN01")
                                    funcBuffer.Append("BJ ")
                                    funcBuffer.AppendLine(StrToXCar(sCol, 70, " ", True))

                                    For Each oCurrRowC As DataRow In oTableQCOL.ToTable.Rows
                                        DESADVCreateLIN(funcBuffer, oCurrRowC, lineNum)
                                    Next

                                    numCPS += 1
                                Else

                                    ' A parcel on a pallet with no line row aborts the call, and
                                    ' the text built so far is discarded.
                                    Throw New Exception("Pas d'article dans le colis (" & sCol & ") qui est dans la palette (" & sPal & ")")
                                End If
                            Next
                        Else
                            Dim oTableQPAL As DataView
                            ' For a pallet without parcels, its lines are those with this pallet
                            ' and no parcel.
                            oTableQPAL = New DataView(oTable, "[SSCCPal] = '" & IXVINOR_ClassLib.Objets.StrClean(sPal, False) & "' AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
                            Dim pArtSansColInPal As Integer
                            pArtSansColInPal = oTableQPAL.Count
                            'Ajouter pour traitement final
                            If pArtSansColInPal > 0 Then
                                For Each oCurrRowB As DataRow In oTableQPAL.ToTable.Rows
                                    DESADVCreateLIN(funcBuffer, oCurrRowB, lineNum)
                                Next

                                ' numCPS advances only after the pallet's lines are written; a
                                ' pallet with no line row throws instead.
                                numCPS += 1
                            Else

                                Throw New Exception("Pas d'article dans la palette (" & sPal & ")")
                            End If
                        End If
                    Next

                    ' Parcels not on any pallet come last, each as its own CPS under parent 1.
                    For Each oCurrRow0 As DataRow In oTableSscc.ToTable.Rows
                        'SSCC du colis trouve
                        Dim sCol As String = oCurrRow0("SSCCCol").ToString
                        Dim pOld As Integer
                        Dim pColSansPal As Integer

                        pOld = numCPS
                        ' The lines taken are those in this parcel with no pallet.
                        Dim oTcolPal As New DataView(oTable, "[SSCCPal] IS NULL AND [SSCCCol] = '" & IXVINOR_ClassLib.Objets.StrClean(sCol, False) & "'", "", DataViewRowState.CurrentRows)
                        pColSansPal = oTcolPal.Count

                        funcBuffer.Append("CPS01")
                        funcBuffer.Append(StrToXCar(numCPS.ToString, 12, " ", True))
                        funcBuffer.AppendLine(StrToXCar("1", 12, " ", True))

                        funcBuffer.Append("PAC01")
                        funcBuffer.Append(StrToXCar("1", 8, "0", False))
                        funcBuffer.Append(StrToXCar("PK", 17, " ", True))
                        funcBuffer.Append("91 ")
                        funcBuffer.AppendLine(StrToXCar("", 35, " ", True))

                        funcBuffer.Append("PCI01")
                        funcBuffer.AppendLine("33E")

                        funcBuffer.Append("GIN01")
                        funcBuffer.Append("BJ ")
                        funcBuffer.AppendLine(StrToXCar(sCol, 70, " ", True))

                        If pColSansPal > 0 Then
                            For Each oCurrRowC As DataRow In oTcolPal.ToTable.Rows
                                DESADVCreateLIN(funcBuffer, oCurrRowC, lineNum)
                            Next

                            numCPS += 1
                        Else

                            ' A parcel without any matching line aborts the whole message.
                            Throw New Exception("Pas d'article dans le colis (" & sCol & ")")
                        End If

                    Next
                End If

                ' The whole message is upper-cased, including names and addresses read from the
                ' database.
                Return funcBuffer.ToString.ToUpper
            End If

            'fin de la boucle Dn1 (avant BOM)
        End If


        ' Reached only when the three packaging counts were all zero, because every other path
        ' either returns or throws earlier.
        Throw New Exception("Le bon de livraison ne contient pas de ligne valide pour le format DESADV TX2")

    End Function

#End Region
#End Region
End Class
