' Allocates batches to sales orders and checks documents and delivery addresses before EDI export,
' and finds the order or invoice that an imported file's NoOrdre points to. DoAfterActions fills
' the order lines' batch numbers from free stock, oldest manufacturing date first. Controls and
' ControlSaisies test a saved document and an address form field. GetDocType, GetBaseNum and
' GetTypeBaseNum read the opened file. Every method that can fail leaves its message in the shared
' LastErrorString, cleared at the start of DoAfterActions and Controls.
Imports SAPbobsCOM

Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns 1 when every qualifying batch-managed line of the order is fully allocated after the
    ''' update, 0 when there is nothing to do or the object is not an order, and -1 with
    ''' LastErrorString set on any failure or on a partial allocation.
    ''' </summary>
    Public Overrides Function DoAfterActions(ByRef sbocomp As SAPbobsCom.Company, ByRef BusinessObjectInfo As SAPbouiCom.BusinessObjectInfo, ByVal DocKey As String) As Integer

        Try
            LastErrorString = Nothing
            Dim ORec As SAPbobsCom.Recordset
            Dim ILoop As Recordset
            ' There are two recordsets so that the batch query for one line does not move the
            ' cursor over the order lines.
            ORec = sbocomp.GetBusinessObject(SAPbobsCom.BoObjectTypes.BoRecordset)
            ILoop = sbocomp.GetBusinessObject(SAPbobsCom.BoObjectTypes.BoRecordset)

            If BusinessObjectInfo.Type = SAPbobsCom.BoObjectTypes.oOrders Then
                Dim ODoc As SAPbobsCom.Documents
                ODoc = sbocomp.GetBusinessObject(SAPbobsCom.BoObjectTypes.oOrders)


                ' Qte is the Fenbetor quantity, or the full line quantity when that field is empty
                ' or zero, exceeds Quantity, or the line is partly delivered (Quantity <>
                ' OpenQty). Affect sums batch allocations made on or based on the line. Only lines
                ' with Qte > Affect come back.
                ORec.DoQuery("Select RDR1.DocEntry  , RDR1.LineNum , CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity  or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end Qte, isnull(IBT1.Quantity,0)as Affect from RDR1   Inner join ORDR on RDR1.DocEntry =ORDR.DocEntry   inner join OITM on OITM.ItemCode=RDR1.ItemCode and OITM.ManBtchNum ='Y'  left join (select  case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end  BaseEntry, case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end BasLine, sum(T1.AllocQty ) Quantity from  OITL T0 Inner join ITL1 T1 on T1.LogEntry = T0.LogEntry and T0.ItemCode = T1.ItemCode  where T0.BaseType='17' or T0.DocType='17' Group by case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end   ,case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end ) IBT1 on RDR1.DocEntry=IBT1.BaseEntry and IBT1.BasLine =RDR1.LineNum where isnull(ORDR.U_IXVINOR_NoOrdre,'') ='' and ORDR.CANCELED ='N' and RDR1.LineStatus ='O'  and RDR1.DocEntry='" & Replace(DocKey, "'", "''") & "' and( CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end >isnull(IBT1.Quantity,0) )")
                ' An order with no line needing batches succeeds without loading the document.
                If ORec.EoF Then
                    Return 0
                End If
                If ODoc.GetByKey(DocKey) = False Then
                    LastErrorString = "Impossible d'acceder à la commande "
                    Return -1
                End If
                ' Batch quantity taken by the earlier lines of this order in this run, by item,
                ' warehouse and batch: the free stock read below does not count it before the Update.
                Dim Pris As New System.Collections.Generic.Dictionary(Of String, Double)
                ' All allocations go into the one loaded document, which is saved once after the
                ' loop, so one failing line aborts the whole order without saving anything.
                Do While Not ORec.EoF
                    Dim LineNum As Integer
                    Dim Entrepot As String = Nothing
                    Dim LotItem As String = Nothing
                    Dim QteBesoin As Double
                    LineNum = ORec.Fields.Item("LineNum").Value
                    ' Need still to allocate. Example: Quantity 10, OpenQty 10, Fenbetor 6 and 2
                    ' already allocated give 6 - 2 = 4.
                    QteBesoin = ORec.Fields.Item("Qte").Value - ORec.Fields.Item("Affect").Value
                    ' The query gives only LineNum, so the matching document line is found by
                    ' scanning, and it stays current for the batch entries added below.
                    For I As Integer = 0 To ODoc.Lines.Count - 1
                        ODoc.Lines.SetCurrentLine(I)
                        If ODoc.Lines.LineNum = LineNum Then
                            Entrepot = ODoc.Lines.WarehouseCode
                            LotItem = ODoc.Lines.ItemCode
                            Exit For
                        End If
                    Next
                    If Entrepot Is Nothing OrElse LotItem Is Nothing Then
                        LastErrorString = "Ligne n° " & LineNum.ToString & " : Lecture impossible"
                        Return -1
                    End If
                    ' Batches of the item in the line's warehouse with non-zero unallocated stock,
                    ' oldest manufacturing date first. Items must be batch-managed with
                    ' U_IXVINOR_AXE_SYNC = 'Y'.
                    ILoop.DoQuery("Select OITM.ItemCode,T2.DistNumber as BatchNum, T1.LocCode 'WhsCode' ,T2.MnfDate  PrdDate  ,      SUM(T0.Quantity)-SUM(AllocQty)  as StockSAP    from ITL1 T0       INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry       inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode      inner join OITM on OITM.ItemCode =T2.ItemCode  and OITM.ManBtchNum ='Y' and OITM.U_IXVINOR_AXE_SYNC ='Y'    where OITM.ItemCode='" & StrClean(LotItem, False) & "' and T1.LocCode ='" & StrClean(Entrepot, False) & "'                        Group by OITM.ItemCode,T2.DistNumber,T1.LocCode  , T2.MnfDate   having(SUM(T0.Quantity) - SUM(AllocQty) <> 0)  order by T2.MnfDate  asc")
                    ' Stops the whole order when the item has no batch with free stock in the
                    ' line's warehouse.
                    If ILoop.EoF Then
                        LastErrorString = "Ligne n° " & LineNum.ToString & " : Aucun Lot disponible pour " & LotItem & " sur " & Entrepot
                        Return -1
                    End If
                    ' Walks the batches until the need reaches zero or the batches run out;
                    ' leftover need raises no error here and is caught by the query run after the
                    ' update.
                    Do While QteBesoin <> 0 AndAlso Not ILoop.EoF
                        Dim Cle As String = LotItem & vbTab & Entrepot & vbTab & ILoop.Fields.Item("BatchNum").Value.ToString
                        Dim Dispo As Double = ILoop.Fields.Item("StockSAP").Value
                        ' Free stock from the query ignores what earlier lines of this run took,
                        ' so that amount is subtracted, and a batch it empties is skipped.
                        If Pris.ContainsKey(Cle) Then
                            Dispo -= Pris(Cle)
                            If Dispo <= 0 Then
                                ILoop.MoveNext()
                                Continue Do
                            End If
                        End If
                        '----------- walidate line if none ajouted
                        For I As Integer = 0 To ODoc.Lines.BatchNumbers.Count - 1
                            ODoc.Lines.BatchNumbers.SetCurrentLine(I)
                            If ODoc.Lines.BatchNumbers.BatchNumber = ILoop.Fields.Item("BatchNum").Value Then Exit For
                        Next
                        ' After the search, a matching batch entry stays current and is
                        ' increased; otherwise a new entry is added. Entries go to the order
                        ' line selected above, which Exit For left current.
                        If ODoc.Lines.BatchNumbers.BatchNumber <> ILoop.Fields.Item("BatchNum").Value Then ODoc.Lines.BatchNumbers.Add()

                        ODoc.Lines.BatchNumbers.BatchNumber = ILoop.Fields.Item("BatchNum").Value

                        ' Takes only what is still needed from a larger batch. Otherwise it takes
                        ' what the earlier lines left of the batch: need 4 with batches of 3 and 5
                        ' gives 3, then 1.
                        Pris(Cle) = If(Pris.ContainsKey(Cle), Pris(Cle), 0) + If(Dispo > QteBesoin, QteBesoin, Dispo)
                        ' Adds to the entry's existing quantity, so a batch already on the line
                        ' accumulates rather than being overwritten.
                        If Dispo > QteBesoin Then
                            ODoc.Lines.BatchNumbers.Quantity += QteBesoin
                            QteBesoin = 0
                        Else
                            ODoc.Lines.BatchNumbers.Quantity += Dispo
                            QteBesoin -= Dispo
                        End If
                        ' A batch taken only in part still leaves the loop, because the need is
                        ' then zero.
                        ILoop.MoveNext()
                    Loop
                    ' Nothing here resets the per-line state for the next row except the reads at
                    ' the top of the loop; Pris deliberately carries over between lines.
                    ORec.MoveNext()
                Loop
                ' Update returns 0 on success, so any non-zero code counts as True and is reported
                ' as the company's last error.
                If ODoc.Update() Then
                    LastErrorString = sbocomp.GetLastErrorDescription
                    Return -1
                End If
                ' Reruns the selection query so that only lines still short after the save remain;
                ' for example, need 4 with batches holding 3 leaves Qte 4 above Affect 3, so the
                ' line comes back and -1 is returned.
                ORec.DoQuery("Select RDR1.DocEntry  , RDR1.LineNum , CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity  or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end Qte, isnull(IBT1.Quantity,0)as Affect from RDR1   Inner join ORDR on RDR1.DocEntry =ORDR.DocEntry   inner join OITM on OITM.ItemCode=RDR1.ItemCode and OITM.ManBtchNum ='Y'  left join (select  case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end  BaseEntry, case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end BasLine, sum(T1.AllocQty ) Quantity from  OITL T0 Inner join ITL1 T1 on T1.LogEntry = T0.LogEntry and T0.ItemCode = T1.ItemCode  where T0.BaseType='17' or T0.DocType='17' Group by case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end   ,case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end ) IBT1 on RDR1.DocEntry=IBT1.BaseEntry and IBT1.BasLine =RDR1.LineNum where isnull(ORDR.U_IXVINOR_NoOrdre,'') ='' and ORDR.CANCELED ='N' and RDR1.LineStatus ='O'  and RDR1.DocEntry='" & Replace(DocKey, "'", "''") & "' and( CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end >isnull(IBT1.Quantity,0) )")
                If ORec.EoF Then
                    LastErrorString = "L'affectation des lots a été complétée."
                    Return 1
                Else
                    LastErrorString = "Les lots ne sont pas totalement affectés."
                    Return -1
                End If

            End If

        Catch ex As Exception
            ' Any exception, including one from the queries or from document access, becomes -1
            ' with its message.
            LastErrorString = ex.Message
            Return -1
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns True when the document passes or is out of scope, and False with LastErrorString set
    ''' on the first failed rule.
    ''' </summary>
    Public Overrides Function Controls(ByRef sbocomp As SAPbobsCom.Company, ByVal Objtype As SAPbobsCom.BoObjectTypes, ByVal DocKey As String, Optional ByVal complementSQL As String = Nothing) As Boolean

        Try
            LastErrorString = Nothing
            Dim ORec As SAPbobsCom.Recordset
            ORec = sbocomp.GetBusinessObject(SAPbobsCom.BoObjectTypes.BoRecordset)

            ' The extra condition is run against the header table of the first definition whose
            ' ObjType matches, and when no row satisfies it the document is treated as out of
            ' scope.
            If Not complementSQL Is Nothing AndAlso complementSQL <> "" Then
                For Each odoc As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                    If odoc.ObjType = Objtype Then
                        ORec.DoQuery("Select 1 from O" & odoc.TableName & " where " & complementSQL)
                        If ORec.EoF Then
                            Return True
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Only invoices and orders are checked; any other object type passes.
            If Objtype = BoObjectTypes.oInvoices OrElse Objtype = BoObjectTypes.oOrders Then
                Dim Odoc As SAPbobsCom.Documents
                Odoc = sbocomp.GetBusinessObject(Objtype)
                ' A document that cannot be loaded, one marked not to export ("N"), or one already
                ' exported ("O") passes without checks.
                If Odoc.GetByKey(DocKey) = False Then Return True '---obet ne concerant l'EDI

                '--------- Test sur les champs obligatoires
                If CType(Odoc.UserFields.Fields.Item("U_" & LA_ZU_AEXPORTER).Value, String) = "N" OrElse CType(Odoc.UserFields.Fields.Item("U_" & LA_ZU_EXPORTER).Value, String) = "O" Then Return True

                ' The carrier code and the customer reference (NumAtCard) must both be filled in.
                If Odoc.UserFields.Fields.Item("U_IXVINOR_Type_Transp").Value.ToString.Length = 0 Then
                    LastErrorString = "Le code transporteur est un champs obligatoire."
                    Return False
                End If
                If Odoc.NumAtCard.Length = 0 Then
                    LastErrorString = "La référence client est un champ obligatoire."
                    Return False
                End If

                '---------- controle sur les quantité à Servir 
                Dim QteTotal As Double = 0
                ' Sums allocated batch quantity per document line. For apply types 15 and 13 the
                ' base entry and base line identify the document line; otherwise the apply entry
                ' and apply line do.
                ORec.DoQuery("SELECT Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end  , Sum(T0.[AllocQty] ) as qte " & vbCrLf &
                             "FROM ITL1 T0   " & vbCrLf &
                             "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry  " & vbCrLf &
                             "inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode " & vbCrLf &
                             "where T1.[ApplyType] in ('15','17','13') " & vbCrLf &
                             "and Case When T1.[ApplyType] in ('15','13')  then T1.BaseEntry else T1.[ApplyEntry] end ='" & Odoc.DocEntry.ToString & "' " & vbCrLf &
                             "group by Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end ")

                ' Maps line number to allocated quantity; only orders read it.
                Dim HT As New Hashtable
                Do While Not ORec.EoF
                    HT.Add(ORec.Fields.Item(0).Value, ORec.Fields.Item(1).Value)
                    ORec.MoveNext()
                Loop
                Dim QTeAServir As Double
                Dim QteAffec As Double
                For i As Integer = 0 To Odoc.Lines.Count - 1
                    Odoc.Lines.SetCurrentLine(i)
                    ' Invoices are checked on the remaining open quantity; orders replace it with
                    ' the Fenbetor field.
                    QTeAServir = Odoc.Lines.RemainingOpenQuantity
                    If Objtype = BoObjectTypes.oOrders Then
                        QteAffec = 0
                        ' For orders the quantity to serve is the Fenbetor field, and it may not
                        ' exceed the remaining open quantity.
                        QTeAServir = CType(Odoc.Lines.UserFields.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value.ToString, Double)
                        If QTeAServir > Odoc.Lines.RemainingOpenQuantity Then
                            LastErrorString = "La quantité à servir doit être inférieure ou égale à la quantité en cours (Ligne " & (Odoc.Lines.VisualOrder + 1).ToString & ")"
                            Return False
                        End If
                        If HT.ContainsKey(Odoc.Lines.LineNum) Then
                            QteAffec = HT(Odoc.Lines.LineNum)
                        End If
                        ' The allocated batches may not exceed the quantity to serve; for example,
                        ' 3 allocated on a line with Fenbetor 2 fails.
                        If QteAffec > QTeAServir Then
                            LastErrorString = "La quantité à servir doit être supérieure ou égale à la quantité de lot affectés (Ligne " & (Odoc.Lines.VisualOrder + 1).ToString & ")"
                            Return False
                        End If

                    End If
                    ' For invoices the total is the sum of the remaining open quantities, and for
                    ' orders it is the sum of the Fenbetor quantities, so an order whose lines all
                    ' have Fenbetor 0 fails below.
                    QteTotal += QTeAServir
                Next
                If QteTotal = 0 Then
                    LastErrorString = "La quantité à servir pour ce document est nulle."
                    Return False
                End If
            End If
        Catch ex As Exception
            LastErrorString = ex.Message
            Return False
        End Try
        Return True

    End Function


    ''' <summary>
    ''' Checks the multi-line delivery address in form item "92". It returns False when the user
    ''' declines a truncation, when no valid country follows the postal code line, or when the user
    ''' abandons at the final warning.
    ''' </summary>
    Public Overrides Function ControlSaisies(ByVal formUID As String, ByRef sboapp As SAPbouiCom.Application, ByRef sboComp As SAPbobsCom.Company) As Boolean
        Dim txt As String = sboapp.Forms.Item(formUID).Items.Item("92").Specific.string
        Dim lignes As String() = txt.Split(vbCrLf)

        Dim TxtOK As Boolean = False
        Dim VilleOk As Boolean = False
        For i As Integer = 0 To lignes.Length - 1
            ' A line whose first five trimmed characters change under StrOnlyNums is taken as a
            ' street line, and one longer than 30 characters needs the user's confirmation, since
            ' only 30 are sent.
            If Left(lignes(i).Trim, 5) <> StrOnlyNums(Left(lignes(i).Trim, 5), False, False, False) Then


                If lignes(i).Length > 30 Then
                    If sboapp.MessageBox("Contrôles EDI : La ligne " & (i + 1).ToString & " de l'adresse de livraison dépasse les 30 caractères." & vbCrLf & "Seule """ & Left(lignes(i), 30) & """ sera transferé par l'EDI . Confirmer?", 1, "Oui", "Non") <> 1 Then
                        Return False
                    End If
                End If
            ElseIf Left(lignes(i).Trim, 5) <> "" Then
                ' A line that starts with five characters unchanged by StrOnlyNums is taken as the
                ' postal code line. The city is the rest of the line with every occurrence of
                ' those five characters removed.
                TxtOK = True
                Dim Ville As String = lignes(i).Replace(Left(lignes(i).Trim, 5), "").Trim
                If Ville.Length > 30 Then
                    If sboapp.MessageBox("Contrôles EDI : La ville de l'adresse de livraison dépasse les 30 caractères." & vbCrLf & "Seule """ & Left(Ville, 30) & """ sera transferé par l'EDI . Confirmer?", 1, "Oui", "Non") <> 1 Then
                        Return False
                    End If
                End If
                ' A postal code on the last line leaves no room for a country line, so the check
                ' fails at once.
                If i = lignes.Length - 1 Then
                    sboapp.MessageBox("Contrôles EDI : Le pays n'est pas correctement définis dans l'adresse de livraison.", 1, "Ok")
                    Return False
                End If
                Dim oRec = sboComp.GetBusinessObject(SAPbobsCom.BoObjectTypes.BoRecordset)
                ' The next line must match a country code in OCRY, and failing that a country
                ' name, both compared in upper case.
                oRec.DoQuery("Select 1 from OCRY where Upper (Code)=Upper('" & Replace(lignes(i + 1).Trim, "'", "''") & "')") ' tentative avec le code 
                ' Finding a country on either try ends the scan, so lines after the country are
                ' not checked.
                If oRec.EoF Then
                    oRec.DoQuery("Select 1 from OCRY where Upper (NAME)=Upper('" & Replace(lignes(i + 1).Trim, "'", "''") & "')") ' tentative avec le nom
                    If oRec.EoF Then
                        sboapp.MessageBox("Contrôles EDI : Le pays n'est pas correctement définis dans l'adresse de livraison : " & lignes(i + 1) & " n'est pas un pays reconnu", 1, "Ok")
                        Return False
                    Else
                        VilleOk = True
                        Exit For
                    End If
                Else
                    VilleOk = True
                    Exit For
                End If
            End If

        Next

        ' A missing postal code or country only warns: button 1 ("Confirmer") accepts the address
        ' and button 2 ("Abandonner") rejects it.
        If VilleOk = False OrElse TxtOK = False Then
            If sboapp.MessageBox("Contrôles EDI : L'adresse de livraison ne semble pas être définie correctement. Un futur export EDI de ce document ne sera pas possible.", 2, "Confirmer", "Abandonner") = 2 Then Return False
        End If


        Return True
    End Function


    ''' <summary>
    ''' Chooses the document type from the first three characters of Me(0), which must hold at least
    ''' three: "KSO" and "ASC" give "CC", "ASX" gives "LC", and anything else gives "".
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCom.Company) As String

        Select Case Me(0).Substring(0, 3)
            Case "KSO", "ASC"
                Return "CC"
            Case "ASX"
                Return "LC"
        End Select
        Return ""
    End Function


    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCom.Company) As String
        ' The file must be open before NoOrdre is read.
        OpenFile()
        Dim Result As String
        Dim oRec As SAPbobsCom.Recordset
        oRec = ocomp.GetBusinessObject(SAPbobsCom.BoObjectTypes.BoRecordset)
        ' Sales orders are searched first, so an order with the same NoOrdre wins over an invoice.
        oRec.DoQuery("Select DocNum from ORDR where U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
        If Not oRec.EoF Then
            Result = oRec.Fields.Item(0).Value.ToString
        Else
            ' Among invoices only those with IsIns = 'Y' match.
            oRec.DoQuery("Select DocNum from OINV where IsIns='Y' and U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
            If Not oRec.EoF Then
                Result = oRec.Fields.Item(0).Value.ToString
            Else
                Result = Nothing
            End If
        End If
        ' Nothing is returned when neither table holds the NoOrdre value.
        modFileFormatTools.ReleaseComObject(oRec)
        Return Result

    End Function
    ''' <summary>
    ''' Follows the same lookup order as GetBaseNum but returns the type code instead of DocNum:
    ''' "CC" for an order, "FAP" for an invoice with IsIns = 'Y', or Nothing.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCom.Company) As String
        OpenFile()
        Dim Result As String
        Dim oRec As SAPbobsCom.Recordset
        oRec = ocomp.GetBusinessObject(SAPbobsCom.BoObjectTypes.BoRecordset)
        ' The constant is selected so that the first field holds the type code whenever a row
        ' exists.
        oRec.DoQuery("Select 'CC' from ORDR where U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
        If Not oRec.EoF Then
            Result = oRec.Fields.Item(0).Value.ToString
        Else
            oRec.DoQuery("Select 'FAP' from OINV where IsIns='Y' and U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
            If Not oRec.EoF Then
                Result = oRec.Fields.Item(0).Value.ToString
            Else
                Result = Nothing
            End If
        End If
        modFileFormatTools.ReleaseComObject(oRec)
        Return Result

    End Function

End Class
