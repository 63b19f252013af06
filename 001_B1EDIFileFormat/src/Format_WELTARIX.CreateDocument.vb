' Reads an EDIFACT-style invoice file, one segment per line with '+' separated elements, and turns
' each UNH message in it into a purchase invoice draft in SAP Business One, based on the goods
' receipts already made against the referenced purchase order. Parsing walks the file line by line
' with a StringReader, keeping the current line in buf and its split elements in stra; each block
' checks the segment tag, reads what it needs, then advances. Invoice lines are first gathered
' into a DataTable, then matched against receipt quantities before draft lines are written. All
' drafts share one transaction: any blocking problem rolls everything back and returns Retry, any
' exception rolls back and rethrows.
Imports B1_EDI_FileFormat.modFileFormatTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.SBOTools

Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

#Region "CreateDocument"
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        ' IIf yields an empty word or "not", so the log reads for example "oDoc is  nothing" when
        ' no document was passed in.
        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn is " & IIf(ADOcn Is Nothing, "", "not") & " nothing)", 4)

        ' Sender address comes from DefaultExpMail and falls back to the MailSupport setting when
        ' that one is not configured.
        Dim LoginSubject As String = GlobalGetSetting(AppName, "ConfigCon", "DefaultExpMail", GlobalGetSetting(AppName, "ConfigCon", "MailSupport", "", Nothing), Nothing)
        Dim ADRDestMail As String = pEMAILADRERRSBO
        Dim ObjetMail As String = "Import B1-EDI Weltarix : Réception non créée"
        Dim sPRefCRef As String = ""

        Dim DocDate As Date
        Dim bError As Boolean = False
        Dim MailServer As String = GlobalGetSetting(AppName, "ConfigCon", "ServeurSMTP", "", Nothing)
        Dim MailLogin As String = GlobalGetSetting(AppName, "ConfigCon", "LoginSMTP", "", Nothing)
        ' The SMTP password is stored encrypted in the settings and decrypted here for
        ' SendMailForRetry.
        Dim MailPass As String = StrDecrypt(GlobalGetSetting(AppName, "ConfigCon", "passSMTP", "", Nothing), "ENCRYPTION_KEY_PLACEHOLDER", False)
        Dim sSQL As String = ""
        Dim sSupAdrCode As String = ""
        Dim CardCode As String = ""
        Dim tmpNoCde As Integer = -1
        Dim tmpNoLigneOrder As Integer = -1
        Dim tmpQtyPack As Integer = -1
        Dim NumAtCard As String = ""
        Dim tmpGLN As String = ""
        Dim tmpRefClient As String = ""
        Dim tmpitemcode As String = ""
        Dim tmpQty As Double = -1
        Dim tmpPU As Double = -1
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
        Dim oRecordSet2 As SAPbobsCOM.Recordset = Nothing
        Dim otmpDoc As SAPbobsCOM.Documents = Nothing
        Dim buf As String = String.Empty
        Dim stra As String()
        Dim strr As IO.StringReader
        Dim i As Integer

        Try
            '---------- PREPARATION DU FICHIER ------------
            oRecordSet = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet2 = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", 5)
            ' OpenFile fills FileString, which is then read line by line; the same reader is
            ' shared by every parsing step below.
            OpenFile()
            strr = New IO.StringReader(FileString)
            stra = Nothing
            buf = strr.ReadLine
            ' An empty file has no first line, so it is rejected at once instead of being treated
            ' as zero invoices.
            If Not buf Is Nothing Then
                stra = buf.Split("+")
            Else
                Throw New Exception("Fichier vide")
            End If
            ' ------------  UNA   ------------
            'UNA:+.? '
            If Not buf Is Nothing And stra(0) = "UNA" Then
                buf = strr.ReadLine
                If Not buf Is Nothing Then
                    stra = buf.Split("+")
                End If
            Else
                Throw New Exception("Il n'y a pas d'enregistrement UNA.")
            End If
            ' ------------  UNB   ------------
            'UNB+UNOC:3+4010157000263:14+4031636000462:14+080612:1001+56659064'
            If Not buf Is Nothing And stra(0) = "UNB" Then
                ' The fourth '+'-separated element is taken whole, including any ':' qualifier,
                ' and used as the partner's global location number to find the supplier's
                ' CardCode.
                sSupAdrCode = stra(3) ' Numéro Fournisseur = Code Adresse
                buf = strr.ReadLine
                If Not buf Is Nothing Then
                    stra = buf.Split("+")
                End If
            Else
                Throw New Exception("Il n'y a pas d'enregistrement UNA.")
            End If

            ' An empty result leaves CardCode empty, so the catalogue lookup below finds no item
            ' and each line falls back to the barcode search.
            sSQL = "SELECT ""CardCode"" FROM ""OCRD"" WHERE ""GlblLocNum"" = '" & StrClean(sSupAdrCode, False) & "'"
            CardCode = GetSelect(sSQL)

            'Démarrage de la transaction
            StartTransaction("")

            ' Each pass handles one UNH message and adds one draft; the loop stops at the first
            ' segment after a message that is not UNH, or at end of file.
            Do While Not buf Is Nothing And stra(0) = "UNH"

                '---------- CREATION DE L'ENTETE ------------
                If otmpDoc Is Nothing Then otmpDoc = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)

                ' ------------  UNH  ------------
                ''UNH+9276+DESADV:D:01B:UN:EAN008'
                If Not buf Is Nothing And stra(0) = "UNH" Then 'Entete message
                    buf = strr.ReadLine
                    If Not buf Is Nothing Then
                        stra = buf.Split("+")
                    End If
                End If
                'BGM+351+2080020658616+84'
                If Not buf Is Nothing And stra(0) = "BGM" Then
                    ' BGM must have at least six elements; the sixth becomes the supplier
                    ' reference NumAtCard on the draft.
                    NumAtCard = stra(5) ' Numéro facture fournisseur
                    buf = strr.ReadLine
                    If Not buf Is Nothing Then
                        stra = buf.Split("+")
                    End If
                Else
                    Throw New Exception("Il n'y a pas d'enregistrement BGM.")
                End If
                ' ------------  DTM  ------------
                'DTM+137:2108201208:203'
                If Not buf Is Nothing And stra(0) = "DTM" And stra(1) = "137" Then ' Date doc
                    DocDate = DStr2Date(stra(2))
                End If
                ' The date line is not consumed by the test above, so this loop moves past it
                ' together with any further DTM and FTX lines.
                Do While Not buf Is Nothing And (stra(0) = "DTM" Or stra(0) = "FTX")
                    buf = strr.ReadLine
                    If Not buf Is Nothing Then
                        stra = buf.Split("+")
                    End If
                Loop

                'NAD+BY+3021632000004::0160'
                '<!> Pas d'enregistrement NAD dans la facture
                'NAD+SU+4031636000462::0160'
                '<!> Pas d'enregistrement NAD dans la facture

                '----Infos N° Commande----
                If Not buf Is Nothing And stra(0) = "RFF" And stra(1) = "ON" Then
                    tmpNoCde = Right(stra(2), stra(2).Length - 1)
                    buf = strr.ReadLine
                    If Not buf Is Nothing Then
                        stra = buf.Split("+")
                    End If
                End If
                '----Infos pied de page----
                Do While Not buf Is Nothing And (stra(0) = "DTM" Or stra(0) = "RFF" Or stra(0) = "NAD" Or stra(0) = "TAX" Or stra(0) = "MOA" Or stra(0) = "CUX" Or stra(0) = "PAT" Or stra(0) = "PCD")
                    buf = strr.ReadLine
                    If Not buf Is Nothing Then
                        stra = buf.Split("+")
                    End If
                Loop

                ' Lines of the current message are buffered here first, so the order and receipts
                ' are only queried once the whole message has been parsed.
                Dim myTable As DataTable = New DataTable("dtLine")
                myTable.Columns.Add("CodeBars", Type.GetType("System.String"))
                myTable.Columns.Add("SubCatNum", Type.GetType("System.String"))
                myTable.Columns.Add("ItemCode", Type.GetType("System.String"))
                myTable.Columns.Add("Quantity", Type.GetType("System.Double"))
                myTable.Columns.Add("UnitPrice", Type.GetType("System.Double"))
                myTable.Columns.Add("POR1DocNum", Type.GetType("System.Int32"))
                myTable.Columns.Add("POR1VisOrder", Type.GetType("System.Int32"))
                ' ----------- LINS DETAIL  -----------
                Do While Not buf Is Nothing And stra(0) = "LIN"
                    If Not buf Is Nothing And stra(0) = "LIN" Then
                        ' The EAN in element 3 is optional; an empty value turns off the barcode
                        ' fallback for this line.
                        If stra.Length > 3 Then
                            tmpGLN = stra(3)
                        Else
                            tmpGLN = ""
                        End If

                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Else
                        Throw New Exception("Il n'y a pas d'enregistrement LIN.")
                    End If

                    'PIA+1+1000102076-620:SA'
                    If Not buf Is Nothing And stra(0) = "PIA" Then
                        ' Element 2 of PIA is the supplier's article reference, used for the OSCN
                        ' catalogue lookup.
                        tmpRefClient = stra(2)
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Else
                        Throw New Exception("Il n'y a pas d'enregistrement PIA.")
                    End If

                    ' Looks up the supplier's catalogue number for this reference, keeping only
                    ' items whose U_BLOQUE is 'N'; spaces are replaced by underscores after
                    ' trimming, so " AB 12 " matches "AB_12".
                    sSQL = "SELECT a.""ItemCode"" FROM ""OSCN"" s "
                    sSQL += "INNER JOIN OITM a ON a.""ItemCode"" = s.""ItemCode"" "
                    ' When IsB1HVersion is set the statement uses TRIM, otherwise the equivalent
                    ' RTRIM(LTRIM()) form.
                    If IsB1HVersion Then
                        sSQL += "WHERE s.""CardCode"" = '" & StrClean(CardCode, False) & "' AND s.""Substitute"" = REPLACE(TRIM('" & StrClean(tmpRefClient, False) & "'),' ','_') AND a.""U_BLOQUE"" = 'N' "
                    Else
                        sSQL += "WHERE s.""CardCode"" = '" & StrClean(CardCode, False) & "' AND s.""Substitute"" = REPLACE(RTRIM(LTRIM('" & StrClean(tmpRefClient, False) & "')),' ','_') AND a.""U_BLOQUE"" = 'N' "
                    End If
                    tmpitemcode = GetSelect(sSQL)
                    'RECUPERATION DU CODE ARTICLE
                    If tmpitemcode = "" Then
                        ' Falls back to matching the EAN against OITM.CodeBars, with the same
                        ' U_BLOQUE filter.
                        If tmpGLN <> "" Then
                            sSQL = "SELECT ""ItemCode"" FROM ""OITM"" WHERE ""CodeBars"" = '" & StrClean(tmpGLN, False) & "' AND ""U_BLOQUE"" = 'N'"
                            tmpitemcode = GetSelect(sSQL)
                        End If
                    End If

                    ' An unknown item does not stop parsing; the message is appended and the line
                    ' is still stored with an empty ItemCode, so one mail can list every problem
                    ' in the file.
                    If tmpitemcode = "" Then
                        bError = True
                        sPRefCRef &= "L'article EAN '" & tmpGLN & "' et numéro de fournisseur '" & tmpRefClient & "'n'est pas présent dans SAP."
                        AddLog("Pas d'ItemCode dans SAP : " & sPRefCRef, 3)
                    End If

                    'IMD+F++::: Description Article'
                    '<!> Pas d'enregistrement IMD dans la facture
                    Do While Not buf Is Nothing And stra(0) = "IMD"
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Loop

                    'QTY+12:1.000'
                    If Not buf Is Nothing And stra(0) = "QTY" Then
                        ' The quantity is element 2 and is converted implicitly to Double.
                        tmpQty = stra(2)
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Else
                        Throw New Exception("Il n'y a pas d'enregistrement QTY.")
                    End If
                    'MOA+124:-4752.36'
                    '<!> Pas d'enregistrement MOA dans la facture
                    Do While Not buf Is Nothing And stra(0) = "MOA"
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Loop
                    'PRI+AAB:::1'
                    If Not buf Is Nothing And stra(0) = "PRI" And stra(1) = "AAB" Then
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Else
                        Throw New Exception("Il n'y a pas d'enregistrement QTY.")
                    End If
                    'PRI+AAA:2.373::/VQM+PCE...:1'
                    If Not buf Is Nothing And stra(0) = "PRI" And stra(1) = "AAA" Then
                        ' The dot is replaced by a comma before the implicit conversion to Double,
                        ' which suits a culture using a comma as decimal separator: "2.373"
                        ' becomes "2,373", read as 2.373.
                        tmpPU = stra(2).Replace(".", ",")


                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    End If
                    'RFF+ON:498139'
                    'RFF+LI:40'
                    If Not buf Is Nothing And stra(0) = "RFF" Then
                        ' Element 2 minus its first character goes to tmpNoLigneOrder; element 3
                        ' minus its last character, less one, goes to tmpQtyPack, so "40'" gives
                        ' 39. Without RFF both keep the previous line's values.
                        tmpNoLigneOrder = Right(stra(2), stra(2).Length - 1)
                        tmpQtyPack = CInt(Left(stra(3), stra(3).Length - 1)) - 1
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    End If
                    'TAX+7+VAT+++:::20+S'
                    '<!> Pas d'enregistrement TAX dans la facture


                    Do While Not buf Is Nothing And (stra(0) = "TAX" Or stra(0) = "ALC" Or stra(0) = "PCD" Or stra(0) = "MOA")
                        buf = strr.ReadLine
                        If Not buf Is Nothing Then
                            stra = buf.Split("+")
                        End If
                    Loop

                    ' Column order matters: tmpNoLigneOrder lands in POR1DocNum and tmpQtyPack in
                    ' POR1VisOrder.
                    myTable.Rows.Add(tmpGLN, tmpRefClient, tmpitemcode, tmpQty, tmpPU, tmpNoLigneOrder, tmpQtyPack)
                    '----------- LIGNE SUIVANTE ------------
                Loop

                'UNS+S'
                '<!> Pas d'enregistrement UNS dans la facture
                'CNT+2:2'
                '<!> Pas d'enregistrement CNT dans la facture
                'AAA++'
                'Avant Dernier ENREGISTREMENT GLOBAL
                'UNT+70+5886_1'
                'ENREGISTREMENT Dernier LIGNE
                'UNE+1+5886_1'
                'ENREGISTREMENT FIN DE BON DE LIVRAISON


                'ENREGISTREMENT Dernier LIGNE
                Do While Not buf Is Nothing And (stra(0) = "UNS" Or stra(0) = "CNT" Or stra(0) = "MOA" Or stra(0) = "TAX" Or stra(0) = "UNT")
                    buf = strr.ReadLine
                    If Not buf Is Nothing Then
                        stra = buf.Split("+")
                    End If
                Loop

                AddLog("Fin de lecture du fichier", 3)

                'Nouvelle facture créée a partir de la réception
                Dim oDocPDN As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                ' The draft is typed as a purchase invoice, so adding it creates an invoice draft
                ' rather than a posted invoice.
                otmpDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices
                ' Finds a goods receipt line based on a line of the purchase order with this
                ' DocNum (base type 22 is the purchase order); its header supplies partner,
                ' addresses and user fields for the draft.
                sSQL = "SELECT TOP 1 rl.""DocEntry"" FROM OPOR c "
                sSQL += "INNER JOIN POR1 cl ON c.""DocEntry"" = cl.""DocEntry"" "
                sSQL += "INNER JOIN PDN1 rl ON rl.""BaseEntry"" = cl.""DocEntry"" AND rl.""BaseLine"" = cl.""LineNum"" AND rl.""BaseType"" = 22 "
                sSQL += "INNER JOIN OPDN r ON r.""DocEntry"" = rl.""DocEntry"" "
                sSQL &= "WHERE c.""DocNum"" = " & tmpNoCde.ToString
                oRecordSet.DoQuery(sSQL)
                If Not oRecordSet.EoF Then
                    If oDocPDN.GetByKey(oRecordSet.Fields.Item("DocEntry").Value) Then
                        otmpDoc.CardCode = oDocPDN.CardCode
                        otmpDoc.DocDate = DocDate
                        otmpDoc.TaxDate = DocDate
                        otmpDoc.NumAtCard = NumAtCard
                        otmpDoc.ShipToCode = oDocPDN.ShipToCode
                        otmpDoc.PayToCode = oDocPDN.PayToCode
                        otmpDoc.AddressExtension.BillToStreet = oDocPDN.AddressExtension.BillToStreet
                        otmpDoc.AddressExtension.BillToStreetNo = oDocPDN.AddressExtension.BillToStreetNo
                        otmpDoc.AddressExtension.BillToBlock = oDocPDN.AddressExtension.BillToBlock
                        otmpDoc.AddressExtension.BillToCity = oDocPDN.AddressExtension.BillToCity
                        otmpDoc.AddressExtension.BillToZipCode = oDocPDN.AddressExtension.BillToZipCode
                        otmpDoc.AddressExtension.BillToCountry = oDocPDN.AddressExtension.BillToCountry
                        otmpDoc.AddressExtension.ShipToStreet = oDocPDN.AddressExtension.ShipToStreet
                        otmpDoc.AddressExtension.ShipToStreetNo = oDocPDN.AddressExtension.ShipToStreetNo
                        otmpDoc.AddressExtension.ShipToBlock = oDocPDN.AddressExtension.ShipToBlock
                        otmpDoc.AddressExtension.ShipToCity = oDocPDN.AddressExtension.ShipToCity
                        otmpDoc.AddressExtension.ShipToZipCode = oDocPDN.AddressExtension.ShipToZipCode
                        otmpDoc.AddressExtension.ShipToCountry = oDocPDN.AddressExtension.ShipToCountry
                        'UDF ENTETE
                        DI.UserFieldsCopy(oDocPDN, otmpDoc, False)
                    Else
                        Throw New Exception("Le document avec le docEntry '" & oRecordSet.Fields.Item("DocEntry").Value.ToString & "' n'est pas accessible : " & SBOcomp.GetLastErrorDescription)
                    End If
                Else
                    ' No receipt yet for the order is a retryable state rather than a failure, so
                    ' control jumps straight to the retry handling below.
                    bError = True
                    sPRefCRef &= "La réception n'est pas encore créée, le fichier est transféré dans le dossier Retry pour qu'il soit retraité au prochaine import." & vbCrLf
                    AddLog("Réception non créée : " & sPRefCRef, 3)
                    GoTo LineErrorCreated
                End If

                Dim nbLine As Integer = 0
                Dim iL As Integer = 0
                Dim tmpTVAamount As Double = 0
                Dim dataView As DataView = New DataView(myTable)
                Dim codeArticleErrorPrice As New List(Of String)
                ' These Doubles are created with New only to start them at zero; they are refilled
                ' for every line.
                Dim tmpQtyOrdered As New Double
                Dim tmpQtyDelivered As New Double
                Dim tmpCreate As Boolean = False
                Dim tmpQtyError As New Double
                For Each row As DataRowView In dataView
                    tmpCreate = False
                    tmpQty = CDbl(row.Item("Quantity"))
                    tmpitemcode = CStr(row.Item("ItemCode"))
                    tmpPU = CDbl(row.Item("UnitPrice"))
                    tmpQtyPack = CInt(row.Item("POR1VisOrder"))
                    tmpNoLigneOrder = CInt(row.Item("POR1DocNum"))

                    ' Lines whose item could not be resolved were already reported during parsing
                    ' and are skipped here.
                    If tmpitemcode = "" Then GoTo NextLine

                    ' OPT1_EDI_OpenCreQty returns, for the order and item, the open quantities
                    ' used by the checks below. An empty OPORItemCode together with U_OPORDocNum =
                    ' -1 means the item is not on the order.
                    sSQL = "SELECT * FROM ""OPT1_EDI_OpenCreQty""(" & tmpNoCde.ToString & ",'" & StrClean(tmpitemcode, False) & "')"
                    oRecordSet.DoQuery(sSQL)
                    If Not oRecordSet.EoF Then
                        If oRecordSet.Fields.Item("OPORItemCode").Value = "" And oRecordSet.Fields.Item("U_OPORDocNum").Value = -1 Then
                            bError = True
                            sPRefCRef &= "L'article '" & tmpitemcode & "' avec la quantité " & tmpQty.ToString & " n'est pas présent dans la commande."
                            AddLog("Produit absent de la commande : " & sPRefCRef, 3)
                            GoTo NextLine
                        End If
                        tmpQtyOrdered = CDbl(oRecordSet.Fields.Item("SumOpenQty").Value)
                        tmpQtyDelivered = CDbl(oRecordSet.Fields.Item("RecepOpenQty").Value)
                        'Test quantité ouverte CDE + REC > Qty Facture
                        If tmpQty > tmpQtyOrdered Then
                            bError = True
                            sPRefCRef &= "La quantité ouverte '" & tmpQtyOrdered.ToString & "' dans la commande et la/les réception(s) pour l'article '" & tmpitemcode & "' est insuffisante pour une facturation de " & tmpQty.ToString & " !"
                            AddLog("Quantité ouverte commande + réception(s) insuffisante : " & sPRefCRef, 3)
                            GoTo NextLine
                        End If

                        'Test si il y a une réception
                        If oRecordSet.Fields.Item("NbRecep").Value = 0 Then
                            bError = True
                            sPRefCRef &= "La réception de l'article '" & tmpitemcode & "' pour une quantité de " & tmpQty.ToString & " n'est pas encore créée."
                            AddLog("Réception non créée à l'article: " & sPRefCRef, 3)
                            GoTo NextLine
                        End If
                        'Test quantité ouverte RecLine < Qty Facture
                        If tmpQty > tmpQtyDelivered Then
                            bError = True
                            sPRefCRef &= "La quantité ouverte '" & tmpQtyDelivered.ToString & "' de l'article '" & tmpitemcode & "' dans la/les réception(s) est inférieure à la quantité demandée '" & tmpQty.ToString & "'."
                            AddLog("Quantité ouverte réception insuffisante: " & sPRefCRef, 3)
                            GoTo NextLine
                        End If
                        '---- nouvelle méthode
                        sSQL = "SELECT * FROM ""OPT1_EDI_InfoReception""(" & tmpNoCde.ToString & ",'" & StrClean(tmpitemcode, False) & "')"
                        oRecordSet2.DoQuery(sSQL)
                        ' "=" CASE 1
                        While Not oRecordSet2.EoF
                            ' First pass: a receipt whose open quantity equals the invoiced
                            ' quantity takes the whole line.
                            If oRecordSet2.Fields.Item("OpenCreQty").Value = tmpQty Then
                                tmpCreate = True
                                If oDocPDN.GetByKey(oRecordSet2.Fields.Item("DocEntry").Value) Then
                                    CreateDraftLine(otmpDoc, nbLine, oRecordSet2, row, oDocPDN, iL, tmpTVAamount, codeArticleErrorPrice, tmpQty)
                                    Exit While
                                Else
                                    Throw New Exception("Le document avec le docEntry '" & oRecordSet2.Fields.Item("DocEntry").Value.ToString & "' n'est pas accessible : " & ocomp.GetLastErrorDescription)
                                End If
                            End If
                            oRecordSet2.MoveNext()
                        End While

                        ' Second pass: the first receipt with more open quantity than invoiced
                        ' takes the whole line.
                        If Not tmpCreate Then
                            oRecordSet2.MoveFirst()
                            While Not oRecordSet2.EoF
                                If oRecordSet2.Fields.Item("OpenCreQty").Value > tmpQty Then
                                    tmpCreate = True
                                    If oDocPDN.GetByKey(oRecordSet2.Fields.Item("DocEntry").Value) Then
                                        CreateDraftLine(otmpDoc, nbLine, oRecordSet2, row, oDocPDN, iL, tmpTVAamount, codeArticleErrorPrice, tmpQty)
                                        Exit While
                                    Else
                                        Throw New Exception("Le document avec le docEntry '" & oRecordSet2.Fields.Item("DocEntry").Value.ToString & "' n'est pas accessible : " & ocomp.GetLastErrorDescription)
                                    End If
                                End If
                                oRecordSet2.MoveNext()
                            End While
                        End If

                        ' Third pass: the quantity is spread over the receipts in query order. For
                        ' 10 invoiced against open 4, 3 and 5, lines of 4 and 3 are created,
                        ' leaving 3, and the last receipt gets 3.
                        If Not tmpCreate Then
                            tmpQtyError = tmpQty
                            oRecordSet2.MoveFirst()
                            Dim tmpQtyline As Double = -1
                            ' "<" CASE 3
                            While Not oRecordSet2.EoF
                                tmpQtyline = oRecordSet2.Fields.Item("OpenCreQty").Value
                                If oDocPDN.GetByKey(oRecordSet2.Fields.Item("DocEntry").Value) Then
                                    If tmpQtyError > tmpQtyline Then
                                        CreateDraftLine(otmpDoc, nbLine, oRecordSet2, row, oDocPDN, iL, tmpTVAamount, codeArticleErrorPrice, tmpQtyline)
                                        tmpQtyError -= tmpQtyline
                                    Else
                                        CreateDraftLine(otmpDoc, nbLine, oRecordSet2, row, oDocPDN, iL, tmpTVAamount, codeArticleErrorPrice, tmpQtyError)
                                        Exit While
                                    End If
                                Else
                                    Throw New Exception("Le document avec le docEntry '" & oRecordSet2.Fields.Item("DocEntry").Value.ToString & "' n'est pas accessible : " & ocomp.GetLastErrorDescription)
                                End If
                                oRecordSet2.MoveNext()
                            End While
                        End If
                        '----- Fin appel objet metier pour info
                    Else
                        ' A missing result row is not retried; the exception aborts the whole file
                        ' through the Catch block.
                        Throw New Exception("Le fichier " & Me.Item(0) & " de la facture n° " & NumAtCard & " n'a pas pu être traitée. La commande de référence n° " & tmpNoLigneOrder.ToString & " n'existe pas!")
                    End If
