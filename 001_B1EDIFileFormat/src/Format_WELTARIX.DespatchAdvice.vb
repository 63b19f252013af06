' Builds a fixed-width despatch-advice text for one delivery note (ODLN) and returns it
' upper-cased, without writing any file. GenereDESADV first reads the company, delivery header,
' addresses, customer, contact, pallets, parcels and lines through ADO queries, and throws as soon
' as a lookup returns an unexpected row count. It then appends records in a fixed order:
' interchange and document header, dates and order reference, party blocks, and the packaging
' hierarchy with its item lines, which DESADVCreateLIN writes. Every record appended directly here
' starts with a five-character tag such as NAD01 or CPS01. The packaging part takes one of two
' layouts. When DESADVTX2BOM_Ignore_Ingredient is set and parent ('S') rows exist, it groups
' bill-of-materials ingredients under their parent lines; otherwise it writes a plain
' pallet/parcel tree.
Imports System.Text
Imports System.Collections.Generic
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

#Region "Génération fichier DESADV"
    ''' <summary>
    ''' Takes the delivery's DocEntry as text and returns the whole content as one string. On the
    ''' way it edits the lines table in memory (Father, VisOrderFather, SSCCPal, SSCCCol,
    ''' MultiSSCC). Every later DataView over that table sees those edits, so the BOM steps must run
    ''' in the order shown.
    ''' </summary>
    Public Function GenereDESADV(ByVal pDocEntry As String) As String
        Dim lsContent As New StringBuilder("")
        ' Round-trips the key through Integer.Parse so that only a plain integer is concatenated
        ' into the SQL strings below. A non-numeric value throws before any query runs, and "
        ' 0042" becomes "42".
        pDocEntry = Integer.Parse(pDocEntry).ToString
        Dim oCn As ADODB.Connection
        oCn = SBOTools.GetADOcnx
        ' FreeZoneNo from the company row feeds both the sender identity and the SU party
        ' reference further down. With no company row the method stops here.
        Dim oDT_FreeZoneNo As DataTable = ADOTools.QueryToDataTable(oCn, "SELECT ""FreeZoneNo"" FROM OADM", "OADM")
        If oDT_FreeZoneNo.Rows.Count = 0 Then Throw New Exception("Aucune information dans la table OADM")
        Dim FreeZoneNo As String = ""
        With oDT_FreeZoneNo.Rows(0)
            FreeZoneNo = .Item("FreeZoneNo").ToString
        End With

        ' TOP 1 over a join of the delivery, its lines and the sales order matched on DocNum =
        ' BaseRef. The check below can therefore only fail when no line refers to an existing
        ' order number. The order's DocDate read here becomes the DTM02 date.
        Dim oSQL_Entete As String = "SELECT top 1 l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""CntctCode"", l.""CardName"", l.""DocDueDate"", l.""U_SYMETIX_EDI_EmtCode"", c.""DocDate"" FROM ODLN l "
        oSQL_Entete &= "INNER JOIN DLN1 ll ON ll.""DocEntry""=l.""DocEntry"""
        oSQL_Entete &= "INNER JOIN ORDR c ON c.""DocNum""=ll.""BaseRef"""
        oSQL_Entete &= "WHERE l.""DocEntry"" = " & pDocEntry
        Dim oDT_Entete As DataTable = ADOTools.QueryToDataTable(oCn, oSQL_Entete, "ODLN")
        If oDT_Entete.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer le BL SAP avec le DocEntry = " & pDocEntry)


        ' Lists the distinct customer order references on lines copied from sales-order lines.
        ' Exactly one row means the delivery serves a single order, which gates the order number
        ' and DTM02. Lines from orders A and B give two rows, so both records are left out.
        Dim oSQL_NbCmd As String = "SELECT DISTINCT lbl.""BaseAtCard"" FROM DLN1 lbl "
        oSQL_NbCmd &= "INNER JOIN RDR1 lc ON lbl.""BaseEntry""= lc.""DocEntry"" AND lbl.""BaseLine""=lc.""LineNum"" AND lbl.""BaseType""=lc.""ObjType"" "
        oSQL_NbCmd &= "WHERE lbl.""DocEntry"" = " & pDocEntry
        Dim oDT_NbCmd As DataTable = ADOTools.QueryToDataTable(oCn, oSQL_NbCmd, "NbCommandesODLN")

        Dim CardCode As String = ""
        Dim NumAtCard As String = ""
        Dim DocNum As String = ""
        Dim CntctCode As String = ""
        Dim CardName As String = ""
        Dim DocDueDate As Date
        Dim EmtCode As String = ""
        Dim DocDate As Date

        With oDT_Entete.Rows(0)
            CardCode = .Item("CardCode").ToString
            ' NumAtCard stays empty unless the delivery covers exactly one order, so a multi-order
            ' delivery sends no order number.
            If oDT_NbCmd.Rows.Count = 1 Then NumAtCard = .Item("NumAtCard").ToString
            DocNum = .Item("DocNum").ToString
            CntctCode = .Item("CntctCode").ToString
            CardName = .Item("CardName").ToString
            DocDueDate = CDate(.Item("DocDueDate"))
            EmtCode = .Item("U_SYMETIX_EDI_EmtCode").ToString
            DocDate = CDate(.Item("DocDate"))

            ' The emitter code carried on the delivery becomes the interchange recipient, so
            ' without it no content is produced.
            If EmtCode = "" Then
                Throw New Exception("Le BL SAP n'a pas de code émeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
            End If
        End With

        ' Exactly one address row is required. Fields with suffix S fill the DP party and fields
        ' with suffix B fill the optional IV party.
        Dim oDT_Adresses As DataTable = ADOTools.QueryToDataTable(oCn, "SELECT * FROM DLN12 WHERE ""DocEntry"" = " & pDocEntry, "DLN12")
        If oDT_Adresses.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)

        Dim StreetS As String = ""
        Dim BlockS As String = ""
        Dim CityS As String = ""
        Dim ZipCodeS As String = ""
        Dim CountryS As String = ""
        Dim StreetB As String = ""
        Dim BlockB As String = ""
        Dim CityB As String = ""
        Dim ZipCodeB As String = ""
        Dim CountryB As String = ""

        With oDT_Adresses.Rows(0)
            StreetS = .Item("StreetS").ToString
            BlockS = .Item("BlockS").ToString
            CityS = .Item("CityS").ToString
            ZipCodeS = .Item("ZipCodeS").ToString
            CountryS = .Item("CountryS").ToString
            StreetB = .Item("StreetB").ToString
            BlockB = .Item("BlockB").ToString
            CityB = .Item("CityB").ToString
            ZipCodeB = .Item("ZipCodeB").ToString
            CountryB = .Item("CountryB").ToString
        End With

        ' Self-join on FatherCard. The customer's own AddID becomes the reference of both the DP
        ' and BY parties. If a parent card exists, its name and AddID drive the IV block. Without
        ' a parent, the LEFT JOIN leaves FatherCardName empty, and that suppresses the block.
        Dim oDT_Customer As DataTable = ADOTools.QueryToDataTable(oCn, "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & Objets.StrClean(CardCode, False) & "'", "OCRD")
        If oDT_Customer.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)

        Dim EAN_Behalter As String = ""
        Dim FatherCardName As String = ""
        Dim FatherAddID As String = ""

        With oDT_Customer.Rows(0)
            EAN_Behalter = .Item("AddID").ToString
            FatherCardName = .Item("FatherCardName").ToString
            FatherAddID = .Item("FatherAddID").ToString
        End With

        ' The contact code from the delivery is concatenated without quotes, so it has to be
        ' numeric here. Exactly one match is required, and its name goes into the CTA record.
        Dim oDT_Contact As DataTable = ADOTools.QueryToDataTable(oCn, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & Objets.StrClean(CardCode, False) & "' AND ""CntctCode"" = " & CntctCode, "OCPR")
        If oDT_Contact.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)

        Dim NameContact As String = ""
        With oDT_Contact.Rows(0)
            NameContact = .Item("Name").ToString
        End With

        ' Two table functions return the delivery's pallets and parcels. The pallet total, the
        ' parcels without a pallet and each pallet's parcel list are all taken from these tables,
        ' not from the lines.
        Dim oDT_Pal As DataTable = ADOTools.QueryToDataTable(oCn, "SELECT * FROM ""SYMETIX_fn_EDI_TX2_ODLNPalettes""(" & pDocEntry & ")", "ODLNPal")
        Dim oDT_Col As DataTable = ADOTools.QueryToDataTable(oCn, "SELECT * FROM ""SYMETIX_fn_EDI_TX2_ODLNColis""(" & pDocEntry & ")", "ODLNCol")

        ' Distinct SSCC lists, used only in the BOM layout. An ingredient's pallet or parcel code
        ' is accepted into a group only when it appears in the matching list.
        Dim ListeSSCCPal As New List(Of String)
        For Each oRow As DataRow In oDT_Pal.Rows
            If Not ListeSSCCPal.Contains(oRow("SSCCPal").ToString) Then ListeSSCCPal.Add(oRow("SSCCPal").ToString)
        Next
        Dim ListeSSCCCol As New List(Of String)
        For Each oRow As DataRow In oDT_Col.Rows
            If Not ListeSSCCCol.Contains(oRow("SSCCCol").ToString) Then ListeSSCCCol.Add(oRow("SSCCCol").ToString)
        Next

        ' DISTINCT collapses fully identical rows, and the VisOrder sort matters. The BOM logic
        ' expects ingredients to follow their parent, and item lines are emitted in this order.
        ' This query gets a longer timeout than the others, and an empty result aborts.
        Dim oSQL_Lines As String = "SELECT DISTINCT * FROM ""SYMETIX_fn_EDI_TX2_DESADVDLN1""(" & pDocEntry & ") ORDER BY ""VisOrder"""
        Dim oDT_Lines As DataTable = ADOTools.QueryToDataTableTimeout(oSQL_Lines, oCn, 1800, "DLN1")
        If oDT_Lines.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        End If

        ' Sender is FreeZoneNo framed by fixed text; for example, FreeZoneNo "123" gives
        ' "0002123GI".
        Dim Sender As String = "0002" & FreeZoneNo & "GI"
        Dim Recipient As String = EmtCode

        ' Interchange header: sender and recipient each sit in a 35-wide field followed by the
        ' same 18 blanks, and one more blank ends the record.
        lsContent.Append("UNB01")
        lsContent.Append(StrToXCar(Sender, 35, " ", True))
        lsContent.Append("    ")
        lsContent.Append("              ")
        lsContent.Append(StrToXCar(Recipient, 35, " ", True))
        lsContent.Append("    ")
        lsContent.Append("              ")
        lsContent.AppendLine(" ")
        ' Document header: fixed qualifier codes, then DocNum in a 35-wide field, then a 3-wide
        ' closing field filled from BGM06.
        lsContent.Append("BGM01")
        lsContent.Append("351")
        lsContent.Append("9  ")
        lsContent.Append(StrToXCar(DocNum, 35, " ", True))
        Dim BGM06 As String = "9"
        lsContent.AppendLine(StrToXCar(BGM06, 3, " ", True))

        'BLOC 1
        lsContent.Append("DTM01")
        ' Each date is formatted yyyyMMdd into a 12-wide field, so eight digits plus four blanks,
        ' followed by 102. The first date is the local clock at generation time, and the second is
        ' the delivery's due date.
        lsContent.Append("137")
        lsContent.Append(StrToXCar(Now.ToString("yyyyMMdd"), 12, " ", True))
        lsContent.AppendLine("102")
        lsContent.Append("DTM01")
        lsContent.Append("64 ")
        lsContent.Append(StrToXCar(DocDueDate.ToString("yyyyMMdd"), 12, " ", True))
        lsContent.AppendLine("102")
        ' Written only for a single-order delivery. The RFF record also needs a non-empty order
        ' number, but DTM02 with the order's DocDate is written even when NumAtCard is empty.
        If oDT_NbCmd.Rows.Count = 1 Then
            If NumAtCard <> "" Then
                lsContent.Append("RFF01")
                lsContent.Append("ON ")
                lsContent.AppendLine(StrToXCar(NumAtCard, 35, " ", True))
            End If
            lsContent.Append("DTM02")
            lsContent.Append("171")
            lsContent.Append(StrToXCar(DocDate.ToString("yyyyMMdd"), 12, " ", True))
            lsContent.AppendLine("102")
        End If

        'BLOC 2: DP
        lsContent.Append("NAD01")
        ' Every NAD record uses one column layout. It holds the qualifier, an empty 35 field,
        ' three blanks, then name 70, street 70, city 35, an empty 9, zip 9 and country 3. An
        ' RFF02 API reference follows. DP is the only party filled from the S address fields.
        lsContent.Append("DP ")
        lsContent.Append(StrToXCar("", 35, " ", True))
        lsContent.Append("   ")
        lsContent.Append(StrToXCar(CardName, 70, " ", True))
        lsContent.Append(StrToXCar(StreetS, 70, " ", True))
        lsContent.Append(StrToXCar(CityS, 35, " ", True))
        lsContent.Append(StrToXCar("", 9, " ", True))
        lsContent.Append(StrToXCar(ZipCodeS, 9, " ", True))
        lsContent.AppendLine(StrToXCar(CountryS, 3, " ", True))
        lsContent.Append("RFF02")
        lsContent.Append("API")
        lsContent.AppendLine(StrToXCar(EAN_Behalter, 35, " ", True))

        'BLOC 2: SU
        lsContent.Append("NAD01")
        ' SU and BY keep every NAD field blank and are told apart only by their RFF02 reference.
        ' SU carries the company FreeZoneNo, and BY carries the same customer AddID as DP.
        lsContent.Append("SU ")
        lsContent.Append(StrToXCar("", 35, " ", True))
        lsContent.Append("   ")
        lsContent.Append(StrToXCar("", 70, " ", True))
        lsContent.Append(StrToXCar("", 70, " ", True))
        lsContent.Append(StrToXCar("", 35, " ", True))
        lsContent.Append(StrToXCar("", 9, " ", True))
        lsContent.Append(StrToXCar("", 9, " ", True))
        lsContent.AppendLine(StrToXCar("", 3, " ", True))
        lsContent.Append("RFF02")
        lsContent.Append("API")
        lsContent.AppendLine(StrToXCar(FreeZoneNo, 35, " ", True))

        'BLOC 2: BY
        lsContent.Append("NAD01")
        lsContent.Append("BY ")
        lsContent.Append(StrToXCar("", 35, " ", True))
        lsContent.Append("   ")
        lsContent.Append(StrToXCar("", 70, " ", True))
        lsContent.Append(StrToXCar("", 70, " ", True))
        lsContent.Append(StrToXCar("", 35, " ", True))
        lsContent.Append(StrToXCar("", 9, " ", True))
        lsContent.Append(StrToXCar("", 9, " ", True))
        lsContent.AppendLine(StrToXCar("", 3, " ", True))
        lsContent.Append("RFF02")
        lsContent.Append("API")
        lsContent.AppendLine(StrToXCar(EAN_Behalter, 35, " ", True))

        'BLOC 2: IC
        lsContent.Append("CTA01")
        ' Contact record: an empty 17-wide field, then the contact name read from OCPR.
        lsContent.Append("IC ")
        lsContent.Append(StrToXCar("", 17, " ", True))
        lsContent.AppendLine(StrToXCar(NameContact, 35, " ", True))

        '...FatherCard
        If FatherCardName <> "" Then
            ' Written only when the customer has a parent card. It combines the parent's name and
            ' AddID with the B address fields of this delivery.
            lsContent.Append("NAD01")
            lsContent.Append("IV ")
            lsContent.Append(StrToXCar("", 35, " ", True))
            lsContent.Append("   ")
            lsContent.Append(StrToXCar(FatherCardName, 70, " ", True))
            lsContent.Append(StrToXCar(StreetB, 70, " ", True))
            lsContent.Append(StrToXCar(CityB, 35, " ", True))
            lsContent.Append(StrToXCar("", 9, " ", True))
            lsContent.Append(StrToXCar(ZipCodeB, 9, " ", True))
            lsContent.AppendLine(StrToXCar(CountryB, 3, " ", True))
            lsContent.Append("RFF02")
            lsContent.Append("API")
            lsContent.AppendLine(StrToXCar(FatherAddID, 35, " ", True))
        End If

        ' itemp numbers the CPS records and is also written as the parent field of nested CPS
        ' records. It starts at 1 for the summary CPS written first.
        Dim itemp As Integer = 1
        ' Despite its name, this counts pallet rows, and it is written as the pallet total of the
        ' summary CPS.
        Dim NbColis As Integer = oDT_Pal.Rows.Count
        ' Parcels standing directly on the delivery with no pallet. They are counted for the
        ' summary, and in the plain layout each becomes its own CPS.
        Dim oDV_Col As New DataView(oDT_Col, "[SSCCPal] IS NULL", "", DataViewRowState.CurrentRows)
        Dim NbColColisSansPal As Integer = oDV_Col.Count
        ' Lines in no packaging at all. Outside the BOM grouping they are written under the first
        ' CPS.
        Dim oDV_Lines As New DataView(oDT_Lines, "[SSCCPal] IS NULL AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
        Dim NbLignesSansPalNiColis As Integer = oDV_Lines.Count

        ' With no pallet, no pallet-less parcel and no loose line, the method ends in the
        ' exception at the bottom. One pallet and no parcels gives NbColis 1 and enters here.
        If NbColis > 0 OrElse NbColColisSansPal > 0 OrElse NbLignesSansPalNiColis > 0 Then
            lsContent.Append("CPS01")
            lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
            lsContent.AppendLine(StrToXCar("", 12, " ", True))
            ' The summary CPS 1, with an empty parent field, carries up to two PAC totals. Pallets
            ' use type 201 and pallet-less parcels use PK, and each count is padded to 8
            ' characters with "0" as fill.
            If NbColis > 0 Then
                lsContent.Append("PAC01")
                lsContent.Append(StrToXCar(NbColis.ToString, 8, "0", False))
                lsContent.Append(StrToXCar("201", 17, " ", True))
                lsContent.Append("91 ")
                lsContent.AppendLine(StrToXCar("", 35, " ", True))
            End If
            If NbColColisSansPal > 0 Then
                lsContent.Append("PAC01")
                lsContent.Append(StrToXCar(NbColColisSansPal.ToString, 8, "0", False))
                lsContent.Append(StrToXCar("PK", 17, " ", True))
                lsContent.Append("91 ")
                lsContent.AppendLine(StrToXCar("", 35, " ", True))
            End If
            ' Every CPS written after this point is numbered from 2 upwards.
            itemp = itemp + 1

            'Si il n'y a pas de palette et de colis, alors le TreeType est NULL -> donc à ce niveau, on a [TreeType]='S' ou NULL
            Dim LineNumber As Integer = 1

            ' BoolBomInLign becomes true as soon as one parent row ('S') exists. If there is no
            ' parent row, or DESADVTX2BOM_Ignore_Ingredient is off, the plain layout in the outer
            ' Else runs instead.
            Dim BoolBomInLign As Boolean = False
            Dim oDV_LinesS As New DataView(oDT_Lines, "[TreeType] = 'S'", "", DataViewRowState.CurrentRows)
            If oDV_LinesS.Count > 0 Then BoolBomInLign = True
            If DESADVTX2BOM_Ignore_Ingredient AndAlso BoolBomInLign = True Then
                'Boucle poiur ajouter [TreeType]='I' qui ont des [SSCCPal] IS NOT NULL et des [SSCCCol] IS NULL
                'Pour cela, il faut remplir le [Father] de la ligne
                For Each oLine As DataRow In oDT_Lines.Rows
                    ' Links each ingredient to its parent: the first 'S' row in table order whose
                    ' VisOrder is below the ingredient's and at most NbIngredient positions before
                    ' it. A parent at VisOrder 3 with NbIngredient 2 claims ingredients 4 and 5,
                    ' while one at 6 gets no Father. Father and VisOrderFather are the keys for
                    ' all later matching.
                    If oLine("TreeType") = "I" Then
                        For Each oRowFather As DataRow In oDV_LinesS.ToTable.Rows
                            If oLine("VisOrder") <= oRowFather("VisOrder") + oRowFather("NbIngredient") AndAlso oLine("VisOrder") > oRowFather("VisOrder") Then
                                oLine("Father") = oRowFather("ItemCode")
                                oLine("VisOrderFather") = oRowFather("VisOrder")
                                Exit For
                            End If
                        Next
                    End If
                Next

                ' Pallet case of the BOM layout, where groups are built from pallet codes. The
                ' Else further down repeats the same steps with parcel codes when the delivery has
                ' no pallet.
                If oDT_Pal.Rows.Count > 0 Then
                    ' The list is cleared at every row and filled at a parent ('S') row only: when
                    ' its unparcelled ingredients lie on exactly one pallet, the parent receives
                    ' that pallet. Other rows keep their own.
                    Dim ListeColImbriquesSSCCPalMulti As List(Of String) = New List(Of String)
                    ' Only ingredients that lie on a pallet but in no parcel are considered when
                    ' looking for a single pallet for their parent.
                    Dim oDV_LinesICol As New DataView(oDT_Lines, "[TreeType] = 'I' AND [SSCCPal] IS NOT NULL AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
                    For Each oRow As DataRow In oDT_Lines.Rows
                        ListeColImbriquesSSCCPalMulti.Clear()
                        If oRow("TreeType") = "S" Then
                            For Each oRowI As DataRow In oDV_LinesICol.ToTable.Rows
                                If oRow("ItemCode") = oRowI("Father") AndAlso oRow("VisOrder") = oRowI("VisOrderFather") Then
                                    If Not ListeColImbriquesSSCCPalMulti.Contains(oRowI("SSCCPal").ToString) Then
                                        ListeColImbriquesSSCCPalMulti.Add(oRowI("SSCCPal").ToString)
                                    End If
                                End If
                            Next
                        End If
                        If ListeColImbriquesSSCCPalMulti.Count = 1 Then
                            oRow("SSCCPal") = ListeColImbriquesSSCCPalMulti(0).ToString
                            Dim ItemCode As String = oRow("ItemCode")
                            Dim VisOrder As Integer = oRow("VisOrder")
                            If oRow("TreeType") = "I" And ItemCode = oRow("Father") And VisOrder = oRow("VisOrderFather") Then
                                oRow.Delete()
                            End If
                        End If
                    Next
                    ' A view over ingredient rows. It is copied with ToTable inside each loop, so
                    ' every pass reads the current Father and SSCCPal values.
                    Dim oDV_LinesI As New DataView(oDT_Lines, "[TreeType] = 'I'", "", DataViewRowState.CurrentRows)
                    Dim ListColis As New List(Of LotSSCC)
                    Dim NuméroColis As Integer = 1

                    ' Group building. LastNumItem holds the VisOrder of the parent that opened the
                    ' current group, and MultiSSCC becomes 'Y' on parents absorbed into an earlier
                    ' group so the outer loop skips them. Each LotSSCC collects pallet codes in
                    ' Liste and is numbered by NuméroColis.
                    Dim LastNumItem As Integer = -1
                    Dim BoolIsMultiSSCC As Boolean = False
                    For Each oRow As DataRow In oDT_Lines.Rows
                        ' A parent opens a new group only if it comes after the last opening
                        ' parent and is still marked 'N'.
                        If oRow("TreeType") = "S" And oRow("VisOrder") > LastNumItem And oRow("MultiSSCC") = "N" Then
                            LastNumItem = oRow("VisOrder")
                            Dim MainItemCode As String = oRow("ItemCode").ToString
                            LastNumItem = oRow("VisOrder")
                            'Création d'un colis
                            Dim InfoColis As New LotSSCC(NuméroColis)
                            'Si l'article matère est mono colis, alors [SSCCCol]<>'' et on rattache les ingrédients mono colis au colis
                            'Si l'article matère est multi colis, alors [SSCCCol]='' donc il faut ajouter tous les ingrédients mono colis AINSI QUE pour chaque ingrédient multicolis, il faut ajouter tous les colis (ET CONTINUER TANT QUE C'EST VRAI)
                            If String.IsNullOrEmpty(oRow("SSCCPal").ToString) Then 'article matère sans colis imbriqué
                                'On part du principe qu'il n'y a que des colis de même type, donc louche...
                                For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                    ' Seeding runs only for parents left without a pallet code. It
                                    ' adds the non-empty ingredient pallet codes that appear in
                                    ' the delivery's pallet list. A parent that received a single
                                    ' code above starts with an empty group. Its pallet is then
                                    ' written by the pass over pallets outside every group, unless
                                    ' another group took it.
                                    If (MainItemCode = oRowI("Father") AndAlso oRow("VisOrder") = oRowI("VisOrderFather")) And (ListeSSCCPal.Contains(oRowI("SSCCPal"))) AndAlso (Not String.IsNullOrEmpty(oRowI("SSCCPal").ToString)) Then
                                        InfoColis.Add(oRowI("SSCCPal").ToString)
                                    End If
                                Next
                            End If
                            ' Repeats passes over later parents until a pass adds nothing. A
                            ' parent with an ingredient on a pallet already in the group is marked
                            ' 'Y', and all its ingredients' pallets join the group. Example:
                            ' parent 1 on A and B, parent 2 on B and C, parent 3 on C. The first
                            ' pass absorbs parent 2, then parent 3 through C, and the second pass
                            ' finds nothing.
                            Dim ContinueSearchMultiColis As Boolean = True
                            Do While ContinueSearchMultiColis
                                ContinueSearchMultiColis = False
                                For Each oRow2 As DataRow In oDT_Lines.Rows
                                    If oRow2("TreeType") = "S" And oRow2("VisOrder") > LastNumItem And oRow2("MultiSSCC") = "N" Then
                                        For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                            If oRow2("ItemCode") = oRowI("Father") AndAlso oRow2("VisOrder") = oRowI("VisOrderFather") AndAlso InfoColis.Liste.Contains(oRowI("SSCCPal").ToString) Then
                                                BoolIsMultiSSCC = True
                                                oRow2("MultiSSCC") = "Y"
                                                ContinueSearchMultiColis = True
                                                Exit For
                                            End If
                                        Next
                                        ' The flag only carries a match out of the inner loop, and
                                        ' resetting it makes the next parent start unmatched.
                                        If BoolIsMultiSSCC = True Then
                                            For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                                If oRow2("ItemCode") = oRowI("Father") AndAlso oRow2("VisOrder") = oRowI("VisOrderFather") Then
                                                    InfoColis.Add(oRowI("SSCCPal").ToString)
                                                End If
                                            Next
                                            BoolIsMultiSSCC = False
                                        End If
                                    End If
                                Next
                            Loop
                            ' Every opening parent adds one group, including a group that received
                            ' no code.
                            ListColis.Add(InfoColis)

                            NuméroColis = NuméroColis + 1
                        End If
                    Next

                    ' Flattens every code of every group into a quoted, comma-separated list for
                    ' the IN and NOT IN filters below. Groups {A,B} and {C} give ('A','B','C').
                    ' When no group holds a code, the list becomes ('') so the filter syntax stays
                    ' valid.
                    Dim ColListLotString As String = ""
                    For Each FinColis As LotSSCC In ListColis
                        For Each My_SSCCPal As String In FinColis.Liste
                            ColListLotString &= "'" & My_SSCCPal & "',"
                        Next
                    Next
                    If ColListLotString.Length > 0 Then
                        AddLog("TX2 GENEREDESADV ColListLotString non vide:" & ColListLotString, 5)
                        ' Left drops the trailing comma before the brackets are added, and both
                        ' outcomes are logged at level 5.
                        ColListLotString = "(" & Left(ColListLotString, ColListLotString.Length - 1) & ")"
                    Else
                        AddLog("TX2 GENEREDESADV ColListLotString vide:" & ColListLotString, 5)
                        ColListLotString = "('')"
                    End If

                    'FinColis : Ecriture des palettes complètes contenant toutes les références de 2 listes confondus (imbriquées et directement dans les colis)
                    For Each FinColis As LotSSCC In ListColis
                        ' Each pallet of the group becomes its own CPS with parent 1, holding a
                        ' single-pallet PAC, a PCI 33E record and its SSCC in GIN BJ. The group's
                        ' item lines follow the last of these pallets, so they land under that CPS
                        ' number.
                        For Each My_SSCCPal As String In FinColis.Liste
                            lsContent.Append("CPS01")
                            lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                            lsContent.AppendLine(StrToXCar("1", 12, " ", True))
                            lsContent.Append("PAC01")
                            lsContent.Append(StrToXCar("1", 8, "0", False))
                            lsContent.Append(StrToXCar("201", 17, " ", True))
                            lsContent.Append("91 ")
                            lsContent.AppendLine(StrToXCar("", 35, " ", True))
                            lsContent.Append("PCI01")
                            lsContent.AppendLine("33E")
                            lsContent.Append("GIN01")
                            lsContent.Append("BJ ")
                            lsContent.AppendLine(StrToXCar(My_SSCCPal, 70, " ", True))
                            itemp = itemp + 1
                        Next

                        ' Parents that still have neither code are written once for this group
                        ' when one of their ingredients lies on one of its pallets. Exit For
                        ' prevents a second LIN for the same parent.
                        Dim oDV_LinesS2 As New DataView(oDT_Lines, "[SSCCCol] IS NULL AND [SSCCPal] IS NULL AND [TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                        For Each oRowS As DataRow In oDV_LinesS2.ToTable.Rows
                            Dim MainItemCode As String = oRowS("ItemCode").ToString
                            Dim VisOrder As Integer = oRowS("VisOrder")
                            For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                If (MainItemCode = oRowI("Father") AndAlso VisOrder = oRowI("VisOrderFather")) And FinColis.Liste.Contains(oRowI("SSCCPal")) Then
                                    DESADVCreateLIN(lsContent, oRowS, LineNumber)
                                    Exit For
                                End If
                            Next
                        Next

                        ' Non-ingredient rows on a pallet of this group. The IN filter narrows to
                        ' pallets of any group, and Contains keeps those of the current one.
                        ' Ingredient rows are excluded here.
                        Dim oDV_Rest As New DataView(oDT_Lines, "[TreeType] <> 'I' AND [SSCCPal] IN " & ColListLotString, "", DataViewRowState.CurrentRows)
                        For Each oRow As DataRow In oDV_Rest.ToTable.Rows
                            If FinColis.Liste.Contains(oRow("SSCCPal")) Then
                                DESADVCreateLIN(lsContent, oRow, LineNumber)
                            End If
                        Next
                    Next

                    'Traiter les palettes sans colis OU contenant des articles pas imbriqués dans les colis
                    Dim oDV_Pal_SansColisListe As New DataView(oDT_Pal, "[SSCCPal] NOT IN " & ColListLotString, "", DataViewRowState.CurrentRows)
                    ' Pallets named in no group. Each becomes a CPS with parent 1, followed by
                    ' every line carrying that pallet code. With the ('') list, every pallet with
                    ' a non-empty code lands here.
                    If oDV_Pal_SansColisListe.Count > 0 Then
                        For Each oRowPal As DataRow In oDV_Pal_SansColisListe.ToTable.Rows
                            Dim PalSSCC As String = oRowPal("SSCCPal").ToString
                            lsContent.Append("CPS01")
                            lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                            lsContent.AppendLine(StrToXCar("1", 12, " ", True))
                            lsContent.Append("PAC01")
                            lsContent.Append(StrToXCar("1", 8, "0", False))
                            lsContent.Append(StrToXCar("201", 17, " ", True))
                            lsContent.Append("91 ")
                            lsContent.AppendLine(StrToXCar("", 35, " ", True))
                            lsContent.Append("PCI01")
                            lsContent.AppendLine("33E")
                            lsContent.Append("GIN01")
                            lsContent.Append("BJ ")
                            lsContent.AppendLine(StrToXCar(PalSSCC, 70, " ", True))

                            ' This filter ignores TreeType, so unlike the group pass it also
                            ' writes a LIN for each ingredient on a pallet outside every group.
                            Dim oDV_LinesPalNoColSSCCPal As New DataView(oDT_Lines, "[SSCCPAL] = '" & Objets.StrClean(PalSSCC, False) & "'", "", DataViewRowState.CurrentRows)
                            For Each oRowS As DataRow In oDV_LinesPalNoColSSCCPal.ToTable.Rows
                                DESADVCreateLIN(lsContent, oRowS, LineNumber)
                            Next
                            itemp = itemp + 1
                        Next
                    End If
                Else 'Il n'y a pas de palettes dans le document
                    ' Parcel case of the BOM layout, reached when the delivery has no pallet. It
                    ' runs the same four steps with SSCCCol in place of SSCCPal and PK in place of
                    ' 201: a single parcel to its parent, group building with transitive merge,
                    ' writing the groups, then writing the leftovers.
                    Dim ListeColImbriquesSSCCColMulti As List(Of String) = New List(Of String)
                    ' Candidates are ingredients that sit in a parcel and carry no pallet code.
                    Dim oDV_LinesICol As New DataView(oDT_Lines, "[TreeType] = 'I' AND [SSCCCol] IS NOT NULL AND [SSCCPal] IS NULL", "", DataViewRowState.CurrentRows)
                    For Each oRow As DataRow In oDT_Lines.Rows
                        ListeColImbriquesSSCCColMulti.Clear()
                        If oRow("TreeType") = "S" Then
                            For Each oRowI As DataRow In oDV_LinesICol.ToTable.Rows
                                If oRow("ItemCode") = oRowI("Father") AndAlso oRow("VisOrder") = oRowI("VisOrderFather") Then
                                    If Not ListeColImbriquesSSCCColMulti.Contains(oRowI("SSCCCol").ToString) Then
                                        ListeColImbriquesSSCCColMulti.Add(oRowI("SSCCCol").ToString)
                                    End If
                                End If
                            Next
                        End If
                        ' The same per-parent list as in the pallet branch above, applied to the
                        ' parcel code.
                        If ListeColImbriquesSSCCColMulti.Count = 1 Then
                            oRow("SSCCCol") = ListeColImbriquesSSCCColMulti(0).ToString
                            Dim ItemCode As String = oRow("ItemCode")
                            Dim VisOrder As Integer = oRow("VisOrder")
                            If oRow("TreeType") = "I" And ItemCode = oRow("Father") And VisOrder = oRow("VisOrderFather") Then
                                oRow.Delete()
                            End If
                        End If
                    Next
                    ' A view over ingredient rows; as in the pallet case, it is copied per loop so
                    ' the current SSCCCol and Father values are read.
                    Dim oDV_LinesI As New DataView(oDT_Lines, "[TreeType] = 'I'", "", DataViewRowState.CurrentRows)
                    Dim ListColis As New List(Of LotSSCC)
                    Dim NuméroColis As Integer = 1

                    Dim LastNumItem As Integer = -1
                    Dim BoolIsMultiSSCC As Boolean = False
                    For Each oRow As DataRow In oDT_Lines.Rows
                        ' Same opening rule as the pallet case. The pallet case never runs in the
                        ' same call, so no earlier group marking interferes.
                        If oRow("TreeType") = "S" And oRow("VisOrder") > LastNumItem And oRow("MultiSSCC") = "N" Then
                            LastNumItem = oRow("VisOrder")
                            Dim MainItemCode As String = oRow("ItemCode").ToString
                            LastNumItem = oRow("VisOrder")
                            'Création d'un colis
                            Dim InfoColis As New LotSSCC(NuméroColis)
                            'Si l'article matère est mono colis, alors [SSCCCol]<>'' et on rattache les ingrédients mono colis au colis
                            'Si l'article matère est multi colis, alors [SSCCCol]='' donc il faut ajouter tous les ingrédients mono colis AINSI QUE pour chaque ingrédient multicolis, il faut ajouter tous les colis (ET CONTINUER TANT QUE C'EST VRAI)
                            If String.IsNullOrEmpty(oRow("SSCCPal").ToString) Then 'article matère sans colis imbriqué
                                'On part du principe qu'il n'y a que des colis de même type, donc louche...
                                For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                    ' Seeds the group with the parent's ingredient parcel codes
                                    ' that are non-empty and appear in the delivery's parcel list.
                                    If (MainItemCode = oRowI("Father") AndAlso oRow("VisOrder") = oRowI("VisOrderFather")) And (ListeSSCCCol.Contains(oRowI("SSCCCol"))) AndAlso (Not String.IsNullOrEmpty(oRowI("SSCCCol").ToString)) Then
                                        InfoColis.Add(oRowI("SSCCCol").ToString)
                                    End If
                                Next
                            End If
                            ' Transitive merge over later parents, matching through parcel codes
                            ' instead of pallet codes.
                            Dim ContinueSearchMultiColis As Boolean = True
                            Do While ContinueSearchMultiColis
                                ContinueSearchMultiColis = False
                                For Each oRow2 As DataRow In oDT_Lines.Rows
                                    If oRow2("TreeType") = "S" And oRow2("VisOrder") > LastNumItem And oRow2("MultiSSCC") = "N" Then
                                        For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                            If oRow2("ItemCode") = oRowI("Father") AndAlso oRow2("VisOrder") = oRowI("VisOrderFather") AndAlso InfoColis.Liste.Contains(oRowI("SSCCCol").ToString) Then
                                                BoolIsMultiSSCC = True
                                                oRow2("MultiSSCC") = "Y"
                                                ContinueSearchMultiColis = True
                                                Exit For
                                            End If
                                        Next
                                        If BoolIsMultiSSCC = True Then
                                            For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                                If oRow2("ItemCode") = oRowI("Father") AndAlso oRow2("VisOrder") = oRowI("VisOrderFather") Then
                                                    InfoColis.Add(oRowI("SSCCCol").ToString)
                                                End If
                                            Next
                                            BoolIsMultiSSCC = False
                                        End If
                                    End If
                                Next
                            Loop
                            ListColis.Add(InfoColis)

                            NuméroColis = NuméroColis + 1
                        End If
                    Next

                    ' A quoted list of every grouped parcel code, or ('') when there is none, for
                    ' the IN and NOT IN filters below.
                    Dim ColListLotString As String = ""
                    For Each FinColis As LotSSCC In ListColis
                        For Each My_SSCCCol As String In FinColis.Liste
                            ColListLotString &= "'" & My_SSCCCol & "',"
                        Next
                    Next
                    If ColListLotString.Length > 0 Then
                        AddLog("TX2 GENEREDESADV ColListLotString non vide:" & ColListLotString, 5)
                        ColListLotString = "(" & Left(ColListLotString, ColListLotString.Length - 1) & ")"
                    Else
                        AddLog("TX2 GENEREDESADV ColListLotString vide:" & ColListLotString, 5)
                        ColListLotString = "('')"
                    End If

                    'FinColis : Ecriture des colis complets contenant toutes les références de 2 listes confondus (imbriquées et directement dans les colis)
                    For Each FinColis As LotSSCC In ListColis
                        ' One CPS per grouped parcel with parent 1 and PK as package type. The
                        ' group's item lines follow the last of these parcels.
                        For Each My_SSCCCol As String In FinColis.Liste
                            lsContent.Append("CPS01")
                            lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                            lsContent.AppendLine(StrToXCar("1", 12, " ", True))
                            lsContent.Append("PAC01")
                            lsContent.Append(StrToXCar("1", 8, "0", False))
                            lsContent.Append(StrToXCar("PK", 17, " ", True))
                            lsContent.Append("91 ")
                            lsContent.AppendLine(StrToXCar("", 35, " ", True))
                            lsContent.Append("PCI01")
                            lsContent.AppendLine("33E")
                            lsContent.Append("GIN01")
                            lsContent.Append("BJ ")
                            lsContent.AppendLine(StrToXCar(My_SSCCCol, 70, " ", True))
                            itemp = itemp + 1
                        Next

                        ' Parents with neither code are written once for each group that holds a
                        ' parcel of one of their ingredients.
                        Dim oDV_LinesS2 As New DataView(oDT_Lines, "[SSCCCol] IS NULL AND [SSCCPal] IS NULL AND [TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                        For Each oRowS As DataRow In oDV_LinesS2.ToTable.Rows
                            Dim MainItemCode As String = oRowS("ItemCode").ToString
                            Dim VisOrder As Integer = oRowS("VisOrder")
                            For Each oRowI As DataRow In oDV_LinesI.ToTable.Rows
                                If (MainItemCode = oRowI("Father") AndAlso VisOrder = oRowI("VisOrderFather")) And FinColis.Liste.Contains(oRowI("SSCCCol")) Then
                                    DESADVCreateLIN(lsContent, oRowS, LineNumber)
                                    Exit For
                                End If
                            Next
                        Next

                        ' Non-ingredient rows whose parcel belongs to the current group.
                        Dim oDV_Rest As New DataView(oDT_Lines, "[TreeType] <> 'I' AND [SSCCCol] IN " & ColListLotString, "", DataViewRowState.CurrentRows)
                        For Each oRow As DataRow In oDV_Rest.ToTable.Rows
                            If FinColis.Liste.Contains(oRow("SSCCCol")) Then
                                DESADVCreateLIN(lsContent, oRow, LineNumber)
                            End If
                        Next
                    Next

                    'Traiter les colis sans palette OU contenant des articles pas imbriqués dans les palettes
                    Dim oDV_Col_SansPalListe As New DataView(oDT_Col, "[SSCCCol] NOT IN " & ColListLotString, "", DataViewRowState.CurrentRows)
                    ' Each parcel outside every group gets its own CPS, followed by all lines with
                    ' that parcel code, ingredients included.
                    If oDV_Col_SansPalListe.Count > 0 Then
                        For Each oRowCol As DataRow In oDV_Col_SansPalListe.ToTable.Rows
                            Dim ColSSCC As String = oRowCol("SSCCCol").ToString
                            lsContent.Append("CPS01")
                            lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                            lsContent.AppendLine(StrToXCar("1", 12, " ", True))
                            lsContent.Append("PAC01")
                            lsContent.Append(StrToXCar("1", 8, "0", False))
                            lsContent.Append(StrToXCar("PK", 17, " ", True))
                            lsContent.Append("91 ")
                            lsContent.AppendLine(StrToXCar("", 35, " ", True))
                            lsContent.Append("PCI01")
                            lsContent.AppendLine("33E")
                            lsContent.Append("GIN01")
                            lsContent.Append("BJ ")
                            lsContent.AppendLine(StrToXCar(ColSSCC, 70, " ", True))

                            Dim oDV_LinesColNoPalSSCCCol As New DataView(oDT_Lines, "[SSCCCol] = '" & Objets.StrClean(ColSSCC, False) & "'", "", DataViewRowState.CurrentRows)
                            For Each oRowS As DataRow In oDV_LinesColNoPalSSCCCol.ToTable.Rows
                                DESADVCreateLIN(lsContent, oRowS, LineNumber)
                            Next
                            itemp = itemp + 1
                        Next
                    End If
                End If
            Else
                'Articles ni sur palette ni en colis : sous le CPS 1
                For Each oRowL As DataRow In oDV_Lines.ToTable.Rows
                    ' LineNumber, declared before the layout choice and starting at 1, is handed
                    ' to every DESADVCreateLIN call in both layouts.
                    DESADVCreateLIN(lsContent, oRowL, LineNumber)
                Next
                'Palettes, avec leurs colis ou leurs articles
                For Each oRowPal As DataRow In oDT_Pal.Rows
                    ' Each pallet becomes one CPS with parent 1, and NumeroPalette keeps its
                    ' number so the parcels written inside can point back to it.
                    Dim PalSSCC As String = oRowPal("SSCCPal").ToString
                    Dim NumeroPalette As Integer = itemp
                    lsContent.Append("CPS01")
                    lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                    lsContent.AppendLine(StrToXCar("1", 12, " ", True))
                    lsContent.Append("PAC01")
                    lsContent.Append(StrToXCar("1", 8, "0", False))
                    lsContent.Append(StrToXCar("201", 17, " ", True))
                    lsContent.Append("91 ")
                    lsContent.AppendLine(StrToXCar("", 35, " ", True))
                    lsContent.Append("PCI01")
                    lsContent.AppendLine("33E")
                    lsContent.Append("GIN01")
                    lsContent.Append("BJ ")
                    lsContent.AppendLine(StrToXCar(PalSSCC, 70, " ", True))
                    ' The parcels recorded on this pallet in the parcel table; their count goes
                    ' into a second PAC of the pallet CPS.
                    Dim oDV_ColisPal As New DataView(oDT_Col, "[SSCCPal] = '" & Objets.StrClean(PalSSCC, False) & "'", "", DataViewRowState.CurrentRows)
                    Dim NbColisPal As Integer = oDV_ColisPal.Count
                    If NbColisPal > 0 Then
                        lsContent.Append("PAC01")
                        lsContent.Append(StrToXCar(NbColisPal.ToString, 8, "0", False))
                        lsContent.Append(StrToXCar("PK", 17, " ", True))
                        lsContent.Append("91 ")
                        lsContent.AppendLine(StrToXCar("", 35, " ", True))
                        ' When the pallet holds parcels, its number is consumed here, and the
                        ' parcels take the numbers that follow. A pallet at 2 with two parcels
                        ' gives parcels 3 and 4, and the next pallet gets 5.
                        itemp = itemp + 1
                        For Each oRowCol As DataRow In oDV_ColisPal.ToTable.Rows
                            Dim ColSSCC As String = oRowCol("SSCCCol").ToString
                            ' Each parcel on the pallet needs at least one line carrying both
                            ' codes, otherwise generation fails naming both SSCCs. The parcel's
                            ' CPS gives NumeroPalette as its parent.
                            Dim oDV_LinesPalCol As New DataView(oDT_Lines, "[SSCCPal] = '" & Objets.StrClean(PalSSCC, False) & "' AND [SSCCCol] = '" & Objets.StrClean(ColSSCC, False) & "'", "", DataViewRowState.CurrentRows)
                            Dim NbLignesCol As Integer = oDV_LinesPalCol.Count
                            If NbLignesCol > 0 Then
                                lsContent.Append("CPS01")
                                lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                                lsContent.AppendLine(StrToXCar(CStr(NumeroPalette), 12, " ", True))
                                lsContent.Append("PAC01")
                                lsContent.Append(StrToXCar("1", 8, "0", False))
                                lsContent.Append(StrToXCar("PK ", 17, " ", True))
                                lsContent.Append("91 ")
                                lsContent.AppendLine(StrToXCar("", 35, " ", True))
                                lsContent.Append("PCI01")
                                lsContent.AppendLine("33E")
                                lsContent.Append("GIN01")
                                lsContent.Append("BJ ")
                                lsContent.AppendLine(StrToXCar(ColSSCC, 70, " ", True))
                                For Each oRowL As DataRow In oDV_LinesPalCol.ToTable.Rows
                                    DESADVCreateLIN(lsContent, oRowL, LineNumber)
                                Next
                                itemp = itemp + 1
                            Else
                                Throw New Exception("Pas d'article dans le colis (" & ColSSCC & ") qui est dans la palette (" & PalSSCC & ")")
                            End If
                        Next
                        ' A pallet with parcels lists only the lines of its parcels, so lines
                        ' carrying this pallet code and no parcel are not written for it.
                        Continue For
                    End If
                    ' Pallet without parcels: its lines follow the pallet CPS directly. An empty
                    ' pallet aborts generation, so the counter advances only after lines are
                    ' written.
                    Dim oDV_LinesPalSansCol As New DataView(oDT_Lines, "[SSCCPal] = '" & Objets.StrClean(PalSSCC, False) & "' AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
                    Dim NbLignesPal As Integer = oDV_LinesPalSansCol.Count
                    If NbLignesPal > 0 Then
                        For Each oRowL As DataRow In oDV_LinesPalSansCol.ToTable.Rows
                            DESADVCreateLIN(lsContent, oRowL, LineNumber)
                        Next
                        itemp = itemp + 1
                    Else
                        Throw New Exception("Pas d'article dans la palette (" & PalSSCC & ")")
                    End If
                Next

                'Colis sans palette
                For Each oRowCol As DataRow In oDV_Col.ToTable.Rows
                    ' Pallet-less parcels come from the same view used for the summary count. Each
                    ' gets a CPS with parent 1 and its lines. The CPS is appended before the
                    ' emptiness check, but the exception discards the whole result anyway.
                    Dim ColSSCC As String = oRowCol("SSCCCol").ToString
                    Dim oDV_LinesColSansPal As New DataView(oDT_Lines, "[SSCCPal] IS NULL AND [SSCCCol] = '" & Objets.StrClean(ColSSCC, False) & "'", "", DataViewRowState.CurrentRows)
                    Dim NbLignesColSansPal As Integer = oDV_LinesColSansPal.Count
                    lsContent.Append("CPS01")
                    lsContent.Append(StrToXCar(itemp.ToString, 12, " ", True))
                    lsContent.AppendLine(StrToXCar("1", 12, " ", True))
                    lsContent.Append("PAC01")
                    lsContent.Append(StrToXCar("1", 8, "0", False))
                    lsContent.Append(StrToXCar("PK", 17, " ", True))
                    lsContent.Append("91 ")
                    lsContent.AppendLine(StrToXCar("", 35, " ", True))
                    lsContent.Append("PCI01")
                    lsContent.AppendLine("33E")
                    lsContent.Append("GIN01")
                    lsContent.Append("BJ ")
                    lsContent.AppendLine(StrToXCar(ColSSCC, 70, " ", True))
                    If NbLignesColSansPal > 0 Then
                        For Each oRowL As DataRow In oDV_LinesColSansPal.ToTable.Rows
                            DESADVCreateLIN(lsContent, oRowL, LineNumber)
                        Next
                        itemp = itemp + 1
                    Else
                        Throw New Exception("Pas d'article dans le colis (" & ColSSCC & ")")
                    End If
                Next
            End If


        Else
            ' Reached when the delivery has no pallet, no pallet-less parcel and no loose line.
            Throw New Exception("Le bon de livraison ne contient pas de ligne valide pour le format DESADV TX2")
        End If

        ' The whole content is upper-cased on return, including names, addresses and SSCC codes.
        Return lsContent.ToString.ToUpper

    End Function

#End Region


End Class
