' Exports sales orders, invoices and purchase documents from the DI API into a fixed XML layout,
' and reads such files back to drive document creation. Each file has a Document root holding one
' Entete header element and one Ligne element per exported line. On export, GenereDoc writes one
' file for each flagged, open pick list of an order or invoice and then marks the exported lines
' in the database, while exportAchat writes a single file for a purchase document. On import,
' every reader calls OpenFile first, which parses the first file name into the cached XmlDoc;
' assigning Item or DirectoryName drops that cache. TransformeDoc uses these readers to set
' source-line quantities and add the destination document, and CheckInstall and CheckSQLInstall
' create the table, fields, formatted search and stored procedure the rest relies on.
Imports System.Xml
Imports System.Text
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports Microsoft.VisualBasic.Strings

''' <summary>
''' Format registered as XML_STD. The base class supplies the file names, directory, LastErrorString
''' and File collection that the members here fill or clear; a cleared File together with
''' LastErrorString is how export failures are reported.
''' </summary>
Public Class Format_XML_STD
    Inherits clsFileFormatType

#Region "Spécifique Standard XML"


    ''' <summary>
    ''' Parsed copy of the first file, built lazily by OpenFile and shared by every Get* reader.
    ''' Nothing means the next reader must parse the file again.
    ''' </summary>
    Protected XmlDoc As XmlDocument

    ''' <summary>
    ''' Setting a file name drops the cached XmlDoc, so the next reader parses the file from disk
    ''' again. GenereDoc and exportAchat pass through this setter each time they register a file
    ''' they have just saved.
    ''' </summary>
    Default Public Overrides Property Item(ByVal i As Integer) As String
        Get
            Return MyBase.Item(i)
        End Get
        Set(ByVal value As String)
            MyBase.Item(i) = value
            XmlDoc = Nothing
        End Set
    End Property
    ''' <summary>
    ''' The getter reads the base Dir directly, and the setter goes through the base property. Like
    ''' Item, the setter drops the cached document, so a changed folder is never read from stale
    ''' XML.
    ''' </summary>
    Public Overrides Property DirectoryName() As String
        Get
            Return MyBase.Dir
        End Get
        Set(ByVal value As String)
            MyBase.DirectoryName = value
            XmlDoc = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Exports one document, identified by DocEntry. Orders and invoices are exported per pick
    ''' list, and purchase documents are handed to exportAchat. Three recordsets are opened up
    ''' front: one for pick-list ids, one for pick-list lines, and one for lookups and status
    ''' updates. Each exit path releases them itself. Failures inside the Try end with
    ''' LastErrorString set and File cleared rather than with an exception.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        ' Used only to check with GetByKey that each selected pick list can actually be loaded
        ' before its file is built.
        Dim oPL As SAPbobsCOM.PickLists = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPickLists)
        Dim Req, Req2, Req3 As SAPbobsCOM.Recordset
        Dim odoc As SAPbobsCOM.Documents
        ' A single XmlDocument serves every pick list. RemoveAll at the start of each iteration
        ' empties it, so each saved file holds only one pick list.
        Dim doc As New XmlDocument

        Req = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Req2 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Req3 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            'Récupération des objets 
            odoc = oComp.GetBusinessObject(CType(DocType.ObjType, SAPbobsCOM.BoObjectTypes))

            'Récupération de la ou des listes de prélèvement d'une commande
            If odoc.GetByKey(CType(DocEntry, Integer)) Then
                Dim sqlstr As String = ""
                ' The object type picks the branch. Type 17 joins pick lists to order lines
                ' (RDR1), 13 joins them to invoice lines (INV1), and 22 exports directly. Any
                ' other type leaves sqlstr empty.
                Select Case DocType.ObjType
                    Case "17"
                        'Gestion commande
                        sqlstr = "SELECT DISTINCT LP.AbsEntry FROM OPKL LP INNER JOIN PKL1 LLP ON LLP.AbsEntry = LP.AbsEntry AND LLP.BaseObject = " & DocType.ObjType & " AND LLP.OrderEntry = " & DocEntry.ToString & " AND LP.U_" & LA_ZU_AEXPORTER & "='Y' AND LP.Status <> 'C' INNER JOIN RDR1 LCmd ON LCmd.DocEntry = LLP.OrderEntry AND LCmd.LineNum = LLP.OrderLine AND LCmd.U_IXVINOR_B1E_ISEXP IN ('N','E')"
                    Case "13"
                        'Gestion Facture
                        sqlstr = "SELECT DISTINCT LP.AbsEntry FROM OPKL LP INNER JOIN PKL1 LLP ON LLP.AbsEntry = LP.AbsEntry AND LLP.BaseObject = " & DocType.ObjType & " AND LLP.OrderEntry = " & DocEntry.ToString & " AND LP.U_" & LA_ZU_AEXPORTER & "='Y' AND LP.Status <> 'C' INNER JOIN INV1 LFPP ON LFPP.DocEntry = LLP.OrderEntry AND LFPP.LineNum = LLP.OrderLine AND LFPP.U_IXVINOR_B1E_ISEXP IN ('N','E')"
                    ' A purchase document has no pick list. exportAchat builds and saves the whole
                    ' file, and this method returns as soon as its own recordsets are released.
                    Case "22"
                        'Gestion Document Achat
                        exportAchat(oComp, DocType, CType(DocEntry, Integer))

                        'Libération des variables RecordSet et PickLists
                        modFileFormatTools.ReleaseComObject(Req)
                        modFileFormatTools.ReleaseComObject(Req2)
                        modFileFormatTools.ReleaseComObject(Req3)

                        'et on quitte la procedure
                        Exit Sub
                End Select

                Req.DoQuery(sqlstr)
                ' When no pick list qualifies, the export is reported as an error and no file is
                ' produced.
                If Req.EoF Then 'Aucune liste de prélèvement
                    modFileFormatTools.ReleaseComObject(Req)
                    modFileFormatTools.ReleaseComObject(Req2)
                    modFileFormatTools.ReleaseComObject(Req3)
                    MyBase.LastErrorString = "Il n'y a pas de liste de prélèvement sur le document"
                    MyBase.File.Clear() : Exit Sub
                End If

                ' Each AbsEntry returned by the selection yields one XML file and one round of
                ' status updates.
                Do While Not Req.EoF
                    Dim sAbsEntry As String
                    Dim arr As Collection

                    'Remise à zéro des valeur
                    doc.RemoveAll()
                    'On récupère l'entry de la liste de prélèvement
                    sAbsEntry = Req.Fields.Item("AbsEntry").Value.ToString
                    'On se positionne maintenant sur la liste de prélèvement

                    If oPL.GetByKey(CType(sAbsEntry, Integer)) Then

                        'Récupération des lignes de la liste de prélèvement
                        Req2.DoQuery("SELECT * FROM PKL1 LLP WHERE LLP.AbsEntry = " & sAbsEntry & " AND LLP.BaseObject = " & DocType.ObjType & " AND LLP.OrderEntry = " & DocEntry.ToString)

                        'Création 
                        Dim root As XmlDeclaration = doc.CreateXmlDeclaration("1.0", "utf-8", "")
                        '' Create the root element.
                        Dim Nroot As XmlElement = doc.CreateElement("Document")
                        ' DocumentElement is Nothing on the emptied document, so InsertBefore
                        ' appends the declaration as the first node. The Document root is then
                        ' appended after it.
                        doc.InsertBefore(root, doc.DocumentElement)
                        doc.AppendChild(Nroot)

                        Dim enteteNode As XmlNode = doc.CreateElement("Entete")
                        ' PrependChild keeps Entete as the first child, ahead of the Ligne
                        ' elements added later. The readers still find the header by name rather
                        ' than by position.
                        doc.DocumentElement.PrependChild(enteteNode)

                        Dim Typedoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("Typedocument"))
                        ' GetDocType returns this short type code on import, and GetBaseNum and
                        ' GetTypeBaseNum branch on it.
                        Typedoc.InnerText = DocType.TypeCourt

                        Dim Datedoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("Datedocument"))
                        ' The date is written as eight digits, year then month then day, with no
                        ' separators.
                        Datedoc.InnerText = Format(odoc.DocDate, "yyyyMMdd")


                        Dim nodoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("Nodocument"))
                        ' Combines a type prefix, DocNum and the pick-list entry. For example,
                        ' order DocNum 1500 with pick list 42 gives 'C-1500-42', and an invoice
                        ' gives 'FP-1500-42'. On import, GetTypeBaseNum reads the prefix back and
                        ' GetBaseNum reads the middle part.
                        Select Case DocType.ObjType
                            Case "17"
                                nodoc.InnerText = "C-" & odoc.DocNum.ToString & "-" & sAbsEntry
                            Case "13"
                                nodoc.InnerText = "FP-" & odoc.DocNum.ToString & "-" & sAbsEntry
                        End Select

                        Dim CodeTiers As XmlElement = enteteNode.AppendChild(doc.CreateElement("CodePartenaire"))
                        CodeTiers.InnerText = odoc.CardCode

                        Dim NomTiers As XmlElement = enteteNode.AppendChild(doc.CreateElement("NomPartenaire"))
                        NomTiers.InnerText = odoc.CardName

                        Dim Contact As XmlElement = enteteNode.AppendChild(doc.CreateElement("Contact"))
                        ' The contact name is looked up by contact code. When no row matches, the
                        ' Contact element stays empty.
                        Req3.DoQuery("Select Name from OCPR where cntctCode = " & odoc.ContactPersonCode.ToString)
                        If Not Req3.EoF Then
                            Contact.InnerText = Req3.Fields.Item(0).Value.ToString
                        End If


                        Dim AdrFact As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturation"))
                        ' Each address part prefers the structured AddressExtension field. When
                        ' that field is empty, the GetAdr* helpers parse the free-text block
                        ' instead: Address for billing, Address2 for shipping.
                        AdrFact.InnerText = odoc.PayToCode

                        Dim AdrFactL1 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturationL1"))
                        AdrFactL1.InnerText = GetAdrLine(1, odoc.AddressExtension.BillToStreet, odoc.Address)

                        Dim AdrFactL2 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturationL2"))
                        AdrFactL2.InnerText = GetAdrLine(2, odoc.AddressExtension.BillToBlock, odoc.Address)

                        Dim AdrFactL3 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturationL3"))
                        AdrFactL3.InnerText = GetAdrLine(3, odoc.AddressExtension.BillToCounty, odoc.Address)

                        Dim AdrFactCp As XmlElement = enteteNode.AppendChild(doc.CreateElement("CodepostalFac"))
                        AdrFactCp.InnerText = GetAdrCp(odoc.AddressExtension.BillToZipCode, odoc.Address)

                        Dim AdrFactVille As XmlElement = enteteNode.AppendChild(doc.CreateElement("VilleFac"))
                        AdrFactVille.InnerText = GetAdrCity(odoc.AddressExtension.BillToCity, odoc.Address)

                        Dim AdrFactPays As XmlElement = enteteNode.AppendChild(doc.CreateElement("PaysFac"))
                        AdrFactPays.InnerText = GetAdrPays(odoc.AddressExtension.BillToCountry, odoc.Address)

                        Dim AdrLiv As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraison"))
                        AdrLiv.InnerText = odoc.ShipToCode

                        Dim AdrLivL1 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraisonL1"))
                        AdrLivL1.InnerText = GetAdrLine(1, odoc.AddressExtension.ShipToStreet, odoc.Address2)

                        Dim AdrLivL2 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraisonL2"))
                        AdrLivL2.InnerText = GetAdrLine(2, odoc.AddressExtension.ShipToBlock, odoc.Address2)

                        Dim AdrLivL3 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraisonL3"))
                        AdrLivL3.InnerText = GetAdrLine(3, odoc.AddressExtension.ShipToCounty, odoc.Address2)

                        Dim AdrLivCP As XmlElement = enteteNode.AppendChild(doc.CreateElement("CodePostalLiv"))
                        AdrLivCP.InnerText = GetAdrCp(odoc.AddressExtension.ShipToZipCode, odoc.Address2)

                        Dim AdrLivVille As XmlElement = enteteNode.AppendChild(doc.CreateElement("VilleLiv"))
                        AdrLivVille.InnerText = GetAdrCity(odoc.AddressExtension.ShipToCity, odoc.Address2)

                        Dim AdrLivPays As XmlElement = enteteNode.AppendChild(doc.CreateElement("PaysLiv"))
                        AdrLivPays.InnerText = GetAdrPays(odoc.AddressExtension.ShipToCountry, odoc.Address2)

                        Dim RefDoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("RefDocument"))
                        RefDoc.InnerText = odoc.NumAtCard

                        Dim NoDocSource As XmlElement = enteteNode.AppendChild(doc.CreateElement("NoDocSource"))
                        ' Repeats the prefixed number built above. GetBaseNum and GetTypeBaseNum
                        ' parse this element, not Nodocument.
                        NoDocSource.InnerText = nodoc.InnerText

                        ' Written empty here, as is QteExterne on each line. GetExtNum and
                        ' GetQuantity read them back, and an unfilled QteExterne reads back as 0.
                        Dim NoDocExterne As XmlElement = enteteNode.AppendChild(doc.CreateElement("NoDocExterne"))

                        Dim Remarque As XmlElement = enteteNode.AppendChild(doc.CreateElement("Remarque"))
                        Remarque.InnerText = odoc.Comments

                        arr = New Collection
                        Do While Not Req2.EoF()
                            Dim s As String
                            s = CStr(Req2.Fields.Item("OrderLine").Value.ToString & "/" & Req2.Fields.Item("RelQtty").Value.ToString)
                            arr.Add(s)
                            Req2.MoveNext()
                        Loop

                        ' l and poid carry results out of the component scan: l is the index of
                        ' the last component examined, and poid is the parent quantity implied by
                        ' the released components.
                        Dim cpt, l As Integer
                        Dim poid As Double
                        'Boucle sur le document de base pour ajouter les lignes
                        Dim lignes As SAPbobsCOM.Document_Lines = odoc.Lines
                        ' Lines are visited by index. The sales-tree branch moves the shared Lines
                        ' cursor and the counter cpt itself, so each step calls SetCurrentLine
                        ' before reading any fields.
                        With lignes
                            For cpt = 0 To .Count - 1
                                Dim bContinueZU As Boolean
                                Dim cptligne As Integer
                                Dim quant As Double
                                Dim Liv As String

                                ' Matching uses LineNum, carried in Liv as text, because pick-list
                                ' OrderLine refers to LineNum and not to the position cpt.
                                .SetCurrentLine(cpt)
                                cptligne = .LineNum
                                Liv = cptligne.ToString
                                'Trouver la ligne dans le fichier d'export
                                Dim sknum As String = .ItemCode
                                Dim skdesc As String = .ItemDescription
                                Dim skcat As String = .SupplierCatNum
                                ' The parent's values are captured before the component scan moves
                                ' the cursor. The ratio check needs quant, and the parent's Ligne
                                ' element needs the code, name and catalogue number.
                                quant = .Quantity

                                ' Closed lines are skipped. When a sales-tree parent is closed,
                                ' its components then come up one by one, and since they match
                                ' neither case below, nothing is written for them.
                                If .LineStatus = SAPbobsCOM.BoStatus.bost_Open Then

                                    ' Ingredient lines match neither case, so a component is only
                                    ' ever exported through its parent.
                                    Select Case .TreeType
                                        Case SAPbobsCOM.BoItemTreeTypes.iNotATree, SAPbobsCOM.BoItemTreeTypes.iAssemblyTree, SAPbobsCOM.BoItemTreeTypes.iProductionTree, SAPbobsCOM.BoItemTreeTypes.iTemplateTree
                                            ' Only the first pick-list entry for this line is
                                            ' used. QteSource is the released quantity, not the
                                            ' document quantity: entry '3/12' on a line of 20
                                            ' writes 12.
                                            For Each s As String In arr
                                                If s.Split("/"c)(0) = Liv Then
                                                    Dim Ligne As XmlElement = doc.CreateElement("Ligne")
                                                    doc.DocumentElement.AppendChild(Ligne)

                                                    Dim LineNum As XmlElement = Ligne.AppendChild(doc.CreateElement("LineNum"))
                                                    LineNum.InnerText = Liv

                                                    Dim CodeArticle As XmlElement = doc.CreateElement("ItemCode")
                                                    Ligne.AppendChild(CodeArticle)
                                                    CodeArticle.InnerText = .ItemCode

                                                    Dim RefCat As XmlElement = Ligne.AppendChild(doc.CreateElement("RefCatalogue"))
                                                    RefCat.InnerText = .SupplierCatNum

                                                    Dim NomArticle As XmlElement = doc.CreateElement("ItemName")
                                                    Ligne.AppendChild(NomArticle)
                                                    NomArticle.InnerText = .ItemDescription

                                                    Dim QteSource As XmlElement = doc.CreateElement("QteSource")
                                                    Ligne.AppendChild(QteSource)
                                                    ' '#####.##' prints at most two decimals, with the
                                                    ' current culture's decimal separator; for example
                                                    ' 3.14159 gives 3.14. ReadQte reads the value back
                                                    ' under the same culture.
                                                    QteSource.InnerText = Format(CDbl(s.Split("/"c)(1)), "#####.##")

                                                    Dim QteExterne As XmlElement = doc.CreateElement("QteExterne")
                                                    Ligne.AppendChild(QteExterne)

                                                    Exit For
                                                End If
                                            Next

                                        ' A sales-tree parent is exported only if its components
                                        ' are in the pick list with the same parent-to-component
                                        ' ratio. The parent's exported quantity is derived from
                                        ' those released component quantities.
                                        Case SAPbobsCOM.BoItemTreeTypes.iSalesTree

                                            'Si article composé
                                            bContinueZU = False
                                            l = cpt + 1
                                            ' -1 means no component has fixed the ratio yet, so
                                            ' the first matching component always passes the
                                            ' check.
                                            poid = -1
                                            With odoc.Lines
                                                'Check les comp de la couv
                                                For il As Integer = cpt + 1 To lignes.Count - 1
                                                    .SetCurrentLine(il)

                                                    If .TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                                                        Exit For

                                                    Else
                                                        Dim bLineencBC, bLineEncZU As Boolean

                                                        bLineencBC = False
                                                        bLineEncZU = False
                                                        For Each s As String In arr
                                                            ' Numeric comparison of the OrderLine part against
                                                            ' the component's LineNum.
                                                            If CDbl(s.Split("/"c)(0)) = .LineNum Then
                                                                bLineEncZU = True
                                                                'Vérification de la compatibilité du rapport des quantités
                                                                If (poid = -1 Or poid = quant * CDbl(s.Split("/"c)(1)) / .Quantity) Then
                                                                    poid = quant * CDbl(s.Split("/"c)(1)) / .Quantity
                                                                    bLineencBC = True
                                                                    Exit For
                                                                Else
                                                                    'Quantité articles composés incompatible 
                                                                    modFileFormatTools.ReleaseComObject(Req)
                                                                    modFileFormatTools.ReleaseComObject(Req2)
                                                                    MyBase.LastErrorString = "La quantité de l'article composé n'est pas compatible avec les quantités des articles composants."
                                                                    ' The update targets the line table named TableName
                                                                    ' followed by '1'. The field names come from the
                                                                    ' shared constants, with the U_ prefix, and the
                                                                    ' message is passed through StrClean before being
                                                                    ' embedded.
                                                                    sqlstr = "UPDATE " + DocType.TableName + "1 SET U_" & LA_ZU_EXPORTER & " = 'E', U_" & LA_ZU_DATEEXPORT & " = '" & Date2SQL(Now, False, False) & "', U_" & LA_ZU_ETATEXPORT & " = '" & StrClean(MyBase.LastErrorString, False) & "' WHERE DocEntry = " & DocEntry.ToString & " AND LineNum = " & .LineNum.ToString
                                                                    Req3.DoQuery(sqlstr)
                                                                    File.Clear()
                                                                    modFileFormatTools.ReleaseComObject(Req3)
                                                                    Exit Sub
                                                                End If
                                                            End If
                                                        Next

                                                        If Not bLineencBC And bLineEncZU Then
                                                            modFileFormatTools.ReleaseComObject(Req)
                                                            modFileFormatTools.ReleaseComObject(Req2)
                                                            MyBase.LastErrorString = "Il manque des articles composés dans l'article " & sknum & "."
                                                            sqlstr = "UPDATE " + DocType.TableName + "1 SET U_" & LA_ZU_EXPORTER & " = 'E', U_" & LA_ZU_DATEEXPORT & " = '" & Date2SQL(Now, False, False) & "', U_" & LA_ZU_ETATEXPORT & " = '" & StrClean(MyBase.LastErrorString, False) & "' WHERE DocEntry = " & DocEntry.ToString & " AND LineNum = " & .LineNum.ToString
                                                            Req3.DoQuery(sqlstr)
                                                            modFileFormatTools.ReleaseComObject(Req3)
                                                            File.Clear()
                                                            Exit Sub
                                                        Else
                                                            ' bContinueZU ends true only if every component
                                                            ' scanned passed the ratio check: the first
                                                            ' component sets it, and once it is false at a
                                                            ' component it stays false. A component absent from
                                                            ' the pick list makes it false without any error, so
                                                            ' the parent is simply not exported.
                                                            If Not bContinueZU And il = cpt + 1 And bLineencBC Then
                                                                bContinueZU = bLineencBC ' On peut continuer, on est au début des item de la couv
                                                            End If
                                                            If Not bContinueZU And il > cpt + 1 Then
                                                                bContinueZU = False
                                                            Else
                                                                bContinueZU = bLineencBC
                                                            End If
                                                        End If
                                                        l = il
                                                    End If
                                                Next
                                                ' cpt jumps to the last component examined, so the
                                                ' outer For resumes after the component block; the
                                                ' components are not visited again as separate
                                                ' lines.
                                                cpt = l
                                            End With

                                            ' The parent's Ligne uses the values captured before
                                            ' the scan, because the cursor now sits on a
                                            ' component. Its QteSource is the derived quantity
                                            ' poid.
                                            If bContinueZU Then
                                                'Article <> 0 : article dont on fait l'export 
                                                Dim Ligne As XmlElement = doc.CreateElement("Ligne")
                                                doc.DocumentElement.AppendChild(Ligne)

                                                Dim LineNum As XmlElement = Ligne.AppendChild(doc.CreateElement("LineNum"))
                                                LineNum.InnerText = Liv

                                                Dim CodeArticle As XmlElement = doc.CreateElement("ItemCode")
                                                Ligne.AppendChild(CodeArticle)
                                                CodeArticle.InnerText = sknum

                                                Dim RefCat As XmlElement = Ligne.AppendChild(doc.CreateElement("RefCatalogue"))
                                                RefCat.InnerText = skcat

                                                Dim NomArticle As XmlElement = doc.CreateElement("ItemName")
                                                Ligne.AppendChild(NomArticle)
                                                NomArticle.InnerText = skdesc

                                                Dim QteSource As XmlElement = doc.CreateElement("QteSource")
                                                Ligne.AppendChild(QteSource)
                                                QteSource.InnerText = Format(poid, "#####.##")

                                                Dim QteExterne As XmlElement = doc.CreateElement("QteExterne")
                                                Ligne.AppendChild(QteExterne)

                                            End If

                                    End Select
                                End If
                            Next cpt

                            ' Names the file Typedocument_DocNum_AbsEntry.xml; for example type
                            ' code T, DocNum 1500 and pick list 42 give T_1500_42.xml. Writing at
                            ' index FileName.Length places the name after the existing ones, and
                            ' the save reads that last entry back.
                            Item(FileName.Length) = Typedoc.InnerText & "_" & odoc.DocNum.ToString & "_" & sAbsEntry & ".xml"
                            ' Saved into DirectoryName with a '/' separator. An exception from
                            ' Save is caught below, before any status is updated.
                            doc.Save(DirectoryName & "/" & FileName(FileName.Length - 1))

                            ' A second pass over the same lines marks each line that has a
                            ' pick-list entry as exported: 'O', the current date, and 'Export
                            ' effectué'. It runs only after the file is saved, and unlike the
                            ' first pass it does not check LineStatus.
                            For cpt = 0 To .Count - 1
                                .SetCurrentLine(cpt)

                                Select Case .TreeType
                                    Case SAPbobsCOM.BoItemTreeTypes.iNotATree, SAPbobsCOM.BoItemTreeTypes.iAssemblyTree, SAPbobsCOM.BoItemTreeTypes.iProductionTree, SAPbobsCOM.BoItemTreeTypes.iTemplateTree
                                        For Each s As String In arr
                                            If CDbl(s.Split("/"c)(0)) = CDbl(.LineNum) Then
                                                Req3.DoQuery("UPDATE " & DocType.TableName & "1 SET U_" & LA_ZU_EXPORTER & " = 'O', U_" & LA_ZU_DATEEXPORT & " = '" & Date2SQL(Now, False, False) & "', U_" & LA_ZU_ETATEXPORT & " = 'Export effectué' WHERE DocEntry = " & DocEntry.ToString & " AND LineNum = " & .LineNum.ToString)
                                                Exit For
                                            End If
                                        Next

                                    ' For a parent, both the parent line (sParentLine) and each
                                    ' component found in the pick list are marked. The parent's
                                    ' update is repeated once for each matching component.
                                    Case SAPbobsCOM.BoItemTreeTypes.iSalesTree


                                        'Si article composé
                                        Dim sParentLine As String = .LineNum.ToString
                                        l = cpt + 1
                                        poid = -1
                                        With odoc.Lines
                                            For il As Integer = cpt + 1 To lignes.Count - 1
                                                .SetCurrentLine(il)
                                                If .TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                                                    Exit For
                                                Else
                                                    For Each s As String In arr
                                                        If CDbl(s.Split("/"c)(0)) = .LineNum Then
                                                            Req3.DoQuery("UPDATE " & DocType.TableName & "1 SET U_" & LA_ZU_EXPORTER & " = 'O', U_" & LA_ZU_DATEEXPORT & " = '" & Date2SQL(Now, False, False) & "', U_" & LA_ZU_ETATEXPORT & " = 'Export effectué' WHERE DocEntry = " & DocEntry.ToString & " AND LineNum = " & sParentLine)
                                                            Req3.DoQuery("UPDATE " & DocType.TableName & "1 SET U_" & LA_ZU_EXPORTER & " = 'O', U_" & LA_ZU_DATEEXPORT & " = '" & Date2SQL(Now, False, False) & "', U_" & LA_ZU_ETATEXPORT & " = 'Export effectué' WHERE DocEntry = " & DocEntry.ToString & " AND LineNum = " & .LineNum.ToString)
                                                            Exit For
                                                        End If
                                                    Next
                                                    l = il
                                                End If
                                            Next
                                        End With
                                        ' Skips past the component block, just as the first pass
                                        ' does.
                                        cpt = l
                                End Select
                            Next
                        End With
                        ' The cursor advances only after a pick list has been fully handled; every
                        ' failure path exits the method instead.
                        Req.MoveNext()

                    Else
                        ' A pick list returned by the query that cannot be loaded aborts the
                        ' export with its own message.
                        modFileFormatTools.ReleaseComObject(Req)
                        modFileFormatTools.ReleaseComObject(Req2)
                        modFileFormatTools.ReleaseComObject(Req3)
                        MyBase.LastErrorString = "Impossible d'accéder à la liste de prélèvement"
                        MyBase.File.Clear()
                        Exit Sub
                    End If
                Loop
            Else
                ' The document itself could not be loaded, so no pick list is examined.
                MyBase.LastErrorString = "Impossible d'acceder au document"
                MyBase.File.Clear()
            End If
            ' Release on normal completion, including the path where the loop handled every pick
            ' list.
            modFileFormatTools.ReleaseComObject(Req)
            modFileFormatTools.ReleaseComObject(Req2)
            modFileFormatTools.ReleaseComObject(Req3)
        Catch ex As Exception
            'ici, on gère l'erreur
            modFileFormatTools.ReleaseComObject(Req)
            modFileFormatTools.ReleaseComObject(Req2)
            modFileFormatTools.ReleaseComObject(Req3)
            MyBase.LastErrorString = ex.Message
            MyBase.File.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Writes one file for a purchase document, with no pick lists and no status updates. The
    ''' header matches GenereDoc, but Nodocument and NoDocSource hold the bare DocNum. Every
    ''' non-component line is exported with its full document quantity. The name is stored as
    ''' Item(0), replacing the first file name.
    ''' </summary>
    Public Sub exportAchat(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As Integer)
        Dim odoc As SAPbobsCOM.Documents
        Dim doc As New XmlDocument
        Dim req As SAPbobsCOM.Recordset

        Try
            'Récupération des objets 
            odoc = oComp.GetBusinessObject(CType(DocType.ObjType, SAPbobsCOM.BoObjectTypes))
            req = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If odoc.GetByKey(DocEntry) Then

                'Création
                Dim root As XmlDeclaration = doc.CreateXmlDeclaration("1.0", "utf-8", "")
                '' Create the root element.
                Dim Nroot As XmlElement = doc.CreateElement("Document")
                doc.InsertBefore(root, doc.DocumentElement)
                doc.AppendChild(Nroot)

                Dim enteteNode As XmlNode = doc.CreateElement("Entete")
                doc.DocumentElement.PrependChild(enteteNode)

                Dim Typedoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("Typedocument"))
                Typedoc.InnerText = DocType.TypeCourt

                Dim Datedoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("Datedocument"))
                Datedoc.InnerText = Format(odoc.DocDate, "yyyyMMdd")


                Dim nodoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("Nodocument"))
                ' No prefix and no pick-list suffix, so this number contains no '-' for GetBaseNum
                ' or GetTypeBaseNum to split.
                nodoc.InnerText = odoc.DocNum

                Dim CodeTiers As XmlElement = enteteNode.AppendChild(doc.CreateElement("CodePartenaire"))
                CodeTiers.InnerText = odoc.CardCode

                Dim NomTiers As XmlElement = enteteNode.AppendChild(doc.CreateElement("NomPartenaire"))
                NomTiers.InnerText = odoc.CardName

                Dim Contact As XmlElement = enteteNode.AppendChild(doc.CreateElement("Contact"))
                req.DoQuery("Select Name from OCPR where cntctCode = " & odoc.ContactPersonCode.ToString)
                If Not req.EoF Then
                    Contact.InnerText = req.Fields.Item(0).Value.ToString
                End If

                Dim AdrFact As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturation"))
                AdrFact.InnerText = odoc.PayToCode

                Dim AdrFactL1 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturationL1"))
                AdrFactL1.InnerText = GetAdrLine(1, odoc.AddressExtension.BillToStreet, odoc.Address)

                Dim AdrFactL2 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturationL2"))
                AdrFactL2.InnerText = GetAdrLine(2, odoc.AddressExtension.BillToBlock, odoc.Address)

                Dim AdrFactL3 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseFacturationL3"))
                AdrFactL3.InnerText = GetAdrLine(3, odoc.AddressExtension.BillToCounty, odoc.Address)

                Dim AdrFactCp As XmlElement = enteteNode.AppendChild(doc.CreateElement("CodepostalFac"))
                AdrFactCp.InnerText = GetAdrCp(odoc.AddressExtension.BillToZipCode, odoc.Address)

                Dim AdrFactVille As XmlElement = enteteNode.AppendChild(doc.CreateElement("VilleFac"))
                AdrFactVille.InnerText = GetAdrCity(odoc.AddressExtension.BillToCity, odoc.Address)

                Dim AdrFactPays As XmlElement = enteteNode.AppendChild(doc.CreateElement("PaysFac"))
                AdrFactPays.InnerText = GetAdrPays(odoc.AddressExtension.BillToCountry, odoc.Address)

                Dim AdrLiv As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraison"))
                AdrLiv.InnerText = odoc.ShipToCode

                Dim AdrLivL1 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraisonL1"))
                AdrLivL1.InnerText = GetAdrLine(1, odoc.AddressExtension.ShipToStreet, odoc.Address2)

                Dim AdrLivL2 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraisonL2"))
                AdrLivL2.InnerText = GetAdrLine(2, odoc.AddressExtension.ShipToBlock, odoc.Address2)

                Dim AdrLivL3 As XmlElement = enteteNode.AppendChild(doc.CreateElement("AdresseLivraisonL3"))
                AdrLivL3.InnerText = GetAdrLine(3, odoc.AddressExtension.ShipToCounty, odoc.Address2)

                Dim AdrLivCP As XmlElement = enteteNode.AppendChild(doc.CreateElement("CodePostalLiv"))
                AdrLivCP.InnerText = GetAdrCp(odoc.AddressExtension.ShipToZipCode, odoc.Address2)

                Dim AdrLivVille As XmlElement = enteteNode.AppendChild(doc.CreateElement("VilleLiv"))
                AdrLivVille.InnerText = GetAdrCity(odoc.AddressExtension.ShipToCity, odoc.Address2)

                Dim AdrLivPays As XmlElement = enteteNode.AppendChild(doc.CreateElement("PaysLiv"))
                AdrLivPays.InnerText = GetAdrPays(odoc.AddressExtension.ShipToCountry, odoc.Address2)

                Dim RefDoc As XmlElement = enteteNode.AppendChild(doc.CreateElement("RefDocument"))
                RefDoc.InnerText = odoc.NumAtCard

                Dim NoDocSource As XmlElement = enteteNode.AppendChild(doc.CreateElement("NoDocSource"))
                NoDocSource.InnerText = odoc.DocNum

                Dim NoDocExterne As XmlElement = enteteNode.AppendChild(doc.CreateElement("NoDocExterne"))

                Dim Remarque As XmlElement = enteteNode.AppendChild(doc.CreateElement("Remarque"))
                Remarque.InnerText = odoc.Comments

                Dim cpt As Integer
                'Boucle sur le document de base pour ajouter les lignes
                For cpt = 0 To odoc.Lines.Count - 1
                    odoc.Lines.SetCurrentLine(cpt)

                    ' Every non-component line is written, open or closed, including sales-tree
                    ' parents with their own quantity; components are skipped.
                    If odoc.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                        Dim Ligne As XmlElement = doc.CreateElement("Ligne")
                        doc.DocumentElement.AppendChild(Ligne)

                        Dim LineNum As XmlElement = Ligne.AppendChild(doc.CreateElement("LineNum"))
                        LineNum.InnerText = odoc.Lines.LineNum

                        Dim CodeArticle As XmlElement = doc.CreateElement("ItemCode")
                        Ligne.AppendChild(CodeArticle)
                        CodeArticle.InnerText = odoc.Lines.ItemCode

                        Dim RefCat As XmlElement = Ligne.AppendChild(doc.CreateElement("RefCatalogue"))
                        RefCat.InnerText = odoc.Lines.SupplierCatNum

                        Dim NomArticle As XmlElement = doc.CreateElement("ItemName")
                        Ligne.AppendChild(NomArticle)
                        NomArticle.InnerText = odoc.Lines.ItemDescription

                        Dim QteSource As XmlElement = doc.CreateElement("QteSource")
                        Ligne.AppendChild(QteSource)
                        ' Document line quantity, formatted like the pick-list quantities in
                        ' GenereDoc.
                        QteSource.InnerText = Format(odoc.Lines.Quantity, "#####.##")

                        Dim QteExterne As XmlElement = doc.CreateElement("QteExterne")
                        Ligne.AppendChild(QteExterne)
                    End If

                Next

                ' Names the file Typedocument_DocNum.xml; for example type T and DocNum 900 give
                ' T_900.xml. Setting Item(0) also drops the cached XmlDoc.
                Item(0) = Typedoc.InnerText & "_" & nodoc.InnerText & ".xml"
                doc.Save(DirectoryName & "/" & FileName(0))
            Else
                MyBase.LastErrorString = "Impossible d'acceder au document"
                MyBase.File.Clear()
            End If
        Catch ex As Exception
            'ici, on gère l'erreur
            MyBase.LastErrorString = ex.Message
            MyBase.File.Clear()
        Finally
            ' The Finally block releases the recordset on every path, but only if it was created
            ' before a failure.
            If req IsNot Nothing Then modFileFormatTools.ReleaseComObject(req)
        End Try
    End Sub

    ''' <summary>
    ''' Returns line lineNum (1 to 3) of the street part of an address. A non-empty LineExtension is
    ''' returned as is. Otherwise the block is split on the carriage-return character (CChar keeps
    ''' only the first character of vbCrLf) and blank lines are ignored. Counting stops at the
    ''' postcode line: the first line after the first one whose first five characters parse as an
    ''' Int32.
    ''' </summary>
    Private Function GetAdrLine(ByVal lineNum As Integer, ByVal LineExtension As String, ByVal AdrBlock As String) As String
        If LineExtension = "" Then
            Dim nl As Integer = 1
            Dim currentLn As String, iTmp As Integer
            For i As Integer = 0 To AdrBlock.Split(CChar(vbCrLf)).Length - 1
                ' Five spaces of padding make Substring(0, 5) valid on short lines; Trim removes
                ' them again.
                currentLn = AdrBlock.Split(CChar(vbCrLf))(i) & "     "
                If currentLn.Trim <> "" Then
                    If Not nl = 1 AndAlso (Int32.TryParse(currentLn.Substring(0, 5), iTmp)) Then ' Si on arrive dans la partie ville
                        Exit For
                    Else
                        Select Case nl
                            Case 1
                                If lineNum = nl Then Return currentLn.Trim
                            Case 2
                                If lineNum = nl Then Return currentLn.Trim
                            Case 3
                                If lineNum = nl Then Return currentLn.Trim
                            Case 10
                                Return ""
                        End Select
                        nl += 1
                    End If
                End If
            Next
        Else
            Return LineExtension
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same scan as GetAdrLine, but returns the text after the first space of the postcode
    ''' line: '12345 Town' gives 'Town'. A bare '12345' gives '', because the padding supplies the
    ''' space. With no postcode line after the first line, the result is ''.
    ''' </summary>
    Private Function GetAdrCity(ByVal LineExtension As String, ByVal AdrBlock As String) As String
        If LineExtension = "" Then
            Dim nl As Integer = 1
            Dim currentLn As String, iTmp As Integer
            For i As Integer = 0 To AdrBlock.Split(CChar(vbCrLf)).Length - 1
                currentLn = AdrBlock.Split(CChar(vbCrLf))(i) & "     "
                If currentLn.Trim <> "" Then
                    If Not nl = 1 AndAlso (Int32.TryParse(currentLn.Substring(0, 5), iTmp)) Then ' Si on arrive dans la partie ville
                        Return currentLn.Substring(currentLn.IndexOf(" ") + 1).Trim
                    End If
                    nl += 1
                End If
            Next
        Else
            Return LineExtension
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Falls back to 'FR' only when the extension field is empty; the address block is never parsed
    ''' for a country.
    ''' </summary>
    Private Function GetAdrPays(ByVal LineExtension As String, ByVal AdrBlock As String) As String
        If LineExtension = "" Then
            Return "FR"
        Else
            Return LineExtension
        End If
    End Function
    ''' <summary>
    ''' Returns the first five characters of the postcode line, e.g. "75001
    ''' Paris" gives "75001". Returns an empty string when no postcode line is found.
    ''' </summary>
    Private Function GetAdrCp(ByVal LineExtension As String, ByVal AdrBlock As String) As String
        ' A non-empty extension field is returned unchanged. Only when it is empty is the block
        ' scanned as in GetAdrLine, and the first non-blank line is never taken as the postcode
        ' line.
        If LineExtension = "" Then
            Dim nl As Integer = 1
            Dim currentLn As String, iTmp As Integer
            For i As Integer = 0 To AdrBlock.Split(CChar(vbCrLf)).Length - 1
                currentLn = AdrBlock.Split(CChar(vbCrLf))(i) & "     "
                If currentLn.Trim <> "" Then
                    If Not nl = 1 AndAlso (Int32.TryParse(currentLn.Substring(0, 5), iTmp)) Then ' Si on arrive dans la partie ville
                        Return currentLn.Substring(0, 5).Trim
                    End If
                    nl += 1
                End If
            Next
        Else
            Return LineExtension
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the LineNum of the Ligne element at zero-based position FileLineNumber. Only Ligne
    ''' children are counted, so Entete does not shift the index. Returns -1 past the last line. Val
    ''' reads the leading number, so '12' gives 12 and text without digits gives 0.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Ligne" Then
                    If cpt = FileLineNumber Then
                        Return CInt(Val(node.SelectSingleNode("LineNum").InnerText))
                    End If
                    cpt += 1
                End If
            Next
        End With
        Return -1
    End Function
    ''' <summary>
    ''' Parses with the current culture first, then falls back to Val, which stops at the first
    ''' character it cannot use. Under fr-FR, '2,5' gives 2.5; under en-US, the parse fails and
    ''' Val('2,5') gives 2. An empty text gives 0.
    ''' </summary>
    Private Function ReadQte(ByVal txt As String) As Double
        Dim d As Double
        If Double.TryParse(txt, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, d) Then Return d
        Return Val(txt)
    End Function
    ''' <summary>
    ''' Reads QteSource of the n-th Ligne element, the quantity written at export time. Returns 0
    ''' past the last line.
    ''' </summary>
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Ligne" Then
                    If cpt = FileLineNumber Then
                        Return ReadQte(node.SelectSingleNode("QteSource").InnerText)
                    End If
                    cpt += 1
                End If
            Next
        End With
        Return 0
    End Function
    ''' <summary>
    ''' Returns the Typedocument text of the first Entete, or Nothing when the file has no header.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Entete" Then
                    Return node.SelectSingleNode("Typedocument").InnerText
                End If
            Next
        End With
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the ItemCode of the n-th Ligne, counted as in GetBasedLineNum, or Nothing past the
    ''' last line.
    ''' </summary>
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Ligne" Then
                    If cpt = FileLineNumber Then
                        Return node.SelectSingleNode("ItemCode").InnerText
                    End If
                    cpt += 1
                End If
            Next
        End With
        Return Nothing
    End Function
    ''' <summary>
    ''' Counts only the Ligne children. TransformeDoc calls this in its loop bounds, and that stays
    ''' cheap because XmlDoc is parsed once.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        OpenFile()
        With XmlDoc.DocumentElement
            GetLinesCount = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Ligne" Then
                    GetLinesCount += 1
                End If
            Next
        End With
    End Function
    ''' <summary>
    ''' For 'LC', the middle part of NoDocSource is returned when it contains a dash ('C-1500-42'
    ''' gives '1500'), otherwise the whole value. For 'LF', the whole value is returned. Any other
    ''' type gives Nothing.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Entete" Then
                    Select Case GetDocType(0, ocomp)
                        Case "LC"
                            Dim numF As String = node.SelectSingleNode("NoDocSource").InnerText
                            Dim sn() As String = numF.Split("-"c)
                            Select Case sn.Length
                                Case 1
                                    Return node.SelectSingleNode("NoDocSource").InnerText
                                Case Else
                                    Return node.SelectSingleNode("NoDocSource").InnerText.Split("-"c)(1)
                            End Select
                        Case "LF"
                            Return node.SelectSingleNode("NoDocSource").InnerText
                    End Select
                End If
            Next
        End With
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps the header to the kind of base document. For 'LC', no dash or the prefix 'C' gives 'CC'
    ''' and any other prefix (such as 'FP') gives 'FAP'; 'LF' gives 'CF'. Any other type gives
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Entete" Then
                    Select Case GetDocType(0, ocomp)
                        Case "LC"
                            Dim numF As String = node.SelectSingleNode("NoDocSource").InnerText
                            Dim sn() As String = numF.Split("-"c)
                            Select Case sn.Length
                                Case 1
                                    Return "CC"
                                Case Else
                                    Dim i As String = node.SelectSingleNode("NoDocSource").InnerText.Split("-"c)(0)
                                    If i = "C" Then
                                        Return "CC"
                                    Else
                                        Return "FAP"
                                    End If
                            End Select
                        Case "LF"
                            Return "CF"
                    End Select
                End If
            Next
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the NoDocExterne text from the first Entete; this element is written empty at
    ''' export.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Entete" Then
                    Return node.SelectSingleNode("NoDocExterne").InnerText
                End If
            Next
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads QteExterne, the quantity filled in by the file's sender, through ReadQte, so an empty
    ''' element gives 0. Returns 0 past the last line.
    ''' </summary>
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        OpenFile()
        With XmlDoc.DocumentElement
            Dim cpt As Integer = 0
            For Each node As XmlNode In .ChildNodes
                If node.Name = "Ligne" Then
                    If cpt = FileLineNumber Then
                        Return ReadQte(node.SelectSingleNode("QteExterne").InnerText)
                    End If
                    cpt += 1
                End If
            Next
        End With
        Return 0
    End Function
    ''' <summary>
    ''' Always reports one document per file.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
    ''' <summary>
    ''' Keeps a copy of the first file in DirDest as '&lt;name without extension&gt;-SAV.xml'.
    ''' DirDest is concatenated directly, so it must end with a separator. A name without a dot
    ''' makes Substring throw. An existing copy is deleted first, because File.Copy without
    ''' overwrite throws. With pEncoding given, the file is read in that encoding and written as
    ''' Unicode.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim destfile As String = DirDest & FileName(0).Substring(0, FileName(0).LastIndexOf(".")) & "-SAV.xml"
        If IO.File.Exists(destfile) Then IO.File.Delete(destfile)
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & FileName(0), destfile)
        Else
            FileWrite(destfile, FileRead(DirDest & FileName(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub


    ''' <summary>
    ''' Adjusts source-line quantities from the file, then creates the destination document. File
    ''' lines set the quantities of their base lines, components are scaled with their parent,
    ''' unreferenced lines are set to 0, and the result is copied into oDocDest and added. Throws
    ''' when a file quantity exceeds the open quantity or when Add fails.
    ''' </summary>
    Public Overrides Function TransformeDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, ByRef oDocDest As Object, ByVal ListOfTxtItems As String, Optional ByVal BaseDocOnSource As Boolean = True, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        Dim arr As New Hashtable
        'Gestion du cas des commandes clients en référençant un facture pour ne laisser que les articles dont qté restante non relié est > 0
        'Comparaison des séries de documents 

        If GetDocType(0, ocomp) = "LC" AndAlso GetTypeBaseNum(ocomp) = "CC" Then
            Dim Req As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Req.DoQuery("SELECT U_SerieNum FROM [@IXVINOR_EDI_SERIECMD]")
            Dim isInSeries As Boolean = False
            Dim serie As Integer

            ' on boucle sur les numéros de série, si on trouve la série de la commande, on prend pas en compte les articles non lié
            While Not Req.EoF()
                serie = CInt(Req.Fields.Item("U_SerieNum").Value)
                If oDocSource.Series = serie Then
                    isInSeries = True
                    Exit While
                End If
                Req.MoveNext()
            End While

            ' Returns Ignore before any quantity is changed, so a rejected destination type leaves
            ' oDocSource untouched.
            If isInSeries Then
                If oDocDest.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices Then
                    modFileFormatTools.ReleaseComObject(Req)
                    Return en_ResultType.Ignore
                End If
            Else
                If oDocDest.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes Then
                    modFileFormatTools.ReleaseComObject(Req)
                    Return en_ResultType.Ignore
                End If
            End If
            modFileFormatTools.ReleaseComObject(Req)
        End If

        ' The first pass sets quantities from the file; each index i is a Ligne element position.
        For i As Integer = 0 To GetLinesCount() - 1 'Boucle sur les lignes du fichier

            'L'idée est de ne récupérer que la première ligne du document et de changer 
            'la quantité en utilisant la quantité restante non rattaché de cette ligne
            'ET ENSUITE DE PRENDRE LES ARTICLES composés si necessaire
            Dim curobjectfileline As Integer = GetBasedLineNum(i)
            ' arr records the base lines already handled, so when several Ligne elements point at
            ' the same base line only the first sets the quantity.
            If Not arr.ContainsKey(curobjectfileline) Then
                arr.Add(curobjectfileline, curobjectfileline)
                For y As Integer = 0 To oDocSource.Lines.Count - 1 'Boucle sur les articles du document de base
                    oDocSource.Lines.SetCurrentLine(y)
                    Dim docbaseline As Integer = oDocSource.Lines.LineNum
                    ' With BaseDocOnSource, the file line is matched against the source line's
                    ' BaseLine instead of its LineNum.
                    If BaseDocOnSource Then
                        docbaseline = oDocSource.Lines.BaseLine
                    End If
                    If docbaseline = curobjectfileline Then 'Si toujours la même ligne de base
                        ' The file quantity must fit within the open quantity. Otherwise an
                        ' ExceptionSBO naming the line, item and both quantities stops the
                        ' transformation before anything is added.
                        If oDocSource.Lines.RemainingOpenQuantity >= GetQuantity(i) Then
                            oDocSource.Lines.Quantity = GetQuantity(i)
                            If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iSalesTree Then Exit For
                            Dim rapport As Double = 0
                            ' rapport is the share of the parent's open quantity that is taken.
                            ' Parent open 10, file 4 gives 0.4. A component open 25 then gets 10,
                            ' and one open 7 gets 2.8, rounded up to 3. A file quantity of 0
                            ' leaves rapport at 0, so every component gets 0.
                            If oDocSource.Lines.Quantity <> 0 Then rapport = oDocSource.Lines.Quantity / oDocSource.Lines.RemainingOpenQuantity
                            For x As Integer = y + 1 To oDocSource.Lines.Count - 1
                                oDocSource.Lines.SetCurrentLine(x)
                                If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then Exit For
                                Dim an As Double = oDocSource.Lines.RemainingOpenQuantity * rapport
                                'Enleve le 0 décimal
                                If an Mod 1 <> 0 Then
                                    an = CInt(Math.Truncate(an) + 1)
                                End If
                                ' Never sets more than the component's open quantity.
                                If oDocSource.Lines.RemainingOpenQuantity >= an Then
                                    oDocSource.Lines.Quantity = an
                                Else
                                    oDocSource.Lines.Quantity = oDocSource.Lines.RemainingOpenQuantity
                                End If
                            Next
                            ' Stops at the first source line matching this base line.
                            Exit For
                        Else
                            Throw New ExceptionSBO("La quantité du fichier dépasse la quantité en cours (Ligne " & oDocSource.Lines.LineNum.ToString & " : " & oDocSource.Lines.ItemCode & " ; En cours : " & oDocSource.Lines.RemainingOpenQuantity.ToString & " ; Fichier : " & GetQuantity(i).ToString & ")")
                        End If
                    End If
                Next y
            End If
        Next i 'Fin boucle sur les lignes du fichier

        ' The second pass zeroes each parent or plain line that no file line references, together
        ' with the components of a sales-tree parent, so only lines present in the file carry
        ' quantities into CopieDoc.
        For y As Integer = 0 To oDocSource.Lines.Count - 1 'Deuxième boucle sur le document pour 
            Dim docbaseline, i As Integer
            oDocSource.Lines.SetCurrentLine(y)
            If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                docbaseline = oDocSource.Lines.LineNum
                If BaseDocOnSource Then
                    docbaseline = oDocSource.Lines.BaseLine
                End If
                For i = 0 To GetLinesCount() - 1 'Boucle sur les lignes du fichier 
                    Dim curobjectfileline As Integer = GetBasedLineNum(i)
                    If docbaseline = curobjectfileline Then
                        ' A referenced line keeps the quantity set in the first pass.
                        GoTo Suivant
                    End If
                Next
                oDocSource.Lines.Quantity = 0
                If oDocSource.Lines.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree Then
                    For x As Integer = y + 1 To oDocSource.Lines.Count - 1
                        oDocSource.Lines.SetCurrentLine(x)
                        If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then Exit For
                        oDocSource.Lines.Quantity = 0
                    Next
                End If
            End If
Suivant:
        Next


        ' CopieDoc receives the source with the adjusted quantities, so both passes must finish
        ' before it runs.
        CopieDoc(oDocSource, oDocDest, False, False, False, ListOfTxtItems)

        ' A non-zero return from Add is turned into ExceptionSysteme with the company's last error
        ' text.
        If oDocDest.Add <> 0 Then Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)

        ' Reloads oDocDest from the newly created key, so the caller gets the stored document
        ' rather than the draft object.
        If Not oDocDest.GetByKey(ocomp.GetNewObjectKey) Then Throw New ExceptionSysteme("Impossible d'accéder au document créé")


        Return en_ResultType.Done

    End Function
    ''' <summary>
    ''' Parses the first file only once, until Item or DirectoryName resets the cache. With
    ''' XmlResolver set to Nothing, the parser does not fetch external DTDs or entities.
    ''' </summary>
    Protected Overrides Sub OpenFile()

        If XmlDoc Is Nothing Then
            XmlDoc = New XmlDocument
            XmlDoc.XmlResolver = Nothing
            Try
                XmlDoc.Load(MyBase.Dir & "\" & FileName(0))
            Catch ex As Exception
                ' An unescaped "&" makes XML not well-formed. When the load fails, every "&" that
                ' does not start a character or predefined entity reference is escaped as "&amp;"
                ' and a temporary copy in the temp folder is loaded instead.
                Dim content As String = FileRead(MyBase.Dir & "\" & FileName(0), True, True, Nothing, True)
                ' Remplace les &
                content = modFileFormatTools.EscapeAmpersands(content)
                ' The fallback always writes to the same tmp.xml name in the temp folder, so each
                ' fallback load overwrites the previous temporary copy.
                FileWrite(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp.xml"), content, False, False, Nothing)
                XmlDoc.Load(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp.xml"))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Master-data export is not handled by this format, consistent with isMasterDataEnabled being
    ''' False.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    ''' <summary>
    ''' Master-data import is likewise refused with the same message.
    ''' </summary>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            'Pour les standart XML, l'ouverture ne se fait pas par B1, mais par html, donc il vaut mieux utiliser le comportement normal.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Declares the format's identity and capabilities: exportable and importable, not
    ''' concatenable, and without master data.
    ''' </summary>
    Public Sub New()
        MyBase.FormatID = "XML_STD"
        MyBase.FormatName = "Standard XML"
        MyBase.isExportable = True
        MyBase.isImportable = True
        MyBase.isConcatenable = False

        MyBase.isMasterDataEnabled = False
    End Sub

    ''' <summary>
    ''' Import with this format never includes taxes.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Creates, each only when absent: the series user table and its SerieNum field, which
    ''' TransformeDoc reads; three export-status fields on RDR1; and the OPKL flag that selects pick
    ''' lists for export. It then registers a formatted search listing the numbering series of
    ''' orders (object 17). Each Add failure releases the metadata object and throws with the
    ''' company's last error.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        'Table
        If Not UDTExists("IXVINOR_EDI_SERIECMD") Then
            Dim cstmTable As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            cstmTable.TableName = "IXVINOR_EDI_SERIECMD"
            cstmTable.TableDescription = "B1-EDI : Numérotation Commande"
            cstmTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If cstmTable.Add <> 0 Then modFileFormatTools.ReleaseComObject(cstmTable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(cstmTable)
        End If

        ' A numeric field with an edit size of 3. TransformeDoc reads it through the '@'-prefixed
        ' table name and compares it with the order's Series.
        If Not UDFExists("IXVINOR_EDI_SERIECMD", "SerieNum") Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_SERIECMD"
            oUDF.Name = "SerieNum"
            oUDF.Description = "Numérotation Commande"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUDF.EditSize = 3
            If oUDF.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)
        End If


        ' Export status of an order line: mandatory, default 'N', valid values 'N', 'E' and 'O'.
        ' GenereDoc writes 'E' and 'O' through this constant.
        If Not UDFExists("RDR1", LA_ZU_EXPORTER) Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "RDR1"
            oUDF.Name = LA_ZU_EXPORTER
            oUDF.Description = "B1-EDI : Statut Export"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.DefaultValue = "N"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non exécuté"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "E"
            oUDF.ValidValues.Description = "En Erreur"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "O"
            oUDF.ValidValues.Description = "Succés"
            If oUDF.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Holds the date GenereDoc stamps on each status change.
        If Not UDFExists("RDR1", LA_ZU_DATEEXPORT) Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "RDR1"
            oUDF.Name = LA_ZU_DATEEXPORT
            oUDF.Description = "B1-EDI : Date Export"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUDF.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Holds the message, up to 250 characters: 'Export effectué' or the error text.
        If Not UDFExists("RDR1", LA_ZU_ETATEXPORT) Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "RDR1"
            oUDF.Name = LA_ZU_ETATEXPORT
            oUDF.Description = "B1-EDI : Etat de l'export"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            If oUDF.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Mandatory 'Y'/'N' flag on the pick-list header, default 'N'. GenereDoc only exports pick
        ' lists flagged 'Y'.
        If Not UDFExists("OPKL", LA_ZU_AEXPORTER) Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OPKL"
            oUDF.Name = LA_ZU_AEXPORTER
            oUDF.Description = "B1-EDI : A exporter"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.DefaultValue = "N"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            If oUDF.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Requête de formatted Search
        CheckFormatedSearch("IXVINOR_B1-EDI", "Liste des séries de numérotation des commandes", "SELECT Series, SeriesName, InitialNum, NextNumber FROM NNM1 WHERE ObjectCode = 17", Nothing, Nothing, "-1", Nothing, False)
    End Sub

    ''' <summary>
    ''' Installs a stored procedure that resets export fields when a pick list is updated. IsMissing
    ''' gates creation, so a procedure that already exists is never altered; changes to this text
    ''' reach only databases where it is not yet installed.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        ' Looks up the procedure by name, limited to the procedure object types 'P' and 'PC'.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnEDIXMLSTD_CheckZU]') AND type in (N'P', N'PC')") Then
            ' On an update of object 156, the procedure resets RDR1 export fields for lines of the
            ' pick list when its flag is 'N' or the line is already 'N'. For each pick-list line,
            ' it then compares the current OPKL flag with the latest APKL row; when they differ,
            ' it resets the order or invoice header and line and sets the header flag to 'Y'. The
            ' French remarks after the IF condition share its line, so they are part of the SQL
            ' line comment.
            cn.Execute("CREATE PROC [dbo].[IXVINOR_fnEDIXMLSTD_CheckZU] " & vbCrLf & _
                      "@object_type nvarchar(20), " & vbTab & vbTab & vbTab & vbTab & "-- SBO Object Type " & vbCrLf & _
                      "@transaction_type nchar(1)," & vbTab & vbTab & vbTab & "-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose " & vbCrLf & _
                      "@list_of_cols_val_tab_del nvarchar(255) " & vbCrLf & _
                      "AS " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      "   IF ((@object_type in ('156')) AND (@transaction_type='U')) " & _
                      "--On ne met pas les factures et avoir (13,14) parceque OSRI n'est lié qu'aux BL/retour et non aux factures " & _
                      "--finallement si, on les met, parceque pour une facture qui ne vient pas d'un BL c'est le cas. " & _
                      "Par contre on ne fait l'update que si la zone était précédemment vide. " & _
                      vbTab & vbCrLf & _
                      "       BEGIN " & vbCrLf & _
                      "       DECLARE @docentry INT " & vbCrLf & _
                      "   " & vbTab & "DECLARE @doctype INT " & vbCrLf & _
                      "   " & vbTab & "DECLARE @Default CHAR(1) " & vbCrLf & _
                      "   " & vbTab & "SELECT @doctype=CAST(@object_type AS INT) " & vbCrLf & _
                      "   " & vbTab & "SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf & _
                      "   " & vbTab & "SELECT @Default=Dflt FROM CUFD WHERE TableID='OINV' AND AliasID='IXVINOR_B1E_TOEXP'; " & vbCrLf & _
                      "   " & vbTab & "DECLARE @docentryDoc INT " & vbCrLf & _
                      "   " & vbTab & "DECLARE @docTypeDoc INT " & vbCrLf & _
                      "   " & vbTab & "DECLARE @doclineDoc INT" & vbTab & vbCrLf & _
                      "       --SELECT @docnumDoc=OrderEntry, @docTypeDoc=BaseObject FROM PKL1 WHERE AbsEntry = @docentry; " & vbCrLf & _
                      "   " & vbTab & "DECLARE C CURSOR FOR SELECT DISTINCT OrderEntry, BaseObject, OrderLine FROM PKL1 WHERE AbsEntry = @docentry; " & vbCrLf & _
                      "   " & vbTab & "OPEN C; " & vbCrLf & _
                      "       --Remise à zéro des valeur si on ne souhaite pas exporté le document " & vbCrLf & _
                      "   " & vbTab & "UPDATE RDR1 SET U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=NULL,U_IXVINOR_B1E_STEXP='' WHERE ((SELECT U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) = 'N' OR U_IXVINOR_B1E_ISEXP='N') AND EXISTS (SELECT 1 FROM PKL1 P WHERE P.AbsEntry = @docentry AND P.BaseObject = 17 AND P.OrderEntry = RDR1.DocEntry AND P.OrderLine = RDR1.LineNum) " & vbCrLf & _
                      "   " & vbTab & "FETCH NEXT FROM C INTO @docentryDoc, @docTypeDoc, @doclineDoc; " & vbCrLf & _
                      "   " & vbTab & "WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                      "   " & vbTab & vbTab & "BEGIN " & vbCrLf & _
                      "           IF (@docTypeDoc = 17) " & vbCrLf & _
                      "       " & vbTab & vbTab & "BEGIN " & vbCrLf & _
                      "               UPDATE ORDR SET U_IXVINOR_B1E_ISEXP='N' WHERE DocEntry = @docentryDoc AND (SELECT CASE WHEN (v1.U_IXVINOR_B1E_TOEXP <> v2.U_IXVINOR_B1E_TOEXP) THEN 'Y' ELSE 'N' END FROM (SELECT AbsEntry, U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) v1 INNER JOIN (SELECT TOP 1 AbsEntry, U_IXVINOR_B1E_TOEXP FROM APKL WHERE AbsEntry = @docentry ORDER BY LogInstac DESC) v2 ON v2.AbsEntry = v1.AbsEntry) = 'Y'" & vbCrLf & _
                      "               --Mise à jour du document liée à la liste de prélèvement quand on veut exporter la liste de prélèvement " & vbCrLf & _
                      "               UPDATE ORDR SET U_IXVINOR_B1E_TOEXP='Y', U_IXVINOR_B1E_ISEXP='N' WHERE DocEntry = @docentryDoc AND (SELECT CASE WHEN (v1.U_IXVINOR_B1E_TOEXP <> v2.U_IXVINOR_B1E_TOEXP) THEN 'Y' ELSE 'N' END FROM (SELECT AbsEntry, U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) v1 INNER JOIN (SELECT TOP 1 AbsEntry, U_IXVINOR_B1E_TOEXP FROM APKL WHERE AbsEntry = @docentry ORDER BY LogInstac DESC) v2 ON v2.AbsEntry = v1.AbsEntry) = 'Y'" & vbCrLf & _
                      "               UPDATE RDR1 SET U_IXVINOR_B1E_ISEXP = 'N' WHERE DocEntry = @docentryDoc AND LineNum = @doclineDoc AND (SELECT CASE WHEN (v1.U_IXVINOR_B1E_TOEXP <> v2.U_IXVINOR_B1E_TOEXP) THEN 'Y' ELSE 'N' END FROM (SELECT AbsEntry, U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) v1 INNER JOIN (SELECT TOP 1 AbsEntry, U_IXVINOR_B1E_TOEXP FROM APKL WHERE AbsEntry = @docentry ORDER BY LogInstac DESC) v2 ON v2.AbsEntry = v1.AbsEntry) = 'Y'" & vbCrLf & _
                      "               END" & vbCrLf & _
                      "           ELSE" & vbCrLf & _
                      "               BEGIN" & vbCrLf & _
                      "               UPDATE OINV SET U_IXVINOR_B1E_ISEXP='N' WHERE DocEntry = @docentryDoc AND (SELECT CASE WHEN (v1.U_IXVINOR_B1E_TOEXP <> v2.U_IXVINOR_B1E_TOEXP) THEN 'Y' ELSE 'N' END FROM (SELECT AbsEntry, U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) v1 INNER JOIN (SELECT TOP 1 AbsEntry, U_IXVINOR_B1E_TOEXP FROM APKL WHERE AbsEntry = @docentry ORDER BY LogInstac DESC) v2 ON v2.AbsEntry = v1.AbsEntry) = 'Y'" & vbCrLf & _
                      "               --Mise à jour du document liée à la liste de prélèvement quand on veut exporter la liste de prélèvement " & vbCrLf & _
                      "               UPDATE OINV SET U_IXVINOR_B1E_TOEXP='Y', U_IXVINOR_B1E_ISEXP='N' WHERE DocEntry = @docentryDoc AND (SELECT CASE WHEN (v1.U_IXVINOR_B1E_TOEXP <> v2.U_IXVINOR_B1E_TOEXP) THEN 'Y' ELSE 'N' END FROM (SELECT AbsEntry, U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) v1 INNER JOIN (SELECT TOP 1 AbsEntry, U_IXVINOR_B1E_TOEXP FROM APKL WHERE AbsEntry = @docentry ORDER BY LogInstac DESC) v2 ON v2.AbsEntry = v1.AbsEntry) = 'Y'" & vbCrLf & _
                      "               UPDATE INV1 SET U_IXVINOR_B1E_ISEXP = 'N' WHERE DocEntry = @docentryDoc AND LineNum = @doclineDoc AND (SELECT CASE WHEN (v1.U_IXVINOR_B1E_TOEXP <> v2.U_IXVINOR_B1E_TOEXP) THEN 'Y' ELSE 'N' END FROM (SELECT AbsEntry, U_IXVINOR_B1E_TOEXP FROM OPKL WHERE AbsEntry = @docentry) v1 INNER JOIN (SELECT TOP 1 AbsEntry, U_IXVINOR_B1E_TOEXP FROM APKL WHERE AbsEntry = @docentry ORDER BY LogInstac DESC) v2 ON v2.AbsEntry = v1.AbsEntry) = 'Y'" & vbCrLf & _
                      "   " & vbTab & vbTab & vbTab & "END " & vbCrLf & _
                      "   " & vbTab & vbTab & "FETCH NEXT FROM C INTO @docentryDoc, @docTypeDoc, @doclineDoc; " & vbCrLf & _
                      "   " & vbTab & "    END " & vbCrLf & _
                      "    " & vbTab & "CLOSE C; " & vbCrLf & _
                      "   " & vbTab & "DEALLOCATE C; " & vbCrLf & _
                      "    END " & vbCrLf & _
                      "END ")
        End If

    End Sub
#End Region

End Class
