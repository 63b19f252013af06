' Exports one SAP Business One sales order ("CC") or reserve invoice ("FAP", isIns = 'Y') as a
' delivery-order text file, then merges the exported files into one batch file. GenereDoc takes a
' new order number from LoadNextLivNum, which also adds the header row. It then fills header
' fields at index 0 from the document, adds one detail row per line or per allocated batch, and
' writes the file. Only after that does it stamp the order number and totals on the document
' header and a file line number on each document line. RollbackExport clears those header stamps,
' and getRptExportName derives the PDF name from the file name at index 0.
Imports System.IO
Imports IXVINOR_ClassLib
Imports System.Runtime.InteropServices

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType



    ''' <summary>
    ''' Builds the export for one document; on any rejection it sets LastErrorString, clears File
    ''' and returns without writing the file or updating the document.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)

        ' oRs carries the header, the line list and the final updates; oRsTemp is a second
        ' recordset so batch queries can run while oRs is still positioned on the current line.
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim oRsTemp As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim sql, sqlupdate As String
        Dim TotalQte As Integer
        Try
            ' Normalises DocEntry to an integer string, so "0042" becomes "42"; non-numeric input
            ' throws into the Catch block.
            DocEntry = CInt(DocEntry).ToString
            ColLines.Clear()

            ' Delivery (suffix S) and billing (suffix B) address parts come from the document's
            ' address table, falling back to parsing the Address2/Address fields when empty, with
            ' the country defaulting to 'FR'.
            sql = "Select T2.cardCode, T2.GroupCode, T0.NumAtCard, T0.DocDate, T0.DocDueDate, T0.U_IXVINOR_AXE_Liv , T4.Name ContactName,  T2.CardName, T0.ShipToCode, T0.U_IXVINOR_LivInstruc,isnull(T3.U_Code_Instr,'') as ColInstr, 
case when isnull(T1.StreetS,'') ='' then dbo.IXVINOR_fnGetStreet(T0.Address2) else  isnull(T1.StreetS,'') end As Street, 
case when isnull(T1.BlockS ,'') ='' then dbo.IXVINOR_fnGetBlock (T0.Address2) else  isnull(T1.BlockS ,'') end As Block, 
case when isnull(T1.CityS,'') ='' then dbo.IXVINOR_fnGetCity(T0.Address2) else  isnull(T1.CityS,'') end as City , 
case when isnull(T1.ZipCodeS,'') ='' then dbo.IXVINOR_fnGetZipCode(T0.Address2) else  isnull(T1.ZipCodeS,'') end as ZipCode, 
case when isnull(T1.CountryS,'')='' then isnull(dbo.IXVINOR_EDI_fnGetPays(T0.Address2),'FR') else isnull(T1.CountryS,'') end  as Pays,
T0.PayToCode ,
case when isnull(T1.StreetB,'') ='' then dbo.IXVINOR_fnGetStreet(T0.Address) else  isnull(T1.StreetB,'') end As StreetF, 
case when isnull(T1.BlockB ,'') ='' then dbo.IXVINOR_fnGetBlock (T0.Address) else  isnull(T1.BlockB ,'') end As BlockF, 
case when isnull(T1.CityB,'') ='' then dbo.IXVINOR_fnGetCity(T0.Address) else  isnull(T1.CityB,'') end as CityF , 
case when isnull(T1.ZipCodeB,'') ='' then dbo.IXVINOR_fnGetZipCode(T0.Address) else  isnull(T1.ZipCodeB,'') end as ZipCodeF, 
case when isnull(T1.CountryB,'')='' then isnull(dbo.IXVINOR_EDI_fnGetPays(T0.Address),'FR') else isnull(T1.CountryB,'') end  as PaysF, T0.U_IXVINOR_Type_Transp as Transporteur, T0.U_IXVINOR_AXE_PRELAIS as PointRelais, 
CASE when T0.LangCode=22 then 'FR' else 'EN' end  as Langue,  
T0.DocTotal  , 
T1.Address2S, T1.Address3S, 
T0.U_BtoC, T0.U_mail_logistique , T0.U_tel_Logistique 
"

            Select Case DocType.TypeCourt
                Case "CC"
                    sql += "from ORDR T0 Inner join OCRD T2 on T0.CardCode=T2.CardCode Left Join [@IXVINOR_AXE_ICOL1] T3 on T3.Code=T0.U_IXVINOR_ColInstr1 LEFT JOIN OCPR T4 ON T0.CntctCode = T4.cntctCode Left Join RDR12 T1 on T1.DocEntry=T0.DocEntry where 1=1 "
                    ' Must run before the header fields are filled, because it adds the header row
                    ' and sets NoOrdre(0), which every detail row copies.
                    LoadNextLivNum(oRs)
                Case "FAP"
                    sql += "from OINV T0 Inner join OCRD T2 on T0.CardCode=T2.CardCode Left Join [@IXVINOR_AXE_ICOL1] T3 on T3.Code=T0.U_IXVINOR_ColInstr1 LEFT JOIN OCPR T4 ON T0.CntctCode = T4.cntctCode Left Join INV12 T1 on T1.DocEntry=T0.DocEntry Where isIns='Y' "
                    LoadNextLivNum(oRs)
                Case Else
                    LastErrorString = "L'export de documents n'est pas géré pour les documents autres que commandes et factures de pré-paiement"
                    File.Clear()
                    Exit Sub
            End Select
            oRs.DoQuery(sql & " And T0.DocEntry='" & DocEntry & "'")
            ' When no header row matches, for instance an FAP invoice whose isIns is not 'Y', the
            ' header fields are left untouched and the line query still runs.
            If Not oRs.EoF Then
                With oRs.Fields
                    CardCode(0) = .Item("CardCode").Value.ToString

                    CardGroup(0) = .Item("GroupCode").Value.ToString

                    RefCommande(0) = .Item("NumAtCard").Value.ToString

                    DateCommande(0) = .Item("DocDate").Value

                    ' Orders take the due date as delivery date; reserve invoices take it from
                    ' U_IXVINOR_AXE_Liv.
                    Select Case DocType.TypeCourt
                        Case "CC"
                            DateLiv(0) = .Item("DocDueDate").Value
                        Case "FAP"
                            DateLiv(0) = .Item("U_IXVINOR_Axe_Liv").Value
                    End Select


                    ' CR and LF are replaced separately, so a CRLF pair becomes " -  - ".
                    LivInstr(0) = .Item("U_IXVINOR_LivInstruc").Value.ToString.Replace(vbCr, " - ").Replace(vbLf, " - ")

                    ' For BtoC documents the two delivery identifiers come from Address2S and
                    ' Address3S and both must be non-empty; otherwise the ship-to code and contact
                    ' name are used.
                    If .Item("U_BtoC").Value.ToString = "Y" Then

                        ClientLivr1(0) = .Item("Address2S").Value.ToString
                        ClientLivr2(0) = .Item("Address3S").Value.ToString

                        If ClientLivr1(0) = "" Or ClientLivr2(0) = "" Then
                            LastErrorString = "L'id Adresse 2 et 3 (livraison) doit être renseigné pour les commandes BToC"
                            File.Clear()
                            Exit Sub
                        End If
                    Else
                        ClientLivr1(0) = .Item("ShipToCode").Value.ToString
                        ClientLivr2(0) = .Item("ContactName").Value.ToString
                    End If
                    Adresse1(0) = .Item("Street").Value.ToString
                    ' When the parsed street and block are equal, the second address line is left
                    ' empty instead of repeating the street.
                    If .Item("Street").Value <> .Item("Block").Value Then
                        Adresse2(0) = .Item("Block").Value.ToString
                    Else
                        Adresse2(0) = ""
                    End If
                    AdresseVille(0) = .Item("City").Value.ToString
                    AdresseCP(0) = .Item("ZipCode").Value.ToString
                    AdressePays(0) = .Item("Pays").Value.ToString
                    AdresseLangue(0) = .Item("Langue").Value

                    Transporteur(0) = .Item("Transporteur").Value
                    ColInstr(0) = .Item("ColInstr").Value

                    ClientFact(0) = .Item("PayToCode").Value.ToString
                    AdresseFact1(0) = .Item("StreetF").Value.ToString
                    If .Item("StreetF").Value <> .Item("BlockF").Value Then
                        AdresseFact2(0) = .Item("BlockF").Value.ToString
                    Else
                        AdresseFact2(0) = ""
                    End If
                    AdresseFactVille(0) = .Item("CityF").Value.ToString
                    AdresseFactCP(0) = .Item("ZipCodeF").Value.ToString
                    AdresseFactPays(0) = .Item("PaysF").Value.ToString

                    PointRelais(0) = .Item("PointRelais").Value.ToString
                    BToC(0) = .Item("U_BtoC").Value.ToString

                    MailLogistique(0) = .Item("U_mail_logistique").Value.ToString
                    TelLogistique(0) = .Item("U_tel_Logistique").Value.ToString
                End With
            End If

            ' UnitPrice is LineTotal/Quantity, and the query below keeps only lines with Quantity
            ' > 0.
            sql = " Select LineNum , ItemCode, SubCatNum , Openqty, U_IXVINOR_Fenbetor_Qte , LineTotal/Quantity as 'UnitPrice' "
            Select Case DocType.TypeCourt
                Case "CC"
                    ' For orders, only lines with a positive quantity to serve
                    ' (U_IXVINOR_Fenbetor_Qte) are exported.
                    sql += "from RDR1 T0 where 1=1 And T0.U_IXVINOR_Fenbetor_Qte>0 "
                Case "FAP"
                    sql += "from INV1 T0 Where DocEntry in(Select DocEntry from OINV where isIns='Y') And T0.OpenQty>0 "
                Case Else
                    LastErrorString = "L'export de documents n'est pas géré pour les documents autres que commandes et factures de pré-paiement"
                    File.Clear()
                    Exit Sub
            End Select
            ' Only stock items in warehouses flagged U_IXVINOR_AXE_SYNC are sent.
            oRs.DoQuery(sql & " And T0.Quantity>0 And T0.DocEntry='" & DocEntry & "' And T0.ItemCode in (Select ItemCode from OITM where invntItem='Y') And T0.WhsCode in (Select whscode from OWHS where U_IXVINOR_AXE_SYNC ='Y')")

            ' A document with no line passing these filters is rejected.
            If oRs.RecordCount = 0 Then
                LastErrorString = "Le document ne contient pas de ligne."
                File.Clear()
                modFileFormatTools.ReleaseComObject(oRs)
                modFileFormatTools.ReleaseComObject(oRsTemp)
                Exit Sub
            End If

            ' nLinFile counts document lines and nLin counts file rows, one per batch. nLin - 1 is
            ' therefore the detail row count stored in U_IXVINOR_AXE_SLINES.
            Dim nLin As Integer = 1
            Dim nLinFile As Integer = 1
            TotalQte = 0

            sqlupdate = ""

            While Not oRs.EoF
                ' The quantity to serve may not exceed the line's open quantity; for example, 12
                ' to serve against 10 open stops the export.
                If DocType.TypeCourt = "CC" AndAlso oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value <> 0 Then

                    If oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value > oRs.Fields.Item("Openqty").Value Then
                        LastErrorString = "La quantité a servir ne peut pas excéder la quantité en cours."
                        File.Clear()
                        modFileFormatTools.ReleaseComObject(oRs)
                        modFileFormatTools.ReleaseComObject(oRsTemp)
                        Exit Sub
                    End If

                    ' Batch allocations are summed over the order itself (object type 17) and over
                    ' deliveries (15) and invoices (13) based on this order line, so the
                    ' quantities are net. Batches netting to zero are dropped by the HAVING
                    ' clause, and the batch label is U_IXVINOR_AXE_LOT when filled, else
                    ' DistNumber.
                    oRsTemp.DoQuery("SELECT case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end DistNumber, T2.[SysNumber] , Sum(T0.[AllocQty] ) as qte 
FROM ITL1 T0   
INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry  
inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode 
where T1.[ApplyType] in ('15','17','13') 
and Case When T1.[ApplyType] in ('15','13')  then T1.BaseType  else T1.[ApplyType] end ='17'  
and Case When T1.[ApplyType] in ('15','13')  then T1.BaseEntry else T1.[ApplyEntry] end ='" & DocEntry & "' 
and Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end ='" & oRs.Fields.Item("LineNum").Value.ToString & "' 
Group by case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end , T2.[SysNumber]  
having Sum(T0.[AllocQty])<>0")

                ElseIf DocType.TypeCourt = "FAP" Then
                    ' For reserve invoices, only the invoice's own allocations (object type 13) on
                    ' this line are summed, without deliveries.
                    oRsTemp.DoQuery("SELECT case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end DistNumber , T2.[SysNumber] , Sum(T0.[AllocQty]) as qte 
FROM ITL1 T0   
INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry  
inner join  OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode 
where T1.[ApplyType] = 13 
and T1.[ApplyEntry] =" & DocEntry & " 
and T1.ApplyLine =" & oRs.Fields.Item("LineNum").Value.ToString & " 
Group by case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end , T2.[SysNumber]  
having Sum(T0.[AllocQty])<>0")

                End If

                ' The update is only collected here and is run after the whole document has been
                ' validated, so a rejected line leaves no line updates behind; nLinFile is read
                ' before it is incremented, matching the prefix of LineNoOrdre.
                sqlupdate = sqlupdate & "Update " & DocType.TableName & "1 Set U_IXVINOR_Fenbetor_Line='" & nLinFile.ToString & "' where LineNum=" & oRs.Fields.Item("LineNum").Value.ToString & " and  DocEntry=" & DocEntry & " ; " & vbCrLf

                ' No batch allocation was found: a batch-managed item (ManBtchNum = 'Y') is
                ' rejected, any other item gets one detail row with an empty lot.
                If oRsTemp.EoF Then
                    oRsTemp.DoQuery("Select 1 from OITM where ItemCode='" & StrClean(oRs.Fields.Item("ItemCode").Value.ToString, False) & "' and ManBtchNum='Y'")
                    If Not oRsTemp.EoF Then
                        LastErrorString = "La somme des quantités de lots affectés doit être égale à la quantite à servir."
                        File.Clear()
                        modFileFormatTools.ReleaseComObject(oRs)
                        modFileFormatTools.ReleaseComObject(oRsTemp)
                        Exit Sub
                    End If
                    ' Detail fields are written at ColLines.Count - 1, the last row, which this
                    ' AddFileLine call has just added.
                    AddFileLine("2")
                    NoOrdre(ColLines.Count - 1) = NoOrdre(0)
                    ' Unbatched rows use suffix 0, so the third exported line gets "00030".
                    LineNoOrdre(ColLines.Count - 1) = nLinFile.ToString.PadLeft(4, "0") & "0"
                    ItemCode(ColLines.Count - 1) = oRs.Fields.Item("ItemCode").Value.ToString
                    Lot(ColLines.Count - 1) = ""

                    If DocType.TypeCourt = "CC" Then
                        QTE(ColLines.Count - 1) = oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value
                    Else
                        QTE(ColLines.Count - 1) = oRs.Fields.Item("OpenQty").Value
                    End If
                    ' Amount is the exported quantity times the unit price; for example, 5 units
                    ' of a line totalling 120 for 10 units gives 60.
                    Montant(ColLines.Count - 1) = QTE(ColLines.Count - 1) * oRs.Fields.Item("UnitPrice").Value

                    TotalQte += QTE(ColLines.Count - 1)

                    nLinFile += 1
                    nLin += 1
                Else
                    Dim i As Integer = 0
                    Dim SommeAttribution As Double = 0
                    ' The batch total must equal this target: the quantity to serve for orders,
                    ' the open quantity for invoices.
                    Dim QteACompleter As Double = IIf(DocType.TypeCourt = "CC", oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value, oRs.Fields.Item("OpenQty").Value)

                    While Not oRsTemp.EoF
                        AddFileLine("2")

                        NoOrdre(ColLines.Count - 1) = NoOrdre(0)
                        LineNoOrdre(ColLines.Count - 1) = nLinFile.ToString.PadLeft(4, "0") & i.ToString
                        ItemCode(ColLines.Count - 1) = oRs.Fields.Item("ItemCode").Value.ToString
                        Lot(ColLines.Count - 1) = oRsTemp.Fields.Item("DistNumber").Value.ToString
                        QTE(ColLines.Count - 1) = CDbl(oRsTemp.Fields.Item("qte").Value)
                        SommeAttribution += oRsTemp.Fields.Item("qte").Value
                        Montant(ColLines.Count - 1) = QTE(ColLines.Count - 1) * oRs.Fields.Item("UnitPrice").Value
                        TotalQte += QTE(ColLines.Count - 1)

                        i += 1
                        nLin += 1
                        oRsTemp.MoveNext()
                    End While

                    ' Incremented after the batch loop so every batch of the line shares the same
                    ' line number.
                    nLinFile += 1

                    ' The batch quantities of 4 and 3 against a target of 6 stop the export here;
                    ' 4 and 2 pass both checks.
                    If SommeAttribution > QteACompleter Then
                        LastErrorString = "La somme des quantités de lots affectés est supérieure à la quantité à servir."
                        File.Clear()
                        modFileFormatTools.ReleaseComObject(oRs)
                        modFileFormatTools.ReleaseComObject(oRsTemp)
                        Exit Sub
                    End If

                    If SommeAttribution < QteACompleter Then
                        LastErrorString = "La somme des quantités de lots affectés doit être égale à la quantite à servir."
                        File.Clear()
                        modFileFormatTools.ReleaseComObject(oRs)
                        modFileFormatTools.ReleaseComObject(oRsTemp)
                        Exit Sub
                    End If

                End If
                oRs.MoveNext()
            End While

            ' The file name is the order number padded to eight characters, for example
            ' "L0000042.txt", written in ISO-8859-1.
            FileWrite(Dir & "\" & NoOrdre(0).ToString.PadLeft(8, "0") & ".txt", FileLines, False, False, Text.Encoding.GetEncoding("iso-8859-1"))


            ' The header table is "O" plus TableName and the line table is TableName plus "1"; a
            ' TableName of RDR gives ORDR and RDR1.
            oRs.DoQuery("update O" & DocType.TableName & " set U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "', U_IXVINOR_AXE_SLINES = " & (nLin - 1).ToString & ", U_IXVINOR_AXE_QTOT = " & TotalQte.ToString & " where DocEntry =" & DocEntry & ";")

            ' Runs every collected line update in one batch after the header update, once the file
            ' is already on disk.
            oRs.DoQuery(sqlupdate)

            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRsTemp)

            ' Index 0 of the default indexer ends up with the file name, replacing the "ASO"
            ' number set in LoadNextLivNum; getRptExportName reads it.
            Me(0) = NoOrdre(0).ToString.PadLeft(8, "0") & ".txt"

        Catch ex As Exception
            ' Every exception, including a bad DocEntry or a numbering error thrown by
            ' LoadNextLivNum, ends here: the recordsets are released, the message is kept and File
            ' is cleared.
            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRsTemp)

            LastErrorString = ex.Message
            File.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the base rollback first, then clears the order number, detail row count and total
    ''' quantity stamped on the document header.
    ''' </summary>
    Public Overrides Sub RollbackExport(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String, Optional errorString As String = "")
        MyBase.RollbackExport(oComp, DocType, DocEntry, errorString)

        ' This conversion is outside any Try block, so a non-numeric DocEntry throws to the
        ' caller.
        DocEntry = CInt(DocEntry).ToString
        Dim sql As String = "update O" & DocType.TableName & " set U_IXVINOR_NoOrdre='', U_IXVINOR_AXE_SLINES = 0, U_IXVINOR_AXE_QTOT =0 where DocEntry =" & DocEntry & ";"
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery(sql)
        modFileFormatTools.ReleaseComObject(oRs)
    End Sub

    ''' <summary>
    ''' Concatenates every .txt file in Dir into one batch file and lists the .pdf file names and
    ''' finally the batch file name in the default indexer.
    ''' </summary>
    Public Overrides Sub ConcatFiles()
        File.Clear()
        ' Blocks the calling thread for 60 seconds before the directory is listed.
        System.Threading.Thread.Sleep(60000)

        ' The name is built from day of year, hour and minute; day 45 at 09:05 gives
        ' "ASO0450905.TXT".
        Dim MasterFile As String = "ASO" & Now.DayOfYear.ToString.PadLeft(3, "0") & Now.Hour.ToString.PadLeft(2, "0") & Now.Minute.ToString.PadLeft(2, "0") & ".TXT"

        ' The batch file is created in Dir before the listing, so it appears among the files being
        ' read.
        Dim sMasterFile As New StreamWriter(Dir & "\" & MasterFile, False, Text.Encoding.GetEncoding("iso-8859-1"))
        Dim oFile As String
        Try
            For Each oFile In Directory.GetFiles(Dir)
                If oFile.ToUpper.EndsWith(".TXT") Then
                    ' Slashes are normalised on both sides so the batch file itself is skipped
                    ' rather than copied into itself.
                    If Path.Combine(Dir, MasterFile).Replace("/", "\") = oFile.Replace("/", "\") Then

                    Else
                        ' Each file is read with the same ISO-8859-1 encoding it was written with
                        ' and appended as is.
                        Using sFile As New StreamReader(oFile, Text.Encoding.GetEncoding("iso-8859-1"))
                            sMasterFile.Write(sFile.ReadToEnd)
                        End Using
                    End If
                ElseIf oFile.ToLower.EndsWith(".pdf") Then
                    ' Only the bare file name after the last backslash is stored.
                    Me(FileCount) = oFile.Substring(oFile.Replace("/", "\").LastIndexOf("\") + 1)
                End If
            Next
        Finally
            ' Closed in Finally so the batch file handle is released even when reading a file
            ' fails.
            sMasterFile.Close()
        End Try
        Me(FileCount) = MasterFile
    End Sub


    Public Overrides Function getRptExportName(ByRef ocomp As SAPbobsCOM.Company, DocEntry As String, DocDef As clsDocTypeDefinition) As String
        Select Case DocDef.TypeCourt
            Case "FAP"
                ' For reserve invoices the PDF takes the exported file name without its extension;
                ' "L0000042.txt" gives "LAAL0000042.pdf".
                Return "LAA" & Me(0).Substring(0, Me(0).LastIndexOf(".")).PadLeft(8, "0") & ".pdf"
            Case Else
                Return MyBase.getRptExportName(ocomp, DocEntry, DocDef)
        End Select
    End Function

    Private Sub LoadNextLivNum(ByRef tb As SAPbobsCOM.Recordset)
        tb.DoQuery("Select Top 1 isnull(U_Prefixe,''), isnull(U_Cpt,0), isnull(U_suffixe,''), Code from [@IXVINOR_AXE_NUMS] where U_TypeFichier='L'")
        If Not tb.EoF Then
            Dim pf As String = tb.Fields.Item(0).Value.ToString
            Dim sf As String = tb.Fields.Item(2).Value.ToString
            Dim val As Integer = tb.Fields.Item(1).Value
            ' The numeric part fills whatever remains of eight characters after prefix and suffix
            ' and must keep at least three digits; for prefix "L" with no suffix, 41 becomes
            ' "L0000042".
            Dim cl As Integer = 8 - (pf.Length + sf.Length)
            If cl < 3 Then
                Throw New ExceptionSBO("La définition de la numérotation des ordre de livraison n'est pas correcte")
            End If
            ' The Code field is read while the update text is built, before DoQuery replaces the
            ' recordset contents; the stored counter is raised by one to match val + 1.
            tb.DoQuery("Update [@IXVINOR_AXE_NUMS] Set U_Cpt = isnull(U_Cpt,0)+1 where Code='" & StrClean(tb.Fields.Item(3).Value.ToString, False) & "'")
            Me(0) = "ASO" & pf & (val + 1).ToString.PadLeft(cl, "0") & sf

            AddFileLine("1")

            NoOrdre(0) = pf & (val + 1).ToString.PadLeft(cl, "0") & sf
        Else
            ' Without a numbering row, a default 'STD-LIV' row is created with counter 1 and
            ' number 1 is used, so the next call continues at 2.
            tb.DoQuery("Insert into [@IXVINOR_AXE_NUMS] (Code, Name, U_TypeFichier,  U_Prefixe,U_Cpt, U_Suffixe) Values ('STD-LIV','STD-LIV', 'L','',1,'' )")
            Me(0) = "ASO00000001"
            AddFileLine("1")

            NoOrdre(0) = "00000001"
        End If
    End Sub

End Class
