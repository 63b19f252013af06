' Generates a fixed-layout text export for a sales order ("CC") or a prepayment invoice ("FAP"),
' then merges the exported files and names their PDF reports. GenereDoc first calls
' LoadNextLivNum, which reserves the next delivery-order number and adds the header line at index
' 0. It then fills that header from the document and adds one "2" line per exported document line,
' or one per allocated batch. Finally it writes the file, stores the order number on the document
' and numbers its lines. ColLines, NoOrdre(0) and the indexed entry Me(0) carry state between
' these steps and into getRptExportName, while RollbackExport clears the stored order number.
Imports System.IO
Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets.File
Imports IXVINOR_ClassLib.Objets.XML.XMl
Imports IXVINOR_ClassLib.Objets.XML
Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType


#Region "Variablez"

#End Region

    ''' <summary>
    ''' Errors are reported only through LastErrorString with File cleared, never by throwing: every
    ''' exit path, including the Catch, sets the message and empties File.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As B1_EDI_FileFormat.clsDocTypeDefinition, ByVal DocEntry As String)
        ' oRs is reused for the header, the line list, the numbering table and the final updates,
        ' so each DoQuery replaces its previous result; oRsArt holds the batch allocations or the
        ' batch-managed item check for the current line.
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oRsArt As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim sql As String
        Try
            ' Lines from a previous document would otherwise stay in the collection, and the
            ' header must land at index 0.
            ColLines.Clear()
            '################################################################################################################
            'Chargement de la commande 'Entete
            '################################################################################################################
            sql = "Select T2.cardCode, T2.GroupCode, T0.NumAtCard, T0.DocDate, T0.DocDueDate, T0.U_IXVINOR_AXE_Liv , " _
                        & "T2.CardName, T0.ShipToCode, T0.U_IXVINOR_LivInstruc,isnull(T3.U_Code_Instr,'') as ColInstr, " & vbCrLf _
                        & "case when isnull(T1.StreetS,'') ='' then dbo.IXVINOR_fnGetStreet(T0.Address2) else  isnull(T1.StreetS,'') end As Street, " & vbCrLf _
                        & "case when isnull(T1.BlockS ,'') ='' then dbo.IXVINOR_fnGetBlock (T0.Address2) else  isnull(T1.BlockS ,'') end As Block, " & vbCrLf _
                        & "case when isnull(T1.CityS,'') ='' then dbo.IXVINOR_fnGetCity(T0.Address2) else  isnull(T1.CityS,'') end as City , " & vbCrLf _
                        & "case when isnull(T1.ZipCodeS,'') ='' then dbo.IXVINOR_fnGetZipCode(T0.Address2) else  isnull(T1.ZipCodeS,'') end as ZipCode, " & vbCrLf _
                        & "case when isnull(T1.CountryS,'')='' then isnull(dbo.IXVINOR_EDI_fnGetPays(T0.Address2),'FR') else isnull(T1.CountryS,'') end  as Pays, " _
                        & "T0.U_IXVINOR_Type_Transp as Transporteur, " & vbCrLf _
                        & "CASE when T0.LangCode=22 then 'FR' else 'EN' end  as Langue,  " & vbCrLf _
                        & "T0.DocTotal " & vbCrLf
            ' Each type picks its own header and address tables; FAP only accepts invoices flagged
            ' isIns='Y'. LoadNextLivNum must run here, before the header query, because it uses
            ' oRs and creates the index-0 line the header fields below are written to.
            Select Case DocType.TypeCourt
                Case "CC"
                    sql += "from ORDR T0 Inner join OCRD T2 on T0.CardCode=T2.CardCode Left Join [@IXVINOR_AXE_ICOL1] T3 on T3.Code=T0.U_IXVINOR_ColInstr1 " _
                            & "Left Join RDR12 T1 on T1.DocEntry=T0.DocEntry where 1=1 "
                    LoadNextLivNum(oRs)
                Case "FAP"
                    sql += "from OINV T0 Inner join OCRD T2 on T0.CardCode=T2.CardCode Left Join [@IXVINOR_AXE_ICOL1] T3 on T3.Code=T0.U_IXVINOR_ColInstr1 " _
                            & "Left Join INV12 T1 on T1.DocEntry=T0.DocEntry Where isIns='Y' "
                    LoadNextLivNum(oRs)
                Case Else
                    LastErrorString = "L'export de documents n'est pas géré pour les documents autres que commandes et factures de pré-paiement"
                    File.Clear()
                    Exit Sub
            End Select

            ' If the document is not found, the header fields keep their defaults, but the line
            ' query below then finds nothing and the export stops.
            oRs.DoQuery(sql & " And T0.DocEntry='" & DocEntry.ToString & "'")
            If oRs.EoF = False Then
                With oRs.Fields
                    Me.CardCode(0) = .Item("CardCode").Value.ToString
                    Me.CardGroup(0) = .Item("GroupCode").Value.ToString
                    Me.RefCommande(0) = .Item("NumAtCard").Value.ToString
                    Me.DateCommande(0) = .Item("DocDate").Value
                    ' The delivery date comes from DocDueDate for an order and from the user field
                    ' U_IXVINOR_Axe_Liv for a prepayment invoice.
                    Select Case DocType.TypeCourt
                        Case "CC"
                            Me.DateLiv(0) = .Item("DocDueDate").Value
                        Case "FAP"
                            Me.DateLiv(0) = .Item("U_IXVINOR_Axe_Liv").Value
                    End Select
                    Me.LivInstr(0) = .Item("U_IXVINOR_LivInstruc").Value.ToString
                    Me.ClientLivr1(0) = .Item("CardName").Value.ToString
                    Me.ClientLivr2(0) = .Item("ShipToCode").Value.ToString
                    Me.Adresse1(0) = .Item("Street").Value.ToString
                    ' The second address line is left empty when Block equals Street, so the same
                    ' text is not sent twice.
                    If .Item("Street").Value <> .Item("Block").Value Then
                        Me.Adresse2(0) = .Item("Block").Value.ToString
                    Else
                        Me.Adresse2(0) = ""
                    End If
                    Me.AdresseVille(0) = .Item("City").Value.ToString
                    Me.AdresseCP(0) = .Item("ZipCode").Value.ToString
                    Me.AdressePays(0) = .Item("Pays").Value.ToString
                    Me.AdresseLangue(0) = .Item("Langue").Value
                    Me.Montant(0) = 0.0
                    Me.Transporteur(0) = .Item("Transporteur").Value
                    Me.ColInstr(0) = .Item("ColInstr").Value


                End With
            End If

            '#################################################################
            'Chargement des lignes Commande
            '#################################################################
            sql = " Select LineNum , ItemCode, SubCatNum , Openqty, U_IXVINOR_Fenbetor_Qte , (LineTotal+VatSum)/Quantity as 'UnitPrice' "
            ' For an order only lines with a positive quantity to serve are taken; for an invoice,
            ' lines with a positive open quantity.
            Select Case DocType.TypeCourt
                Case "CC"
                    sql += "from RDR1 T0 where 1=1 And T0.U_IXVINOR_Fenbetor_Qte>0 "
                Case "FAP"
                    sql += "from INV1 T0 Where DocEntry in(Select DocEntry from OINV where isIns='Y') And T0.OpenQty>0 "
                Case Else
                    LastErrorString = "L'export de documents n'est pas géré pour les documents autres que commandes et factures de pré-paiement"
                    File.Clear()
                    Exit Sub
            End Select
            ' The Quantity>0 filter also keeps the UnitPrice division off zero-quantity lines.
            ' Only stock items in warehouses flagged U_IXVINOR_AXE_SYNC are sent.
            oRs.DoQuery(sql & " And T0.Quantity>0 And T0.DocEntry='" & DocEntry.ToString & "' And T0.ItemCode in (Select ItemCode from OITM where invntItem='Y') And T0.WhsCode in (Select whscode from OWHS where U_IXVINOR_AXE_SYNC ='Y')")


            ' A document with no qualifying line writes no file, although a number has already
            ' been reserved by LoadNextLivNum.
            If oRs.RecordCount = 0 Then
                LastErrorString = "Le document ne contient pas de ligne."
                File.Clear()
                modFileFormatTools.ReleaseComObject(oRs)
                modFileFormatTools.ReleaseComObject(oRsArt)
                Exit Sub
            End If

            ' Cpt is the running export line number from 1, used in LineNoOrdre and stored back on
            ' the document line.
            Dim Cpt As Integer = 1
            Dim UpdateLine As String = ""
            '###################################################### 



            While oRs.EoF = False
                ' The quantity to serve may not exceed the open quantity. The exception is caught
                ' below and becomes LastErrorString.
                If (DocType.TypeCourt = "CC") AndAlso (oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value <> 0) Then
                    If oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value > oRs.Fields.Item("Openqty").Value Then Throw New ExceptionSBO("La quantité a servir ne peut pas excéder la quantité en cours.")
                    ' Batches for an order may be allocated on the order itself (17), or on a
                    ' delivery (15) or invoice (13) based on that order line. SUM with HAVING <> 0
                    ' drops batches whose allocations cancel out. A non-empty U_IXVINOR_AXE_LOT
                    ' replaces the batch number in the file.
                    oRsArt.DoQuery("SELECT case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end DistNumber, T2.[SysNumber] , Sum(T0.[AllocQty] ) as qte " & vbCrLf _
                                            & "FROM ITL1 T0   " & vbCrLf _
                                            & "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry  " & vbCrLf _
                                            & "inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode " & vbCrLf _
                                            & "where T1.[ApplyType] in ('15','17','13') " & vbCrLf _
                                            & "and Case When T1.[ApplyType] in ('15','13')  then T1.BaseType  else T1.[ApplyType] end ='17'  " & vbCrLf _
                                            & "and Case When T1.[ApplyType] in ('15','13')  then T1.BaseEntry else T1.[ApplyEntry] end ='" & DocEntry.ToString & "' " & vbCrLf _
                                            & "and Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end ='" & oRs.Fields.Item("LineNum").Value.ToString & "' " & vbCrLf _
                                            & "Group by case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end , T2.[SysNumber]  " & vbCrLf _
                                            & "having Sum(T0.[AllocQty])<>0")
                ElseIf DocType.TypeCourt = "FAP" Then
                    ' For a prepayment invoice, only batches allocated directly on that invoice
                    ' line (object 13) count.
                    oRsArt.DoQuery("SELECT case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end DistNumber , T2.[SysNumber] , Sum(T0.[AllocQty]) as qte " & vbCrLf _
                                            & "FROM ITL1 T0   " & vbCrLf _
                                            & "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry  " & vbCrLf _
                                            & "inner join  OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode " & vbCrLf _
                                            & "where T1.[ApplyType] = 13 " & vbCrLf _
                                            & "and T1.[ApplyEntry] =" & DocEntry.ToString & " " & vbCrLf _
                                            & "and T1.ApplyLine =" & oRs.Fields.Item("LineNum").Value.ToString & " " & vbCrLf _
                                            & "Group by case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end , T2.[SysNumber]  " & vbCrLf _
                                            & "having Sum(T0.[AllocQty])<>0")
                End If

                ' The statements are only collected here. They run after the file is written, so a
                ' failed export does not mark any line. U_IXVINOR_Fenbetor_Line holds Cpt, the same
                ' value that starts LineNoOrdre.
                UpdateLine &= "Update " & DocType.TableName & "1 Set U_IXVINOR_Fenbetor_Line='" & Cpt.ToString & "' where LineNum=" & oRs.Fields.Item("LineNum").Value.ToString & " and  DocEntry=" & DocEntry.ToString & " ; " & vbCrLf

                ' No batch rows: a batch-managed item is an error, because its allocation must
                ' match the quantity; any other item gets a single line with an empty lot and
                ' suffix "0", e.g. Cpt 3 gives "00030".
                If oRsArt.EoF Then
                    oRsArt.DoQuery("Select 1 from OITM where ItemCode='" & StrClean(oRs.Fields.Item("ItemCode").Value.ToString, False) & "' and ManBtchNum='Y'")
                    If Not oRsArt.EoF Then
                        LastErrorString = "La somme des quantités de lots affectés doit être égale à la quantite à servir."
                        File.Clear()
                        modFileFormatTools.ReleaseComObject(oRs)
                        modFileFormatTools.ReleaseComObject(oRsArt)
                        Exit Sub
                    End If
                    AddFileLine("2")
                    ' Every detail line repeats the header's order number.
                    Me.NoOrdre(ColLines.Count - 1) = Me.NoOrdre(0)
                    Me.LineNoOrdre(ColLines.Count - 1) = Cpt.ToString.PadLeft(4, "0") & "0"
                    Me.ItemCode(ColLines.Count - 1) = oRs.Fields.Item("ItemCode").Value.ToString
                    Me.Lot(ColLines.Count - 1) = ""
                    Me.Montant(ColLines.Count - 1) = 0.0
                    If DocType.TypeCourt = "CC" Then
                        Me.QTE(ColLines.Count - 1) = oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value
                    Else
                        Me.QTE(ColLines.Count - 1) = oRs.Fields.Item("OpenQty").Value
                    End If

                Else
                    ' One file line per batch: with Cpt 3 and two batches, LineNoOrdre becomes
                    ' "00030" and "00031".
                    Dim LotCpt As Integer = 0
                    Dim TotQte As Double = 0.0
                    ' The target total is the quantity to serve for an order and the open quantity
                    ' for an invoice.
                    Dim TotQteCmd As Double = IIf(DocType.TypeCourt = "CC", oRs.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value, oRs.Fields.Item("OpenQty").Value)
                    While oRsArt.EoF = False
                        AddFileLine("2")
                        Me.NoOrdre(ColLines.Count - 1) = Me.NoOrdre(0)

                        'SI LotCpt>=10 On rajoute un digit a la longeur de la ligne de lot
                        Me.LineNoOrdre(ColLines.Count - 1) = Cpt.ToString.PadLeft(4, "0") & LotCpt.ToString


                        Me.ItemCode(ColLines.Count - 1) = oRs.Fields.Item("ItemCode").Value.ToString
                        Me.Lot(ColLines.Count - 1) = oRsArt.Fields.Item("DistNumber").Value.ToString
                        Me.QTE(ColLines.Count - 1) = oRsArt.Fields.Item("qte").Value
                        TotQte += oRsArt.Fields.Item("qte").Value
                        Me.Montant(ColLines.Count - 1) = 0.0
                        LotCpt += 1
                        oRsArt.MoveNext()
                    End While

                    ' The batch total must match the target exactly. For example, a target of 10
                    ' with batches of 6 and 3 gives 9 and fails the second check; 6 and 5 gives 11
                    ' and fails the first.
                    If TotQte > TotQteCmd Then Throw New ExceptionSBO("La somme des quantités de lots affectés est supérieure à la quantité à servir.")
                    If TotQte < TotQteCmd Then Throw New ExceptionSBO("La somme des quantités de lots affectés doit être égale à la quantite à servir.")

                End If

                ' Cpt advances once per document line, not per batch line.
                Cpt += 1
                oRs.MoveNext()
            End While

            ' The file name is the order number padded to 8 characters, e.g. "L0000042.txt",
            ' written in ISO-8859-1.
            FileWrite(Dir & "\" & NoOrdre(0).ToString.PadLeft(8, "0") & ".txt", FileLines, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
            ' The header table name is "O" plus TableName, while the line table is TableName plus
            ' "1".
            oRs.DoQuery("update O" & DocType.TableName & " set U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "' where DocEntry =" & DocEntry.ToString & ";")

            ' UpdateLine cannot be empty here, because at least one line was read.
            oRs.DoQuery(UpdateLine)

            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRsArt)
            ' This replaces the "ASO" value set by LoadNextLivNum with the written file name,
            ' which getRptExportName later reads.
            Me(0) = NoOrdre(0).ToString.PadLeft(8, "0") & ".txt"
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRsArt)
            LastErrorString = ex.Message
            File.Clear()
        End Try
    End Sub


    ''' <summary>
    ''' The base rollback runs first; then only the order number stored on the header is blanked.
    ''' </summary>
    Public Overrides Sub RollbackExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        MyBase.RollbackExport(oComp, DocType, DocEntry, errorString)
        ' Only the order number on the document is cleared. The counter in @IXVINOR_AXE_NUMS is
        ' not decremented, and the line values set for U_IXVINOR_Fenbetor_Line stay.
        Dim Rqt As String = "update O" & DocType.TableName & " set U_IXVINOR_NoOrdre='' where DocEntry =" & DocEntry.ToString & ";"
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery(Rqt)
        modFileFormatTools.ReleaseComObject(oRs)
    End Sub


    ''' <summary>
    ''' Builds one combined file from every .TXT file in Dir after a fixed 60-second wait. The name
    ''' is "ASO" plus day of year (3 digits), hour and minute, e.g. day 34 at 09:05 gives
    ''' "ASO0340905.TXT".
    ''' </summary>
    Public Overrides Sub ConcatFiles()
        File.Clear()
        Threading.Thread.Sleep(60000)
        Dim NewFileName As String = "ASO" & Now.DayOfYear.ToString.PadLeft(3, "0") & Now.Hour.ToString.PadLeft(2, "0") & Now.Minute.ToString.PadLeft(2, "0") & ".TXT"
        ' The new file already exists in Dir while the folder is listed, so the loop has to skip
        ' it.
        Dim oNewFile As New StreamWriter(Dir & "\" & NewFileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        Try
            For Each Fich As String In System.IO.Directory.GetFiles(Dir)


                ' Each text file's whole content is appended unchanged, in the order GetFiles
                ' returns them; the source files stay in place.
                If Fich.ToUpper.EndsWith(".TXT") Then
                    ' Slashes are normalized on both sides so the new file matches itself in the
                    ' directory listing.
                    If System.IO.Path.Combine(Dir, NewFileName).Replace("/", "\") <> Fich.Replace("/", "\") Then
                        Using oFile As New StreamReader(Fich, System.Text.Encoding.GetEncoding("iso-8859-1"))
                            oNewFile.Write(oFile.ReadToEnd)
                        End Using
                    End If
                ElseIf Fich.ToLower.EndsWith(".pdf") Then
                    ' PDF files are not merged; only their bare file name is stored at index
                    ' FileCount.
                    Me(FileCount) = Fich.Substring(Fich.Replace("/", "\").LastIndexOf("\") + 1)
                End If
            Next
        Finally
            oNewFile.Close()
        End Try
        ' The combined file's name is stored the same way, after it has been closed.
        Me(FileCount) = NewFileName
    End Sub


    ''' <summary>
    ''' For a prepayment invoice, the report name comes from Me(0) as set at the end of GenereDoc.
    ''' "L0000042.txt" gives "Fac_L0000042.pdf"; other types use the base name.
    ''' </summary>
    Public Overrides Function getRptExportName(ByRef ocomp As SAPbobsCOM.Company, ByVal DocEntry As String, ByVal DocDef As clsDocTypeDefinition) As String
        Select Case DocDef.TypeCourt
            Case "FAP"
                Return "Fac_" & Me(0).Substring(0, Me(0).LastIndexOf(".")).PadLeft(8, "0") & ".pdf"
            Case Else
                Return MyBase.getRptExportName(ocomp, DocEntry, DocDef)
        End Select
    End Function


    Private Sub LoadNextLivNum(ByRef tb As SAPbobsCOM.Recordset)
        tb.DoQuery("Select Top 1 isnull(U_Prefixe,''), isnull(U_Cpt,0), isnull(U_suffixe,''), Code from [@IXVINOR_AXE_NUMS] where U_TypeFichier='L'")
        If Not tb.EoF Then
            Dim Prefix As String = tb.Fields.Item(0).Value.ToString
            Dim Suffix As String = tb.Fields.Item(2).Value.ToString
            Dim Cpt As Integer = tb.Fields.Item(1).Value
            ' The number must fit 8 characters with at least 3 digits. With prefix "L" and an
            ' empty suffix, tLong is 7, and counter 41 gives "L0000042".
            Dim tLong As Integer = 8 - (Prefix.Length + Suffix.Length)
            If tLong < 3 Then Throw New ExceptionSBO("La définition de la numérotation des ordre de livraison n'est pas correcte")
            ' The stored counter is incremented in the table, while the number used here is
            ' computed from the value just read plus one.
            tb.DoQuery("Update [@IXVINOR_AXE_NUMS] Set U_Cpt = isnull(U_Cpt,0)+1 where Code='" & StrClean(tb.Fields.Item(3).Value.ToString, False) & "'")
            ' The "ASO" form is only temporary; GenereDoc overwrites Me(0) with the file name
            ' after writing.
            Me(0) = "ASO" & Prefix & (Cpt + 1).ToString.PadLeft(tLong, "0") & Suffix
            AddFileLine("1")
            Me.NoOrdre(0) = Prefix & (Cpt + 1).ToString.PadLeft(tLong, "0") & Suffix
        Else
            ' When no numbering row exists, a default row is created with counter 1 and number
            ' 00000001. The next call then reads 1, uses 2, and pads it to 8 digits because prefix
            ' and suffix are empty.
            tb.DoQuery("Insert into [@IXVINOR_AXE_NUMS] (Code, Name, U_TypeFichier,  U_Prefixe,U_Cpt, U_Suffixe) Values ('STD-LIV','STD-LIV', 'L','',1,'' )")
            Me(0) = "ASO00000001"
            AddFileLine("1")
            Me.NoOrdre(0) = "00000001"
        End If
    End Sub

End Class
