' Exports one sales invoice or customer credit note from SAP Business One, read through the DI
' API, as an XML file, and sets up the user table and fields that the export reads. CheckInstall
' has to run first, because GenereDoc and PartieParty query the parameter table and a bill-to
' address field that it creates, and they stop with an exception when a required value is blank.
' GenereDoc loads the document and writes the Head block. It then calls PartieParty five times to
' add the seller, company, buyer, payer and delivery parties, adds the delivery terms, one Line
' per document row and the tax and total summaries, and saves the file. Errors raised anywhere
' during generation are caught at the end of GenereDoc and reported through LastErrorString
' instead of being rethrown. The import and master data members only throw, matching the
' export-only flags set by the constructor.
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports SAPbobsCOM

''' <summary>
''' Classe d'export pour MIVAZA
''' </summary>
''' <remarks></remarks>
Public Class Format_MIVAZA
    Inherits clsFileFormatType

    'Peut on lier ce type de format à B1H
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' These flags describe the format to the base class: export only, with no import,
    ''' concatenation or master data. They match the members in the last two regions, which throw
    ''' when called. FormatID and FormatName identify this format.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        FormatID = "XML_MIVAZA"
        FormatName = "MIVAZA XML"
        isExportable = True
        isImportable = False
        isConcatenable = False
        isMasterDataEnabled = False

    End Sub

#Region "Propriétés"

    'Import des taxes
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            ' Taxes are never imported with this format, consistent with isImportable being False
            ' in the constructor.
            Return False
        End Get
    End Property


