' Builds the fixed-width text of an order response (ORDRSP) for one SAP Business One sales order
' and returns it as a single string. It first reads everything it needs over one ADO connection:
' company data from OADM, the freight expense code from the EDI parameter table, and the order
' header, addresses and expenses from ORDR, RDR12 and RDR3. It also reads the business partner and
' its parent from OCRD, the contact from OCPR, the lines from a table function, and a count of
' added or removed lines. Those reads must succeed before any text is written, because most of
' them throw when the expected rows are missing. It then appends the header segments, the party,
' currency and charge segments, and one block of line segments per order line. Each segment is a
' tag followed by fields of set width.
Imports System.Text
Imports System.Math
Imports ADODB
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Constants
Imports IXVINOR_ClassLib.Objets
Imports SAPbobsCOM

Partial Public Class Format_TX2
    Inherits clsFileFormatType

    ''' <summary>Génération de texte pour une commande client (ORDRSP)</summary>
    ''' <param name="pDocEntry">DocEntry de la commande client</param>
    ''' <returns>Texte d'une réponse à commande</returns>
    Public Function GenereORDRSP(pDocEntry As String) As String
        ' The whole message builds up here and is uppercased only at the return, so names,
        ' descriptions and addresses all go out in capitals.
        Dim lStr As New StringBuilder("")

        'Le DocEntry doit être un entier
        Dim lDocEntry As Integer = Integer.Parse(pDocEntry)

        ' Integer.Parse above throws on non-numeric text before any query runs, and lDocEntry is
        ' then concatenated directly into several SQL strings below. This one connection is reused
        ' for every query in the method.
        Dim lSBOcnxADO As ADODB.Connection = GetADOcnx()

        'Récupération des infos entreprise SAP
        Dim lOADM As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                       "SELECT ""FreeZoneNo"", ""CompnyName"" FROM OADM",
                                                       "OADM")

        ' OADM is expected to hold the company row; only the first row is read.
        If lOADM.Rows.Count = 0 Then
            Throw New Exception("Aucune information dans la table OADM")
        End If

        Dim lFreeZoneNo As String = ""
        Dim lCompnyName As String = ""

        ' FreeZoneNo is reused twice: it builds the sender in UNB01 and is the identifier in the
        ' SU party's RFF02.
        With lOADM.Rows(0)
            lFreeZoneNo = .Item("FreeZoneNo").ToString
            lCompnyName = .Item("CompnyName").ToString
        End With

        'Lecture du paramétrage de la base EDI
        Dim lFretPortSAP As String = ""
        ' Any failure in this block, whether a query error or no row with a non-empty
        ' U_FretPortSAP, lands in the Catch. The exception thrown just below therefore never
        ' leaves the method; it only selects the default code.
        Try
            Dim lEDI_PARAMBASE As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                                    "SELECT ""U_FretPortSAP"" FROM ""@IXVINOR_EDI_PARAMBASE"" where COALESCE(""U_FretPortSAP"", '')<>''",
                                                                    "")
            If lEDI_PARAMBASE.Rows.Count = 0 Then
                Throw New Exception("Aucune information dans la table de paramétrage de la base EDI")
            End If

            With lEDI_PARAMBASE.Rows(0)
                lFretPortSAP = .Item("U_FretPortSAP").ToString
            End With
        Catch ex As Exception
            ' Default freight expense code used when the parameter table gives none; it is matched
            ' against RDR3.ExpnsCode further down.
            lFretPortSAP = "2"
        End Try

        'On récupère les infos de l'entête de la commande
        Dim lORDR As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                       "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", " & _
                                                       """U_SYMETIX_EDI_EmtCode"" " & _
                                                       "FROM ORDR WHERE ""DocEntry"" = " & lDocEntry,
                                                       "ORDR")

        'Si on n'a pas la bonne ligne ou plusieurs
        If lORDR.Rows.Count <> 1 Then
            ' Exactly one header row is required; both zero rows and duplicates abort generation.
            Throw New Exception(AppName & " ne peut pas récupérer la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim lCardCode As String = ""
        Dim lNumAtCard As String = ""
        Dim lDocNum As String = ""
        Dim lCntctCode As String = ""
        Dim lCardName As String = ""
        Dim lCurrency As String = ""
        Dim lDiscPrcnt As Double = 0.0#
        Dim lDocDate As Date
        Dim lDocDueDate As Date
        Dim lU_SYMETIX_EDI_EmtCode As String = ""

        With lORDR.Rows(0)
            lCardCode = .Item("CardCode").ToString
            lNumAtCard = .Item("NumAtCard").ToString
            lDocNum = .Item("DocNum").ToString
            lCntctCode = .Item("CntctCode").ToString
            lCardName = .Item("CardName").ToString
            lCurrency = .Item("DocCur").ToString
            ' CDbl and CDate throw if these columns come back as DBNull, which stops generation
            ' for that order.
            lDiscPrcnt = CDbl(.Item("DiscPrcnt"))
            lDocDate = CDate(.Item("DocDate"))
            lDocDueDate = CDate(.Item("DocDueDate"))
            lU_SYMETIX_EDI_EmtCode = .Item("U_SYMETIX_EDI_EmtCode").ToString

            'S'il n'y a pas d'émetteur ORDERS
            If lU_SYMETIX_EDI_EmtCode = "" Then
                ' The emitter code becomes the receiver field of UNB01, so the message cannot be
                ' addressed without it.
                Throw New Exception("La commande SAP n'a pas de code emeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
            End If
        End With

        'Récupération des adresses de la commande
        Dim lRDR12 As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                   "SELECT * " &
                                                   "FROM RDR12 WHERE ""DocEntry"" = " & lDocEntry,
                                                   "RDR12")

        'Si on n'a pas la bonne ligne ou plusieurs
        If lRDR12.Rows.Count <> 1 Then
            ' RDR12 must give exactly one row. Its S columns feed the DP party and its B columns
            ' feed the IV party.
            Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim lStreetS As String = ""
        Dim lBlockS As String = ""
        Dim lCityS As String = ""
        Dim lZipCodeS As String = ""
        Dim lCountryS As String = ""
        Dim lStreetB As String = ""
        Dim lBlockB As String = ""
        Dim lCityB As String = ""
        Dim lZipCodeB As String = ""
        Dim lCountryB As String = ""

        With lRDR12.Rows(0)
            lStreetS = .Item("StreetS").ToString
            lBlockS = .Item("BlockS").ToString
            lCityS = .Item("CityS").ToString
            lZipCodeS = .Item("ZipCodeS").ToString
            lCountryS = .Item("CountryS").ToString
            lStreetB = .Item("StreetB").ToString
            lBlockB = .Item("BlockB").ToString
            lCityB = .Item("CityB").ToString
            lZipCodeB = .Item("ZipCodeB").ToString
            lCountryB = .Item("CountryB").ToString
        End With

        Dim lRDR3 As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                   "SELECT ""ExpnsCode"", ""LineTotal"" " &
                                                   "FROM RDR3 WHERE ""DocEntry"" = " & lDocEntry,
                                                   "RDR3")

        'Recherche du montant du fret
        Dim lFrais As Double = 0.0#

        ' The filter is built by concatenating the code unquoted, so the default gives
        ' "[ExpnsCode] = 2". Only the first matching row's LineTotal is taken. lFrais stays 0 when
        ' nothing matches, and that suppresses the freight ALC01/MOA03 pair.
        Dim lReqRDR3 As Data.DataRow() = lRDR3.Select("[ExpnsCode] = " & lFretPortSAP)
        If lReqRDR3.Length > 0 Then
            lFrais = CDbl(lReqRDR3(0).Item("LineTotal"))
        End If

        'Récupération des infos du client
        Dim lOCRD As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                       "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" " & _
                                                       "FROM OCRD a " & _
                                                       "LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" " & _
                                                       "WHERE a.""CardCode"" = '" & StrClean(lCardCode, False) & "'",
                                                       "OCRD")

        'Si on n'a pas la bonne ligne ou plusieurs
        If lOCRD.Rows.Count <> 1 Then
            ' The LEFT JOIN keeps the partner row when it has no FatherCard, leaving
            ' FatherCardName empty. That empty name later skips the IV party entirely.
            Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim lCRD_AddID As String = ""
        Dim lFatherCardName As String = ""
        Dim lFatherAddID As String = ""

        With lOCRD.Rows(0)
            lCRD_AddID = .Item("AddID").ToString
            lFatherCardName = .Item("FatherCardName").ToString
            lFatherAddID = .Item("FatherAddID").ToString

        End With

        'Récupération des infos du contact client
        Dim lOCPR As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                       "SELECT ""Name"" " & _
                                                       "FROM OCPR WHERE ""CardCode"" = '" & StrClean(lCardCode, False) & "'" & _
                                                       " AND ""CntctCode"" = " & If(lCntctCode = "", "NULL", lCntctCode),
                                                       "OCPR")

        'Si on n'a pas la bonne ligne ou plusieurs
        If lOCPR.Rows.Count <> 1 AndAlso lCntctCode <> "" Then
            ' When the order has no contact, the query compares CntctCode to NULL, which matches
            ' no row in SQL. The second condition lets that empty result pass, and the contact
            ' name stays blank in CTA01.
            Throw New Exception(AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim lOCRD_CntctName As String = ""

        ' The name is read only when exactly one contact row came back.
        If lOCPR.Rows.Count = 1 Then
            With lOCPR.Rows(0)
                lOCRD_CntctName = .Item("Name").ToString

            End With
        End If

        'On récupère les lignes de la commande remontées par SAP dans l'ordre d'affichage, qui n'ont pas été annulées
        Dim lRDR1 As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                       "SELECT * FROM ""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & lDocEntry & ")" &
                                                       " ORDER BY ""VisOrderFinal""",
                                                       "RDR1")

        'S'il n'y a pas de lignes
        If lRDR1.Rows.Count = 0 Then
            ' At least one line is required; an order with no lines from the function produces no
            ' message.
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        End If


        Dim lDocClientDate As Date
        Dim lDocClientDueDate As Date

        ' Only the first line row's client dates are read. DTM02 uses DocClientDate, and every
        ' line's DTM20 uses DocClientDueDate.
        With lRDR1.Rows(0)
            lDocClientDate = CDate(.Item("DocClientDate"))
            lDocClientDueDate = CDate(.Item("DocClientDueDate"))
        End With


        'Récupération du nombre de lignes annulées de la commande avant envoi
        Dim lSQLOrder As String = "SELECT COALESCE(SUM(CASE WHEN lCmd.""VisOrder"" IS NULL OR lCmd.""LineNumEDI"" IS NULL THEN " & _
                                  "1 ELSE CASE WHEN lCmd.""LineNumEDIInit"" IS NULL THEN 1 ELSE 0 END END), 0) AS ""NbModif"" " & _
                                  "FROM "

        ' Each row counts 1 when VisOrder or LineNumEDI is null, or otherwise when LineNumEDIInit
        ' is null, and COALESCE turns an empty set into 0. For example, three rows (one lacking
        ' LineNumEDI, one lacking LineNumEDIInit, one complete) give NbModif = 2. The function
        ' name is unqualified on HANA and prefixed with the dbo schema otherwise.
        If IsB1HVersion Then
            lSQLOrder &= """SYMETIX_EDI_fnDocsSAPEDIInitial""(" & lDocEntry & ") lCmd"
        Else
            lSQLOrder &= "dbo.""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & lDocEntry & ") lCmd"
        End If

        Dim lRDR1Stat As Data.DataTable = QueryToDataTable(lSBOcnxADO,
                                                           lSQLOrder,
                                                           "RDR1Stat")

        ' An aggregate with no GROUP BY returns one row, so this check fails only when the query
        ' itself returns an unexpected shape.
        If lRDR1Stat.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer des statisitques de la commande SAP avec le DocEntry = " & pDocEntry)
        End If

        ' -1 is only a placeholder; the statistics row always overwrites it.
        Dim lNbModif As Integer = -1

        With lRDR1Stat.Rows(0)
            lNbModif = CInt(.Item("NbModif"))
        End With

        '--------------------------
        '------DEBUT UNB01---------
        '--------------------------
        AddLog("Format TX2 GenereORDRSP : UNB01", 3)

        'UNB01
        Dim lgnGLN00402 As String = "0002" & lFreeZoneNo & "GI"

        ' The sender is "0002" + FreeZoneNo + "GI"; for FreeZoneNo "123" it is "0002123GI" in a
        ' 35-wide field. Sender and receiver each occupy 35 + 4 + 14 characters, and the segment
        ' ends with one space before the line break.
        lStr.Append("UNB01")
        lStr.Append(StrToXCar(lgnGLN00402, 35, " ", True))
        lStr.Append(StrDup(4, " "))
        lStr.Append(StrDup(14, " "))

        'Code GLN du destinataire
        Dim lgnGLNEchange As String = lU_SYMETIX_EDI_EmtCode
        lStr.Append(StrToXCar(lgnGLNEchange, 35, " ", True))
        lStr.Append(StrDup(4, " "))
        lStr.Append(StrDup(14, " "))
        lStr.AppendLine(" ")

        '--------------------------
        '------DEBUT BGM01---------
        '--------------------------
        AddLog("Format TX2 GenereORDRSP : BGM01", 3)

        'BGM01
        lStr.Append("BGM01")
        ' Fixed document code, followed by the customer's order reference in a 35-wide field.
        lStr.Append("231")
        lStr.Append(StrToXCar(lNumAtCard, 35, " ", True))

        ' The function code chosen here also drives every line's action code in LIN01, not just
        ' this segment.
        Dim lMessageFunction1225 As String = "29"

        ' One modified line or more switches the message function from "29" to "4".
        If lNbModif > 0 Then
            lMessageFunction1225 = "4"
        End If
        lStr.AppendLine(StrToXCar(lMessageFunction1225, 3, " ", True))

        '--------------------------
        '------DEBUT DTM01---------
        '--------------------------
        AddLog("Format TX2 GenereORDRSP : DTM01", 3)

        'DTM01
        lStr.Append("DTM01")
        lStr.Append("137")
        ' DTM01 carries the date the text is generated, read from the local clock, not any date
        ' stored on the order.
        lStr.Append(StrToXCar(Now.ToString("yyyyMMdd"), 12, " ", True))
        lStr.AppendLine("102")

        'RFF01
        If lNumAtCard <> "" Then
            ' This RFF01 is written only when the customer reference is filled. BGM01 above still
            ' writes the reference field, blank if empty.
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (client)", 3)
            lStr.Append("RFF01")
            lStr.Append("ON ")
            lStr.AppendLine(StrToXCar(lNumAtCard, 35, " ", True))
        End If

        '--------------------------
        '------DEBUT DTM02---------
        '--------------------------
        AddLog("Format TX2 GenereORDRSP : DTM02", 3)

        'DTM02
        lStr.Append("DTM02")
        lStr.Append("171")
        ' DTM02 uses the client order date taken from the first line row, not ORDR.DocDate.
        lStr.Append(StrToXCar(lDocClientDate.ToString("yyyyMMdd"), 12, " ", True))
        lStr.AppendLine("102")

        ' The supplier reference is the SAP document number; the segment is skipped only when it
        ' reads empty.
        If lDocNum <> "" Then
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (fournisseur)", 3)
            lStr.Append("RFF01")
            lStr.Append("VN ")
            lStr.AppendLine(StrToXCar(lDocNum, 35, " ", True))
        End If

        '--------------------------
        '------DEBUT NAD SU---------
        '--------------------------

        'NAD01 (SU)
        AddLog("Format TX2 GenereORDRSP : NAD01 SU", 3)
        ' Every SU party field is written blank at full width, so later fields keep their
        ' positions. The supplier is identified only through FreeZoneNo in the following RFF02.
        lStr.Append("NAD01")
        lStr.Append("SU ")
        lStr.Append(StrToXCar("", 35, " ", True)) 'lBPCode, laissé vide
        lStr.Append(StrDup(3, " "))
        lStr.Append(StrToXCar("", 70, " ", True)) 'lCompnyName, laissé vide
        lStr.Append(StrToXCar("", 70, " ", True)) 'lCompnyAddress2, laissé vide
        lStr.Append(StrToXCar("", 35, " ", True)) 'lCity, laissé vide
        lStr.Append(StrToXCar("", 9, " ", True)) 'lCityCod, laissé vide
        lStr.Append(StrToXCar("", 9, " ", True)) 'lZipCode, laissé vide
        lStr.AppendLine(StrToXCar("", 3, " ", True)) 'lCountryCode, laissé vide

        'RFF02 (API)
        AddLog("Format TX2 GenereORDRSP : NAD01 SU RFF02", 3)
        lStr.Append("RFF02")
        lStr.Append("API")
        lStr.AppendLine(StrToXCar(lFreeZoneNo, 35, " ", True))

        '--------------------------
        '------DEBUT NAD BY---------
        '--------------------------

        'NAD01 (BY)
        AddLog("Format TX2 GenereORDRSP : NAD01 BY", 3)
        ' The BY party is also blank in NAD01. It is identified by the partner's AddID in RFF02,
        ' and its contact name goes in CTA01.
        lStr.Append("NAD01")
        lStr.Append("BY ")
        lStr.Append(StrToXCar("", 35, " ", True)) 'lAddID, laissé vide
        lStr.Append(StrDup(3, " "))
        lStr.Append(StrToXCar("", 70, " ", True)) 'lCardName, laissé vide
        lStr.Append(StrToXCar("", 70, " ", True)) 'lAddress2, laissé vide
        lStr.Append(StrToXCar("", 35, " ", True)) 'lCity, laissé vide
        lStr.Append(StrToXCar("", 9, " ", True)) 'lCityCod, laissé vide
        lStr.Append(StrToXCar("", 9, " ", True)) 'lZipCode, laissé vide
        lStr.AppendLine(StrToXCar("", 3, " ", True)) 'lCountryCode, laissé vide

        'RFF02 (API)
        AddLog("Format TX2 GenereORDRSP : NAD01 BY RFF02", 3)
        lStr.Append("RFF02")
        lStr.Append("API")
        lStr.AppendLine(StrToXCar(lCRD_AddID, 35, " ", True))

        'CTA01 (IC)
        AddLog("Format TX2 GenereORDRSP : NAD01 BY CTA01", 3)
        lStr.Append("CTA01")
        lStr.Append("IC ")
        lStr.Append(StrToXCar("", 17, " ", True)) 'lOCRD_Fax, laissé vide
        lStr.AppendLine(StrToXCar(lOCRD_CntctName, 35, " ", True))

        '--------------------------
        '------DEBUT NAD DP---------
        '--------------------------

        'NAD01 (DP)
        AddLog("Format TX2 GenereORDRSP : NAD01 DP", 3)
        ' The delivery party uses the order's card name and the ship-to (S) columns of RDR12, and
        ' it carries the same partner AddID in its RFF02.
        lStr.Append("NAD01")
        lStr.Append("DP ")
        lStr.Append(StrToXCar("", 35, " ", True)) 'lAddID, laissé vide
        lStr.Append(StrDup(3, " "))
        lStr.Append(StrToXCar(lCardName, 70, " ", True))
        lStr.Append(StrToXCar(lStreetS, 70, " ", True))
        lStr.Append(StrToXCar(lCityS, 35, " ", True))
        lStr.Append(StrToXCar("", 9, " ", True)) 'lCityCod, laissé vide
        lStr.Append(StrToXCar(lZipCodeS, 9, " ", True))
        lStr.AppendLine(StrToXCar(lCountryS, 3, " ", True))

        'RFF02 (API)
        AddLog("Format TX2 GenereORDRSP : NAD01 DP RFF02", 3)
        lStr.Append("RFF02")
        lStr.Append("API")
        lStr.AppendLine(StrToXCar(lCRD_AddID, 35, " ", True))

        '--------------------------
        '------DEBUT NAD IV---------
        '--------------------------

        If lFatherCardName <> "" Then
            'NAD01 (IV)
            AddLog("Format TX2 GenereORDRSP : NAD01 IV", 3)
            ' The invoicee block appears only for partners with a parent. It uses the parent's
            ' name and AddID with the order's bill-to (B) address columns.
            lStr.Append("NAD01")
            lStr.Append("IV ")
            lStr.Append(StrToXCar("", 35, " ", True)) 'lAddID, laissé vide
            lStr.Append(StrDup(3, " "))
            lStr.Append(StrToXCar(lFatherCardName, 70, " ", True))
            lStr.Append(StrToXCar(lStreetB, 70, " ", True))
            lStr.Append(StrToXCar(lCityB, 35, " ", True))
            lStr.Append(StrToXCar("", 9, " ", True)) 'lCityCod, laissé vide
            lStr.Append(StrToXCar(lZipCodeB, 9, " ", True))
            lStr.AppendLine(StrToXCar(lCountryB, 3, " ", True))

            'RFF02 (API)
            AddLog("Format TX2 GenereORDRSP : NAD01 IV RFF02", 3)
            lStr.Append("RFF02")
            lStr.Append("API")
            lStr.AppendLine(StrToXCar(lFatherAddID, 35, " ", True))
        End If

        '-------------------------
        '--- début partie Totaux
        '-------------------------
        AddLog("Format TX2 GenereORDRSP : CUX01", 3)
        'CUX01
        lStr.Append("CUX01")
        ' The same document currency fills both currency fields, and the rate is written as 1.
        lStr.Append("2  ")
        lStr.Append(StrToXCar(lCurrency, 3, " ", True))
        lStr.Append("9  ")
        lStr.Append("3  ")
        lStr.Append(StrToXCar(lCurrency, 3, " ", True))
        lStr.Append("4  ")
        lStr.AppendLine(DblToStr(1.0#, 3, 12))
        AddLog("Format TX2 GenereORDRSP : Fin CUX01", 3)

        'ALC01
        If lFrais > 0# Then
            ' The freight charge goes out only when the matched expense total is positive, and it
            ' always takes sequence 1.
            AddLog("Format TX2 GenereORDRSP : ALC01 C", 3)
            lStr.Append("ALC01")
            lStr.Append("C  ")
            lStr.Append("61E")
            lStr.Append("1  ")
            lStr.Append("FC ")
            lStr.Append("9  ")
            lStr.AppendLine(StrToXCar("", 35, " ", True))
            'MOA03
            lStr.Append("MOA03")
            lStr.Append("23 ")
            lStr.AppendLine(DblToStr(lFrais, 2, 18))
        End If

        'ALC01
        If lDiscPrcnt > 0# Then
            AddLog("Format TX2 GenereORDRSP : ALC01 A", 3)
            lStr.Append("ALC01")
            lStr.Append("A  ")
            lStr.Append("61E")
            ' The discount's sequence number follows the freight segment. With freight 15.00 and a
            ' 5% header discount, C takes 1 and A takes 2; with no freight, A takes 1.
            lStr.Append(IIf(lFrais > 0#, "2  ", "1  "))
            lStr.Append("DI ")
            lStr.Append("   ")
            lStr.AppendLine(StrToXCar("", 35, " ", True))
            'PCD03
            lStr.Append("PCD03")
            lStr.Append("1  ")
            lStr.AppendLine(DblToStr(lDiscPrcnt, 3, 10))
        End If

        ' These holders are declared once outside the loop, but every one is reassigned on each
        ' row, so no value carries over from one line to the next.
        Dim lVisOrder As String = ""
        Dim lLineNumEDI As String = ""
        Dim lLineNumEDIInit As String = ""
        Dim lCodeBars As String = ""
        Dim lItemCode As String = ""
        Dim lDscription As String = ""
        Dim lInitialQuantity As Double = -1
        Dim lQuantity As Double = -1
        Dim lPrice As Double = -1
        Dim lDiscPrcnt_Ligne As Double = -1
        Dim lPriceBefDi As Double = -1

        ' Rows arrive in VisOrderFinal order from the table function, and each produces the full
        ' LIN01 to PCD06 block.
        For Each lRDR1Row As Data.DataRow In lRDR1.Rows

            '--------------------------
            '------DEBUT LIN01---------
            '--------------------------

            AddLog("Format TX2 GenereORDRSP : Before LIN01", 3)

            'LIN01
            If lRDR1Row.Item("VisOrder").ToString <> "" Then
                ' VisOrder is shifted by one, so VisOrder 0 is written as "1" in a 6-wide field
                ' filled with "0". A null VisOrder leaves lVisOrder empty, which marks the line as
                ' an addition below unless the function code is "29".
                lVisOrder = (CInt(Objets.GetStr(lRDR1Row.Item("VisOrder"), False)) + 1).ToString
            Else
                lVisOrder = lRDR1Row.Item("VisOrder").ToString
            End If
            lLineNumEDI = lRDR1Row.Item("LineNumEDI").ToString
            lLineNumEDIInit = lRDR1Row.Item("LineNumEDIInit").ToString
            ' Only the last 13 characters of the barcode are kept; shorter codes are kept whole.
            lCodeBars = Right(lRDR1Row.Item("CodeBars").ToString, 13)
            lItemCode = lRDR1Row.Item("ItemCode").ToString
            lDscription = lRDR1Row.Item("Dscription").ToString
            ' These CDbl conversions throw on DBNull, so each line needs all five numeric columns
            ' filled.
            lInitialQuantity = CDbl(lRDR1Row.Item("InitialQuantity"))
            lQuantity = CDbl(lRDR1Row.Item("Quantity"))
            lPrice = CDbl(lRDR1Row.Item("Price"))
            lDiscPrcnt_Ligne = CDbl(lRDR1Row.Item("DiscPrcnt"))
            lPriceBefDi = CDbl(lRDR1Row.Item("PriceBefDi"))

            'Recherche du fonctionnement de la ligne
            'Si on a un numéro de Ligne Ext / Partie II HEADER  / Champ 1229 = "5" (Change)
            '                                                   / Champ 1153 = B001
            ' Si le numéro de ligne est égal à la commande de base et différent de 4 => C'est un Changement => Pas de suppression

            AddLog("Format TX2 GenereORDRSP : LIN01", 3)
            lStr.Append("LIN01")
            lStr.Append(StrToXCar(lVisOrder, 6, "0", False))


            Dim lActionRequest1229 As String = ""

            ' With function "29" (NbModif = 0), every line gets "5". Otherwise, a missing VisOrder
            ' or LineNumEDI gives "3", a missing LineNumEDIInit gives "1", and anything else gives
            ' "5". These tests mirror the NbModif count, so "3" and "1" appear only under function
            ' "4". Example: LineNumEDI 3 with LineNumEDIInit null under "4" gives "1".
            If lMessageFunction1225 = "29" Then

                'Toujours un changement de ligne même si la quantité = 0 puisque c'est une ligne supprimée
                lActionRequest1229 = "5"

            ElseIf lVisOrder = "" OrElse lLineNumEDI = "" Then
                'Un ajout
                lActionRequest1229 = "3"

            ElseIf lLineNumEDIInit = "" Then
                'Ligne supprimée
                lActionRequest1229 = "1"
            Else
                'Une modification
                lActionRequest1229 = "5"
            End If

            lStr.Append(StrToXCar(lActionRequest1229, 3, " ", True))
            lStr.Append(StrToXCar(lCodeBars, 35, " ", True))
            ' The barcode is qualified as EN right after its 35-wide field.
            lStr.AppendLine("EN ")

            '--------------------------
            '------DEBUT PIA01---------
            '--------------------------

            AddLog("Format TX2 GenereORDRSP : PIA01", 3)
            lStr.Append("PIA01")
            lStr.Append("5  ")
            lStr.Append(StrToXCar(lItemCode, 35, " ", True))
            lStr.AppendLine("SA ")

            ' IMD02 is appended without a line break, so the DSC text that follows lands on the
            ' same output line directly after "F  ".
            lStr.Append("IMD02")
            lStr.Append("F  ")

            '--------------------------
            '------DEBUT DSC---------
            '--------------------------

            AddLog("Format TX2 GenereORDRSP : DSC", 3)
            lStr.Append("DSC")
            lStr.Append(StrToXCar("", 17, " ", True)) 'lLineNum, laissé vide
            lStr.Append("91 ")
            lStr.AppendLine(StrToXCar(lDscription, 70, " ", True))

            '--------------------------
            '------DEBUT QTY03---------
            '--------------------------

            AddLog("Format TX2 GenereORDRSP : QTY03", 3)
            lStr.Append("QTY03")
            lStr.Append("21 ")
            ' CInt rounds to the nearest integer with ties to even, so 2.5 becomes 2 and 3.5
            ' becomes 4. The initial quantity goes out here under qualifier 21, and the current
            ' quantity goes in QTY05 under 11.
            lStr.Append(StrToXCar(CInt(lInitialQuantity).ToString, 15, "0", False))
            lStr.AppendLine("PCE")

            '--------------------------
            '------DEBUT DTM13---------
            '--------------------------

            AddLog("Format TX2 GenereORDRSP : DTM13", 3)
            lStr.Append("DTM13")
            lStr.Append("63 ")
            ' Every line repeats the header's DocDueDate here, while DTM20 below uses the client
            ' due date from the first line row.
            lStr.Append(StrToXCar(lDocDueDate.ToString("yyyyMMdd"), 12, " ", True))
            lStr.AppendLine("102")


            '--------------------------
            '------DEBUT PRI01AAB---------
            '--------------------------

            'PRI01 AAB
            AddLog("Format TX2 GenereORDRSP : PRI01AAB", 3)
            lStr.Append("PRI01")
            lStr.Append("AAB")
            ' PRI01 AAB carries PriceBefDi and PRI01 AAA carries Price. Both are followed by two
            ' blank 3-wide fields and a "1" in a 9-wide field filled with "0".
            lStr.Append(DblToStr(lPriceBefDi, 3, 15))
            lStr.Append(StrDup(3, " "))
            lStr.Append(StrDup(3, " "))
            lStr.AppendLine(StrToXCar("1", 9, "0", False))

            '--------------------------
            '------DEBUT PRI01AAA---------
            '--------------------------

            'PRI01 AAA
            AddLog("Format TX2 GenereORDRSP : PRI01AAA", 3)
            lStr.Append("PRI01")
            lStr.Append("AAA")
            lStr.Append(DblToStr(lPrice, 3, 15))
            lStr.Append(StrDup(3, " "))
            lStr.Append(StrDup(3, " "))
            lStr.AppendLine(StrToXCar("1", 9, "0", False))

            '--------------------------
            '------DEBUT LOC05---------
            '--------------------------
            AddLog("Format TX2 GenereORDRSP : LOC05", 3)
            ' The location field is always written blank, 25 wide.
            lStr.Append("LOC05")
            lStr.Append("7  ")
            lStr.AppendLine(StrToXCar("", 25, " ", True))

            AddLog("Format TX2 GenereORDRSP : QTY05", 3)
            '--------------------------
            '------DEBUT QTY05---------
            '--------------------------

            lStr.Append("QTY05")
            lStr.Append("11 ")
            ' The current line quantity, rounded by CInt in the same way as QTY03.
            lStr.Append(StrToXCar(CInt(lQuantity).ToString, 15, "0", False))
            lStr.AppendLine("PCE")

            AddLog("Format TX2 GenereORDRSP : DTM20", 3)
            '--------------------------
            '------DEBUT DTM20---------
            '--------------------------

            lStr.Append("DTM20")
            lStr.Append("2  ")
            lStr.Append(StrToXCar(lDocClientDueDate.ToString("yyyyMMdd"), 12, " ", True))
            lStr.AppendLine("102")

            AddLog("Format TX2 GenereORDRSP : ALC02", 3)
            '--------------------------
            '------DEBUT ALC02---------
            '--------------------------

            lStr.Append("ALC02")
            ' Unlike the header discount, ALC02 and PCD06 are written for every line, even when
            ' the line discount is 0.
            lStr.Append("A  ")
            lStr.Append("61E")
            lStr.Append("1  ")
            lStr.Append("DI ")
            lStr.Append("   ")
            lStr.AppendLine(StrToXCar("", 35, " ", True))

            '--------------------------
            '------DEBUT PCD06---------
            '--------------------------

            AddLog("Format TX2 GenereORDRSP : PCD06", 3)
            lStr.Append("PCD06")
            lStr.Append("1  ")
            lStr.AppendLine(DblToStr(lDiscPrcnt_Ligne, 3, 10))

        Next lRDR1Row

        ' ToUpper uses the current culture, so the casing of accented characters follows the
        ' machine's culture settings.
        Return lStr.ToString.ToUpper
    End Function

End Class
