' Builds a fixed-width ORDRSP order response text for one sales order, read from SAP Business One
' tables over an ADO connection. GenereORDRSP first gathers what it needs: company identity, the
' freight expense code, the order header, its addresses, freight amount, business partner with
' parent, contact, lines and a count of changed lines. It throws as soon as a required lookup
' returns the wrong number of rows, so no partial message is ever returned. It then appends header
' segments, optional freight and discount allowance segments, and one block of segments per order
' line, in a fixed order, to a StringBuilder. The count of changed lines sets both the message
' function code in BGM01 and the per-line action codes in LIN01, and the finished text is
' upper-cased before it is returned.
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

    ''' <summary>
    ''' Takes the order DocEntry as text and returns the whole message. Segments are written as a
    ''' tag followed by fields at the column positions given in the notes beside them, most ended by
    ''' AppendLine. Queries run one after another on the same connection. Any query error or missing
    ''' row ends the method with an exception, except the freight code lookup, which falls back to a
    ''' default.
    ''' </summary>
    Public Function GenereORDRSP(pDocEntry As String) As String
        'On lance le moteur de transfert
        Dim ResultString As New System.Text.StringBuilder("")
        Dim oCnx As ADODB.Connection = IXVINOR_SBOClass.SBOTools.GetADOcnx()

        Dim dtOADM As DataTable
        ' FreeZoneNo from the company record is used as the sender identifier in UNB01 and as the
        ' supplier reference in the RFF02 after NAD01 SU.
        dtOADM = ADOTools.QueryToDataTable(oCnx, "SELECT ""FreeZoneNo"", ""CompnyName"" FROM OADM", "OADM")

        ' Without the company row there is no sender identity, so the message is abandoned here.
        If dtOADM.Rows.Count = 0 Then
            Throw New Exception("Aucune information dans la table OADM")
        End If

        Dim InfoOADM As Data.DataRow = dtOADM.Rows(0)

        Dim DUNS As String = ""
        Dim NomSociete As String = ""
        DUNS = InfoOADM.Item("FreeZoneNo").ToString
        NomSociete = InfoOADM.Item("CompnyName").ToString

        'Code code EAN13 avec CodeBar pour éviter une erreur sur le clé

        'EDI Parambase
        '*************
        Dim CodeFret As String = ""
        ' Any failure in this block is swallowed and leaves the freight expense code at "2". That
        ' includes the empty-table exception thrown inside it and an error from the query itself.
        ' Only rows with a non-empty U_FretPortSAP are read, and the first one is used.
        Try
            Dim dtPBase As DataTable
            dtPBase = ADOTools.QueryToDataTable(oCnx, "SELECT ""U_FretPortSAP"" FROM ""@IXVINOR_EDI_PARAMBASE"" where COALESCE(""U_FretPortSAP"", '')<>''", "")

            If dtPBase.Rows.Count = 0 Then
                Throw New Exception("Aucune information dans la table de paramétrage de la base EDI")
            End If

            Dim InfoPBase As DataRow = dtPBase.Rows(0)

            CodeFret = InfoPBase.Item("U_FretPortSAP").ToString
        Catch ex As Exception
            'On assume le numéro par défaut 
            CodeFret = "2"
        End Try

        Dim dtOrdr As DataTable
        Dim dtRowOrdr() As DataRow
        Dim dtCrd1 As DataTable
        Dim dtOcpr As DataTable
        Dim dtRdr1 As DataTable
        Dim dtRdr1Stat As DataTable
        Dim dtRdr12 As DataTable
        Dim dtRdr3 As DataTable

        '******
        'ORDR
        '******
        pDocEntry = CLng(pDocEntry).ToString()
        ' pDocEntry was just rewritten through CLng, so it reaches this SQL text and the ones
        ' below as whole-number digits, e.g. "0042" becomes "42". Text that is not a number throws
        ' before any order query runs. Exactly one ORDR row must come back.
        dtOrdr = ADOTools.QueryToDataTable(oCnx, "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""U_SYMETIX_EDI_EmtCode"" FROM ORDR WHERE ""DocEntry"" = " & pDocEntry, "ORDR")

        If dtOrdr.Rows.Count <> 1 Then
            Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim drOrdr As DataRow
        drOrdr = dtOrdr.Rows(0)
        Dim OrdrCardCode As String = ""         'Code client SAP
        Dim OrdrNumAtCard As String = ""        'Réferecnce client SAP
        Dim OrdrDocNum As String = ""
        Dim OrdrCntctCode As String = "" 'Code contact SAP
        Dim OrdrCardName As String = ""
        Dim OrdrDocCur As String = ""           'Devise SAP
        Dim OrdrDiscPrcnt As Double = 0.0           'Remise globale SAP
        Dim OrdrDocDate As Date 'Date du document client
        Dim OrdrDocDueDate As Date 'Date du document client
        Dim OrdrDocClient As String = "" 'Numéro du document client (fournisseur chez EDI)
        OrdrCardCode = drOrdr("CardCode").ToString
        OrdrNumAtCard = drOrdr("NumAtCard").ToString
        OrdrDocNum = drOrdr("DocNum").ToString
        OrdrCntctCode = drOrdr("CntctCode").ToString
        OrdrCardName = drOrdr("CardName").ToString
        OrdrDocCur = drOrdr("DocCur").ToString
        ' DiscPrcnt is the header discount in percent. A value above zero later adds the ALC01 A
        ' and PCD03 segments.
        OrdrDiscPrcnt = CDbl(drOrdr("DiscPrcnt"))
        OrdrDocDate = CDate(drOrdr("DocDate"))
        ' DocDueDate becomes the delivery date of every line in DTM13.
        OrdrDocDueDate = CDate(drOrdr("DocDueDate"))
        ' U_SYMETIX_EDI_EmtCode holds the sender code of the incoming ORDERS. It is echoed back as
        ' the receiver in UNB01, so an order without it is refused.
        OrdrDocClient = drOrdr("U_SYMETIX_EDI_EmtCode").ToString
        If OrdrDocClient = "" Then
            Throw New Exception("La commande SAP n'a pas de code emeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
        End If

        '*******
        'RDR12
        '*******
        dtRdr12 = ADOTools.QueryToDataTable(oCnx, "SELECT * FROM RDR12 WHERE ""DocEntry"" = " & pDocEntry, "RDR12")

        ' RDR12 must hold the order's address texts in exactly one row. Fields ending in S are the
        ' ship-to address used in NAD01 DP, and those ending in B are the bill-to address used in
        ' NAD01 IV.
        If dtRdr12.Rows.Count <> 1 Then
            Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim drRdr12 As DataRow
        drRdr12 = dtRdr12.Rows(0)
        Dim Rdr12StreetS As String = ""
        Dim Rdr12BlockS As String = ""
        Dim Rdr12CityS As String = ""
        Dim Rdr12ZipCodeS As String = ""
        Dim Rdr12CountryS As String = ""
        Dim Rdr12StreetB As String = ""
        Dim Rdr12BlockB As String = ""
        Dim Rdr12CityB As String = ""
        Dim Rdr12ZipCodeB As String = ""
        Dim Rdr12CountryB As String = ""
        Rdr12StreetS = drRdr12("StreetS").ToString
        Rdr12BlockS = drRdr12("BlockS").ToString
        Rdr12CityS = drRdr12("CityS").ToString
        Rdr12ZipCodeS = drRdr12("ZipCodeS").ToString
        Rdr12CountryS = drRdr12("CountryS").ToString
        Rdr12StreetB = drRdr12("StreetB").ToString
        Rdr12BlockB = drRdr12("BlockB").ToString
        Rdr12CityB = drRdr12("CityB").ToString
        Rdr12ZipCodeB = drRdr12("ZipCodeB").ToString
        Rdr12CountryB = drRdr12("CountryB").ToString

        '*******
        'RDR3
        '*******
        dtRdr3 = ADOTools.QueryToDataTable(oCnx, "SELECT ""ExpnsCode"", ""LineTotal"" FROM RDR3 WHERE ""DocEntry"" = " & pDocEntry, "RDR3")

        ' The freight amount is the LineTotal of the first RDR3 expense line whose ExpnsCode
        ' equals CodeFret. With no match it stays 0, and the freight ALC01 C / MOA03 block is left
        ' out.
        Dim MontantFrais As Double = 0.0
        ' CodeFret is spliced into a DataTable filter expression that runs in memory on the rows
        ' already fetched. With the default "2", the filter reads [ExpnsCode] = 2.
        dtRowOrdr = dtRdr3.Select("[ExpnsCode] = " & CodeFret)

        If dtRowOrdr.Length > 0 Then
            MontantFrais = CDbl(dtRowOrdr(0).Item("LineTotal"))
        End If

        '*******
        'CRD1
        '*******

        dtCrd1 = ADOTools.QueryToDataTable(oCnx, "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & StrClean(OrdrCardCode, False) & "'", "OCRD")

        ' The self-join on FatherCard brings the parent partner's name and AddID alongside the
        ' partner's own AddID. With no parent, the LEFT JOIN leaves both empty, which later
        ' suppresses the NAD01 IV block. The partner code must match exactly one OCRD row.
        If dtCrd1.Rows.Count <> 1 Then
            Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim drCrd1 As DataRow
        drCrd1 = dtCrd1.Rows(0)
        Dim Crd1AddID As String = ""          'Référence SIRET, ID adresse SAP
        Dim FatherCardName As String = ""     'Nom de la maison mère
        Dim FatherAddID As String = ""        'RefSIRET de la maison mère
        Crd1AddID = drCrd1("AddID").ToString
        FatherCardName = drCrd1("FatherCardName").ToString
        FatherAddID = drCrd1("FatherAddID").ToString

        '*******
        'OCPR
        '*******

        dtOcpr = ADOTools.QueryToDataTable(oCnx, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & StrClean(OrdrCardCode, False) & "' AND ""CntctCode"" = " & If(OrdrCntctCode = "", "NULL", OrdrCntctCode), "OCPR")

        ' Contact is looked up by partner and contact code together, so one row is required
        ' when the order has a contact.
        If dtOcpr.Rows.Count <> 1 AndAlso OrdrCntctCode <> "" Then
            Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)
        End If

        ' When the order has no contact code, the query compares CntctCode with NULL, which in SQL
        ' matches no row. The contact name then stays empty and CTA01 carries a blank name.
        Dim OcprName As String = "" 'Nom du contact SAP
        If dtOcpr.Rows.Count = 1 Then OcprName = dtOcpr.Rows(0)("Name").ToString

        '**************
        'RDR1 (lignes)
        '**************

        dtRdr1 = ADOTools.QueryToDataTable(oCnx, "SELECT * FROM ""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ")" & " ORDER BY ""VisOrderFinal""", "RDR1")
        ' Lines come from the SYMETIX_EDI_fnDocsSAPEDIInitial table function ordered by
        ' VisOrderFinal, which sets the order of the LIN01 blocks. An order with no line is
        ' refused.
        If dtRdr1.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim drRdr1 As DataRow
        ' Only the first line row is read for the customer document dates. DocClientDate feeds
        ' DTM02, and DocClientDueDate is repeated in every line's DTM20.
        drRdr1 = dtRdr1.Rows(0)
        Dim Rdr1DocClientDate As Date 'Date du document client
        Dim Rdr1DocClientDueDate As Date 'Date du document client
        Rdr1DocClientDate = CDate(drRdr1("DocClientDate"))
        Rdr1DocClientDueDate = CDate(drRdr1("DocClientDueDate"))

        '*******************
        'Stat lignes ORDRSP
        '*******************

        Dim sSQL As String
        ' NbModif counts the lines that differ from the received order. A line counts 1 when
        ' VisOrder or LineNumEDI is null, otherwise 1 when LineNumEDIInit is null, and otherwise
        ' 0. COALESCE turns the null sum over an empty result into 0. For example, three lines
        ' where only one has a null LineNumEDIInit give NbModif = 1.
        sSQL = "SELECT COALESCE(SUM(CASE WHEN lCmd.""VisOrder"" IS NULL OR lCmd.""LineNumEDI"" IS NULL THEN 1 ELSE CASE WHEN lCmd.""LineNumEDIInit"" IS NULL THEN 1 ELSE 0 END END), 0) AS ""NbModif"" FROM "
        ' IsB1HVersion decides whether the line function is called bare or with the dbo schema
        ' prefix. The rest of the statement is identical.
        If IsB1HVersion Then
            sSQL &= """SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") lCmd"
        Else
            sSQL &= "dbo.""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") lCmd"
        End If
        dtRdr1Stat = ADOTools.QueryToDataTable(oCnx, sSQL, "RDR1Stat")

        If dtRdr1Stat.Rows.Count <> 1 Then
            Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer des statisitques de la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim drRdr1Stat As DataRow
        drRdr1Stat = dtRdr1Stat.Rows(0)
        Dim Rdr1StatNbModif As Integer = -1
        ' The -1 start value is always replaced here: the check above guarantees exactly one row,
        ' and COALESCE keeps NbModif from being null.
        Rdr1StatNbModif = CInt(drRdr1Stat("NbModif"))

        Dim StrResult As String

        ' Each AddLog at Full level names the segment about to be written. When an exception stops
        ' the method, the last logged entry shows how far the message got.
        AddLog("Format TX2 GenereORDRSP : UNB01", PanelLogLevel.Full)

        'UNB-interchange header 
        '======================
        '0002 Char.set/cod 1/4-
        '     SenderID1/35 Envoyeur
        '0002 Char.set/cod 36/39
        '     Receiver ID40/74 destinataire
        '0002 Char.set/cod 75/78-
        '150408
        '080800 DateDDMMYY79/84HHMM+segmtfacultatif85/90
        '27000782 InterchCtrlRef91/111Indicatif
        '000 AppICreference112/113unique 
        '0 Secourseception114non utilisé
        '1 TestIndic115facultatif0:non, 1:test

        Dim SenderID As String = "0002" & DUNS & "GI"
        ' The sender identifier is "0002", then the company FreeZoneNo, then "GI"; e.g. FreeZoneNo
        ' 123456789 gives 0002123456789GI. After sender and receiver, the character-set and
        ' date/time positions of the layout are left as blanks, and the line ends with one blank
        ' test-indicator position.
        ResultString.Append("UNB01")
        ResultString.Append(StrToXCar(SenderID, 35, " ", True))
        ResultString.Append("    ")
        ResultString.Append("              ")
        StrResult = OrdrDocClient
        ResultString.Append(StrToXCar(StrResult, 35, " ", True))
        ResultString.Append("    ")
        ResultString.Append("              ")
        ResultString.AppendLine(" ")

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : BGM01", PanelLogLevel.Full)
        'INFO COMMANDE               BGM segment
        'N° BON DE COMMANDE - A      BGM01
        '231 Commande Client         44
        '3130                        1000227
        '     Bon de commande Ori
        '43 Original                 1/3
        '9 Original                  4/3
        '29   Confirmation de commande
        ResultString.Append("BGM01")
        ' 231 is the document name code. The customer's order reference follows it, then the
        ' function code.
        ResultString.Append("231")
        ResultString.Append(StrToXCar(OrdrNumAtCard, 35, " ", True))

        Dim StFctMsg As String = "29"
        ' A single differing line is enough to turn the message from "29" into "4". It takes a
        ' NbModif of 1 or more to send "4".
        If Rdr1StatNbModif > 0 Then
            StFctMsg = "4" ' remplacement
        End If

        ' The function code chosen here is read again in the line loop: when it is 29, every line
        ' is sent with action code 5.
        ResultString.AppendLine(StrToXCar(StFctMsg, 3, " ", True))


        '==========================================================
        AddLog("Format TX2 GenereORDRSP : DTM01", PanelLogLevel.Full)
        'Date du bon de commande     DTM01
        '137 Date message            44
        '070702                      6/8
        '102 Aaaammjj format         9/11
        ResultString.Append("DTM01")
        ResultString.Append("137")
        ' DTM01 carries the generation date from the local clock, not a date from the order, so
        ' regenerating the same order on another day changes this segment.
        ResultString.Append(StrToXCar(Now.ToString("yyyyMMdd"), 12, " ", True))
        ResultString.AppendLine("102")

        '==========================================================
        If OrdrNumAtCard <> "" Then
            ' This customer reference segment is written only when NumAtCard is set, while BGM01
            ' above writes NumAtCard unconditionally.
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (client)", PanelLogLevel.Full)
            'Info commande ORDRSP  
            'N° DE COMMANDE              RFF01
            'ON Numéro at Card           44
            '3130                        7/40
            '   N° de cde du cuis
            ResultString.Append("RFF01")
            ResultString.Append("ON ")
            ResultString.AppendLine(StrToXCar(OrdrNumAtCard, 35, " ", True))
        End If

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : DTM02", PanelLogLevel.Full)
        'Date de la commande         DTM02
        '171   Date de commande      44
        '070702                      6/8
        '102    Aaaammjj format      9/11
        ResultString.Append("DTM02")
        ResultString.Append("171")
        ' The order date sent back is the customer's document date from the first line row, not
        ' ORDR.DocDate.
        ResultString.Append(StrToXCar(Rdr1DocClientDate.ToString("yyyyMMdd"), 12, " ", True))  'DocDate
        ResultString.AppendLine("102")

        '==========================================================
        If OrdrDocNum <> "" Then
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (fournisseur)", PanelLogLevel.Full)
            'Info commande ORDRSP  
            'N° DE COMMANDE              RFF01
            'ON Numéro at Card           44
            '3130                        7/40
            '   N° de cde du cuis
            ResultString.Append("RFF01")
            ' VN marks the supplier's own order number, here the SAP DocNum, in the same RFF01
            ' layout as the ON reference above.
            ResultString.Append("VN ")
            ResultString.AppendLine(StrToXCar(OrdrDocNum, 35, " ", True))
        End If

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 SU", PanelLogLevel.Full)
        'IMPORTATEUR/SUPPLIER        NAD01
        'SU Supplier                 1/2
        '   Code iso
        '   Code iso
        '   Raison sociale
        '   Libelle de voie
        '   Libelle de voie
        '   Localité
        '   Etat
        '   Code postal
        '   Code pays
        ResultString.Append("NAD01")
        ' The supplier party carries no name or address; every field is blank. The supplier is
        ' identified only by the RFF02 that follows, which holds the company FreeZoneNo.
        ResultString.Append("SU ")
        ResultString.Append(StrToXCar("", 35, " ", True))
        ResultString.Append("   ")
        ResultString.Append(StrToXCar("", 70, " ", True))
        ResultString.Append(StrToXCar("", 70, " ", True))
        ResultString.Append(StrToXCar("", 35, " ", True))
        ResultString.Append(StrToXCar("", 9, " ", True))
        ResultString.Append(StrToXCar("", 9, " ", True))
        ResultString.AppendLine(StrToXCar("", 3, " ", True))

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 SU RFF02", PanelLogLevel.Full)
        'RFF02   SIRET SUPPLIER      RFF02
        'API Additional ident        5-7
        '                            10/44
        ResultString.Append("RFF02")
        ResultString.Append("API")
        ResultString.AppendLine(StrToXCar(DUNS, 35, " ", True))

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 BY", PanelLogLevel.Full)
        'DESTINATAIRE                NAD02
        'BY   Buyer                  1/2
        '                            7/40
        '     Code iso
        '                           60/122
        '                          123/131
        '     Code iso
        '   Code pays
        ResultString.Append("NAD01")
        ' The buyer party is likewise blank and is identified by the partner AddID in the next
        ' RFF02.
        ResultString.Append("BY ")
        ResultString.Append(StrToXCar("", 35, " ", True))
        ResultString.Append("   ")
        ResultString.Append(StrToXCar("", 70, " ", True))
        ResultString.Append(StrToXCar("", 70, " ", True))
        ResultString.Append(StrToXCar("", 35, " ", True))
        ResultString.Append(StrToXCar("", 9, " ", True))
        ResultString.Append(StrToXCar("", 9, " ", True))
        ResultString.AppendLine(StrToXCar("", 3, " ", True))

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 BY RFF02", PanelLogLevel.Full)
        'SIRET DESTINATAIRE          RFF02
        'API Additional ident        5/7
        '                           10/44
        ResultString.Append("RFF02")
        ResultString.Append("API")
        ResultString.AppendLine(StrToXCar(Crd1AddID, 35, " ", True))

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 BY CTA01", PanelLogLevel.Full)
        'CONTACT RECEVEUR            CTA01
        'IC Information contact      1/2
        '             Not used     3/19
        '   Prénom Nom             20/54
        ResultString.Append("CTA01")
        ' The contact segment has 17 blank positions, then the contact name, which is blank when
        ' the order has no contact.
        ResultString.Append("IC ")
        ResultString.Append(StrToXCar("", 17, " ", True))
        ResultString.AppendLine(StrToXCar(OcprName, 35, " ", True))

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 DP", PanelLogLevel.Full)
        'IMPORTATEUR/DELIVERY PLACE  NAD03
        'DP    Destination plac      1/2 
        '                            7/40
        '     Code iso
        '                           60/122
        '                          123/131
        '     Code iso
        '   Code pays
        ResultString.Append("NAD01")
        ' The delivery place uses the order's partner name and ship-to fields. The state position
        ' stays blank while street, city, postal code and country are filled, so changing the
        ' field order here would shift every column after it.
        ResultString.Append("DP ")
        ResultString.Append(StrToXCar("", 35, " ", True))
        ResultString.Append("   ")
        ResultString.Append(StrToXCar(OrdrCardName, 70, " ", True))
        ResultString.Append(StrToXCar(Rdr12StreetS, 70, " ", True))
        ResultString.Append(StrToXCar(Rdr12CityS, 35, " ", True))
        ResultString.Append(StrToXCar("", 9, " ", True))
        ResultString.Append(StrToXCar(Rdr12ZipCodeS, 9, " ", True))
        ResultString.AppendLine(StrToXCar(Rdr12CountryS, 3, " ", True))

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : NAD01 DP RFF02", PanelLogLevel.Full)
        'SIRET DESTINATAIRE          RFF02
        'API Additional ident        5/7
        '                           10/44
        ResultString.Append("RFF02")
        ResultString.Append("API")
        ' The same partner AddID is sent as the reference for both BY and DP.
        ResultString.AppendLine(StrToXCar(Crd1AddID, 35, " ", True))

        '==========================================================
        If FatherCardName <> "" Then
            ' The invoicee block appears only when the partner has a parent. It names the parent
            ' but takes street, city, postal code and country from the order's bill-to address,
            ' and it references the parent's AddID.
            AddLog("Format TX2 GenereORDRSP : NAD01 IV", PanelLogLevel.Full)
            'DESTINATAIRE                NAD02
            'BY   Buyer                  1/2
            '                            7/40
            '     Code iso
            '                           60/122
            '                          123/131
            '     Code iso
            '   Code pays
            ResultString.Append("NAD01")
            ResultString.Append("IV ")
            ResultString.Append(StrToXCar("", 35, " ", True))
            ResultString.Append("   ")
            ResultString.Append(StrToXCar(FatherCardName, 70, " ", True))
            ResultString.Append(StrToXCar(Rdr12StreetB, 70, " ", True))
            ResultString.Append(StrToXCar(Rdr12CityB, 35, " ", True))
            ResultString.Append(StrToXCar("", 9, " ", True))
            ResultString.Append(StrToXCar(Rdr12ZipCodeB, 9, " ", True))
            ResultString.AppendLine(StrToXCar(Rdr12CountryB, 3, " ", True))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : NAD01 IV RFF02", PanelLogLevel.Full)
            'SIRET DESTINATAIRE          RFF02
            'API Additional ident        5/7
            '                           10/44
            ResultString.Append("RFF02")
            ResultString.Append("API")
            ResultString.AppendLine(StrToXCar(FatherAddID, 35, " ", True))

        End If

        '==========================================================
        AddLog("Format TX2 GenereORDRSP : CUX01", PanelLogLevel.Full)
        'DEVISE                      CUX
        '2    Currencydetails        1/3
        'EUR  Currency iso code      4/6
        '9    Currencyqualifier      7/9
        '3    Reference value        10/12
        'EUR Currency iso            13/15
        '4    Currency qualif        16/18
        '1.0  Currency rate         19/30
        ResultString.Append("CUX01")
        ' The currency details send the document currency as both the quoted and the reference
        ' currency, with a fixed rate of 1 whatever the currency.
        ResultString.Append("2  ")
        ResultString.Append(StrToXCar(OrdrDocCur, 3, " ", True))
        ResultString.Append("9  ")
        ResultString.Append("3  ")
        ResultString.Append(StrToXCar(OrdrDocCur, 3, " ", True))
        ResultString.Append("4  ")
        ResultString.AppendLine(DblToStr(1, 3, 12))
        AddLog("Format TX2 GenereORDRSP : Fin CUX01", PanelLogLevel.Full)

        '==========================================================
        If MontantFrais > 0.0 Then
            ' In the freight charge block, C marks a charge, and MOA03 with qualifier 23 carries
            ' the amount found in RDR3. Both are written only for a positive amount.
            AddLog("Format TX2 GenereORDRSP : ALC01 C", PanelLogLevel.Full)
            'REMISE GLOBALE
            'ALC Allowance or charge     alc01
            'C    Indic see.niv sh      1/3
            '561E Deduction o taxes     4/9
            '1    Code liste code      10/12
            'FC  Frais divers (7161)   13/16
            '9    Rfrnces           17/19
            'Frais de port (CR23)     20/54
            '      Billing code 21 46
            ResultString.Append("ALC01")
            ResultString.Append("C  ")
            ResultString.Append("61E")
            ResultString.Append("1  ")
            ResultString.Append("FC ")
            ResultString.Append("9  ")
            ResultString.AppendLine(StrToXCar("", 35, " ", True))

            '==========================================================
            'Montant de la remise  
            'MOA04                       0
            '23     Montant brut a mont  1/3
            '-                       +/-4
            '9305.620000         5/22-4/14
            ResultString.Append("MOA03")
            ResultString.Append("23 ")
            ResultString.AppendLine(DblToStr(MontantFrais, 2, 18))
        End If

        '==========================================================
        If OrdrDiscPrcnt > 0 Then
            ' The header discount block appears only for a positive DiscPrcnt. Its sequence number
            ' follows the freight block: 2 when the freight charge was written, 1 otherwise. For
            ' example, 15.00 freight plus a 5% discount numbers the charge 1 and the discount 2.
            AddLog("Format TX2 GenereORDRSP : ALC01 A", PanelLogLevel.Full)
            'REMISE GLOBALE
            'ALC Allowance or charge     alc01
            'A    Indic see.niv nu      1/3
            '561E Deduction o taxes     4/9
            '1/2  Code liste code      10/12
            'DI  Frais de main ouvre  13/16
            '        Billing 3 et 4   20/54
            ResultString.Append("ALC01")
            ResultString.Append("A  ")
            ResultString.Append("61E")
            ResultString.Append(IIf(MontantFrais > 0, "2  ", "1  "))
            ResultString.Append("DI ")
            ResultString.Append("   ")
            ResultString.AppendLine(StrToXCar("", 35, " ", True))

            '==========================================================
            'Pct de la remise    
            ' PCD06                      0
            '12     Qualifier for pourcenta1/3
            '+       Indicator            4
            '20.000            5/14-4/13
            ResultString.Append("PCD03")
            ResultString.Append("1  ")
            ' PCD03 holds the header discount percent taken from ORDR.DiscPrcnt, e.g. 5 for a 5%
            ' discount.
            ResultString.AppendLine(DblToStr(OrdrDiscPrcnt, 3, 10))
        End If

        ' The line variables live outside the loop, but each is reassigned from the current row at
        ' the top of every pass, so no value carries over from one line to the next.
        Dim Rdr1BaseEntry As String = ""
        Dim Rdr1LineNumEDI As String = ""
        Dim Rdr1LineNumEDIInit As String = ""
        Dim Rdr1CodeBars As String = ""
        Dim Rdr1ItemCode As String = ""
        Dim Rdr1Desc As String = ""
        Dim Rdr1InitialQuantity As Double = -1
        Dim Rdr1Quantity As Double = -1
        Dim Rdr1Price As Double = -1
        Dim Rdr1DiscPrcnt As Double = -1
        Dim Rdr1PriceBefDi As Double = -1

        ' Each row yields one block in a fixed order: LIN01, PIA01, IMD02, DSC, QTY03, DTM13, two
        ' PRI01, LOC05, QTY05, DTM20, ALC02 and PCD06.
        For Each drRdr1 In dtRdr1.Rows
            AddLog("Format TX2 GenereORDRSP : Before LIN01", PanelLogLevel.Full)

            If drRdr1("VisOrder").ToString <> "" Then
                ' The line number is the SAP visual order plus one, e.g. VisOrder 0 becomes "1"
                ' and VisOrder 4 becomes "5". A line without VisOrder keeps an empty number, which
                ' later marks it as added by the supplier.
                Rdr1BaseEntry = (CInt(GetStr(drRdr1("VisOrder"), False)) + 1).ToString
            Else
                Rdr1BaseEntry = drRdr1("VisOrder").ToString
            End If

            'On lit bien l'ordre visuel sap+1 à cause des lignes texte EDI écrites sans etre liées aux lignes SAP
            Rdr1LineNumEDI = drRdr1("LineNumEDI").ToString
            Rdr1LineNumEDIInit = drRdr1("LineNumEDIInit").ToString
            ' Only the last 13 characters of the bar code are kept, the EAN-13 length. A
            ' 14-character value loses its first character, and a shorter one is kept whole.
            Rdr1CodeBars = Right(drRdr1("CodeBars").ToString, 13)
            Rdr1ItemCode = drRdr1("ItemCode").ToString
            Rdr1Desc = drRdr1("Dscription").ToString
            Rdr1InitialQuantity = CDbl(drRdr1("InitialQuantity"))
            Rdr1Quantity = CDbl(drRdr1("Quantity"))
            Rdr1Price = CDbl(drRdr1("Price"))
            Rdr1DiscPrcnt = CDbl(drRdr1("DiscPrcnt"))
            Rdr1PriceBefDi = CDbl(drRdr1("PriceBefDi"))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : LIN01", PanelLogLevel.Full)
            'NUMERO DE LIGNE             LIN01
            '1      Line item           1/6     6
            '5      Code maquette       7/9
            '    GTIN-13 article        10/44
            '    EN  Code iso 31 40     45/51
            ResultString.Append("LIN01")
            ' The six-position line number is built from Rdr1BaseEntry with "0" as the fill
            ' character.
            ResultString.Append(StrToXCar(Rdr1BaseEntry, 6, "0", False))
            Dim LineCode As String = ""
            ' The action code uses the same tests as NbModif. A message of 29 means NbModif was 0,
            ' so every line gets 5. Otherwise a line with no VisOrder or no LineNumEDI gets 3, one
            ' with no LineNumEDIInit gets 1, and any other gets 5. For example, in a "4" message,
            ' VisOrder 2 with LineNumEDI 3 and no LineNumEDIInit gives 1.
            If StFctMsg = "29" Then
                LineCode = "5" ' Déjà traitée et confirmée
            ElseIf Rdr1BaseEntry = "" OrElse Rdr1LineNumEDI = "" Then
                LineCode = "3" ' Ajoutée par le fournisseur
            ElseIf Rdr1LineNumEDIInit = "" Then
                LineCode = "1" ' Non traitée
            Else
                LineCode = "5" ' Déjà traité et confirmé
            End If
            ResultString.Append(StrToXCar(LineCode, 3, " ", True))
            ResultString.Append(StrToXCar(Rdr1CodeBars, 35, " ", True))
            ResultString.AppendLine("EN ")

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : PIA01", PanelLogLevel.Full)
            'N° D ARTICLE                PIA01
            '5      Product identificati1/3      13/16
            '13DCPEDC00158          20/34      35/49
            '   Référence codesap
            ResultString.Append("PIA01")
            ' PIA01 sends the SAP item code with qualifier 5 and code SA.
            ResultString.Append("5  ")
            ResultString.Append(StrToXCar(Rdr1ItemCode, 35, " ", True))
            ResultString.AppendLine("SA ")

            '==========================================================
            'Marque                    IMD02
            'F  Information indic     2/2
            ResultString.Append("IMD02")
            ResultString.Append("F  ")

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : DSC", PanelLogLevel.Full)
            'DESCRIPTIF ARTICLE          DSC
            '    LS02WPAT320-LUM3    20/54
            '   91  Code liste cod   71/73
            '    55                  20/74
            ResultString.Append("DSC")
            ' The description segment has 17 blank positions, code list 91, then the item
            ' description in 70 positions.
            ResultString.Append(StrToXCar("", 17, " ", True))
            ResultString.Append("91 ")
            ResultString.AppendLine(StrToXCar(Rdr1Desc, 70, " ", True))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : QTY03", PanelLogLevel.Full)
            'QUANTITE                    QTY03
            '21 Information qualifie1/2
            '          000000000000160/176
            '   PCE Commande              20/22
            ResultString.Append("QTY03")
            ResultString.Append("21 ")
            ' QTY03 with qualifier 21 sends the quantity originally ordered in 15 positions. CInt
            ' rounds it to a whole number with banker's rounding, so 2.5 is sent as 2 and 3.5 as
            ' 4.
            ResultString.Append(StrToXCar(CInt(Rdr1InitialQuantity).ToString, 15, "0", False))
            ResultString.AppendLine("PCE")

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : DTM13", PanelLogLevel.Full)
            'Date de livraison           DTM13
            '63     Date of the deliverD1/3
            'AAAAMMJJ                    5/12
            '   102   CCYYMMDD format
            ResultString.Append("DTM13")
            ResultString.Append("63 ")
            ' Every line carries the header DocDueDate as its delivery date, not a per-line date.
            ResultString.Append(StrToXCar(OrdrDocDueDate.ToString("yyyyMMdd"), 12, " ", True))
            ResultString.AppendLine("102")

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : PRI01AAB", PanelLogLevel.Full)
            'PRIX BRUTS                  PRI01
            'AAB Calculation net pri 1/3
            '000000000000000.000   5/20
            ResultString.Append("PRI01")
            ResultString.Append("AAB")
            ' AAB is the gross unit price before the line discount (PriceBefDi), and AAA below is
            ' the net price after it. Both end with the price basis "1" in nine positions.
            ResultString.Append(DblToStr(Rdr1PriceBefDi, 3, 15))
            ResultString.Append("   ")
            ResultString.Append("   ")
            ResultString.AppendLine(StrToXCar("1", 9, "0", False))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : PRI01AAA", PanelLogLevel.Full)
            'PRIX NET ordresp
            'Calculation net price 1/3
            'AAA Prix net            program 5/20
            '000000000000000.000 Prix 21/35
            ResultString.Append("PRI01")
            ResultString.Append("AAA")
            ResultString.Append(DblToStr(Rdr1Price, 3, 15))
            ResultString.Append("   ")
            ResultString.Append("   ")
            ResultString.AppendLine(StrToXCar("1", 9, "0", False))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : LOC05", PanelLogLevel.Full)
            'LIEU/FORMATION              LOC05
            '7      Location qualifier 1/3
            '                          5/29
            '    Location (Siret
            ResultString.Append("LOC05")
            ResultString.Append("7  ")
            ' The LOC05 location is always blank.
            ResultString.AppendLine(StrToXCar("", 25, " ", True))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : QTY05", PanelLogLevel.Full)
            'QUANTITE                    QTY05
            '11 Information qualifi  1/2
            '         000000000000360 18/35
            '   PCE Commande           20/22
            ResultString.Append("QTY05")
            ResultString.Append("11 ")
            ' QTY05 with qualifier 11 sends the current SAP quantity, rounded by CInt the same way
            ' as QTY03, so the original and current quantities are both sent for each line.
            ResultString.Append(StrToXCar(CInt(Rdr1Quantity).ToString, 15, "0", False))
            ResultString.AppendLine("PCE")

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : DTM20", PanelLogLevel.Full)
            'Catalogue client            DTM20
            '2    Date time             1/3
            'AAAAMMJJ                  5/12
            '   102   CCYYMMDD format
            ResultString.Append("DTM20")
            ResultString.Append("2  ")
            ' DTM20 repeats the first row's DocClientDueDate on every line.
            ResultString.Append(StrToXCar(Rdr1DocClientDueDate.ToString("yyyyMMdd"), 12, " ", True))
            ResultString.AppendLine("102")

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : ALC02", PanelLogLevel.Full)
            'REMISE PRESTATION QTE       alc02
            'A    Indic see.niv nu      1/3
            '561E ded/taxe             4/9
            '1    Code liste code      10/12
            'DI Frais de main ouvre   13/16
            '        Billing 3 et 4   20/54
            ResultString.Append("ALC02")
            ' The line discount pair ALC02/PCD06 is written for every line, even when DiscPrcnt is
            ' 0. The header discount block, by contrast, depends on a positive percentage.
            ResultString.Append("A  ")
            ResultString.Append("61E")
            ResultString.Append("1  ")
            ResultString.Append("DI ")
            ResultString.Append("   ")
            ResultString.AppendLine(StrToXCar("", 35, " ", True))

            '==========================================================
            AddLog("Format TX2 GenereORDRSP : PCD06", PanelLogLevel.Full)
            'REMISE ARTICLE              PCD06
            '12     Qualifier for pourcenta1/3
            '+       Indicator            4
            '12.000             5/14-4/13
            ResultString.Append("PCD06")
            ResultString.Append("1  ")
            ResultString.AppendLine(DblToStr(Rdr1DiscPrcnt, 3, 10))

        Next

        ' Upper-casing applies to the whole text, so partner names, addresses and descriptions go
        ' out in capitals, e.g. "rue" becomes "RUE".
        Return ResultString.ToString().ToUpper()

    End Function


End Class
