Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

''' <summary>
''' Imports one pre-order XML file into SAP Business One as a sales document. OpenFile flattens the
''' XML into the FileContent dictionary under path-like keys, then copies the needed values into the
''' cached DocDetail. CreateDocument calls OpenFile and maps that detail onto the supplied Documents
''' object. It looks up the customer, ship-to address and contact by SQL before calling Add.
''' DocDetail is rebuilt only while it is Nothing, and the Item and DirectoryName setters clear it
''' so the next read reparses. The customer query and the warning field depend on the two user
''' fields that CheckInstall creates.
''' </summary>
Public Class Format_CommandeCALLEVEL
    Inherits clsFileFormatType

    'Pré-Commandes CALLEVEL
    Private Class FileDetail

        ''' <summary>
        ''' Filled from BillToParty Name1 in OpenFile and used as the value to match against the
        ''' OCRD corename user field, not as an SAP card code.
        ''' </summary>
        Public CardCode As String = ""
        ''' <summary>
        ''' Filled from the BillToParty ExternalAddressID element, not from a name element.
        ''' </summary>
        Public CardName As String = ""
        Public Contact As String = ""
        Public Ref_Client As String = ""
        Public DocDueDate As String = ""
        Public DocDate As String = ""
        Public ShipToCode As String = ""
        Public ShipAdresse As String = ""
        Public Email As String = ""
        Public Tel As String = ""
        ''' <summary>
        ''' Holds the first non-empty LineItemNote found while reading the lines.
        ''' </summary>
        Public Commentaire As String = ""


        ''' <summary>
        ''' Keys run from 0 to count-1 in file order, which lets CreateDocument fetch each line with
        ''' Item(i).
        ''' </summary>
        Public LinesCollection As New Dictionary(Of Integer, Lines)

        Class Lines
            Public PosteNum As String
            Public ItemID As String
            Public ItemDetail As String
            Public UnitPrice As Double
            Public Quantity As Double

        End Class


    End Class

    ''' <summary>
    ''' Parsed-file cache: Nothing means OpenFile must reload the XML.
    ''' </summary>
    Dim DocDetail As FileDetail
    ''' <summary>
    ''' Flattened XML values keyed by element path; ListOf elements add indexed child paths and a
    ''' "count" entry holding an Integer.
    ''' </summary>
    Dim FileContent As New Dictionary(Of String, Object)

    Default Public Overrides Property Item(ByVal i As Integer) As String
        Get
            Return MyBase.Item(i)
        End Get
        Set(ByVal value As String)
            MyBase.Item(i) = value
            ' Clearing the cache makes the next OpenFile re-read the file named by the new value.
            DocDetail = Nothing
        End Set
    End Property

    Public Overrides Property DirectoryName() As String
        Get
            Return Dir
        End Get
        Set(ByVal value As String)
            MyBase.DirectoryName = value
            ' Same invalidation as the Item setter, since the file path depends on the directory.
            DocDetail = Nothing
        End Set
    End Property

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property


    Sub New()
        FormatID = "CDE_CALLEVEL"
        FormatName = "Pré-Commandes CALLEVEL"
        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
        updateCloturedDocs = False

    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property


    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        SBOTools.SBOcomp = oCompany

        Dim oudf As SAPbobsCOM.UserFieldsMD
        If SBOTools.UDFExists("ORDR", "IXVINOR_B1E_EVLAREN_AVT") = False Then
            oudf = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "ORDR"
            oudf.Name = "IXVINOR_B1E_EVLAREN_AVT"
            oudf.Description = "B1-EDI : Avertissement"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ' The COM object is released before throwing so a failed Add does not leave it held.
            If oudf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oudf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oudf)
        End If

        If SBOTools.UDFExists("OCRD", "IXVINOR_B1E_EVLAREN_CN") = False Then
            oudf = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "OCRD"
            oudf.Name = "IXVINOR_B1E_EVLAREN_CN"
            ' This corename field is what CreateDocument matches against the BillToParty Name1 of
            ' the file to find the customer.
            oudf.Description = "B1-EDI : CoreName Callevel"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oudf.Size = 250
            If oudf.Add <> 0 Then modFileFormatTools.ReleaseComObject(oudf) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oudf)
        End If

    End Sub

    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

    End Sub

    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' Builds the backup path from the source name without its extension. For example,
        ' "cde.xml" gives DirDest & "cde-SAV.csv". DirDest is concatenated directly, so it must
        ' end with a path separator.
        Dim CsvDest As String = DirDest & Me.FileName(0).Substring(0, FileName(0).LastIndexOf(".")) & "-SAV.csv"
        ' File.Copy without overwrite throws when the target exists, so any previous backup is
        ' removed first.
        If IO.File.Exists(CsvDest) Then IO.File.Delete(CsvDest)
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me.FileName(0), CsvDest)
        Else
            ' With an explicit encoding, the file is decoded with it and rewritten as Unicode
            ' instead of being copied byte for byte.
            Objets.FileWrite(CsvDest, Objets.FileRead(DirDest & Me.FileName(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If

    End Sub

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        'Aucune application dans cet exemple
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    ''' <summary>
    ''' The empty body returns 0, the Integer default.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer

    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "DC"
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetLinesCount() As Integer

    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Return
    End Sub

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtract As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional pEMAILADRERRSBO As String = "") As en_ResultType
        ' Log level 4. The IIf calls only report whether each argument is connected or set.
        AddLog(AppName + "->" + FormatName + " : Start CreateDocument(ocomp is " + IIf(ocomp.Connected, "", "not") + " connected, oDoc is " + IIf(oDoc Is Nothing, "", "not") + " nothing, ADOcn is " + IIf(ADOcn Is Nothing, "", "not") + " nothing)", 4)
        ' Builds DocDetail from the file unless it is already cached.
        OpenFile()
        Dim avt As Boolean = False
        Dim Avertissement As String = ""
        SBOTools.SBOcomp = ocomp


        Dim oRST As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try


            With oDoc

                ' recherche client par son corename
                oRST.DoQuery("Select CardCode from OCRD where U_IXVINOR_B1E_EVLAREN_CN ='" & Objets.StrClean(DocDetail.CardCode, False) & "' and CardType <>'S' ")
                ' Exactly one non-supplier must carry the corename. Several matches and no match
                ' both abort the import with an ExceptionSBO.
                If oRST.EoF = False AndAlso oRST.RecordCount = 1 Then
                    .CardCode = oRST.Fields.Item(0).Value
                ElseIf oRST.EoF = False Then
                    Throw New ExceptionSBO("Le corename '" & DocDetail.CardCode & "' existe pour plusieurs partenaires dans SAP.")
                Else
                    Throw New ExceptionSBO("Le corename '" & DocDetail.CardCode & "' ne correspond a aucun partenaire dans SAP Business One")
                End If

                .CardName = DocDetail.CardName

                ' SQL Server style 103 reads the file date as day/month/year. Quotes are doubled
                ' so the date stays inside the literal.
                .DocDueDate = SBOTools.GetSelect("Select convert(datetime,'" & Replace(DocDetail.DocDueDate, "'", "''") & "',103)")


                .NumAtCard = DocDetail.Ref_Client
                'recherche code adresse de livraison dans SAP
                Dim ShipToSAP As String = SBOTools.GetSelect("Select Address from CRD1   where CardCode ='" & Objets.StrClean(.CardCode, False) & "'  and (Address like'%+" & Objets.StrClean(DocDetail.ShipToCode, False) & "%'  or '+" & Objets.StrClean(DocDetail.ShipToCode, False) & "' like '%'+Address+'%')  and AdresType='S'")
                If ShipToSAP <> "" Then
                    .ShipToCode = ShipToSAP
                Else
                    ' A missing ship-to address does not stop the import. It is collected as a
                    ' warning and the document keeps its default ship-to.
                    Avertissement = Avertissement & "Le code adresse de livraison '" & DocDetail.ShipToCode & "' n'existe pas dans SAP Business One." & vbCrLf
                    avt = True
                End If
                .Address2 = DocDetail.ShipAdresse


                ' Accepts a contact whose Name contains the file text, or whose first and last
                ' names both appear in the file text in either order.
                Dim strSQLContact As String = SBOTools.GetSelect("Select CntctCode from OCPR where CardCode ='" & Objets.StrClean(.CardCode, False) & "'and (Name like '%" & Objets.StrClean(DocDetail.Contact, False) & "%' or  '" & Objets.StrClean(DocDetail.Contact, False) & "' like '%'+firstName+'%'+LastName+'%' or  '" & Objets.StrClean(DocDetail.Contact, False) & "' like '%'+LastName+'%'+firstName+'%' ) ")
                If strSQLContact = "" Then
                    Avertissement = Avertissement & "Le contact '" & DocDetail.Contact & "' n'existe pas dans SAP Business One. " & vbCrLf
                    avt = True
                Else
                    ' CInt works here because a non-empty result is the numeric CntctCode.
                    .ContactPersonCode = CInt(strSQLContact)
                End If

                With .UserFields.Fields

                    .Item("U_DATE_RECEPTION").Value = SBOTools.GetSelect("Select convert(datetime,'" & Replace(DocDetail.DocDate, "'", "''") & "',103)")

                    .Item("U_COMINT").Value = DocDetail.Commentaire
                    ' Copies whatever DocDate oDoc already carries, since this method never sets
                    ' DocDate.
                    .Item("U_DTCREAT").Value = oDoc.DocDate
                    ' Uses the due date converted above, so it must stay after the DocDueDate
                    ' assignment.
                    .Item("U_DelDate").Value = oDoc.DocDueDate
                    .Item("U_NCDE_JALNOZA").Value = DocDetail.Ref_Client
                    .Item("U_ADRLIV").Value = DocDetail.ShipAdresse
                    .Item("U_NOMCLV").Value = DocDetail.CardName
                    .Item("U_CODECLI").Value = oDoc.CardCode
                    .Item("U_ShipName").Value = DocDetail.Contact
                    .Item("U_ContactShip_1").Value = DocDetail.Tel
                    .Item("U_ContactShip_3").Value = DocDetail.Email
                    If avt = True Then
                        ' Gathered warnings go into the memo field created by CheckInstall,
                        ' prefixed with "ATTENTION : ". A document with no warnings gets "OK".
                        .Item("U_IXVINOR_B1E_EVLAREN_AVT").Value = "ATTENTION : " & Avertissement.Trim
                    Else
                        .Item("U_IXVINOR_B1E_EVLAREN_AVT").Value = "OK"
                    End If

                End With


                With .Lines
                    For i As Integer = 0 To DocDetail.LinesCollection.Count - 1
                        Dim vLine As FileDetail.Lines = DocDetail.LinesCollection.Item(i)

                        ' The Lines collection already holds one empty line, so Add is called only
                        ' before the second and later lines.
                        If i <> 0 Then .Add()

                        ' Every file line becomes the same fixed service item, whatever ItemID the
                        ' file gives.
                        .ItemCode = "VE PREST"

                        ' The description is cut to its first 100 characters.
                        .ItemDescription = Left(vLine.ItemDetail, 100)

                        .Quantity = 1

                        ' Quantity is folded into the price to keep the line total. For example, 3
                        ' units at 12.5 become one line of quantity 1 priced 37.5.
                        .Price = vLine.UnitPrice * vLine.Quantity

                        .UserFields.Fields.Item("U_UNITE1").Value = "PCE"

                    Next
                End With
            End With

            ' A non-zero result from Add turns into an exception carrying the SAP error text. The
            ' Finally block still releases the recordset on both paths.
            If oDoc.Add = 0 Then
                Return en_ResultType.Done
            Else
                Throw New Exception("Erreur à la sauvegarde du devis : " & ocomp.GetLastErrorDescription)
            End If
        Finally
            modFileFormatTools.ReleaseComObject(oRST)
        End Try

    End Function


    Protected Overrides Sub OpenFile()
        ' A cached parse is reused until a setter clears it.
        If DocDetail IsNot Nothing Then Exit Sub
        Dim doc As New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
        doc.XmlResolver = Nothing
        Try
            doc.Load(Dir & "\" & FileName(0))
        Catch ex As Exception

            ''Problème d'encodage ??
            Dim txt As String = Objets.FileRead(Dir & "\" & FileName(0), True, True, Nothing, True)
            ' On a failed first load, the text is read again, passed through EscapeAmpersands,
            ' written to tmp.xml in the temp folder and reloaded. A second failure propagates.
            txt = modFileFormatTools.EscapeAmpersands(txt)
            Objets.FileWrite(IO.Path.Combine(IO.Path.GetTempPath(), "tmp.xml"), txt, False, False, Nothing)
            doc.Load(IO.Path.Combine(IO.Path.GetTempPath(), "tmp.xml"))

        End Try

        ' The dictionary must be emptied first because read uses Add, which throws on a key that
        ' is already present.
        FileContent.Clear()
        ' The root path starts as "/" plus the root name, e.g. "/Order", which all the lookup keys
        ' below assume.
        read(doc.DocumentElement, 0, "/" & doc.DocumentElement.Name)

        DocDetail = New FileDetail

        'HEADER=============================================================================================================
        DocDetail.CardCode = FileContent.Item("/Order/OrderHeader/OrderParty/BillToParty/core:NameAddress/core:Name1")
        DocDetail.CardName = FileContent.Item("/Order/OrderHeader/OrderParty/BillToParty/core:NameAddress/core:ExternalAddressID")
        DocDetail.Contact = FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ContactName")
        DocDetail.Ref_Client = FileContent.Item("/Order/OrderHeader/OrderNumber/BuyerOrderNumber")
        DocDetail.DocDueDate = FileContent.Item("/Order/OrderHeader/OrderDates/RequestedDeliverByDate")
        DocDetail.DocDate = FileContent.Item("/Order/OrderHeader/OrderIssueDate")


        DocDetail.ShipToCode = FileContent.Item("/Order/OrderHeader/OrderParty/ShipToParty/core:NameAddress/core:ExternalAddressID")
        DocDetail.ShipAdresse = FileContent.Item("/Order/OrderHeader/OrderParty/ShipToParty/core:NameAddress/core:Name1")
        Try
            DocDetail.ShipAdresse += vbCrLf + FileContent.Item("/Order/OrderHeader/OrderParty/ShipToParty/core:NameAddress/core:Name2")
        Catch ex As Exception
            ' A missing Name2 still adds a line break, so Street stays on the third line. Name1
            ' "A", no Name2 and Street "B" give "A", an empty line, then "B".
            DocDetail.ShipAdresse += vbCrLf
        End Try
        Try
            DocDetail.ShipAdresse += vbCrLf + FileContent.Item("/Order/OrderHeader/OrderParty/ShipToParty/core:NameAddress/core:Street")
        Catch ex As Exception
        End Try
        ' The count entry comes from read, and the loop visits each indexed ContactNumber entry.
        For i As Integer = 0 To FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber/core:ListOfContactNumbercount") - 1
            Dim typeTel As Object = FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber(" & i.ToString & ")/core:ContactNumber/core:ContactNumberTypeCoded")
            If typeTel = "EmailAddress" Then
                DocDetail.Email = FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber(" & i.ToString & ")/core:ContactNumber/core:ContactNumberValue")
            ElseIf typeTel = "MobileNumber" Then
                ' A non-empty mobile number always replaces Tel.
                If FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber(" & i.ToString & ")/core:ContactNumber/core:ContactNumberValue") <> "" Then
                    DocDetail.Tel = FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber(" & i.ToString & ")/core:ContactNumber/core:ContactNumberValue")
                End If
            ElseIf typeTel = "TelephoneNumber" AndAlso DocDetail.Tel = "" Then
                If FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber(" & i.ToString & ")/core:ContactNumber/core:ContactNumberValue") <> "" Then
                    DocDetail.Tel = FileContent.Item("/Order/OrderHeader/OrderParty/BuyerParty/core:PrimaryContact/core:ListOfContactNumber(" & i.ToString & ")/core:ContactNumber/core:ContactNumberValue")
                End If
            End If
        Next

        'Tableau des lignes ====================================================================================================
        For i As Integer = 0 To FileContent.Item("/Order/OrderDetail/ListOfItemDetail/ListOfItemDetailcount") - 1

            Dim ligne As New FileDetail.Lines
            ' Keeps the first non-empty line note. Each LineItemNote path must exist, or Item
            ' throws.
            If DocDetail.Commentaire = "" Then
                DocDetail.Commentaire = FileContent.Item("/Order/OrderDetail/ListOfItemDetail(" & i.ToString & ")/ItemDetail/LineItemNote")
            End If

            ligne.PosteNum = FileContent.Item("/Order/OrderDetail/ListOfItemDetail(" & i.ToString & ")/ItemDetail/BaseItemDetail/LineItemNum/core:BuyerLineItemNum")
            ligne.ItemID = FileContent.Item("/Order/OrderDetail/ListOfItemDetail(" & i.ToString & ")/ItemDetail/BaseItemDetail/LineItemNum/ItemIdentifiers/core:PartNumbers/core:SellerPartNumber/core:PartID")
            ligne.ItemDetail = FileContent.Item("/Order/OrderDetail/ListOfItemDetail(" & i.ToString & ")/ItemDetail/BaseItemDetail/LineItemNum/core:ItemDescription")
            ligne.Quantity = FileContent.Item("/Order/OrderDetail/ListOfItemDetail(" & i.ToString & ")/ItemDetail/BaseItemDetail/LineItemNum/TotalQuantity/core:QuantityValue")
            ' Only the first price of the ListOfPrice list is read.
            ligne.UnitPrice = FileContent.Item("/Order/OrderDetail/ListOfItemDetail(" & i.ToString & ")/ItemDetail/PricingDetail/core:ListOfPrice(0)/core:Price/core:UnitPrice/core:UnitPriceValue")

            DocDetail.LinesCollection.Add(i, ligne)

        Next

    End Sub

    ''' <summary>
    ''' Walks the XML recursively and stores each leaf's InnerText under its path. A leaf is an
    ''' element with no children or with a single text child.
    ''' </summary>
    Private Sub read(ByRef element As Xml.XmlNode, ByVal deepCount As Integer, ByVal xpath As String)
        Dim tabs As String = ""
        If deepCount > 0 Then tabs = New String(vbTab, deepCount)
        ' Any element whose name contains "ListOf" is recorded with its child count under
        ' path/name & "count". Each child is then visited under an indexed path, e.g.
        ' ".../ListOfItemDetail(0)/ItemDetail".
        If element.Name.Contains("ListOf") Then
            Dim cpt As Integer = 0

            FileContent.Add(xpath & "/" & element.Name & "count", element.ChildNodes.Count)
            For Each n As Xml.XmlNode In element.ChildNodes
                read(n, deepCount + 1, xpath & "(" & cpt.ToString & ")/" & n.Name)
                cpt += 1
            Next
        Else
            For Each n As Xml.XmlNode In element.ChildNodes
                If n.ChildNodes.Count = 0 OrElse (n.ChildNodes.Count = 1 AndAlso n.ChildNodes(0).NodeType = Xml.XmlNodeType.Text) Then
                    ' Two sibling leaves with the same name outside a ListOf element produce the
                    ' same key, and Add then throws ArgumentException.
                    FileContent.Add(xpath & "/" & n.Name, n.InnerText)

                Else
                    ' The child's name is appended before recursing, so the xpath argument always
                    ' ends with the current element's own name.
                    read(n, deepCount + 1, xpath & "/" & n.Name)
                End If
            Next
        End If

    End Sub

End Class