#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Creates the parameter user table once, with fields for the seller's legal data, bank data
    ''' and fixed condition texts, plus one field on business partner addresses. Each block first
    ''' asks SBOTools whether the object exists, so a second run only adds what is missing. A failed
    ''' Add stops the install with the DI API's last error text, and objects created before that
    ''' point stay in the database.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        ' SBOTools is pointed at this company before its UDTExists and UDFExists checks, so those
        ' checks look at the database being installed.
        SBOTools.SBOcomp = oCompany

        'Création de la table d'information de l'entreprise
        If Not SBOTools.UDTExists("IXVINOR_PAR_EDI_MIVAZA") Then
            Dim oUDT As UserTablesMD
            oUDT = oCompany.GetBusinessObject(BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDT.TableDescription = "Paramètres de l'EDI-MIVAZA"
            ' bott_NoObject makes a plain table with no business object attached; GenereDoc and
            ' PartieParty read it with direct SQL, using whichever row the query returns first.
            oUDT.TableType = BoUTBTableType.bott_NoObject

            ' Add returns 0 on success. On failure the metadata object is released before
            ' throwing, because the DI API expects each metadata object to be released before
            ' another one is created.
            If oUDT.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDT)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            ' Released on success as well, since every following block opens a new UserFieldsMD of
            ' its own.
            modFileFormatTools.ReleaseComObject(oUDT)
        End If

        'Création du champ RCS
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "RCS") Then
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "RCS"
            oUDF.Description = "RCS"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 50

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Création du champ Statuts
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "Statuts") Then
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "Statuts"
            oUDF.Description = "Statuts Société"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 50

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Création du champ Capital
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "Capital") Then
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "Capital"
            oUDF.Description = "Capital"
            oUDF.Type = BoFieldTypes.db_Float
            oUDF.SubType = BoFldSubTypes.st_Sum

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Création du champ Devise
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "Devise") Then
            Dim oUDF As UserFieldsMD
            Dim oRs As Recordset
            Dim sSQL As String

            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "Devise"
            oUDF.Description = "Devise du capital"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 10

            sSQL = "SELECT CurrCode, CurrName FROM OCRN"
            oRs = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs.DoQuery(sSQL)

            ' Each pass sets the value and description, then calls ValidValues.Add. With an empty
            ' OCRN the loop does nothing and the field is created without valid values.
            Do Until oRs.EoF
                oUDF.ValidValues.Value = oRs.Fields.Item("CurrCode").Value.ToString
                oUDF.ValidValues.Description = oRs.Fields.Item("CurrName").Value.ToString
                oUDF.ValidValues.Add()

                oRs.MoveNext()
            Loop
            modFileFormatTools.ReleaseComObject(oRs)

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Champ IBAN
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "IBAN") Then
            ' The 33-character IBAN and the 20-character BIC below are copied by GenereDoc into
            ' the IBAN and BIC header elements without any emptiness check.
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "IBAN"
            oUDF.Description = "IBAN"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 33

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Champ BIC
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "BIC") Then
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "BIC"
            oUDF.Description = "BIC de la banque"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 20

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Champ SettlementCond
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "SettlementCond") Then
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "SettlementCond"
            oUDF.Description = "Conditions de d'escompte"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 250
            ' The default text is written with doubled apostrophes. GenereDoc collapses every pair
            ' back into a single apostrophe when it fills SettlementConditions, and does the same
            ' for the penalty text below.
            oUDF.DefaultValue = "PAS D''ESCOMPTE POUR PAIEMENT ANTICIPE"

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Champ PenalityCond
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "PenalityCond") Then
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "PenalityCond"
            oUDF.Description = "Conditions de pénalité"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 250
            oUDF.DefaultValue = "LE NON PAIEMENT A L''ECHEANCE ENTRAINERA UNE PENALITE AU MOINS EQUIVALENTE A 3 FOIS LE TAUX DE L''INTERET LEGAL"

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Champ CardCodeMIVAZA
        If Not SBOTools.UDFExists("IXVINOR_PAR_EDI_MIVAZA", "CardCodeMIVAZA") Then
            ' The U_ column of this field becomes the InternalDepCode element of the seller and
            ' company parties; an empty value stops the export.
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_PAR_EDI_MIVAZA"
            oUDF.Name = "CardCodeMIVAZA"
            oUDF.Description = "Code partenaire chez MIVAZA"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 10

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'Champ CM Code Saffran
        If Not SBOTools.UDFExists("CRD1", "IXVINOR_EDI_SAFCMCODE") Then
            ' This field belongs to CRD1, the business partner address rows, not to the parameter
            ' table. PartieParty reads it from the bill-to address named by the document's
            ' PayToCode and writes it as PartyAddress1 for the buyer and payer.
            Dim oUDF As UserFieldsMD
            oUDF = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUDF.TableName = "CRD1"
            oUDF.Name = "IXVINOR_EDI_SAFCMCODE"
            oUDF.Description = "CM Code Saffran"
            oUDF.Type = BoFieldTypes.db_Alpha
            oUDF.Size = 10

            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

    End Sub

    ''' <summary>
    ''' Génération du document
    ''' </summary>
    ''' <param name="oComp"></param>
    ''' <param name="DocType"></param>
    ''' <param name="DocEntry"></param>
    ''' <remarks></remarks>
    Public Overrides Sub GenereDoc(ByRef oComp As Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

        ' A single recordset, oRS, is reused for every query in this method, so each value must be
        ' read before the next DoQuery replaces the result. It is declared and created before the
        ' Try so that the success path and the Catch can both release it.
        Dim oRS As Recordset
        Dim sSQL As String = ""

        oRS = oComp.GetBusinessObject(BoObjectTypes.BoRecordset)

        Try
            Dim xmlDoc As XmlDocument
            Dim xmlDecl As XmlDeclaration
            Dim doc As Documents
            Dim rootNode, enteteNode, partyNode, partyTypeNode, partyIDNode, partyNamePNode As XmlElement
            Dim bankAccountNode, bankCodeNode As XmlElement
            Dim bankNameNode, DeliveryNode, deliveryQualifierNode As XmlElement
            Dim ibanNode, bicNode, refInvoice As XmlElement
            Dim taxSummaryNode, taxableAmountNode, totalAmountNode, totalTaxNode As XmlElement
            Dim settlementCondNode, penaltyCondNode, percentNode, summaryNode, netValueNode, taxCatNode As XmlElement
            Dim grossAmountNode, PaymentConditionNode, PaymentMeanNode, paymentMeanCodeNode As XmlElement
            Dim Paymt, InvoiceType, InvDate, lineNum As XmlElement
            Dim CmdNumTer As String

            ' The XML is built entirely in memory and written to disk only at the end, so any
            ' exception leaves no file. Elements appear in the file in the order they are
            ' appended: Head, the Party blocks, DeliveryTerms, the Lines, TaxSummary, then
            ' Summary.
            xmlDoc = New XmlDocument
            ' The DI object is created from DocType.ObjType, the same value that is tested against
            ' "13" and "14" further down.
            doc = oComp.GetBusinessObject(DocType.ObjType)


            ' When GetByKey cannot load the entry, the Else branch shows a message box instead of
            ' throwing, so LastErrorString is not set in that case.
            If doc.GetByKey(DocEntry) Then

                'start generating xml file

                'xml declaration
                xmlDecl = xmlDoc.CreateXmlDeclaration("1.0", "ISO-8859-1", "")

                'facture node
                rootNode = xmlDoc.CreateElement("Invoice")
                ' DocumentElement is still Nothing at this point. InsertBefore with a Nothing
                ' reference node appends to the empty child list, so the declaration becomes the
                ' first node and the root element is appended after it.
                xmlDoc.InsertBefore(xmlDecl, xmlDoc.DocumentElement)
                xmlDoc.AppendChild(rootNode)

                '<Head>
                enteteNode = xmlDoc.CreateElement("Head")
                rootNode.AppendChild(enteteNode)

                '<Head><DematType>
                Paymt = enteteNode.AppendChild(xmlDoc.CreateElement("DematType"))
                ' DematType is always written as "C", whatever the document holds.
                Paymt.InnerText = "C"
                '<Head><InvoiceType>
                InvoiceType = enteteNode.AppendChild(xmlDoc.CreateElement("InvoiceType"))
                Dim sTable As String = ""
                ' An invoice (object "13") gets document code "380" and its header table OINV; a
                ' credit note ("14") gets "381" and ORIN. sTable is reused in the payment terms
                ' query, so both values must stay in step. Any other object type aborts the export
                ' here.
                Select Case (DocType.ObjType)
                    Case "13" 'facture
                        InvoiceType.InnerText = "380"
                        sTable = "OINV"
                    Case "14" 'avoir
                        InvoiceType.InnerText = "381"
                        sTable = "ORIN"
                    Case Else
                        Throw New ExceptionSysteme("Ce type de document n'est pas pris en compte.")
                End Select
                '<Head><InvoiceTreatment>
                Paymt = enteteNode.AppendChild(xmlDoc.CreateElement("InvoiceTreatment"))
                ' InvoiceTreatment is a constant, written the same way for invoices and credit
                ' notes.
                Paymt.InnerText = "9"

                Dim strNumDoc As String = ""
                '<Head><InvoiceNumber>
                If doc.DocNum <> 0 Then
                    InvDate = enteteNode.AppendChild(xmlDoc.CreateElement("InvoiceNumber"))
                    InvDate.InnerText = CStr(doc.DocNum)
                    strNumDoc = InvDate.InnerText
                Else
                    Throw New ExceptionSysteme("Il y a pas de numéro de document.")
                End If

                '<Head><InvoiceDate>
                If doc.DocDate <> Nothing Then
                    InvoiceType = enteteNode.AppendChild(xmlDoc.CreateElement("InvoiceDate"))
                    InvoiceType.InnerText = Format(doc.DocDate, "yyyy-MM-dd")
                Else
                    Throw New ExceptionSysteme("Il n'y a pas de date d'échéance.")
                End If

                '<Head><PaymentMeanCode>
                Dim sMode As String
                ' Payment means are written only for invoices; a credit note gets no
                ' PaymentMeanCode or PaymentMean element.
                Select Case (DocType.ObjType)
                    Case "13" 'facture
                        paymentMeanCodeNode = enteteNode.AppendChild(xmlDoc.CreateElement("PaymentMeanCode"))
                        PaymentMeanNode = enteteNode.AppendChild(xmlDoc.CreateElement("PaymentMean"))

                        ' Incoming payment methods are looked up by code, with any apostrophe
                        ' doubled so the literal stays valid. Only the first returned row is read.
                        sSQL = "SELECT BankTransf, Descript FROM OPYM WHERE Type = 'I' AND PayMethCod = '" & Replace(doc.PaymentMethod, "'", "''") & "'"
                        oRS.DoQuery(sSQL)

                        sMode = oRS.Fields.Item("BankTransf").Value.ToString

                        ' BankTransf "C" maps to code "20" and "T" to "42", each with the method's
                        ' description. "B" leaves both elements empty, and any other value aborts
                        ' the export.
                        Select Case sMode
                            Case "B"
                            Case "C"
                                paymentMeanCodeNode.InnerText = "20"
                                PaymentMeanNode.InnerText = oRS.Fields.Item("Descript").Value.ToString
                            Case "T"
                                paymentMeanCodeNode.InnerText = "42"
                                PaymentMeanNode.InnerText = oRS.Fields.Item("Descript").Value.ToString
                            Case Else
                                Throw New ExceptionSysteme("Mode paiement non géré pour l'export")
                        End Select
                    Case "14" 'avoir
                    Case Else
                        Throw New ExceptionSysteme("Ce type de document n'est pas pris en compte.")
                End Select

                '<Head><PaymentConditions>
                PaymentConditionNode = enteteNode.AppendChild(xmlDoc.CreateElement("PaymentConditions"))

                ' The payment terms name is read through the header table chosen above for the
                ' document type, matched on DocNum. Only the first returned row is used.
                sSQL = "SELECT T1.PymntGroup, T1.DiscCode FROM " & sTable & " T0 INNER JOIN OCTG T1 ON T0.GroupNum = T1.GroupNum WHERE T0.DocNum = " & doc.DocNum.ToString
                oRS.DoQuery(sSQL)

                PaymentConditionNode.InnerText = oRS.Fields.Item("PymntGroup").Value.ToString

                'récupération des conditions dans la table utilisateur
                sSQL = "SELECT ISNULL(U_SettlementCond,'') AS 'U_SettlementCond', ISNULL(U_PenalityCond,'') AS 'U_PenalityCond' FROM [@IXVINOR_PAR_EDI_MIVAZA]"
                oRS.DoQuery(sSQL)


                '<Head><SettlementConditions>
                settlementCondNode = enteteNode.AppendChild(xmlDoc.CreateElement("SettlementConditions"))
                ' Doubled apostrophes are collapsed, so the CheckInstall default "PAS D''ESCOMPTE
                ' ..." is written as "PAS D'ESCOMPTE ...".
                settlementCondNode.InnerText = oRS.Fields.Item("U_SettlementCond").Value.ToString.Replace("''", "'")
                If settlementCondNode.InnerText = "" Then
                    Throw New ExceptionSysteme("Vous n'avez pas définit les conditions d'escompte dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If

                '<Head><PenaltyConditions>
                penaltyCondNode = enteteNode.AppendChild(xmlDoc.CreateElement("PenaltyConditions"))
                penaltyCondNode.InnerText = oRS.Fields.Item("U_PenalityCond").Value.ToString.Replace("''", "'")
                If penaltyCondNode.InnerText = "" Then
                    Throw New ExceptionSysteme("Vous n'avez pas définit les conditions de pénalité dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If


                Dim CMNum As String = ""
                Dim tmp As String = ""

                'Gestion des commandes
                If doc.NumAtCard <> Nothing And doc.NumAtCard <> "" Then

                    'on ne garde que les chiffres
                    tmp = Objets.StrOnlyNums(doc.NumAtCard, False, False, False)

                    'décallage
                    Dim temp2 As String
                    ' Substring(3) needs tmp to have at least three digits. When the digits after
                    ' the first three start with 1657 and are longer than it, the last two digits
                    ' are treated as an order line number. For example, "123165712" gives temp2
                    ' "165712", CMNum "12" and tmp "1231657". With "1231657", temp2 is exactly
                    ' "1657" and nothing is moved.
                    temp2 = tmp.Substring(3)
                    If temp2.StartsWith("1657") And temp2 <> "1657" Then
                        'DÉCALLAGE du numéro de commande
                        CMNum = Right(tmp, 2)
                        'On modifie juste la valeur actuelle de la chaine de caractères
                        tmp = Left(tmp, Len(tmp) - 2)
                    End If

                    '<Head><PONum>
                    partyNode = enteteNode.AppendChild(xmlDoc.CreateElement("PONum"))
                    ' tmp, shortened or not, is the order number written here, and it is repeated
                    ' as PONum on every Line.
                    partyNode.InnerText = tmp
                Else
                    Throw New ExceptionSysteme("Il n'y a pas le numéro de commande partenaire")
                End If

                'cas facture ou avoir
                Select Case DocType.ObjType
                    Case "13" 'facture
                        'Pas de pieces antérieures
                    Case "14" 'avoir
                        '<Head><RefInvoiceNumber>
                        refInvoice = enteteNode.AppendChild(xmlDoc.CreateElement("RefInvoiceNumber"))
                        ' A credit note must be based on exactly one invoice. The query collects
                        ' the distinct DocNum values of the OINV rows referenced by its lines with
                        ' BaseType 13. Zero or several results abort the export; for example,
                        ' lines copied from two invoices give a RecordCount of 2.
                        sSQL = "SELECT DISTINCT T2.DocNum FROM ORIN T0 INNER JOIN RIN1 T1 ON T0.DocEntry = T1.DocEntry " + _
                               "INNER JOIN OINV T2 ON T1.BaseEntry = T2.DocEntry WHERE T1.BaseType = 13 AND T0.DocNum = " & doc.DocNum.ToString

                        oRS.DoQuery(sSQL)
                        If oRS.RecordCount = 1 Then
                            refInvoice.InnerText = oRS.Fields.Item("DocNum").Value.ToString
                        Else
                            Throw New ExceptionSysteme("Il n'y a pas qu'une seule facture qui est reliée à cet Avoir Client.")
                        End If
                    Case Else
                        Throw New ExceptionSysteme("Ce type de document n'est pas pris en compte.")
                End Select

                '<Head><TaxMode>
                Dim TaxMode As XmlElement
                TaxMode = enteteNode.AppendChild(xmlDoc.CreateElement("TaxMode"))
                ' TaxMode is always "EXO", in line with the fixed "E" tax category written on each
                ' Line and in TaxSummary.
                TaxMode.InnerText = "EXO"

                If doc.DocCurrency <> Nothing And doc.DocCurrency <> "" Then
                    '<Head><Currency>
                    Paymt = enteteNode.AppendChild(xmlDoc.CreateElement("Currency"))
                    Paymt.InnerText = doc.DocCurrency
                Else
                    Throw New ExceptionSysteme("Il n'y a pas la devise du document.")
                End If

                ' Beyond an unset date, any due date not later than the cutoff in this condition
                ' is also treated as missing and aborts the export.
                If doc.DocDueDate <> Nothing And doc.DocDueDate > #1/1/2000# Then
                    '<Head><PaymentDueDate>
                    InvoiceType = enteteNode.AppendChild(xmlDoc.CreateElement("PaymentDueDate"))
                    InvoiceType.InnerText = Format(doc.DocDueDate, "yyyy-MM-dd")
                Else
                    Throw New ExceptionSysteme("Il n'y a pas la date d'échéance du document.")
                End If

                '<Head><BankName>
                bankNameNode = enteteNode.AppendChild(xmlDoc.CreateElement("BankName"))

                ' The company's default bank is found by joining OADM.DflBnkCode to the bank table
                ' ODSC. The name, code and account number come from the first returned row.
                sSQL = "SELECT T0.BankName, T0.BankCode, T1.DflBnkAcct FROM ODSC T0 INNER JOIN OADM T1 ON T0.BankCode = T1.DflBnkCode"
                oRS.DoQuery(sSQL)
                bankNameNode.InnerText = oRS.Fields.Item("BankName").Value.ToString
                '<Head><BankCode>
                bankCodeNode = enteteNode.AppendChild(xmlDoc.CreateElement("BankCode"))
                bankCodeNode.InnerText = oRS.Fields.Item("BankCode").Value.ToString
                '<Head><BankAccountNumber>
                bankAccountNode = enteteNode.AppendChild(xmlDoc.CreateElement("BankAccountNumber"))
                bankAccountNode.InnerText = oRS.Fields.Item("DflBnkAcct").Value.ToString

                '<Head><IBAN>
                ibanNode = enteteNode.AppendChild(xmlDoc.CreateElement("IBAN"))
                'récupération de l'iban depuis la table utilisateur @IXVINOR_PAR_EDI_MIVAZA
                sSQL = "SELECT U_IBAN, U_BIC FROM [@IXVINOR_PAR_EDI_MIVAZA]"
                ' The query has no filter, so IBAN and BIC come from the first row of the
                ' parameter table.
                oRS.DoQuery(sSQL)
                ibanNode.InnerText = oRS.Fields.Item("U_IBAN").Value.ToString

                '<Head><BIC>
                bicNode = enteteNode.AppendChild(xmlDoc.CreateElement("BIC"))
                bicNode.InnerText = oRS.Fields.Item("U_BIC").Value.ToString

                '<Party>
                'Vendeur
                PartieParty("SU", xmlDoc, rootNode, doc, oComp)
                'Société
                PartieParty("RE", xmlDoc, rootNode, doc, oComp)
                'Acheteur
                PartieParty("BY", xmlDoc, rootNode, doc, oComp)
                'Payeur
                PartieParty("IV", xmlDoc, rootNode, doc, oComp)
                'Lieu de livraison
                PartieParty("DP", xmlDoc, rootNode, doc, oComp)

                'Display 'DeliveryTerms' node.
                DeliveryNode = xmlDoc.CreateElement("DeliveryTerms")
                rootNode.AppendChild(DeliveryNode)

                '<DeliveryTerms><Desc>
                deliveryQualifierNode = DeliveryNode.AppendChild(xmlDoc.CreateElement("Desc"))
                ' TransportationCode is numeric, so it is concatenated without quotes. The
                ' shipping method name comes from the first returned row.
                sSQL = "SELECT TrnspName FROM OSHP WHERE TrnspCode = " & doc.TransportationCode.ToString
                oRS.DoQuery(sSQL)
                deliveryQualifierNode.InnerText = oRS.Fields.Item("TrnspName").Value.ToString

                '<lineitems> entête
                Dim oLines As Document_Lines
                ' Lines is a cursor over the document rows. SetCurrentLine moves it, so every
                ' oLines property read inside the loop refers to row i.
                oLines = doc.Lines

                Dim i As Integer = 0
                For i = 0 To oLines.Count - 1
                    oLines.SetCurrentLine(i)

                    ' Affichage de la ligne <Line></Line>*
                    partyNode = xmlDoc.CreateElement("Line")
                    rootNode.AppendChild(partyNode)

                    '<LineType>
                    partyTypeNode = partyNode.AppendChild(xmlDoc.CreateElement("LineType"))
                    partyTypeNode.InnerText = "L"

                    '<LineNum>
                    lineNum = partyNode.AppendChild(xmlDoc.CreateElement("LineNum"))
                    ' LineNum is the 1-based loop position, not the document's own line number:
                    ' row i = 0 is written as 1. The same number appears in the error messages
                    ' below.
                    lineNum.InnerText = CStr(i + 1)

                    '<LinePartNumVP>
                    partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("LinePartNumVP"))
                    partyIDNode.InnerText = oLines.ItemCode


                    If oLines.ItemDescription <> Nothing And oLines.ItemDescription <> "" Then
                        '<PartDesc>
                        partyNamePNode = partyNode.AppendChild(xmlDoc.CreateElement("PartDesc"))
                        partyNamePNode.InnerText = oLines.ItemDescription
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas la description de l'article " & oLines.ItemCode & " dans la ligne " & CStr(i + 1) & ".")
                    End If

                    ' Zero and negative quantities both fail. This guarantees a positive divisor
                    ' for the UnitPrice calculation further down.
                    If oLines.Quantity <> 0 And oLines.Quantity > 0 Then
                        '<Quantity>
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("Quantity"))
                        partyIDNode.InnerText = oLines.Quantity.ToString
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas la quantité pour l'article " & oLines.ItemCode & " dans la ligne " & CStr(i + 1) & ".")
                    End If

                    If oLines.MeasureUnit <> Nothing And oLines.MeasureUnit <> "" Then
                        '<UnitOfMeasure>
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("UnitOfMeasure"))
                        partyIDNode.InnerText = oLines.MeasureUnit
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas l'unité de mesure pour la quantité de l'article " & oLines.ItemCode & " dans la ligne " & CStr(i + 1) & ".")
                    End If

                    ' A row whose net total is zero aborts the whole export, so every exported row
                    ' must carry an amount.
                    If oLines.LineTotal <> 0 Then
                        'Montant total Net
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("LineItemSubTotal"))
                        ' "###0.00" gives two decimals and no thousands separator. The culture's
                        ' decimal comma is then replaced by a point, so 1234.5 formatted under a
                        ' French culture as "1234,50" is written as "1234.50".
                        partyIDNode.InnerText = Format(oLines.LineTotal, "###0.00").Replace(",", ".")
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas le montant net de la ligne " & CStr(i + 1) & ".")
                    End If

                    '<UnitPrice>
                    partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("UnitPrice"))
                    ' UnitPrice is derived from the net line total, not read from the row. For
                    ' example, LineTotal 150 and Quantity 4 give 37.5, written as "37.50".
                    ' GrossUnitPrice carries the row's own UnitPrice, which must not be zero.
                    partyIDNode.InnerText = Format(oLines.LineTotal / oLines.Quantity, "###0.00").Replace(",", ".")
                    If oLines.UnitPrice <> 0 Then
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("GrossUnitPrice"))
                        partyIDNode.InnerText = Format(oLines.UnitPrice, "###0.00").Replace(",", ".")
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas le prix unitaire but de l'article " & oLines.ItemCode & " dans la ligne " & CStr(i + 1) & ".")
                    End If

                    ' tmp holds the header order number after any shift. It is empty when
                    ' NumAtCard contains no digits, and then the export stops at the first row.
                    If tmp <> "" Then
                        '<PONum>
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("PONum"))
                        partyIDNode.InnerText = tmp
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas le n° de contrat. de l'article " & oLines.ItemCode & " dans la ligne " & CStr(i + 1) & ".")
                    End If

                    'Gestion de la ligne de la commande
                    If (oLines.UserFields.Fields.Item("U_NumLigne").Value <> Nothing And oLines.UserFields.Fields.Item("U_NumLigne").Value <> "") Then

                        'Gestion du n° de ligne de commande
                        CmdNumTer = CStr(oLines.UserFields.Fields.Item("U_NumLigne").Value)
                        'On retire les caractères inutiles
                        CmdNumTer = Objets.StrOnlyNums(CmdNumTer, False, False, False)
                        '<POLineNum>
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("POLineNum"))
                        If CmdNumTer <> "" Then partyIDNode.InnerText = CmdNumTer

                    ElseIf CMNum <> "" Then
                        '<POLineNum>
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("POLineNum"))
                        partyIDNode.InnerText = CMNum
                    End If

                    '<DeliveryNum>
                    If Objets.StrOnlyNums(oLines.UserFields.Fields.Item("U_NO_BL").Value.ToString, False, False, False) <> "" Then
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("DeliveryNum"))
                        partyIDNode.InnerText = Objets.StrOnlyNums(oLines.UserFields.Fields.Item("U_NO_BL").Value.ToString, False, False, False)
                    End If


                    ' A zero rate is accepted because every row is tagged with the exempt
                    ' category; only a negative rate aborts.
                    If oLines.TaxPercentagePerRow >= 0 Then
                        '<TaxPercent>
                        partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("TaxPercent"))
                        partyIDNode.InnerText = Format(oLines.TaxPercentagePerRow, "###0.00").Replace(",", ".")
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas le pourcentage de la TVA/Taxe pour l'article " & oLines.ItemCode & " dans la ligne " & CStr(i + 1) & ".")
                    End If

                    '<TaxCategory>
                    partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("TaxCategory"))
                    partyIDNode.InnerText = "E"

                    '<TaxDesc>
                    sSQL = "SELECT ISNULL(U_TXT_REGIME_TVA,'') AS 'U_TXT_REGIME_TVA' FROM OCRD WHERE CardCode = '" & Replace(doc.CardCode, "'", "''") & "'"
                    oRS.DoQuery(sSQL)

                    If oRS.Fields.Item("U_TXT_REGIME_TVA").Value.ToString <> "" Then
                        taxSummaryNode = partyNode.AppendChild(xmlDoc.CreateElement("TaxDesc"))
                        taxSummaryNode.InnerText = oRS.Fields.Item("U_TXT_REGIME_TVA").Value.ToString
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas le motif de l'exonération de la TVA/Taxe pour le partenaire " & doc.CardName & ".")
                    End If
                Next

                '<TaxSummary>
                taxSummaryNode = xmlDoc.CreateElement("TaxSummary")
                rootNode.AppendChild(taxSummaryNode)

                '<TaxableAmount>
                taxableAmountNode = taxSummaryNode.AppendChild(xmlDoc.CreateElement("TaxableAmount"))
                ' The taxable base is the document total minus its tax. For example, DocTotal 1200
                ' and VatSum 0 give "1200.00". NetValue below uses the same formula, so the two
                ' values always agree.
                taxableAmountNode.InnerText = Format(doc.DocTotal - doc.VatSum, "###0.00").Replace(",", ".")

                '<TaxPercent>
                percentNode = taxSummaryNode.AppendChild(xmlDoc.CreateElement("TaxPercent"))
                percentNode.InnerText = "0.00"

                '<TaxAmount>
                totalTaxNode = taxSummaryNode.AppendChild(xmlDoc.CreateElement("TaxAmount"))
                totalTaxNode.InnerText = Format(doc.VatSum, "###0.00").Replace(",", ".")

                '<TaxCategory>
                taxCatNode = taxSummaryNode.AppendChild(xmlDoc.CreateElement("TaxCategory"))
                taxCatNode.InnerText = "E"

                '<Summary>
                summaryNode = xmlDoc.CreateElement("Summary")
                rootNode.AppendChild(summaryNode)

                '<NetValue>
                netValueNode = summaryNode.AppendChild(xmlDoc.CreateElement("NetValue"))
                netValueNode.InnerText = Format(doc.DocTotal - doc.VatSum, "###0.00").Replace(",", ".")

                '<TotalTaxAmount>
                totalAmountNode = summaryNode.AppendChild(xmlDoc.CreateElement("TotalTaxAmount"))
                totalAmountNode.InnerText = Format(doc.VatSum, "###0.00").Replace(",", ".")

                '<GrossAmount>
                grossAmountNode = summaryNode.AppendChild(xmlDoc.CreateElement("GrossAmount"))
                ' GrossAmount is DocTotal itself, so NetValue plus TotalTaxAmount equals it before
                ' rounding to two decimals.
                grossAmountNode.InnerText = Format(doc.DocTotal, "###0.00").Replace(",", ".")

                ' save the generated file
                Me(0) = "MIVAZA_" & DocType.TypeCourt & "_" & strNumDoc & ".xml"
                xmlDoc.Save(Me.DirectoryName & "/" & Me(0))
                'end save file
                modFileFormatTools.ReleaseComObject(oRS)

            Else
                modFileFormatTools.ReleaseComObject(oRS)
                MsgBox("La DI API n'a pas réussi à acceder au document.", vbCritical, "Erreur")
            End If

        Catch ex As Exception
            ' Every ExceptionSysteme thrown in this method or in PartieParty ends here, together
            ' with any other exception. The message goes to LastErrorString, File is cleared and
            ' nothing is rethrown, so the caller has to check LastErrorString.
            modFileFormatTools.ReleaseComObject(oRS)
            LastErrorString = ex.Message
            File.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Création des nodes Qui sont des parties
    ''' </summary>
    ''' <param name="partyTypeCode"></param>
    ''' <remarks></remarks>
    Private Sub PartieParty(ByVal partyTypeCode As String, ByRef xmlDoc As XmlDocument, ByRef rootNode As XmlElement, ByRef doc As Documents, ByRef oComp As Company)

        ' Appends one Party element to rootNode for the given qualifier. IV, BY and DP are filled
        ' from the document's customer, SU and RE from the company's own records, and any other
        ' code throws. The method opens its own recordset, so the caller's oRS result is left as
        ' it was. Every missing required value raises ExceptionSysteme, which GenereDoc's Catch
        ' turns into LastErrorString.
        Dim oRS As Recordset
        Dim sSQL As String = ""

        oRS = oComp.GetBusinessObject(BoObjectTypes.BoRecordset)

        Dim partyNode, partyTypeNode, partyIDNode, partyNamePNode, partyAddressNode, postalCodeNode, cityNode As XmlElement
        Dim countryNode, isoCountryNode, contactNode, telNode, partyTVANode, SirenNode, SiretNode, taxNumNode As XmlElement
        Dim siePartyNode, reguNode, descPartyNode, capitalNode, devCapNode As XmlElement

        'noeud party

        'affichage du noeud party
        partyNode = xmlDoc.CreateElement("Party")
        rootNode.AppendChild(partyNode)
        '<PartyType>
        partyTypeNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyType"))
        ' PartyType is appended before the Select, so an unsupported qualifier still adds a Party
        ' element; the exception that follows discards the whole document anyway.
        partyTypeNode.InnerText = partyTypeCode

        '-------------- PartyType
        Select Case partyTypeCode
            ' The three customer roles read the same OCRD row through doc.CardCode, so PartyID,
            ' Siren and PartyName1 are identical for them. Only the address differs: bill-to for
            ' IV and BY, ship-to for DP.
            Case "IV", "BY", "DP" 'Payeur, Acheteur, Lieu de livraison

                sSQL = "SELECT CardName, ISNULL(LicTradNum,'') AS 'LicTradNum', ISNULL(AddId,'') AS 'SIREN' FROM OCRD WHERE CardCode = '" & Replace(doc.CardCode, "'", "''") & "'"
                oRS.DoQuery(sSQL)

                ' EoF straight after the query means that no business partner matched the
                ' document's customer code.
                If oRS.EoF Then
                    Throw New ExceptionSysteme("Le partenaire " & doc.CardCode & " n'éxiste pas.")
                End If

                If oRS.Fields.Item("LicTradNum").Value.ToString <> "" Then
                    '<PartyID>
                    partyIDNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyID"))
                    ' Spaces are removed from the tax number, so "FR 12 345" is written as
                    ' "FR12345".
                    partyIDNode.InnerText = oRS.Fields.Item("LicTradNum").Value.replace(" ", "").ToString
                Else
                    Throw New ExceptionSysteme("Il n'y a pas le N° TVA pour le partenaire " & doc.CardName & ".")
                End If

                ' Siren is optional. It is written only when AddId is set, with spaces removed and
                ' cut to its first nine characters, so "123 456 789 00012" gives "123456789".
                If oRS.Fields.Item("SIREN").Value.ToString <> "" Then
                    '<Siren>
                    If (oRS.Fields.Item("SIREN").Value.ToString <> "") Then
                        SiretNode = partyNode.AppendChild(xmlDoc.CreateElement("Siren"))
                        SiretNode.InnerText = Left(CStr(oRS.Fields.Item("SIREN").Value.replace(" ", "")), 9)
                    Else
                        Throw New ExceptionSysteme("Il n'y a pas le N° SIREN pour le partenaire " & doc.CardName & ".")
                    End If
                End If

                'Gestion de le CardName
                If (doc.CardName <> Nothing And doc.CardName <> "") Then
                    '<PartyName1>
                    partyNamePNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyName1"))
                    ' The name comes from the document's CardName, not from the OCRD row just
                    ' queried, so the name as it stands on the document is what appears in the
                    ' file.
                    partyNamePNode.InnerText = doc.CardName
                Else
                    Throw New ExceptionSysteme("Le partenaire n'a pas de désignation.")
                End If

                'Gestion des adresses (en premier la billing, ensuite la shipping
                Dim adresse(5) As String
                ' adresse(0) is never used, and j points to the next free slot. For IV and BY,
                ' slot 1 holds the address code field and the street and block fill the following
                ' slots in that order. For DP, the street and block start at slot 1. Unfilled
                ' slots stay Nothing, which VB compares as equal to "".
                Dim j As Integer = 1
                If partyTypeCode <> "DP" Then

                    '<PartyNameCoded>
                    adresse(1) = SBOTools.GetSelect("SELECT U_IXVINOR_EDI_SAFCMCODE from CRD1 where CardCode = '" & Objets.StrClean(doc.CardCode, False) & "' and Address='" & Objets.StrClean(doc.PayToCode, False) & "' and AdresType='B'")

                    j = j + 1
                    If (doc.AddressExtension.BillToStreet <> "") Then
                        adresse(j) = doc.AddressExtension.BillToStreet
                        j = j + 1
                    End If
                    If (doc.AddressExtension.BillToBlock <> "") Then
                        adresse(j) = doc.AddressExtension.BillToBlock
                        j = j + 1
                    End If

                    ' With a street only, adresse(2) holds the street and adresse(3) stays empty.
                    ' With a block only, the block lands in adresse(2). At least one of the two is
                    ' required.
                    If (adresse(2) = "" And adresse(3) = "") Then Throw New ExceptionSysteme("Il n'y a pas d'adresse de facturation.")

                    '<PartyAddress1>
                    partyAddressNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyAddress1"))
                    partyAddressNode.InnerText = adresse(1)
                    '<PartyAddress2>
                    If (adresse(2) <> "") Then
                        partyAddressNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyAddress2"))
                        partyAddressNode.InnerText = adresse(2)
                    End If

                    '<PartyAddress3>
                    If (adresse(3) <> "") Then
                        partyAddressNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyAddress3"))
                        partyAddressNode.InnerText = adresse(3)
                    End If
                    '<PostalCode>
                    postalCodeNode = partyNode.AppendChild(xmlDoc.CreateElement("PostalCode"))
                    '<City>
                    cityNode = partyNode.AppendChild(xmlDoc.CreateElement("City"))
                    '<Country>
                    countryNode = partyNode.AppendChild(xmlDoc.CreateElement("Country"))
                    '<ISOCountryCode>
                    isoCountryNode = partyNode.AppendChild(xmlDoc.CreateElement("ISOCountryCode"))

                    ' Spaces are removed before the check, so a postal code made only of spaces
                    ' counts as missing.
                    postalCodeNode.InnerText = doc.AddressExtension.BillToZipCode.Replace(" ", "")
                    If postalCodeNode.InnerText = "" Then
                        Throw New ExceptionSysteme("Il n'y a pas de code postal pour l'adresse de facturation.")
                    End If

                    cityNode.InnerText = doc.AddressExtension.BillToCity
                    If cityNode.InnerText = "" Then
                        Throw New ExceptionSysteme("Il n'y a pas de ville pour l'adresse de facturation.")
                    End If

                    ' The country name is looked up in OCRY from the document's country code, and
                    ' that code itself is written to ISOCountryCode.
                    sSQL = "SELECT Name FROM OCRY WHERE Code = '" & Replace(doc.AddressExtension.BillToCountry, "'", "''") & "'"
                    oRS.DoQuery(sSQL)
                    If oRS.EoF Then
                        Throw New ExceptionSysteme("Il n'y a pas de pays pour l'adresse de facturation.")
                    End If

                    countryNode.InnerText = oRS.Fields.Item("Name").Value.ToString
                    isoCountryNode.InnerText = doc.AddressExtension.BillToCountry

                    '<TVAnum>
                    sSQL = "SELECT ISNULL(LicTradNum,'') AS 'LicTradNum' FROM OCRD WHERE CardCode = '" & Replace(doc.CardCode, "'", "''") & "'"
                    ' This reads the same LicTradNum already written as PartyID and writes it
                    ' again as TVAnum, with spaces removed.
                    oRS.DoQuery(sSQL)

                    taxNumNode = partyNode.AppendChild(xmlDoc.CreateElement("TVAnum"))
                    taxNumNode.InnerText = oRS.Fields.Item("LicTradNum").Value.replace(" ", "").ToString

                Else 'gestion du lieu de livraison

                    ' For the delivery place the street, when present, becomes PartyAddress1 and
                    ' the block PartyAddress2. With a block only, the block becomes PartyAddress1.
                    If doc.AddressExtension.ShipToStreet <> "" Then
                        adresse(j) = doc.AddressExtension.ShipToStreet
                        j = j + 1
                    End If
                    If (doc.AddressExtension.ShipToBlock <> "") Then
                        adresse(j) = doc.AddressExtension.ShipToBlock
                        j = j + 1
                    End If

                    If (adresse(1) = "" And adresse(2) = "") Then Throw New ExceptionSysteme("Il n'y a pas d'adresse de livraison.")

                    '<PartyAddress1>
                    partyAddressNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyAddress1"))
                    partyAddressNode.InnerText = adresse(1)
                    '<PartyAddress2>
                    If (adresse(2) <> "") Then
                        partyAddressNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyAddress2"))
                        partyAddressNode.InnerText = adresse(2)
                    End If
                    '<PostalCode>
                    postalCodeNode = partyNode.AppendChild(xmlDoc.CreateElement("PostalCode"))
                    '<City>
                    cityNode = partyNode.AppendChild(xmlDoc.CreateElement("City"))
                    '<Country>
                    countryNode = partyNode.AppendChild(xmlDoc.CreateElement("Country"))
                    '<ISOCountryCode>
                    isoCountryNode = partyNode.AppendChild(xmlDoc.CreateElement("ISOCountryCode"))

                    postalCodeNode.InnerText = doc.AddressExtension.ShipToZipCode.Replace(" ", "")
                    If postalCodeNode.InnerText = "" Then
                        Throw New ExceptionSysteme("Il n'y a pas de code postal pour l'adresse de livraison.")
                    End If

                    cityNode.InnerText = doc.AddressExtension.ShipToCity
                    If cityNode.InnerText = "" Then
                        Throw New ExceptionSysteme("Il n'y a pas de ville pour l'adresse de livraison.")
                    End If

                    ' As in the billing branch, a ship-to country code with no OCRY row aborts the
                    ' export.
                    sSQL = "SELECT Name FROM OCRY WHERE Code = '" & Replace(doc.AddressExtension.ShipToCountry, "'", "''") & "'"
                    oRS.DoQuery(sSQL)
                    If oRS.EoF Then
                        Throw New ExceptionSysteme("Il n'y a pas de pays pour l'adresse de facturation.")
                    End If

                    countryNode.InnerText = oRS.Fields.Item("Name").Value.ToString
                    isoCountryNode.InnerText = doc.AddressExtension.ShipToCountry

                    '<TVAnum>
                    sSQL = "SELECT ISNULL(LicTradNum,'') AS 'LicTradNum' FROM OCRD WHERE CardCode = '" & Replace(doc.CardCode, "'", "''") & "'"
                    oRS.DoQuery(sSQL)

                    taxNumNode = partyNode.AppendChild(xmlDoc.CreateElement("TVAnum"))
                    taxNumNode.InnerText = oRS.Fields.Item("LicTradNum").Value.replace(" ", "").ToString

                End If
            ' The seller and company roles share this branch and read the same company records, so
            ' their Party elements differ only in PartyType.
            Case "SU", "RE" 'Vendeur ET Société

                '<PartyName1>
                sSQL = "SELECT ISNULL(CompnyName,'') AS 'CompnyName' FROM OADM"
                oRS.DoQuery(sSQL)
                If oRS.Fields.Item("CompnyName").Value.ToString <> "" Then
                    siePartyNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyName1"))
                    siePartyNode.InnerText = oRS.Fields.Item("CompnyName").Value.ToString
                Else
                    Throw New ExceptionSysteme("Votre société n'a pas de désignation.")
                End If

                ' ADM1 is joined to OCRY to get the country name, so an address whose country has
                ' no OCRY row counts as incomplete. Only the first row is used.
                sSQL = "SELECT T0.Street, T0.ZipCode, T0.City, T0.Country, T1.Name FROM ADM1 T0 INNER JOIN OCRY T1 ON T0.Country = T1.Code"
                oRS.DoQuery(sSQL)
                If oRS.EoF Then
                    Throw New ExceptionSysteme("Votre société n'est pas complète.")
                End If

                '<PartyAddress1>
                siePartyNode = partyNode.AppendChild(xmlDoc.CreateElement("PartyAddress1"))
                siePartyNode.InnerText = oRS.Fields.Item("Street").Value.ToString
                ' For each company field checked here, a value made only of spaces counts as
                ' missing.
                If siePartyNode.InnerText.Replace(" ", "") = "" Then
                    Throw New ExceptionSysteme("Il n'y a pas d'adresse pour votre société.")
                End If

                '<PostalCode>
                siePartyNode = partyNode.AppendChild(xmlDoc.CreateElement("PostalCode"))
                siePartyNode.InnerText = oRS.Fields.Item("ZipCode").Value.ToString.Replace(" ", "")
                If siePartyNode.InnerText.Replace(" ", "") = "" Then
                    Throw New ExceptionSysteme("Il n'y a pas de code postal pour votre société.")
                End If

                '<City>
                siePartyNode = partyNode.AppendChild(xmlDoc.CreateElement("City"))
                siePartyNode.InnerText = oRS.Fields.Item("City").Value.ToString
                If siePartyNode.InnerText.Replace(" ", "") = "" Then
                    Throw New ExceptionSysteme("Il n'y a pas de ville pour votre société.")
                End If

                '<Country>
                siePartyNode = partyNode.AppendChild(xmlDoc.CreateElement("Country"))
                siePartyNode.InnerText = oRS.Fields.Item("Name").Value.ToString
                If siePartyNode.InnerText.Replace(" ", "") = "" Then
                    Throw New ExceptionSysteme("Il n'y a pas de pays pour votre société.")
                End If

                '<ISOCountryCode>
                siePartyNode = partyNode.AppendChild(xmlDoc.CreateElement("ISOCountryCode"))
                siePartyNode.InnerText = oRS.Fields.Item("Country").Value.ToString

                '<Siren>
                SirenNode = partyNode.AppendChild(xmlDoc.CreateElement("Siren"))
                ' SIREN comes from OADM.IRSFileNo and SIRET from OADM.FreeZoneNo, both with spaces
                ' removed. Either one being empty aborts the export.
                sSQL = "SELECT ISNULL(IRSFileNo,'') AS 'IRSFileNo', ISNULL(FreeZoneNo,'') AS 'FreeZoneNo' FROM OADM"
                oRS.DoQuery(sSQL)
                If oRS.Fields.Item("IRSFileNo").Value.ToString <> "" Then
                    SirenNode.InnerText = oRS.Fields.Item("IRSFileNo").Value.replace(" ", "").ToString
                Else
                    Throw New ExceptionSysteme("Le N° de SIREN n'est pas renseigné dans le champs IRSFileNo.")
                End If

                '<Siret>
                If oRS.Fields.Item("FreeZoneNo").Value.ToString <> "" Then
                    SiretNode = partyNode.AppendChild(xmlDoc.CreateElement("Siret"))
                    SiretNode.InnerText = oRS.Fields.Item("FreeZoneNo").Value.replace(" ", "").ToString
                Else
                    Throw New ExceptionSysteme("Le N° de SIRET n'est pas renseigné dans le champs FreeZoneNo.")
                End If

                '<TVAnum>
                partyTVANode = partyNode.AppendChild(xmlDoc.CreateElement("TVAnum"))
                ' The company tax number is read from OADM.TaxIdNum, with spaces removed, and is
                ' required.
                sSQL = "SELECT ISNULL(TaxIdNum,'') AS 'TaxIdNum' FROM OADM"
                oRS.DoQuery(sSQL)
                partyTVANode.InnerText = oRS.Fields.Item("TaxIdNum").Value.replace(" ", "").ToString
                If partyTVANode.InnerText = "" Then
                    Throw New ExceptionSysteme("Le N° de TVA n'est pas renseigné dans le champs TaxIdNum.")
                End If

                '<RCS>
                reguNode = partyNode.AppendChild(xmlDoc.CreateElement("RCS"))
                ' All four values come from the first row of the parameter table. ISNULL turns
                ' nulls into "" or 0, so the checks below always compare against a value.
                sSQL = "SELECT ISNULL(U_RCS, '') AS 'U_RCS', ISNULL(U_Statuts, '') AS 'U_Statuts', ISNULL(U_Capital, 0) AS 'U_Capital', ISNULL(U_Devise, '') AS 'U_Devise'" + _
                       "FROM [@IXVINOR_PAR_EDI_MIVAZA]"
                oRS.DoQuery(sSQL)
                reguNode.InnerText = oRS.Fields.Item("U_RCS").Value.ToString 'récupération du RCS par SQL depuis la table utilisateur
                If reguNode.InnerText = "" Then
                    Throw New ExceptionSysteme("Le N° RCS n'est pas renseigné dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If

                '<Status>
                descPartyNode = partyNode.AppendChild(xmlDoc.CreateElement("Status"))
                descPartyNode.InnerText = oRS.Fields.Item("U_Statuts").Value.ToString
                If descPartyNode.InnerText = "" Then
                    Throw New ExceptionSysteme("Le status de votre société n'est pas renseigné dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If

                '<Capital>
                capitalNode = partyNode.AppendChild(xmlDoc.CreateElement("Capital"))
                ' The capital is converted with ToString, so only an exact zero, read as "0", is
                ' rejected.
                capitalNode.InnerText = oRS.Fields.Item("U_Capital").Value.ToString
                If capitalNode.InnerText = "0" Then
                    Throw New ExceptionSysteme("Le capital de votre société n'est pas renseigné dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If

                '<CapitalCur>
                devCapNode = partyNode.AppendChild(xmlDoc.CreateElement("CapitalCur"))
                devCapNode.InnerText = oRS.Fields.Item("U_Devise").Value.ToString
                If reguNode.InnerText = "" Then
                    Throw New ExceptionSysteme("La devise de votre capital n'est pas renseigné dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If

                '<ContactName>
                contactNode = partyNode.AppendChild(xmlDoc.CreateElement("ContactName"))
                ' The contact is the document owner's employee record in OHEM, written as the last
                ' name, a space, then the first name.
                sSQL = "SELECT lastName, firstName, officeTel, fax, email FROM OHEM WHERE empID = " & doc.DocumentsOwner.ToString
                oRS.DoQuery(sSQL)
                contactNode.InnerText = oRS.Fields.Item("lastName").Value.ToString & " " & oRS.Fields.Item("firstName").Value.ToString

                '<ContactTel>
                If oRS.Fields.Item("officeTel").Value <> Nothing Then
                    telNode = partyNode.AppendChild(xmlDoc.CreateElement("ContactTel"))
                    telNode.InnerText = oRS.Fields.Item("officeTel").Value.ToString
                End If

                '<ContactFax>
                If oRS.Fields.Item("fax").Value <> Nothing Then
                    telNode = partyNode.AppendChild(xmlDoc.CreateElement("ContactFax"))
                    telNode.InnerText = oRS.Fields.Item("fax").Value.ToString
                End If

                '<ContactMail>
                If oRS.Fields.Item("email").Value <> Nothing Then
                    telNode = partyNode.AppendChild(xmlDoc.CreateElement("ContactMail"))
                    telNode.InnerText = oRS.Fields.Item("email").Value.ToString
                End If

                '<InternalDepCode>
                sSQL = "SELECT ISNULL(U_CardCodeMIVAZA, '') AS 'U_CardCodeMIVAZA' FROM [@IXVINOR_PAR_EDI_MIVAZA]"
                oRS.DoQuery(sSQL)

                contactNode = partyNode.AppendChild(xmlDoc.CreateElement("InternalDepCode"))
                contactNode.InnerText = oRS.Fields.Item("U_CardCodeMIVAZA").Value.ToString
                If contactNode.InnerText = "" Then
                    Throw New ExceptionSysteme("Votre code partenaire chez MIVAZA n'est pas renseigné dans la table utilisateur @IXVINOR_PAR_EDI_MIVAZA.")
                End If

            Case Else
                Throw New ExceptionSysteme("Ce qualifiant d'intervenant n'est pas géré.")
        End Select

        modFileFormatTools.ReleaseComObject(oRS)

    End Sub

#End Region

#Region "Non Utilisé"

    ''' <summary>
    ''' Every import-side override throws, since the constructor marks the format as not importable;
    ''' GetExtNum is the only one that returns a value, an empty string.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Sub

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

#End Region

#Region "Gestion Master Data"

    ''' <summary>
    ''' Both master data operations throw, matching isMasterDataEnabled being False in the
    ''' constructor.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")

    End Sub

#End Region


End Class
