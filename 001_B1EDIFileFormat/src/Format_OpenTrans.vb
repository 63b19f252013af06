' Reads and writes openTRANS XML for SAP Business One documents: an incoming ORDER file becomes a
' sales order, and a sales order or a delivery becomes an ORDERRESPONSE or DISPATCHNOTIFICATION
' file. On import, OpenFile loads the file into XmlDoc, GetDocType checks its root element,
' ReadData flattens the XML into path keys and fills FileContent, and CreateDocument maps
' FileContent onto a clsDocBaseEDI and saves it. On export, GenereDoc picks GenereORDRSP or
' GenereDESADV by document type, and each builds the XML from DI API recordsets and saves it under
' item 0 of this object. CheckInstall must have run first, so that the user table and fields read
' by these queries exist.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools

Public Class Format_OpenTrans
    Inherits clsFileFormatType

    ''' <summary>
    ''' The parsed input file. OpenFile sets it, and GetDocType and ReadData read it, so OpenFile
    ''' must have run before ReadData is called.
    ''' </summary>
    Dim XmlDoc As Xml.XmlDocument
    ''' <summary>
    ''' Flat view of the input order, keyed by names such as DocNum, BillToCity or Lines. ReadData
    ''' clears and refills it and CreateDocument reads it, so any key that ReadData did not add
    ''' makes the lookup in CreateDocument throw KeyNotFoundException.
    ''' </summary>
    Dim FileContent As Dictionary(Of String, Object) = New Dictionary(Of String, Object)


    Public Sub New()
        ' Import and export are both enabled. Files are not concatenated, and master data is not
        ' handled by this format.
        Me.FormatID = "OpenTrans"
        Me.FormatName = "OpenTrans"
        Me.isExportable = True
        Me.isImportable = True
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False
    End Sub
    Public Overrides ReadOnly Property withImportTaxes As Boolean

        Get
            ' Tax amounts are not read from these files.
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Creates the parameter table and the user fields used by import and export, runs the base EDI
    ''' install, and registers the remarks field name. Each object is created only when it is
    ''' absent, so running this again on an installed company changes nothing.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        Dim B1EDI As Format_BaseEDI

        ' The parameter table is created before its EAN_SOC field, because the field can only be
        ' added to an existing table.
        If Not SBOTools.UDTExists("IXVINOR_EDI_OT_PARAMS") Then
            Dim UDTV As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDTV.TableName = "IXVINOR_EDI_OT_PARAMS"
            UDTV.TableDescription = "Paramètres EDI OpenTrans"
            UDTV.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' On a failed Add, the metadata object is released and the company's last error text
            ' is thrown. None of the later steps run.
            If UDTV.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(UDTV)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(UDTV)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_OT_PARAMS", "EAN_SOC") Then
            Dim obj As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            obj.TableName = "IXVINOR_EDI_OT_PARAMS"
            obj.Name = "EAN_SOC"
            obj.Description = "Code EAN Societe"
            obj.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            obj.Size = 100
            If obj.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(obj)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(obj)
        End If

        ' Holds an alternative contact name. CreateDocument tries it when the file's contact text
        ' does not match the contact's own Name.
        If Not SBOTools.UDFExists("OCPR", "IXVINOR_OT_NAME") Then
            Dim obj As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            obj.TableName = "OCPR"
            obj.Name = "IXVINOR_OT_NAME"
            obj.Description = "Nom du contact (EDI)"
            obj.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            obj.Size = 100
            If obj.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(obj)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(obj)
        End If

        ' Stores the customer's own line number on each sales order line. CreateDocument writes
        ' it, and both exports send it back.
        If Not SBOTools.UDFExists("RDR1", "IXVINOR_EDI_LigNum") Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "RDR1"
            oUDF.Name = "IXVINOR_EDI_LigNum"
            oUDF.Description = "No Lig Cde Client"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Memo field for line remarks. It is filled from ORDER_ITEM REMARKS on import and written
        ' into the lines of both export messages.
        If Not SBOTools.UDFExists("RDR1", "IXVINOR_EDI_REMARKS") Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "RDR1"
            oUDF.Name = "IXVINOR_EDI_REMARKS"
            oUDF.Description = "B1-EDI : Remarques"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' The base install runs before the query on @IXVINOR_EDI_ZULDOC below.
        B1EDI = New Format_BaseEDI
        B1EDI.CheckInstall(oCompany)

        Dim objRecordSet As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Adds the remarks field name to @IXVINOR_EDI_ZULDOC only once. The query looks for it
        ' first and inserts it only when it is missing.
        objRecordSet.DoQuery("SELECT 1 FROM ""@IXVINOR_EDI_ZULDOC"" where ""Name"" = 'IXVINOR_EDI_REMARKS'")
        If objRecordSet.EoF Then
            ' The new Code is the largest numeric Code plus one, stored as text. Existing Codes 1,
            ' 2 and 7 give 8, and an empty table gives COALESCE 0 plus 1, which is 1.
            objRecordSet.DoQuery("Insert into ""@IXVINOR_EDI_ZULDOC"" (""Code"", ""Name"") Values (CAST(COALESCE((Select max(cast(""Code"" as integer)) from ""@IXVINOR_EDI_ZULDOC"" ), 0)+1 as nvarchar(30)) ,'IXVINOR_EDI_REMARKS')")
        End If
        modFileFormatTools.ReleaseComObject(objRecordSet)

    End Sub
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        Dim B1EDI As Format_BaseEDI
        B1EDI = New Format_BaseEDI
        ' Only the base EDI SQL install is run; this format adds nothing of its own at the SQL
        ' level.
        B1EDI.CheckSQLInstall(cn)
    End Sub
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean

        Get
            Return True
        End Get
    End Property
    Public Overrides Function DocCount() As Integer
        ' The format reports one document per file.
        Return 1
    End Function

    ''' <summary>
    ''' Makes a working copy of the current file, named item 0, in the same folder.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' Récupération des fichiers
        Dim FichierTempo As String = DirDest & "Tmp_" & Me.Item(0)
        ' File.Copy without overwrite throws when the target already exists, so any earlier
        ' temporary copy is deleted first.
        If System.IO.File.Exists(FichierTempo) Then
            System.IO.File.Delete(FichierTempo)
        End If
        System.IO.File.Copy(DirDest & Me.Item(0), FichierTempo)
    End Sub
    ''' <summary>
    ''' Loads the file at Dir and item 0 into XmlDoc. Every later read of the import goes through
    ''' this.
    ''' </summary>
    Protected Overloads Overrides Sub OpenFile()
        XmlDoc = New Xml.XmlDocument
        ' With no resolver set, DTDs and external entities referenced by the file are not fetched
        ' during Load.
        XmlDoc.XmlResolver = Nothing
        Try
            XmlDoc.Load(Me.Dir & "\" & Me.Item(0))
        Catch ex As Exception
            ' The first Load failed, so the file is read as plain text, every "&" that does not
            ' start a character or predefined entity reference is escaped, and the result is
            ' loaded from a copy in the temp folder. An error from this second Load is not
            ' caught here.
            Dim text As String = FileRead(Me.Dir & "\" & Me.Item(0), True, True, Nothing, True)
            text = modFileFormatTools.EscapeAmpersands(text)
            FileWrite(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp.xml"), text, False, False, Nothing)
            XmlDoc.Load(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp.xml"))
        End Try
    End Sub

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' The file is reloaded on every call, and the index argument is not used. Only an ORDER
        ' root is recognised and mapped to the sales order type CC; any other root gives an empty
        ' string.
        OpenFile()
        Select Case XmlDoc.DocumentElement.Name
            Case "ORDER"
                Return "CC"
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Entry point for export. It turns a B1 document into an openTRANS file and reports failure
    ''' through LastErrorString instead of throwing.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

        ' Only CC (a sales order, exported as ORDERRESPONSE) and LC (a delivery, exported as
        ' DISPATCHNOTIFICATION) are handled. For any other type the error text is set and File is
        ' cleared before returning.
        If DocType.TypeCourt <> "CC" And DocType.TypeCourt <> "LC" Then
            Me.LastErrorString = "L'export de documents n'est géré que pour les documents commandes clients et les BLs clients"
            Me.File.Clear()
            Exit Sub
        End If

        ' Any exception from the generators, including their own checks for missing rows or EAN
        ' codes, becomes LastErrorString and clears File. Callers see the failure through those
        ' members.
        Try

            Select Case DocType.TypeCourt

                Case "CC"          'Order_Responses(ORDRSP)
                    GenereORDRSP(oComp, DocEntry)

                Case "LC"            'Dispatch_Notification(DESADV)
                    GenereDESADV(oComp, DocEntry)

            End Select


        Catch ex As Exception
            Me.LastErrorString = ex.Message
            Me.File.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Imports one openTRANS ORDER as a sales order. It resolves the partner, addresses and contact
    ''' from EAN codes and names, builds the lines, and saves the document through clsDocBaseEDI.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, _
                ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtract As Boolean, _
                Optional ByRef ADOcn As ADODB.Connection = Nothing,
                Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType

        ' OpenFile runs here and again inside GetDocType, so the file is parsed twice before
        ' ReadData flattens XmlDoc.
        OpenFile()
        If GetDocType(0, ocomp) <> "CC" Then
            Throw New ExceptionSysteme("Ce type de fichier n'est actuellement pas géré.")
        End If
        ' ReadData runs only after the type check passes, and it builds FileContent from the
        ' XmlDoc loaded above.
        ReadData()

        Dim oDocB1EDI As New clsDocBaseEDI(ocomp)
        oDocB1EDI.DocTypeB1EDI = "CC"
        'En-tête : partenaire commercial
        oDocB1EDI.EANDocCardCode = Me.FileContent("FileCardCode")
        oDocB1EDI.DocCardClientName = Me.FileContent("FileCardName")
        oDocB1EDI.Commentaire = Me.FileContent("Commentaire")
        oDocB1EDI.DocClientNum = Me.FileContent("DocNum")

        'En-tête : Dates
        oDocB1EDI.DocClientDueDate = DateSerial(1900, 1, 1)
        oDocB1EDI.DocClientDate = Me.FileContent("DocDate")

        'An-tête : Commentaire / incoterms
        oDocB1EDI.TrnspName = Me.FileContent("Incoterm")

        'En-tête : adresse
        oDocB1EDI.EANCodeAddressB = Me.FileContent("BillToCode")
        oDocB1EDI.AddressB = Me.FileContent("BillToAdr1")
        oDocB1EDI.ZipCodeB = Me.FileContent("BillToZipCode")
        oDocB1EDI.CityB = Me.FileContent("BillToCity")
        oDocB1EDI.CountryB = Me.FileContent("BillToCountry")
        oDocB1EDI.EANCodeAddressS = Me.FileContent("ShipToCode")
        oDocB1EDI.AddressS = Me.FileContent("ShipToAdr1")
        oDocB1EDI.ZipCodeS = Me.FileContent("ShipToZipCode")
        oDocB1EDI.CityS = Me.FileContent("ShipToCity")
        oDocB1EDI.CountryS = Me.FileContent("ShipToCountry")

        'Recherche des codes adresses 
        Dim objRecordSet As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' One query finds the partner whose EAN matches the buyer PARTY_ID and, on that same
        ' partner, a ship-to and a bill-to address whose EANs match the DELIVERY and
        ' INVOICE_RECIPIENT parties. Each -- note ends at its vbCrLf, which is why every condition
        ' sits on its own line; without those breaks, the first note would swallow the conditions
        ' after it.
        objRecordSet.DoQuery("Select T0.""CardCode"", T1.""Address"" , T2.""Address"" from OCRD T0 " & vbCrLf &
                                "Inner Join CRD1 T1 on T0.""CardCode"" = T1.""CardCode"" and T1.""AdresType"" ='S'  " & vbCrLf &
                                "Inner Join CRD1 T2 on T0.""CardCode"" = T2.""CardCode"" and T2.""AdresType"" ='B'  " & vbCrLf &
                                "where T0.U_IXVINOR_EDI_EAN= '" & StrClean(oDocB1EDI.EANDocCardCode, False) & "' --CardCode " & vbCrLf &
                                "and T1.U_IXVINOR_EDI_EAN ='" & StrClean(oDocB1EDI.EANCodeAddressS, False) & "' --ShipTo " & vbCrLf &
                                "and T2.U_IXVINOR_EDI_EAN ='" & StrClean(oDocB1EDI.EANCodeAddressB, False) & "' --BillTo")

        ' Only the first matching row is used. With no match, the card code and the two address
        ' codes stay unset on oDocB1EDI.
        If Not objRecordSet.EoF Then
            oDocB1EDI.DocCardCode = objRecordSet.Fields.Item(0).Value
            oDocB1EDI.CodeAddressS = objRecordSet.Fields.Item(1).Value
            oDocB1EDI.CodeAddressB = objRecordSet.Fields.Item(2).Value
        End If

        'Client : Contact
        oDocB1EDI.CntctName = Me.FileContent("Contact")

        ' The contact is matched case-insensitively on the contact's Name first, then on the OT
        ' name field. On a match, the contact's Name replaces the file text; otherwise the file
        ' text is kept as it is.
        objRecordSet.DoQuery("SELECT ""Name"" From OCPR where ""CardCode"" = '" & StrClean(oDocB1EDI.DocCardCode, False) & "' and Upper(""Name"")=  Upper('" & StrClean(oDocB1EDI.CntctName, False) & "')")
        If objRecordSet.EoF Then
            objRecordSet.DoQuery("SELECT ""Name"" From OCPR where ""CardCode"" = '" & StrClean(oDocB1EDI.DocCardCode, False) & "' and  Upper(U_IXVINOR_OT_NAME) =  Upper('" & StrClean(oDocB1EDI.CntctName, False) & "')")
        End If
        If Not objRecordSet.EoF Then
            oDocB1EDI.CntctName = objRecordSet.Fields.Item(0).Value
        End If

        'En-tête : Zones utilisateur
        oDocB1EDI.DocTotalHT = 0
        ' Lines maps a 0-based position to a table holding one line's fields, as built by
        ' ReadData.
        Dim tmp As Hashtable = Me.FileContent("Lines")
        For Each key As Object In tmp.Keys
            Dim lineFields As Hashtable = tmp.Item(key)
            Dim Ligne As clsDocBaseEDI.clsDocBaseEDI_Lines = oDocB1EDI.AddLine
            ' SuppCatNum is the buyer's product id, already cut to its last 10 characters by
            ' ReadData.
            Ligne.ItemClientCode = lineFields("SuppCatNum")
            Ligne.LineNum = lineFields("LineNum")
            Ligne.Quantity = xVal(lineFields("Quantity"))
            Ligne.UnitPrice = xVal(lineFields("UnitPrice"))
            ' The price is turned into a unit price. PRICE_AMOUNT 120.5 for PRICE_QUANTITY 10
            ' gives 12.05, and with quantity 1000 the line total is 12050. A base of 0 is taken as
            ' 1 so that the division is defined.
            Ligne.PriceBase = xVal(lineFields("QuantityPerUnitPrice"))
            If Ligne.PriceBase = 0 Then Ligne.PriceBase = 1
            ligne.UnitPrice = ligne.UnitPrice / ligne.PriceBase
            Ligne.LineTotal = Ligne.UnitPrice * Ligne.Quantity
            Ligne.UserFields.Add("U_IXVINOR_EDI_REMARKS", lineFields("Remarques"))

            If Not lineFields("ShipDate") Is Nothing Then
                Dim ShipDate As String = lineFields("ShipDate").ToString
                ' Date text in yyyy-MM-dd form is rewritten with slashes to fit the exact pattern.
                ' Any other shape, such as text with a time part, makes ParseExact throw, and the
                ' whole import fails.
                ShipDate = ShipDate.Replace("-", "/")
                Ligne.ShipDate = Date.ParseExact(ShipDate, "yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
                'Commune à toutes les lignes
                If oDocB1EDI.DocClientDueDate.Year = 1900 Or oDocB1EDI.DocClientDueDate > Ligne.ShipDate Then
                    oDocB1EDI.DocClientDueDate = Ligne.ShipDate
                End If
            End If
            oDocB1EDI.DocTotalHT += Ligne.LineTotal
            Ligne.UserFields.Add("U_IXVINOR_EDI_LigNum", lineFields("LineNum"))

            'Quand récupéré tu divises le prix par le multiple
            'Donc pas de 
            Ligne.PriceBase = 1

        Next


        ' Errors from Save are not caught here and pass on to the caller.
        oDocB1EDI.Save(ocomp, False, True, True, True, True, False)

        Return en_ResultType.Done

    End Function


    ''' <summary>
    ''' Fills FileContent with a fixed three-line sample shaped like ReadData's output, with no file
    ''' needed. Under CreateDocument's arithmetic, the third line (300 per 1000 pieces, quantity
    ''' 2510) gives a unit price of 0.3 and a total of 753.
    ''' </summary>
    Private Sub ReadTestData()
        FileContent.Clear()

        FileContent.Add("CardName", "CardName")
        FileContent.Add("DocDate", Now)
        FileContent.Add("Incoterm", "Incoterm")
        FileContent.Add("FileCardCode", "FileCardCode")
        FileContent.Add("BillToCode", "BillToCode")
        FileContent.Add("ShipToCode", "ShipToCode")
        FileContent.Add("Contact", "Contact")

        Dim objHTCdeClientLines As Hashtable = New Hashtable
        Dim oHT As Hashtable

        'Ligne 1
        oHT = New Hashtable
        oHT.Add("SuppCatNum", "000123001")
        oHT.Add("LineNum", 1)
        oHT.Add("Quantity", 1000)
        oHT.Add("UnitPrice", 120.5)
        oHT.Add("QuantityPerUnitPrice", 10)
        objHTCdeClientLines.Add(objHTCdeClientLines.Count, oHT)


        'Ligne 2
        oHT = New Hashtable
        oHT.Add("SuppCatNum", "000123002")
        oHT.Add("LineNum", 2)
        oHT.Add("Quantity", 120)
        oHT.Add("UnitPrice", 12.5)
        oHT.Add("QuantityPerUnitPrice", 1)
        objHTCdeClientLines.Add(objHTCdeClientLines.Count, oHT)

        'Ligne 3
        oHT = New Hashtable
        oHT.Add("SuppCatNum", "000123005")
        oHT.Add("LineNum", 10)
        oHT.Add("Quantity", 2510)
        oHT.Add("UnitPrice", 300)
        oHT.Add("QuantityPerUnitPrice", 1000)
        objHTCdeClientLines.Add(objHTCdeClientLines.Count, oHT)

        FileContent.Add("Lines", objHTCdeClientLines)

    End Sub

    ''' <summary>
    ''' Walks XmlDoc once, recording the first text value found under each element path, then copies
    ''' the paths it needs into FileContent.
    ''' </summary>
    Private Sub ReadData()
        ' Maps a path to its first text value, for example
        ' //ORDER/ORDER_HEADER/ORDER_INFO/ORDER_ID.
        Dim myHashTable As New Hashtable
        ' Flux pour la lecture
        Dim SReader As New System.IO.StringReader(XmlDoc.InnerXml)
        Dim xmlElement = Xml.XmlReader.Create(SReader)

        ' Stack of open elements keyed by depth. Index 0 is the root, and the top entry is removed
        ' at each end tag.
        Dim myStack As New Dictionary(Of Integer, String)
        ' These counters run across the whole file, not per parent. The n-th PARTY or ORDER_ITEM
        ' met is named PARTY(n-1) or ORDER_ITEM(n-1) in the path.
        Dim elPARTY As Integer = 0
        Dim elORDER_ITEM As Integer = 0
        Dim lookup As String
        While xmlElement.Read()
            ' Display the results.
            Select Case xmlElement.NodeType
                Case Xml.XmlNodeType.Element
                    ' Empty elements such as <REMARKS/> are not pushed and produce no EndElement,
                    ' so the stack stays balanced. They contribute no value, and an empty PARTY or
                    ' ORDER_ITEM is not counted.
                    If Not xmlElement.IsEmptyElement Then
                        If xmlElement.Name = "PARTY" Then
                            myStack.Add(myStack.Count, xmlElement.Name & "(" & elPARTY.ToString & ")")
                            elPARTY += 1
                        ElseIf xmlElement.Name = "ORDER_ITEM" Then
                            myStack.Add(myStack.Count, xmlElement.Name & "(" & elORDER_ITEM.ToString & ")")
                            elORDER_ITEM += 1
                        Else
                            myStack.Add(myStack.Count, xmlElement.Name)
                        End If
                    End If

                Case Xml.XmlNodeType.Text
                    ' The key starts with / and each level adds /Name. ORDER, ORDER_HEADER,
                    ' ORDER_INFO, ORDER_ID therefore gives
                    ' //ORDER/ORDER_HEADER/ORDER_INFO/ORDER_ID, the form the lookups below use.
                    lookup = "/"
                    For i = 0 To myStack.Count - 1
                        lookup += ("/" & myStack(i))
                    Next
                    Console.WriteLine(lookup & "->" & xmlElement.Value)
                    ' Only the first text found under a path is kept. Later sibling elements
                    ' with the same name under one parent are ignored. Only Text nodes are
                    ' stored; CDATA sections produce a different node type and are skipped.
                    If Not myHashTable.ContainsKey(lookup) Then myHashTable.Add(lookup, xmlElement.Value)

                Case Xml.XmlNodeType.EndElement
                    lookup = "/"
                    For i = 0 To myStack.Count - 1
                        lookup += ("/" & myStack(i))
                    Next
                    ' Pops the innermost element, so the path of the next sibling starts from its
                    ' parent.
                    myStack.Remove(myStack.Count - 1)

            End Select
        End While

        ' A path missing from the file returns Nothing from the Hashtable, so that field is stored
        ' as Nothing rather than failing here.
        FileContent.Clear()

        FileContent.Add("DocNum", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/ORDER_ID"))
        FileContent.Add("DocDate", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/ORDER_DATE"))
        FileContent.Add("Incoterm", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/TRANSPORT/INCOTERM"))
        FileContent.Add("Commentaire", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/REMARKS"))

        ' Roles are compared in upper case, so buyer and BUYER both match. Roles other than these
        ' three are ignored, and if two parties share a role, the second Add throws
        ' ArgumentException.
        For i As Integer = 0 To elPARTY - 1
            Dim partyRole As String = myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/PARTY_ROLE")
            If Not partyRole Is Nothing AndAlso partyRole.ToUpper = "BUYER" Then
                'Acheteur
                FileContent.Add("FileCardName", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/NAME"))
                FileContent.Add("FileCardCode", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/PARTY_ID"))
                FileContent.Add("Contact", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/CONTACT_DETAILS/CONTACT_NAME"))
            End If
            If Not partyRole Is Nothing AndAlso partyRole.ToUpper = "INVOICE_RECIPIENT" Then
                'Adresse Facturation
                FileContent.Add("BillToCode", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/PARTY_ID"))
                FileContent.Add("BillToAdr1", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/STREET"))
                FileContent.Add("BillToZipCode", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/ZIP"))
                FileContent.Add("BillToCity", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/CITY"))
                FileContent.Add("BillToCountry", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/COUNTRY"))
            End If
            If Not partyRole Is Nothing AndAlso partyRole.ToUpper = "DELIVERY" Then
                'Adresse Livraison
                FileContent.Add("ShipToCode", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/PARTY_ID"))
                FileContent.Add("ShipToAdr1", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/STREET"))
                FileContent.Add("ShipToZipCode", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/ZIP"))
                FileContent.Add("ShipToCity", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/CITY"))
                FileContent.Add("ShipToCountry", myHashTable("//ORDER/ORDER_HEADER/ORDER_INFO/PARTIES/PARTY(" & i.ToString & ")/ADDRESS/COUNTRY"))

            End If
        Next


        Dim objHTCdeClientLines As Hashtable = New Hashtable
        Dim oHT As Hashtable

        For i As Integer = 0 To elORDER_ITEM - 1
            oHT = New Hashtable
            ' Only the last 10 characters of BUYER_PID are kept, so ABC0000012345 becomes
            ' 0000012345; a shorter id is kept whole.
            oHT.Add("SuppCatNum", Strings.Right(myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/PRODUCT_ID/BUYER_PID"), 10))
            oHT.Add("LineNum", myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/LINE_ITEM_ID"))
            oHT.Add("Quantity", myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/QUANTITY"))
            oHT.Add("UnitPrice", myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/PRODUCT_PRICE_FIX/PRICE_AMOUNT"))
            oHT.Add("QuantityPerUnitPrice", myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/PRODUCT_PRICE_FIX/PRICE_QUANTITY"))
            ' Values stay as text here. CreateDocument converts the quantity and prices and parses
            ' the ship date.
            oHT.Add("ShipDate", myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/DELIVERY_DATE/DELIVERY_START_DATE"))
            oHT.Add("Remarques", myHashTable("//ORDER/ORDER_ITEM_LIST/ORDER_ITEM(" & i.ToString & ")/REMARKS"))
            ' Keys run 0, 1, 2 in item order, matching the ORDER_ITEM(n) numbering used in the
            ' paths.
            objHTCdeClientLines.Add(objHTCdeClientLines.Count, oHT)
        Next

        FileContent.Add("Lines", objHTCdeClientLines)

    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
    End Function

    Public Overrides Function GetLinesCount() As Integer
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
    End Function

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
    End Function

    Public Overrides Function GetExtNum() As String
    End Function


    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub

    ''' <summary>
    ''' Builds an openTRANS ORDERRESPONSE from the sales order pDocEntry: a header, three parties,
    ''' and one item per RDR1 line. The result is saved under a new name stored as item 0.
    ''' </summary>
    Sub GenereORDRSP(ByRef pComp As SAPbobsCOM.Company, ByVal pDocEntry As String)
        'Recherche de la formule de CdeClt (Or Entry , Card , Etab)
        Dim xmlD As New Xml.XmlDocument
        ' The root is created without a namespace here. The namespace attribute is added once the
        ' content is complete.
        xmlD.InnerXml = "<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><ORDERRESPONSE version=""2.1""></ORDERRESPONSE>"
        Dim RootElement = xmlD.DocumentElement

        Dim elhead As Xml.XmlNode = xmlD.CreateElement("ORDERRESPONSE_HEADER")
        RootElement.AppendChild(elhead)

        Dim objBOM As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager(pComp)

        Try
            'Recherche du client
            Dim objRecordSet As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Needs the parameter row with Code '1' in @IXVINOR_EDI_OT_PARAMS. OADM, ADM1 and
            ' that row are joined without conditions, so each is expected to hold a single
            ' row.
            objRecordSet.DoQuery("SELECT ""OADM"".""CompnyName"" ,""T1"".""U_EAN_SOC"" , ""ADM1"".*  FROM OADM, ADM1, ""@IXVINOR_EDI_OT_PARAMS"" T1 where T1.""Code"" = '1'  ")
            If objRecordSet.EoF Then Throw New Exception("Impossible de lire les détails de la société")

            ' The generation date is the current local date in yyyyMMdd form.
            elhead.InnerXml = "<CONTROL_INFO><GENERATOR_INFO>Généré par B1-EDI : www.editeur.example</GENERATOR_INFO>" & _
                              "<GENERATION_DATE>" & Format(Now, "yyyyMMdd") & "</GENERATION_DATE></CONTROL_INFO>"

            'Récupérations de toutes les infos du document STB
            Dim objRsHEntete As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim objRsLines As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim objRsRDR12 As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim objRsOCRD As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim objRsCRD1 As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' pDocEntry is inserted as a bare number, so it must hold a numeric DocEntry. Each of
            ' these four reads throws when it finds no row, and GenereDoc turns that into
            ' LastErrorString.
            objRsHEntete.DoQuery("SELECT * from ORDR where ""DocEntry"" = " & pDocEntry)
            If objRsHEntete.EoF Then Throw New Exception("Impossible de lire le contenu de ORDR")

            ' Lines are read in LineNum order, which sets the order of the ORDERRESPONSE_ITEM
            ' elements.
            objRsLines.DoQuery("SELECT * from RDR1 where ""DocEntry"" = " & pDocEntry & " order by ""LineNum""")
            If objRsLines.EoF Then Throw New Exception("Impossible de lire le contenu de RDR1")

            ' RDR12 holds the order's address parts. Its B columns feed the buyer party and its S
            ' columns the delivery party.
            objRsRDR12.DoQuery("SELECT * from RDR12 where ""DocEntry"" = " & pDocEntry)
            If objRsRDR12.EoF Then Throw New Exception("Impossible de lire le contenu de RDR12")

            objRsOCRD.DoQuery("SELECT * from OCRD where ""CardCode"" = '" & StrClean(objRsHEntete.Fields.Item("CardCode").Value.ToString, False) & "'")
            If objRsOCRD.EoF Then Throw New Exception("Impossible de lire le contenu de OCRD")

            Dim elOrderho As Xml.XmlNode = xmlD.CreateElement("ORDERRESPONSE_INFO")
            elhead.AppendChild(elOrderho)


            ' ORDER_ID echoes the customer's reference NumAtCard, and SUPPLIER_ORDER_ID carries
            ' the DocNum. Both delivery start and end use DocDueDate.
            elOrderho.InnerXml = "<ORDER_ID>" & StrCleanXML((objRsHEntete.Fields.Item("NumAtCard").Value.ToString)) & "</ORDER_ID><ORDERRESPONSE_DATE>" & _
                            Format(Now, "yyyyMMdd") & "</ORDERRESPONSE_DATE><ORDER_DATE>" & _
                            Format(objRsHEntete.Fields.Item("DocDate").Value, "yyyyMMdd") & "</ORDER_DATE><SUPPLIER_ORDER_ID>" & _
                            objRsHEntete.Fields.Item("DocNum").Value.ToString & "</SUPPLIER_ORDER_ID><DELIVERY_DATE><DELIVERY_START_DATE>" & _
                            Format(objRsHEntete.Fields.Item("DocDueDate").Value, "yyyyMMdd") & "</DELIVERY_START_DATE><DELIVERY_END_DATE>" & _
                            Format(objRsHEntete.Fields.Item("DocDueDate").Value, "yyyyMMdd") & "</DELIVERY_END_DATE></DELIVERY_DATE><CURRENCY>" & _
                            objRsHEntete.Fields.Item("DocCur").Value.ToString & "</CURRENCY>"

            Dim elParties As Xml.XmlNode = xmlD.CreateElement("PARTIES")
            elOrderho.AppendChild(elParties)

            'Acheteur
            Dim elPartyB As Xml.XmlNode = xmlD.CreateElement("PARTY")
            elPartyB.InnerXml = ""
            If objRsOCRD.Fields.Item("U_IXVINOR_EDI_EAN").Value <> "" Then
                elPartyB.InnerXml += "<PARTY_ID>" & objRsOCRD.Fields.Item("U_IXVINOR_EDI_EAN").Value & "</PARTY_ID>"
            Else
                Throw New Exception("Le partenaire '" & objRsOCRD.Fields.Item("CardCode").Value & "' ne dispose pas de code EAN valide.")
            End If
            elPartyB.InnerXml += "<PARTY_ROLE>buyer</PARTY_ROLE>"
            elPartyB.InnerXml += "<ADDRESS><NAME>" & StrCleanXML(objRsHEntete.Fields.Item("CardName").Value.ToString) & _
                               "</NAME><STREET>" & StrCleanXML(objRsRDR12.Fields.Item("StreetB").Value.ToString) & _
                               "</STREET><ZIP>" & StrCleanXML(objRsRDR12.Fields.Item("ZipCodeB").Value.ToString) & _
                               "</ZIP><CITY>" & StrCleanXML(objRsRDR12.Fields.Item("CityB").Value.ToString) & _
                               "</CITY><COUNTRY>" & objRsRDR12.Fields.Item("CountryB").Value.ToString & "</COUNTRY></ADDRESS>"
            'Vendeur = nous
            Dim elPartyS As Xml.XmlNode = xmlD.CreateElement("PARTY")
            elPartyS.InnerXml += "<PARTY_ID>" & objRecordSet.Fields.Item("U_EAN_SOC").Value & "</PARTY_ID>"
            elPartyS.InnerXml += "<PARTY_ROLE>supplier</PARTY_ROLE>"
            elPartyS.InnerXml += "<ADDRESS><NAME>" & StrCleanXML(objRecordSet.Fields.Item("CompnyName").Value.ToString) & _
                               "</NAME><STREET>" & StrCleanXML(objRecordSet.Fields.Item("Street").Value.ToString) & _
                               "</STREET><ZIP>" & StrCleanXML(objRecordSet.Fields.Item("ZipCode").Value.ToString) & _
                               "</ZIP><CITY>" & StrCleanXML(objRecordSet.Fields.Item("City").Value.ToString) & _
                               "</CITY><COUNTRY>" & objRecordSet.Fields.Item("Country").Value.ToString & "</COUNTRY></ADDRESS>"

            'Livraison
            Dim elPartyD As Xml.XmlNode = xmlD.CreateElement("PARTY")
            ' The delivery party is the partner's ship-to address whose code equals the order's
            ' ShipToCode. That address must exist and carry an EAN.
            objRsCRD1.DoQuery("SELECT * FROM CRD1 WHERE  ""AdresType"" = 'S' and ""CardCode"" = '" & StrClean(objRsOCRD.Fields.Item("CardCode").Value.ToString, False) & "' and ""Address""='" & StrClean(objRsHEntete.Fields.Item("ShipToCode").Value.ToString, False) & "'")

            elPartyD.InnerXml = ""
            If Not objRsCRD1.EoF AndAlso objRsCRD1.Fields.Item("U_IXVINOR_EDI_EAN").Value <> "" Then
                elPartyD.InnerXml += "<PARTY_ID>" & objRsCRD1.Fields.Item("U_IXVINOR_EDI_EAN").Value & "</PARTY_ID>"
            Else
                Throw New Exception("L'adresse '" & objRsCRD1.Fields.Item("Address").Value.ToString & "' du partenaire '" & objRsOCRD.Fields.Item("CardCode").Value & "' ne dispose pas de code EAN valide")
            End If
            elPartyD.InnerXml += "<PARTY_ROLE>delivery</PARTY_ROLE>"
            elPartyD.InnerXml += "<ADDRESS><NAME>" & StrCleanXML(objRsCRD1.Fields.Item("Address").Value.ToString) & _
                               "</NAME><STREET>" & StrCleanXML(objRsRDR12.Fields.Item("StreetS").Value.ToString) & _
                               "</STREET><ZIP>" & StrCleanXML(objRsRDR12.Fields.Item("ZipCodeS").Value.ToString) & _
                               "</ZIP><CITY>" & StrCleanXML(objRsRDR12.Fields.Item("CityS").Value.ToString) & _
                               "</CITY><COUNTRY>" & objRsRDR12.Fields.Item("CountryS").Value.ToString & "</COUNTRY></ADDRESS>"

            ' The parties sit under PARTIES in the order buyer, supplier, delivery.
            elParties.AppendChild(elPartyB)
            elParties.AppendChild(elPartyS)
            elParties.AppendChild(elPartyD)

            ' Appending through InnerXml re-parses the whole ORDERRESPONSE_INFO content and
            ' replaces its child nodes. The parties must therefore be attached before this line,
            ' and the elParties node held above is no longer in the document afterwards.
            elOrderho.InnerXml += "<REMARKS>" & StrCleanXML(objRsHEntete.Fields.Item("Comments").Value.ToString) & "</REMARKS>"

            Dim elOrderLines As Xml.XmlNode = xmlD.CreateElement("ORDERRESPONSE_ITEM_LIST")
            ' The item list is appended to the root after the header, so the header comes before
            ' the lines in the output.
            RootElement.AppendChild(elOrderLines)

            'Génération des lignes
            While Not objRsLines.EoF

                Dim elOrderL As Xml.XmlNode = xmlD.CreateElement("ORDERRESPONSE_ITEM")

                ' LINE_ITEM_ID is the LineNum, which starts at 0. The customer's own line number
                ' goes in ITEM_UDX instead.
                elOrderL.InnerXml = "<LINE_ITEM_ID>" & objRsLines.Fields.Item("LineNum").Value.ToString & "</LINE_ITEM_ID>"
                ' BUYER_PID is written only when the line has a customer catalogue number.
                elOrderL.InnerXml += "<PRODUCT_ID><SUPPLIER_PID>" & objRsLines.Fields.Item("ItemCode").Value.ToString & "</SUPPLIER_PID>" & _
                    IIf(objRsLines.Fields.Item("SubCatNum").Value.ToString <> "", "<BUYER_PID>" & StrCleanXML(objRsLines.Fields.Item("SubCatNum").Value.ToString) & "</BUYER_PID>", "") & "<DESCRIPTION_SHORT>" & StrCleanXML(objRsLines.Fields.Item("Dscription").Value.ToString) & "</DESCRIPTION_SHORT></PRODUCT_ID>"

                ' The price is stated per 100 pieces, so a Price of 1.2345 is sent as 123.45 with
                ' PRICE_QUANTITY 100. ORDER_UNIT is always PCE.
                elOrderL.InnerXml += "<QUANTITY>" & objRsLines.Fields.Item("Quantity").Value.ToString & "</QUANTITY><ORDER_UNIT>PCE</ORDER_UNIT>" & _
                    "<PRODUCT_PRICE_FIX><PRICE_AMOUNT>" & ValClean(objRsLines.Fields.Item("Price").Value * 100, False, True) & "</PRICE_AMOUNT><PRICE_QUANTITY>100</PRICE_QUANTITY></PRODUCT_PRICE_FIX>" & _
                    "<PRICE_LINE_AMOUNT>" & ValClean(objRsLines.Fields.Item("LineTotal").Value, False, True) & "</PRICE_LINE_AMOUNT>"


                elOrderL.InnerXml += "<DELIVERY_DATE><DELIVERY_START_DATE>" & Format(objRsLines.Fields.Item("ShipDate").Value, "yyyyMMdd") & "</DELIVERY_START_DATE>" & _
                    "<DELIVERY_END_DATE>" & Format(objRsLines.Fields.Item("ShipDate").Value, "yyyyMMdd") & "</DELIVERY_END_DATE></DELIVERY_DATE>" & _
                    "<REMARKS type=""general"">" & StrCleanXML(objRsLines.Fields.Item("U_IXVINOR_EDI_REMARKS").Value.ToString) & "</REMARKS>"


                'IXVINOR_EDI_LigNum LineUserField
                If objRsLines.Fields.Item("U_IXVINOR_EDI_LigNum").Value.ToString <> "" Then
                    elOrderL.InnerXml += "<ITEM_UDX><UDX.CUSTOMER_LINE_ID>" & StrCleanXML(objRsLines.Fields.Item("U_IXVINOR_EDI_LigNum").Value.ToString) & "</UDX.CUSTOMER_LINE_ID></ITEM_UDX>"
                End If

                elOrderLines.AppendChild(elOrderL)
                objRsLines.MoveNext()
            End While
        Finally
            ' The business object manager is disposed whether generation succeeds or throws.
            If objBOM IsNot Nothing Then objBOM.Dispose()
        End Try

        ' The root content is saved, the xmlns attribute is set, and the content is assigned
        ' again. This way the children are parsed afresh with the openTRANS default namespace
        ' declared on the root.
        Dim rootContent As String = xmlD.DocumentElement.InnerXml
        xmlD.DocumentElement.SetAttribute("xmlns", "http://www.opentrans.org/XMLSchema/2.1")
        xmlD.DocumentElement.InnerXml = rootContent

        ' The name holds the DocEntry and a timestamp to the second, for example ORDERSP_152_
        ' followed by 14 digits and .xml. Save writes the file in the ISO-8859-1 encoding declared
        ' at the top.
        Me(0) = "ORDERSP_" & pDocEntry & "_" & Format(Now, "yyyyMMddHHmmss") & ".xml"
        xmlD.Save(Me.DirectoryName() & "\" & Me(0))


    End Sub

    ''' <summary>
    ''' Builds an openTRANS DISPATCHNOTIFICATION from the delivery pDocEntry. Each line links back
    ''' to the customer order it came from, and a summary gives the line count.
    ''' </summary>
    Sub GenereDESADV(ByRef pComp As SAPbobsCOM.Company, ByVal pDocEntry As String)

        Dim xmlD As New Xml.XmlDocument
        ' Unlike the order response, this root carries the openTRANS namespace from the start.
        xmlD.InnerXml = "<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><DISPATCHNOTIFICATION type=""standard"" version=""2.1"" xmlns=""http://www.opentrans.org/XMLSchema/2.1""></DISPATCHNOTIFICATION>"
        Dim RootElement = xmlD.DocumentElement

        Dim elhead As Xml.XmlNode = xmlD.CreateElement("DISPATCHNOTIFICATION_HEADER")
        RootElement.AppendChild(elhead)

        Dim objBOM As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager(pComp)

        Try

            'Recherche du client
            Dim EAN_SOC As String, SocName As String, SocStreet As String, SocZipCode As String, SocCity As String, SocCountry As String

            Dim objRecordSet As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objRecordSet.DoQuery("SELECT ""OADM"".""CompnyName"" ,""T1"".""U_EAN_SOC"" , ""ADM1"".*  FROM OADM, ADM1, ""@IXVINOR_EDI_OT_PARAMS"" T1 where T1.""Code"" = '1'  ")
            If objRecordSet.EoF Then Throw New Exception("Impossible de lire les détails de la société")

            EAN_SOC = objRecordSet.Fields.Item("U_EAN_SOC").Value.ToString
            SocName = objRecordSet.Fields.Item("CompnyName").Value.ToString
            SocStreet = objRecordSet.Fields.Item("Street").Value.ToString
            SocZipCode = objRecordSet.Fields.Item("ZipCode").Value.ToString
            SocCity = objRecordSet.Fields.Item("City").Value.ToString
            SocCountry = objRecordSet.Fields.Item("Country").Value.ToString

            elhead.InnerXml = "<CONTROL_INFO><GENERATOR_INFO>Généré par B1-EDI : www.editeur.example</GENERATOR_INFO>" & _
                              "<GENERATION_DATE>" & Format(Now, "yyyyMMdd") & "</GENERATION_DATE></CONTROL_INFO>"

            'Lecture du BL
            Dim objRsODLN As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objRsODLN.DoQuery("SELECT * from ODLN where ""DocEntry"" = " & pDocEntry)
            If objRsODLN.EoF Then Throw New Exception("Impossible de lire le contenu de ODLN")

            Dim DNCardCode As String = objRsODLN.Fields.Item("CardCode").Value.ToString
            Dim DNNumAtCard As String = objRsODLN.Fields.Item("NumAtCard").Value.ToString
            ' The language is the OLNG short name for the delivery's LangCode, inserted into the
            ' query as a number.
            Dim DNLanguage As String = SBOTools.GetSelect("SELECT ""ShortName"" FROM OLNG WHERE ""Code"" = " & objRsODLN.Fields.Item("LangCode").Value.ToString)
            Dim DNDeliveryDate As String = Format(objRsODLN.Fields.Item("DocDueDate").Value, "yyyyMMdd")
            Dim DNCardName As String = objRsODLN.Fields.Item("CardName").Value.ToString
            Dim DNAddressCode As String = objRsODLN.Fields.Item("ShipToCode").Value.ToString
            Dim DNRemarques As String = objRsODLN.Fields.Item("Comments").Value.ToString
            Dim DNDocNum As String = objRsODLN.Fields.Item("DocNum").Value.ToString

            'DLN12
            Dim objRsRDR12 As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim DNAddrStreetB As String, DNAddrZipCodeB As String, DNAddrCityB As String, DNAddrCountryB As String
            Dim DNAddrStreetS As String, DNAddrZipCodeS As String, DNAddrCityS As String, DNAddrCountryS As String

            ' DLN12 holds the delivery's address parts. Its B columns feed the buyer party and its
            ' S columns the delivery party.
            objRsRDR12.DoQuery("SELECT * from DLN12 where ""DocEntry"" = " & pDocEntry)
            If objRsRDR12.EoF Then Throw New Exception("Impossible de lire le contenu de DLN12")

            DNAddrStreetB = objRsRDR12.Fields.Item("StreetB").Value.ToString
            DNAddrZipCodeB = objRsRDR12.Fields.Item("ZipCodeB").Value.ToString
            DNAddrCityB = objRsRDR12.Fields.Item("CityB").Value.ToString
            DNAddrCountryB = objRsRDR12.Fields.Item("CountryB").Value.ToString
            DNAddrStreetS = objRsRDR12.Fields.Item("StreetS").Value.ToString
            DNAddrZipCodeS = objRsRDR12.Fields.Item("ZipCodeS").Value.ToString
            DNAddrCityS = objRsRDR12.Fields.Item("CityS").Value.ToString
            DNAddrCountryS = objRsRDR12.Fields.Item("CountryS").Value.ToString


            'Recherche du client
            Dim DNCliEAN As String, DNCliCode As String
            Dim objRsOCRD As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objRsOCRD.DoQuery("SELECT * from OCRD where ""CardCode"" = '" & StrClean(DNCardCode, False) & "'")
            If objRsOCRD.EoF Then Throw New Exception("Impossible de lire le contenu de OCRD")

            DNCliEAN = objRsOCRD.Fields.Item("U_IXVINOR_EDI_EAN").Value.ToString
            DNCliCode = objRsOCRD.Fields.Item("CardCode").Value.ToString


            'Recherche de l'adresse de livraison
            Dim DNCRD1EAN As String, DNCRD1Address As String
            Dim objRsCRD1B As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' A ship-to address must exist for the partner under the delivery's ShipToCode and
            ' carry an EAN; otherwise the export stops with an error.
            objRsCRD1B.DoQuery("SELECT * FROM CRD1 WHERE ""AdresType"" = 'S' and ""CardCode"" = '" & StrClean(DNCliCode, False) & "' and ""Address""='" & StrClean(DNAddressCode, False) & "'")
            If objRsCRD1B.EoF OrElse objRsCRD1B.Fields.Item("U_IXVINOR_EDI_EAN").Value = "" Then Throw New Exception("L'adresse '" & DNAddressCode & "' du partenaire '" & DNCliCode & "' ne dispose pas de code EAN valide")
            DNCRD1EAN = objRsCRD1B.Fields.Item("U_IXVINOR_EDI_EAN").Value.ToString
            DNCRD1Address = objRsCRD1B.Fields.Item("Address").Value.ToString


            'Lecture des lignes du doc
            Dim objRsDLN1 As SAPbobsCOM.Recordset = objBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Each delivery line is joined to the sales order line it was copied from (by
            ' BaseEntry, BaseLine and BaseType) and to that order. This supplies the customer's
            ' order reference and the order date. Lines without such a base get no values from the
            ' LEFT JOINs.
            objRsDLN1.DoQuery("SELECT a.*, c.""NumAtCard"" AS ""ORDRNumAtCard"", b.""LineNum"" AS ""RDR1LineNum"", c.""DocDate"" AS ""ORDRDocDate"" FROM DLN1 a " & _
                            "LEFT JOIN RDR1 b ON b.""DocEntry"" = a.""BaseEntry"" AND b.""LineNum"" = a.""BaseLine"" AND b.""ObjType"" = a.""BaseType"" " & _
                            "LEFT JOIN ORDR c ON c.""DocEntry"" = b.""DocEntry"" " & _
                            "WHERE a.""DocEntry"" = " & pDocEntry & " ORDER BY a.""LineNum""")


            'Lecture des numéros de commandes (peuvent être multiples)
            Dim DNOrderNumAtCard As String
            ' Order references are joined with ; in line order, keeping repeats, so X, X, Y gives
            ' X;X;Y. A line without a reference adds nothing while the string is still empty but a
            ' bare separator after that, so X, none, Y gives X;;Y.
            DNOrderNumAtCard = ""
            While Not objRsDLN1.EoF
                If DNOrderNumAtCard <> "" Then DNOrderNumAtCard += ";"
                Dim ORDRNumAtCard As String = objRsDLN1.Fields.Item("ORDRNumAtCard").Value.ToString
                If ORDRNumAtCard <> "" Then
                    DNOrderNumAtCard += ORDRNumAtCard
                End If
                objRsDLN1.MoveNext()
            End While
            ' MoveFirst rewinds the recordset so the line loop below can read it again.
            objRsDLN1.MoveFirst()

            'Entête du doc
            Dim elBLho As Xml.XmlNode = xmlD.CreateElement("DISPATCHNOTIFICATION_INFO")
            elhead.AppendChild(elBLho)
            ' DISPATCHNOTIFICATION_ID is the DocNum, and both delivery dates are the delivery's
            ' DocDueDate.
            elBLho.InnerXml = "<DISPATCHNOTIFICATION_ID>" & StrCleanXML(DNDocNum) & _
                              "</DISPATCHNOTIFICATION_ID><DISPATCHNOTIFICATION_DATE>" & Format(Now, "yyyyMMdd") & _
                              "</DISPATCHNOTIFICATION_DATE><LANGUAGE>" & DNLanguage & _
                              "</LANGUAGE><DELIVERY_DATE><DELIVERY_START_DATE>" & DNDeliveryDate & _
                              "</DELIVERY_START_DATE><DELIVERY_END_DATE>" & DNDeliveryDate & _
                              "</DELIVERY_END_DATE></DELIVERY_DATE>"

            'Parties
            Dim elParties As Xml.XmlNode = xmlD.CreateElement("PARTIES")
            elBLho.AppendChild(elParties)

            Dim elPartyB As Xml.XmlNode = xmlD.CreateElement("PARTY")
            elPartyB.InnerXml = ""
            If DNCliEAN <> "" Then
                elPartyB.InnerXml += "<PARTY_ID>" & DNCliEAN & "</PARTY_ID>"
            Else
                Throw New Exception("Le partenaire '" & DNCliCode & "' ne dispose pas de code EAN valide.")
            End If
            elPartyB.InnerXml += "<PARTY_ROLE>buyer</PARTY_ROLE>"
            elPartyB.InnerXml += "<ADDRESS><NAME>" & StrCleanXML(DNCardName) & _
                                "</NAME><NAME2></NAME2><STREET>" & StrCleanXML(DNAddrStreetB) & _
                                "</STREET><ZIP>" & StrCleanXML(DNAddrZipCodeB) & _
                                "</ZIP><CITY>" & StrCleanXML(DNAddrCityB) & _
                                "</CITY><COUNTRY>" & DNAddrCountryB & _
                                "</COUNTRY></ADDRESS>"

            ' In this message the supplier party comes first, then the buyer, then the delivery
            ' party, which has no PARTY_ID.
            Dim elPartyI As Xml.XmlNode = xmlD.CreateElement("PARTY")
            elPartyI.InnerXml += "<PARTY_ID>" & EAN_SOC & "</PARTY_ID>"
            elPartyI.InnerXml += "<PARTY_ROLE>supplier</PARTY_ROLE>"
            elPartyI.InnerXml += "<ADDRESS><NAME>" & StrCleanXML(SocName) & _
                                "</NAME><NAME2></NAME2><STREET>" & StrCleanXML(SocStreet) & _
                                "</STREET><ZIP>" & StrCleanXML(SocZipCode) & _
                                "</ZIP><CITY>" & StrCleanXML(SocCity) & _
                                "</CITY><COUNTRY>" & SocCountry & _
                                "</COUNTRY></ADDRESS>"

            Dim elPartyD As Xml.XmlNode = xmlD.CreateElement("PARTY")
            elPartyD.InnerXml = ""
            elPartyD.InnerXml += "<PARTY_ROLE>delivery</PARTY_ROLE>"
            elPartyD.InnerXml += "<ADDRESS><NAME>" & StrCleanXML(DNCRD1Address) & _
                                "</NAME><NAME2></NAME2><STREET>" & StrCleanXML(DNAddrStreetS) & _
                                "</STREET><ZIP>" & StrCleanXML(DNAddrZipCodeS) & _
                                "</ZIP><CITY>" & StrCleanXML(DNAddrCityS) & _
                                "</CITY><COUNTRY>" & DNAddrCountryS & _
                                "</COUNTRY></ADDRESS>"

            elParties.AppendChild(elPartyI)
            elParties.AppendChild(elPartyB)
            elParties.AppendChild(elPartyD)

            ' This is the same InnerXml re-parse as in the order response. The parties must
            ' already be attached, and elParties is detached afterwards.
            elBLho.InnerXml += "<REMARKS>" & StrCleanXML(DNRemarques) & "</REMARKS>"
            ' The joined customer order references go into the header UDX.
            elBLho.InnerXml += "<HEADER_UDX><UDX.BESTELLNUMMER>" & StrCleanXML(DNOrderNumAtCard) & _
                               "</UDX.BESTELLNUMMER></HEADER_UDX>"

            'Lignes
            Dim elBL As Xml.XmlNode = xmlD.CreateElement("DISPATCHNOTIFICATION_ITEM_LIST")
            RootElement.AppendChild(elBL)

            ' Counts the lines written, reported as TOTAL_ITEM_NUM; a delivery with 4 lines gives
            ' 4.
            Dim BLLineCount As Integer = 0

            'Génération des lignes
            While Not objRsDLN1.EoF
                BLLineCount += 1

                With objRsDLN1.Fields
                    Dim DNLigNum As String = .Item("LineNum").Value.ToString
                    Dim DNItemCode As String = .Item("ItemCode").Value.ToString
                    Dim DNSubCat As String = .Item("SubCatNum").Value.ToString
                    Dim DNDescription As String = .Item("Dscription").Value.ToString
                    Dim DNQuantity As String = .Item("Quantity").Value.ToString
                    Dim DNLineOrderNumAtCard As String = .Item("ORDRNumAtCard").Value.ToString
                    Dim DNRDR1LineNum As String = .Item("RDR1LineNum").Value.ToString
                    Dim DNOrderDate As String = ""
                    If DNLineOrderNumAtCard <> "" Then
                        ' The order date is formatted only when a customer order reference exists;
                        ' otherwise ORDER_DATE stays empty.
                        DNOrderDate = Format(.Item("ORDRDocDate").Value, "yyyyMMdd")
                    End If
                    Dim DNLineRemarques As String = .Item("U_IXVINOR_EDI_REMARKS").Value.ToString
                    ' This value stays empty, so UDX.HERKUNFTSKNZ is written with no content.
                    Dim DNHerkunftsKnz As String = ""
                    Dim DNHerkunftsLand As String = .Item("CountryOrg").Value.ToString
                    ' One database call per line returns OPT1_fnGetIsCommCode for the item. When
                    ' IsB1HVersion is true, FROM DUMMY is appended so that the scalar call forms a
                    ' complete SELECT.
                    Dim DNHerkunftsNummer As String = SBOTools.GetSelect("SELECT ""OPT1_fnGetIsCommCode""('" & StrClean(DNItemCode, False) & "')" & IIf(IsB1HVersion, " FROM DUMMY", ""))
                    Dim DNUserLigNum As String = .Item("U_IXVINOR_EDI_LigNum").Value.ToString

                    Dim elBLli As Xml.XmlNode = xmlD.CreateElement("DISPATCHNOTIFICATION_ITEM")
                    ' LINE_ITEM_ID here is the delivery's own LineNum.
                    elBLli.InnerXml = "<LINE_ITEM_ID>" & DNLigNum & "</LINE_ITEM_ID>"
                    elBLli.InnerXml += "<PRODUCT_ID><SUPPLIER_PID>" & DNItemCode & "</SUPPLIER_PID>" & _
                                        IIf(DNSubCat <> "", "<BUYER_PID>" & StrCleanXML(DNSubCat) & "</BUYER_PID>", "") & _
                                        "<INTERNATIONAL_PID></INTERNATIONAL_PID><DESCRIPTION_SHORT>" & _
                                        StrCleanXML(DNDescription) & "</DESCRIPTION_SHORT><DESCRIPTION_LONG></DESCRIPTION_LONG></PRODUCT_ID>"
                    elBLli.InnerXml += "<QUANTITY>" & DNQuantity & "</QUANTITY><ORDER_UNIT>PCE</ORDER_UNIT>"
                    ' The reference is written only when the line's base order has a customer
                    ' reference.
                    If DNLineOrderNumAtCard <> "" Then
                        ' Only lines coming from a sales order get an ORDER_REFERENCE. It
                        ' carries the customer's own line number, which was stored in
                        ' U_IXVINOR_EDI_LigNum at import.
                        elBLli.InnerXml += "<ORDER_REFERENCE><ORDER_ID>" & StrCleanXML(DNLineOrderNumAtCard) & "</ORDER_ID><LINE_ITEM_ID>" & StrCleanXML(DNUserLigNum) & "</LINE_ITEM_ID><ORDER_DATE>" & DNOrderDate & "</ORDER_DATE></ORDER_REFERENCE>"
                    End If
                    elBLli.InnerXml += "<REMARKS>" & StrCleanXML(DNLineRemarques) & "</REMARKS>"
                    elBLli.InnerXml += "<ITEM_UDX><UDX.HERKUNFTSKNZ>" & _
                                        DNHerkunftsKnz & "</UDX.HERKUNFTSKNZ><UDX.HERKUNFTSLAND>" & _
                                        DNHerkunftsLand & "</UDX.HERKUNFTSLAND><UDX.HERKUNFTSNUMMER>" & _
                                        DNHerkunftsNummer & "</UDX.HERKUNFTSNUMMER></ITEM_UDX>"

                    elBL.AppendChild(elBLli)
                End With
                objRsDLN1.MoveNext()
            End While

            ' Adding the summary through the root's InnerXml re-parses the whole body, so every
            ' item must be appended before this. The elBL node and the other node variables are
            ' detached afterwards.
            xmlD.DocumentElement.InnerXml += "<DISPATCHNOTIFICATION_SUMMARY><TOTAL_ITEM_NUM>" & BLLineCount.ToString & _
                                             "</TOTAL_ITEM_NUM></DISPATCHNOTIFICATION_SUMMARY>"

        Finally
            If objBOM IsNot Nothing Then objBOM.Dispose()
        End Try

        ' The namespace set when the root was created is set again, with the same value, before
        ' saving.
        xmlD.DocumentElement.SetAttribute("xmlns", "http://www.opentrans.org/XMLSchema/2.1")

        ' The name is built like the order response's: DESADV_, the DocEntry and a timestamp to
        ' the second. It is saved under DirectoryName in the declared ISO-8859-1 encoding.
        Me(0) = "DESADV_" & pDocEntry & "_" & Format(Now, "yyyyMMddHHmmss") & ".xml"
        xmlD.Save(Me.DirectoryName() & "\" & Me(0))

    End Sub
End Class
