' Creates one SAP Business One sales order from one or more EDI staging entries held in the
' Import_Entete and Import_Ligne tables. When several entries are given, their header and lines
' are first merged into a new staging entry. If any line of the resulting entry carries a
' quotation number in U_NO_DEVIS, the order is built by hand from the referenced sales quotations.
' Otherwise the entry is loaded through clsDocBaseEDI_Carton and added as an XML document. Staging
' statuses are set to 4 before integration and to 5 after a committed add. Rejections and
' exceptions remove the temporary merged rows and release every COM object.
Imports System.Data.OleDb
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports System.Math
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_Mail.NETMail
Imports SAPbobsCOM
Imports IXVINOR_ExcelLibrary.clsWorkBook
Imports IXVINOR_SBOClass.XMLHelper

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Create"

    ''' <summary>
    ''' Returns the new order's DocEntry on success, -1 when a quotation check rejects a line, and 0
    ''' when an exception is caught, because the Catch path ends without a Return. pDocEntryEDI is a
    ''' comma-separated list of EntryB1EDI values that is pasted unchanged into IN clauses.
    ''' </summary>
    Private Function CreateOrder(ByRef sboapp As SAPbouiCOM.Application, _
                ByRef sbocomp As SAPbobsCOM.Company, _
                ByVal pDocEntryEDI As String) As Integer

        AddLog(AppName + "->" + FormatName + _
               " : Start CreateOrder(sboocomp is " + IIf(sbocomp.Connected, "", "not") + " connected, pDocEntryEDI = " + pDocEntryEDI + ")", _
               4)

        ' rstEntete is reused for many queries in turn, so each new DoQuery on it discards the
        ' rows it held before.
        Dim rstEntete As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim rstLigne As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' During a merge this recordset runs the line inserts. In the quotation path it later
        ' holds the staging lines being turned into order lines.
        Dim rstLigneCommandeMarched As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        ' Every staging query names tables as "DBName..table". When IsB1HVersion is set, that form
        ' is rewritten to "DBName.table".
        Dim DBName As String = buildImportDBName(sbocomp)
        Dim DocEntry As Integer = -1
        Dim sqlString As String = ""
        Dim aListOfEDI() As String = Split(pDocEntryEDI, ",")
        ' grpOrder holds a sales quotation, the "commande marchée" that the new lines are drawn
        ' from. order is the sales order being filled in.
        Dim grpOrder As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(BoObjectTypes.oQuotations)
        Dim order As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(BoObjectTypes.oOrders)

        Dim aMsgError As String = ""
        Dim isEDIMerge As Boolean = False

        Dim aPos As Integer
        ' aDevis starts at 0 and keeps the quotation number currently loaded in grpOrder. A
        ' quotation is reloaded only when that number changes from one staging line to the next.
        Dim aDevis As Integer

        Dim aImportEDI As clsDocBaseEDI_Carton
        Dim aDocEDI As Integer
        Dim aDocXML As XMLHelper.clsDocument

        Try

            ' With a single entry, the string is used as the entry number through implicit
            ' conversion, and no staging rows are created.
            If aListOfEDI.Length = 1 Then

                aDocEDI = pDocEntryEDI

            Else

                ' Several entries become one new staging entry: one header row plus renumbered
                ' lines. This entry is deleted again if the order is rejected or fails.
                isEDIMerge = True

                Dim DocFields As String = ""
                Dim DocValues As String = ""

                ' WHERE 1 = 2 returns no rows. The query runs only so the column names can be read
                ' for the INSERT list.
                sqlString = "SELECT * FROM """ & DBName & """..""Import_Entete"" WHERE 1 = 2"
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                DocFields = DocFields & "INSERT INTO """ & DBName & """..""Import_Entete"" ( "
                ' The header insert leaves out the first column. The new row's EntryB1EDI is read
                ' back from the table afterwards.
                For aPos = 1 To rstEntete.Fields.Count - 1
                    DocFields = DocFields & """" & rstEntete.Fields.Item(aPos).Name & ""","
                Next
                DocFields = Left(DocFields, DocFields.Length - 1)
                DocFields = DocFields & ") "
                ' Only the column list is rewritten for HANA, so ".." inside the copied values stays.
                If IsB1HVersion Then DocFields = DocFields.Replace("..", ".")

                sqlString = "SELECT * FROM """ & DBName & """..""Import_Entete"" WHERE ""EntryB1EDI"" IN (" & pDocEntryEDI & ")"
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                Dim DocTotalHT As Double = 0
                Dim DocRef As String = ""

                ' Sums DocTotalHT across the merged headers and joins their DocClientNum values
                ' with commas. For example, totals 120.5 and 79.5 with references A1 and B2 give
                ' 200 and "A1,B2,".
                While Not rstEntete.EoF
                    DocTotalHT = DocTotalHT + rstEntete.Fields.Item("DocTotalHT").Value
                    DocRef = DocRef & rstEntete.Fields.Item("DocClientNum").Value.ToString & ","
                    rstEntete.MoveNext()
                End While

                ' A list of up to 100 characters only loses its trailing comma, so "A1,B2,"
                ' becomes "A1,B2". A longer list is cut to its first 100 characters and can end in
                ' the middle of a reference.
                If DocRef.Length <= 100 Then
                    DocRef = Left(DocRef, DocRef.Length - 1)
                Else
                    DocRef = Left(DocRef, 100)
                End If

                DocValues = DocValues & "VALUES ( "
                ' Apart from the two merged columns, every value is taken from the first header
                ' row returned. The merged header therefore inherits that entry's customer,
                ' addresses and dates.
                rstEntete.MoveFirst()
                For aPos = 1 To rstEntete.Fields.Count - 1
                    If rstEntete.Fields.Item(aPos).Name = "DocTotalHT" Then
                        DocValues = DocValues & ValClean(DocTotalHT, False, True) & ", "
                    ElseIf rstEntete.Fields.Item(aPos).Name = "DocClientNum" Then
                        DocValues = DocValues & " '" & StrClean(DocRef, False) & "', "
                    ElseIf TypeOf rstEntete.Fields.Item(aPos).Value Is DateTime Then
                        ' A date is written through Date2SQL inside quotes. It becomes NULL when
                        ' it compares equal to Nothing, which is the default date.
                        If rstEntete.Fields.Item(aPos).Value <> Nothing Then
                            DocValues = DocValues & " '" & Date2SQL(CDate(rstEntete.Fields.Item(aPos).Value), False, False) & "', "
                        Else
                            DocValues = DocValues & " NULL, "
                        End If
                    Else
                        ' Double, Decimal and Single values go through ValClean without quotes.
                        ' Every other type, integers included, is written as quoted text through
                        ' StrClean, leaving the conversion to the database.
                        If TypeOf rstEntete.Fields.Item(aPos).Value Is Double OrElse _
                          TypeOf rstEntete.Fields.Item(aPos).Value Is Decimal OrElse _
                          TypeOf rstEntete.Fields.Item(aPos).Value Is Single Then

                            DocValues = DocValues & ValClean(rstEntete.Fields.Item(aPos).Value, False, True) & ", "

                        Else
                            DocValues = DocValues & " '" & StrClean(rstEntete.Fields.Item(aPos).Value.ToString, False) & "', "
                        End If
                    End If

                Next
                ' Drops the trailing ", " left by the loop before the VALUES list is closed.
                DocValues = Left(DocValues, DocValues.Length - 2)
                DocValues = DocValues & ")"

                sqlString = DocFields & " " & DocValues
                rstEntete.DoQuery(sqlString)

                ' The merged header's entry number is taken as the highest EntryB1EDI in the
                ' table. That is the row just inserted as long as no other header was added in
                ' between.
                sqlString = "SELECT TOP 1 ""EntryB1EDI"" FROM """ & DBName & """..""Import_Entete"" ORDER BY 1 DESC"
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                aDocEDI = SBOTools.GetSelect(sqlString)

                sqlString = "SELECT * FROM """ & DBName & """..""Import_Ligne"" WHERE 1 = 2"
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                ' Unlike the header, all line columns are listed, because the first two values are
                ' supplied explicitly below.
                DocFields = "INSERT INTO """ & DBName & """..""Import_Ligne"" ( "
                For aPos = 0 To rstEntete.Fields.Count - 1
                    DocFields = DocFields & """" & rstEntete.Fields.Item(aPos).Name & ""","
                Next
                DocFields = Left(DocFields, DocFields.Length - 1)
                DocFields = DocFields & ") "
                If IsB1HVersion Then DocFields = DocFields.Replace("..", ".")

                sqlString = "SELECT * FROM """ & DBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" IN (" & pDocEntryEDI & ") "
                sqlString = sqlString & "ORDER BY ""EntryB1EDI"", ""LineNum"""
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                Dim aLineNum As Integer = 1

                While Not rstEntete.EoF

                    ' The first two columns receive the merged entry number and a running line
                    ' number starting at 1. The rest are copied from index 2 onward, using the
                    ' same typing rules as the header.
                    DocValues = "VALUES ( " & aDocEDI.ToString & ", " & aLineNum.ToString & ", "

                    For i As Integer = 2 To rstEntete.Fields.Count - 1

                        If TypeOf rstEntete.Fields.Item(i).Value Is DateTime Then
                            If rstEntete.Fields.Item(i).Value <> Nothing Then
                                DocValues = DocValues & " '" & Date2SQL(CDate(rstEntete.Fields.Item(i).Value), False, False) & "', "
                            Else
                                DocValues = DocValues & " NULL, "
                            End If
                        Else
                            If TypeOf rstEntete.Fields.Item(i).Value Is Double OrElse _
                              TypeOf rstEntete.Fields.Item(i).Value Is Decimal OrElse _
                              TypeOf rstEntete.Fields.Item(i).Value Is Single Then

                                DocValues = DocValues & ValClean(rstEntete.Fields.Item(i).Value, False, True) & ", "

                            Else
                                DocValues = DocValues & " '" & StrClean(rstEntete.Fields.Item(i).Value.ToString, False) & "', "
                            End If
                        End If
                    Next

                    DocValues = Left(DocValues, DocValues.Length - 2)
                    DocValues = DocValues & ")"

                    sqlString = DocFields & " " & DocValues
                    ' The insert runs on another recordset because a DoQuery on rstEntete would
                    ' replace the rows being walked.
                    rstLigneCommandeMarched.DoQuery(sqlString)

                    aLineNum = aLineNum + 1

                    rstEntete.MoveNext()
                End While

            End If

            '///////////////////////////////////////////////////////////////////////////////
            '////////////////  VERIF EDI via LigneCommandeMarchedNum  //////////////////////
            '///////////////////////////////////////////////////////////////////////////////

            Dim aIsEDIManuel As Boolean = False

            ' One staging line with a non-zero U_NO_DEVIS is enough to send the whole entry down
            ' the hand-built quotation path. Lines without a number are still added there as plain
            ' item lines.
            sqlString = "SELECT TOP 1 * " & _
                        "FROM """ & DBName & """..""Import_Ligne"" " & _
                        "WHERE ""EntryB1EDI"" = " & aDocEDI.ToString & " AND COALESCE(""U_NO_DEVIS"",0) <> 0"

            If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
            rstLigne.DoQuery(sqlString)

            ' Nothing in this branch changes staging statuses. A rejection here leaves the source
            ' entries in the state they had before the call.
            If Not rstLigne.EoF Then

                aIsEDIManuel = True

                sqlString = "SELECT * FROM """ & DBName & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & aDocEDI.ToString
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                ' The order's customer and header user fields come from the quotation named on the
                ' first matching line. Quotations named on later lines only supply their own
                ' lines.
                sqlString = "SELECT ""DocEntry"" FROM OQUT WHERE ""DocNum"" = " & rstLigne.Fields.Item("U_NO_DEVIS").Value.ToString
                DocEntry = SBOTools.GetSelect(sqlString)

                ' GetByKey loads the quotation into grpOrder. Its lines are then searched for each
                ' staging line.
                If grpOrder.GetByKey(DocEntry) Then

                    'En-tête
                    order.CardCode = grpOrder.CardCode
                    ' The requested due date, customer reference and address codes come from the
                    ' staging header rather than from the quotation.
                    order.DocDueDate = rstEntete.Fields.Item("DocClientDueDate").Value
                    order.NumAtCard = rstEntete.Fields.Item("DocClientNum").Value.ToString
                    order.ShipToCode = rstEntete.Fields.Item("CodeAddressS").Value.ToString
                    order.PayToCode = rstEntete.Fields.Item("CodeAddressB").Value.ToString

                    ' Quotation user fields are copied first, so the requested delivery date set
                    ' next overrides the copied value.
                    SBOTools.DI.UserFieldsCopy(grpOrder, order, False)

                    order.UserFields.Fields.Item("U_DATE_LIVR_DEMANDEE").Value = rstEntete.Fields.Item("U_DATE_LIVR_DEMANDEE").Value

                Else
                    Throw New ExceptionSysteme("Le document avec le docEntry '" & DocEntry.ToString & "' n'est pas accessible : " & sbocomp.GetLastErrorDescription)
                End If

                'Lignes de commandes
                sqlString = "SELECT * FROM """ & DBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & aDocEDI.ToString
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                ' Rows come back in the database's default order, because no ORDER BY is given.
                rstLigneCommandeMarched.DoQuery(sqlString)

                ' aLineNum counts lines already placed in order.Lines. A new Documents object
                ' already exposes one empty line, so .Add is called only once that first line has
                ' been filled.
                Dim aLineNum As Integer = 0
                Dim isFusion As Boolean = False

                With order.Lines

                    While Not rstLigneCommandeMarched.EoF

                        'Vérif prilimiraire de la cohérance du N°devis
                        If rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value Is Nothing OrElse _
                           rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value = 0 Then

                            ' A line with no quotation number keeps only its item and quantity. It
                            ' is not linked to any quotation and skips the price and sheet-count
                            ' step below.
                            If aLineNum <> 0 Then .Add()
                            aLineNum = aLineNum + 1

                            .ItemCode = CStr(rstLigneCommandeMarched.Fields.Item("ItemCode").Value)
                            .Quantity = CDbl(rstLigneCommandeMarched.Fields.Item("Quantity").Value)

                        Else

                            Dim aItemEDILigne As Integer = 0

                            ' A quotation is looked up by DocNum and reloaded into grpOrder only
                            ' when this line names a different number from the previous quotation
                            ' line.
                            If Not aDevis = rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value Then

                                isFusion = True
                                aDevis = rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value

                                DocEntry = SBOTools.GetSelect("SELECT ""DocEntry"" FROM OQUT WHERE ""DocNum"" = " & rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value.ToString)

                                ' A quotation that cannot be loaded raises an exception, which the
                                ' Catch block turns into an error status.
                                If Not grpOrder.GetByKey(DocEntry) Then
                                    Throw New ExceptionSysteme("Le document avec le docEntry '" & DocEntry.ToString & "' n'est pas accessible : " & _
                                                               sbocomp.GetLastErrorDescription)
                                End If

                            End If

                            ' Searches the quotation lines in order for the first one with the
                            ' same ItemCode. That first match decides the outcome even if a later
                            ' line with the same item is still open.
                            While aItemEDILigne <= grpOrder.Lines.Count - 1

                                grpOrder.Lines.SetCurrentLine(aItemEDILigne)
                                If grpOrder.Lines.ItemCode = rstLigneCommandeMarched.Fields.Item("ItemCode").Value Then

                                    'Vérif que la ligne n'est pas clôturée
                                    If Not grpOrder.Lines.LineStatus = BoStatus.bost_Close Then

                                        'Vérif que la quantité de la ligne EDI n'est pas supérieure à la quantité encore commandable. 
                                        If grpOrder.Lines.RemainingOpenQuantity < rstLigneCommandeMarched.Fields.Item("Quantity").Value Then

                                            ' The message accumulates in aMsgError. The jump to
                                            ' NextEnteteEDI then abandons the whole order, not
                                            ' just this line.
                                            aMsgError += "Merci de modifier la quantité de l'article " + rstLigneCommandeMarched.Fields.Item("ItemCode").Value + " ligne " + rstLigneCommandeMarched.Fields.Item("LineNum").Value.ToString + "." + vbCrLf
                                            aMsgError = aMsgError & "La quantité ouverte pour cet article dans la commande marchée n° " & rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value.ToString & " est de " & grpOrder.Lines.RemainingOpenQuantity.ToString & "."

                                            sboapp.MessageBox(aMsgError)

                                            GoTo NextEnteteEDI

                                        Else

                                            ' Single-line check: with an open quantity of 500, an
                                            ' EDI quantity of 300 passes, while 600 would have
                                            ' been rejected above.
                                            isFusion = False

                                            ' Before a new line is added, the existing order lines
                                            ' are scanned for the same item from the same
                                            ' quotation. A match absorbs the quantity instead of
                                            ' creating a second line.
                                            If aLineNum <> 0 Then

                                                Dim i As Integer = 0

                                                For i = 0 To .Count - 1
                                                    .SetCurrentLine(i)

                                                    ' Combined check: with 300 already ordered and 500
                                                    ' open, a further 250 is rejected. A further 150
                                                    ' turns the existing line into 450.
                                                    If rstLigneCommandeMarched.Fields.Item("ItemCode").Value = .ItemCode AndAlso _
                                                       rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value = .UserFields.Fields.Item("U_NO_DEVIS").Value Then

                                                        'Vérif que la quantité commandable de la ligne n'est pas inférieur à la quantité total commandée (nouveau et existant)
                                                        If grpOrder.Lines.RemainingOpenQuantity < (rstLigneCommandeMarched.Fields.Item("Quantity").Value + order.Lines.Quantity) Then

                                                            aMsgError += "Merci de modifier la quantité de l'article " + rstLigneCommandeMarched.Fields.Item("ItemCode").Value + " ligne " + rstLigneCommandeMarched.Fields.Item("LineNum").Value.ToString + "." + vbCrLf
                                                            aMsgError = aMsgError & "La quantité ouverte pour cet article dans la commande marchée n° " & rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value.ToString & " est de " & grpOrder.Lines.RemainingOpenQuantity.ToString & "."

                                                            sboapp.MessageBox(aMsgError)

                                                            GoTo NextEnteteEDI

                                                        Else

                                                            isFusion = True
                                                            ' After Exit For, the current line stays on the
                                                            ' merged line. The price and sheet counts below are
                                                            ' therefore recomputed for it using the new total
                                                            ' quantity.
                                                            .Quantity += rstLigneCommandeMarched.Fields.Item("Quantity").Value

                                                            Exit For

                                                        End If

                                                    End If

                                                Next i

                                                'No break
                                                '=> Fusion impossible donc nouvelle ligne

                                                If isFusion = False Then .Add()

                                            End If

                                            ' A new line is linked to the quotation line through
                                            ' BaseType, BaseEntry and BaseLine. Its item and
                                            ' dimensions come from that quotation line.
                                            If isFusion = False Then

                                                'Link devis
                                                .BaseType = grpOrder.DocObjectCode
                                                .BaseLine = grpOrder.Lines.LineNum
                                                .BaseEntry = grpOrder.DocEntry

                                                'Ligne
                                                .ItemCode = grpOrder.Lines.ItemCode
                                                .Quantity = rstLigneCommandeMarched.Fields.Item("Quantity").Value

                                                ' The dimensions copied here are the ones later
                                                ' passed to the price function.
                                                .Weight1 = grpOrder.Lines.Weight1
                                                .Lengh1 = grpOrder.Lines.Lengh1
                                                .Width1 = grpOrder.Lines.Width1
                                                .Height1 = grpOrder.Lines.Height1

                                            End If

                                            ' aLineNum also increases for merged lines. After this
                                            ' point it only acts as the "first line used" flag for
                                            ' .Add.
                                            aLineNum = aLineNum + 1

                                            'Vérif si ligne EDI non ajouté dans commande => pour annuler le 'No break'
                                            If isFusion = False Then

                                                'Champs utilisateur
                                                SBOTools.DI.UserFieldsCopy(grpOrder.Lines, order.Lines, False)
                                                ' Quotation line user fields are copied first.
                                                ' U_Qte_Init is then overwritten with the staging
                                                ' line's value.
                                                .UserFields.Fields.Item("U_Qte_Init").Value = rstLigneCommandeMarched.Fields.Item("U_Qte_Init").Value

                                            End If

                                            ' Skips the "item absent" rejection and goes to the
                                            ' price step for the current order line.
                                            GoTo NextLigneCommandeMarchedNum

                                        End If

                                    Else

                                        aMsgError += "Impossible de commander l'article " + rstLigneCommandeMarched.Fields.Item("ItemCode").Value + " ligne " + rstLigneCommandeMarched.Fields.Item("LineNum").Value.ToString + "." + vbCrLf
                                        aMsgError = aMsgError & "La ligne est clôturée dans la commande marchée n° " & rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value.ToString & "."

                                        sboapp.MessageBox(aMsgError)

                                        GoTo NextEnteteEDI

                                    End If

                                End If

                                aItemEDILigne = aItemEDILigne + 1

                            End While

                            ' Reached only when no line of the quotation carries the item.
                            aMsgError += "Impossible de commander l'article " + rstLigneCommandeMarched.Fields.Item("ItemCode").Value + " ligne " + rstLigneCommandeMarched.Fields.Item("LineNum").Value.ToString + "." + vbCrLf
                            aMsgError = aMsgError & "L'article est absent de la commande marchée n° " & rstLigneCommandeMarched.Fields.Item("U_NO_DEVIS").Value.ToString & "."

                            sboapp.MessageBox(aMsgError)

                            GoTo NextEnteteEDI

NextLigneCommandeMarchedNum:

                            ' The line total is computed by the database function
                            ' IXVINOR_GetLinePrix. It receives the current line's item, unit
                            ' price, quantity, price unit and dimensions, and the result is cast
                            ' to two decimals. The item code has its quotes doubled for the SQL
                            ' literal.
                            sqlString = "SELECT CAST(""dbo"".""IXVINOR_GetLinePrix""('" & Replace(.ItemCode, "'", "''") & "'," & _
                                        ValClean(.UserFields.Fields.Item("U_PRIX_UNITE").Value.ToString, False, True) & "," & _
                                        ValClean(.Quantity, False, True) & ",'" & ValClean(.UserFields.Fields.Item("U_UNITE_PX").Value.ToString, False, True) & "','" & _
                                        .Weight1.ToString & "'," & _
                                        "'" & .Lengh1.ToString & "','" & .Width1.ToString & "','" & .Height1.ToString & "') AS NUMERIC(19,2))"

                            ' LineTotal is set directly from the query result, replacing any total
                            ' the line inherited from the quotation.
                            .LineTotal = SBOTools.GetSelect(sqlString)

                            ' Sheet counts apply only to open item lines with U_AMALGAME above 0
                            ' and a non-zero U_POSES. The last test prevents the division below
                            ' from running with a zero divisor.
                            If order.DocType = BoDocumentTypes.dDocument_Items _
                                And .LineStatus = BoStatus.bost_Open _
                                And .UserFields.Fields.Item("U_AMALGAME").Value > 0 _
                                AndAlso .UserFields.Fields.Item("U_POSES").Value <> 0 Then

                                ' Example: quantity 1000 with U_POSES 3 gives Floor(333.33) = 333
                                ' sheets. A U_TOLERANCE of 10 then gives Floor(333 × 110 / 100) =
                                ' Floor(366.3) = 366 tolerated sheets.
                                .UserFields.Fields.Item("U_NB_F").Value = Floor(.Quantity / .UserFields.Fields.Item("U_POSES").Value)
                                .UserFields.Fields.Item("U_NB_F_TOLERE").Value = Floor((.UserFields.Fields.Item("U_NB_F").Value * (100 + order.UserFields.Fields.Item("U_TOLERANCE").Value)) / 100)

                            End If

                        End If

                        rstLigneCommandeMarched.MoveNext()

                    End While

                    'Update qte command
                    order.UserFields.Fields.Item("U_QUANTITE_COMMANDEE").Value = 0
                    ' Both header totals are reset and then summed over every order line. Lines
                    ' without a quotation number contribute whatever U_NB_F value they hold.
                    order.UserFields.Fields.Item("U_NB_FEUILLES").Value = 0

                    aLineNum = 0

                    While aLineNum <= .Count - 1
                        .SetCurrentLine(aLineNum)
                        order.UserFields.Fields.Item("U_QUANTITE_COMMANDEE").Value += .Quantity
                        order.UserFields.Fields.Item("U_NB_FEUILLES").Value += .UserFields.Fields.Item("U_NB_F").Value

                        aLineNum = aLineNum + 1
                    End While

                End With

                ' Example: 333 + 200 = 533 sheets with U_TOLERANCE 5 gives Floor(533 × 105 / 100)
                ' = Floor(559.65) = 559.
                order.UserFields.Fields.Item("U_NB_FEUILLES_TOLERE").Value = Floor((order.UserFields.Fields.Item("U_NB_FEUILLES").Value * _
                                           (100 + order.UserFields.Fields.Item("U_TOLERANCE").Value)) / 100)

            Else

                ' Without any quotation number, the entry is loaded as a clsDocBaseEDI_Carton
                ' object, which later builds the XML document and the line-number updates.
                aImportEDI = clsDocBaseEDI_Carton.Load(sbocomp, aDocEDI)

            End If

            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") : Mise en erreur du document au cas où la DIAPI se déconnecte", 5)

            ' Status 4 marks the merged entry and its source entries before integration starts. If
            ' the DI API connection drops, they remain flagged as in error. For a single entry,
            ' both IN values are the same number.
            sqlString = "UPDATE """ & DBName & """..""Import_Entete"" SET " & _
                    """StatusB1EDI"" = 4, " & _
                    """LogsB1EDI"" = 'Traitement d''intégration dans SAP en cours' WHERE " & _
                    """EntryB1EDI"" IN (" & aDocEDI.ToString & "," & pDocEntryEDI & ")"

            If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") : Requête = " & sqlString, 6)
            rstLigne.DoQuery(sqlString)

            ' aDocXML stays Nothing in the quotation path, where order is added directly instead.
            aDocXML = Nothing

            If Not aIsEDIManuel Then
                Try
                    ' Any conversion failure is rethrown as ExceptionSBO and handled by the outer
                    ' Catch.
                    aDocXML = aImportEDI.ToDocumentDIByXMLDoc(sbocomp, order)
                    AddLog("Format_BaseEDI : CreateDocument : XML : " & aDocXML.ToString, 6)
                Catch exXML As Exception
                    Throw New ExceptionSBO(exXML.Message)
                End Try
            End If

            ' The transaction opens only after validation and conversion. Every failure from here
            ' to EndTransaction is rolled back by the Catch block.
            SBOTools.StartTransaction("")

            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & "): Intégration dans SAP", 5)

            If Not aIsEDIManuel Then
                ' A non-zero result from Add means failure. The DI error is shown to the user,
                ' then thrown so the Catch block rolls back.
                If aDocXML.Add(False) <> 0 Then
                    sboapp.MessageBox("Impossible de créé le commande EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") dans SAP." & vbCrLf & sbocomp.GetLastErrorDescription)
                    Throw New Exception(sbocomp.GetLastErrorDescription)
                End If
            Else
                If order.Add <> 0 Then
                    sboapp.MessageBox("Impossible de créé le commande EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") dans SAP." & vbCrLf & sbocomp.GetLastErrorDescription)
                    Throw New Exception(sbocomp.GetLastErrorDescription)
                End If
            End If

            ' Both paths reload the created document into order. DoPostActions and the status
            ' update then work with its saved DocEntry and DocNum.
            If Not order.GetByKey(sbocomp.GetNewObjectKey()) Then Throw New Exception("Impossible d'accéder au document créé")
            If Not DoPostActions(order, sbocomp) Then Throw New Exception("ERREUR lors du DoPostAction : " & sbocomp.GetLastErrorDescription)

            'EDI created
            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") : La commande SAP n°" & order.DocNum.ToString & " a été créée", 4)

            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") : Changement du statut de la commande => Intégrée", 5)
            ' Status 5 clears the log and records the SAP DocEntry, for both the merged entry and
            ' the source entries.
            sqlString = "UPDATE """ & DBName & """..""Import_Entete"" SET " & _
                        """StatusB1EDI"" = 5, " & _
                        """LogsB1EDI"" = '', " & _
                        """DocEntrySAP"" = " & StrClean(order.DocEntry.ToString, False) & " WHERE " & _
                        """EntryB1EDI"" IN (" & aDocEDI.ToString & "," & pDocEntryEDI & ")"

            If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") : Requête = " & sqlString, 6)
            rstEntete.DoQuery(sqlString)

            If Not aIsEDIManuel Then

                ' For the XML path only, statements from RequeteUpdateLineNum write the SAP line
                ' numbers back to the staging lines. Their $[EntryB1EDI] placeholder is replaced
                ' with the merged or single entry number.
                For Each aStringSQL As String In aImportEDI.RequeteUpdateLineNum

                    AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " (" & pDocEntryEDI & ") : Rapatriement du LineNumSAP dans la base EDI", 4)

                    aStringSQL = aStringSQL.Replace("$[EntryB1EDI]", aDocEDI)
                    rstEntete.DoQuery(aStringSQL)

                Next

            End If

            ' DocEntry is captured before the COM objects are released, because order cannot be
            ' read afterwards.
            DocEntry = order.DocEntry

            ' Commits the order, the post actions and the status updates issued inside the
            ' transaction.
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            modFileFormatTools.ReleaseComObject(order)
            modFileFormatTools.ReleaseComObject(grpOrder)
            modFileFormatTools.ReleaseComObject(rstEntete)
            modFileFormatTools.ReleaseComObject(rstLigne)
            modFileFormatTools.ReleaseComObject(rstLigneCommandeMarched)

            Return DocEntry

' Reached only through a rejection GoTo. No transaction has started yet, and no staging status has
' been changed.
NextEnteteEDI:

            ' Deletes only the temporary merged header and lines. The source entries are kept for
            ' another attempt.
            If isEDIMerge Then
                'DELETE
                sqlString = "DELETE FROM """ & DBName & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & aDocEDI.ToString
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                sqlString = "DELETE FROM """ & DBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & aDocEDI.ToString
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)
            End If

            modFileFormatTools.ReleaseComObject(order)
            modFileFormatTools.ReleaseComObject(grpOrder)
            modFileFormatTools.ReleaseComObject(rstEntete)
            modFileFormatTools.ReleaseComObject(rstLigne)
            modFileFormatTools.ReleaseComObject(rstLigneCommandeMarched)

            ' -1 tells the caller the order was rejected after a message was shown.
            Return -1

        Catch ex As Exception

            ' Rollback runs only when the failure happened after StartTransaction.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

            ' Removes the temporary merged rows here as well, so a failed merge leaves no extra
            ' staging entry.
            If isEDIMerge Then
                'DELETE
                sqlString = "DELETE FROM """ & DBName & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & aDocEDI.ToString
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)

                sqlString = "DELETE FROM """ & DBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & aDocEDI.ToString
                If IsB1HVersion Then sqlString = sqlString.Replace("..", ".")
                rstEntete.DoQuery(sqlString)
            End If

            AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " : ERREUR => " & ex.Message, 1)

            ' The error status and message go only to the source entries. The message is escaped
            ' by StrClean and cut to 200 characters by the SQL LEFT.
            If Not pDocEntryEDI = "" Then
                AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " : Changement du statut des commandes => En erreur", 5)

                sqlString = "UPDATE """ & DBName & """..""Import_Entete"" SET " & _
                            """StatusB1EDI"" = 4, " & _
                            """LogsB1EDI"" = LEFT('Intégration SAP : " & StrClean(ex.Message, False) & "', 200) WHERE " & _
                            """EntryB1EDI"" IN (" & pDocEntryEDI & ")"

                ' Only the table qualifier is rewritten here, so any ".." in the error text stays
                ' as it was.
                If IsB1HVersion Then sqlString = sqlString.Replace("""" & DBName & """..""Import_", """" & DBName & """.""Import_")
                AddLog(AppName & "->" & FormatName & " : CreateOrder via EDI n°" & aDocEDI.ToString & " : Requête = " & sqlString, 6)
                rstEntete.DoQuery(sqlString)
            End If

            ' Released in the same order as on the success and rejection paths.
            modFileFormatTools.ReleaseComObject(order)
            modFileFormatTools.ReleaseComObject(grpOrder)
            modFileFormatTools.ReleaseComObject(rstEntete)
            modFileFormatTools.ReleaseComObject(rstLigne)
            modFileFormatTools.ReleaseComObject(rstLigneCommandeMarched)

            ' The error is also shown in the status bar. The function then ends with its default
            ' return value of 0.
            sboapp.SetStatusBarMessage(AppName & " Base : CreateOrder : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try

    End Function

#End Region

End Class