NextLine:
                Next
LineErrorCreated:

                ' Any flagged problem in this message sends the accumulated text by mail, rolls
                ' back the shared transaction, including drafts already added for earlier
                ' messages, and returns Retry.
                If bError Then
                    sPRefCRef = "Le fichier " & Me.Item(0) & " de la facture n° " & NumAtCard & "(issu de la commande n° " & tmpNoCde.ToString & ") n'a pas pu être traité." & vbCrLf & sPRefCRef
                    sPRefCRef &= vbCrLf & "le fichier est transféré dans le dossier Retry pour qu'il soit retraité au prochaine import."
                    SendMailForRetry(LoginSubject, ADRDestMail, ObjetMail, sPRefCRef, MailServer, MailLogin, MailPass)
                    If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    modFileFormatTools.ReleaseComObject(otmpDoc)
                    otmpDoc = Nothing
                    modFileFormatTools.ReleaseComObject(oRecordSet)
                    modFileFormatTools.ReleaseComObject(oRecordSet2)
                    CreateDocument = en_ResultType.Retry
                    Exit Function
                End If

                ' tmpTVAamount starts at zero for each message; only a non-zero value after all
                ' lines adds a single line on item NA9/AVAT for that amount and fills
                ' U_OPT1_EDI_PriceError.
                If tmpTVAamount <> 0 Then
                    With otmpDoc.Lines
                        .Add()
                        .ItemCode = "NA9/AVAT"
                        .Quantity = 1
                        .Price = tmpTVAamount
                    End With
                    Dim sListCodeArticleError As String = ""
                    For i = 0 To codeArticleErrorPrice.Count - 1
                        sListCodeArticleError &= "'" & StrClean(codeArticleErrorPrice(i), False) & "',"
                    Next
                    ' The trailing comma is dropped, so codes A and B give "'A','B'".
                    sListCodeArticleError = Left(sListCodeArticleError, sListCodeArticleError.Length - 1)
                    otmpDoc.UserFields.Fields.Item("U_OPT1_EDI_PriceError").Value = "Les articles " & sListCodeArticleError & " sont en écart de prix!"
                End If

                ' A failed Add throws, which rolls the whole transaction back in the Catch block.
                If otmpDoc.Add <> 0 Then Throw New Exception(SBOcomp.GetLastErrorDescription)
                modFileFormatTools.ReleaseComObject(otmpDoc)
                otmpDoc = Nothing
            Loop
            ' Commit only happens once every message has been added without error.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' -- libération des objets
            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSet2)
            CreateDocument = en_ResultType.Done

        Catch ex As Exception
            ' Rollback is skipped when no transaction is open, for example when the UNA or UNB
            ' checks fail before it starts.
            If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            If otmpDoc IsNot Nothing Then modFileFormatTools.ReleaseComObject(otmpDoc)
            If oRecordSet IsNot Nothing Then modFileFormatTools.ReleaseComObject(oRecordSet)
            If oRecordSet2 IsNot Nothing Then modFileFormatTools.ReleaseComObject(oRecordSet2)
            ' The error is kept on the object and then rethrown with the stack trace and the line
            ' being parsed, so the caller sees which segment caused the failure.
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            If buf Is Nothing Then
                Throw New Exception(ex.Message & vbCrLf & " (" & ex.StackTrace & ") (line is nothing)")
            Else
                Throw New Exception(ex.Message & vbCrLf & " (" & ex.StackTrace & ") (line=" & buf & ")")
            End If
        End Try

    End Function

#End Region

End Class
