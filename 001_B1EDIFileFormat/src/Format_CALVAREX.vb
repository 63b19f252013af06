' Exchanges SAP Business One documents between databases as fixed-width text files. GenereDoc
' reads a document and its lines through DI API recordsets and writes them through the nested
' Edi_Documents model. OpenFile parses such a file back into the same model for CreateDocument,
' UpdateDoc, TransformeDoc and the base-number lookups. The shared Doc field carries the built or
' parsed document between these steps, and each import method calls OpenFile first so Doc matches
' the current file. Every exported or imported line is recorded in @IXVINOR_EDI_FLUX, pairing an
' EDI base (type, key, line) with the SAP document produced, which is how later steps find earlier
' results and skip duplicates. CheckInstall and CheckSQLInstall create the tables, fields,
' procedure, function and view these queries rely on.
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

''' <summary>
''' The base class's file name list (Me(0), Me(CptDoc), File) names the files written to Dir, and
''' the first two characters of the first name are read back by GetDocType as the document type.
''' </summary>
Public Class Format_CALVAREX
    Inherits clsFileFormatType

    ''' <summary>
    ''' In-memory form of one flux file: a header record followed by one record per document line,
    ''' all fixed-width. GetStr and ReadDocument must stay column-for-column in step. The header
    ''' takes 870 characters (5+10+10+100+15+100+100+250+3×8+254+2), counting each date as the 8
    ''' characters ReadDocument reads back.
    ''' </summary>
    Private Class Edi_Documents

        ''' <summary>
        ''' Card code, names, contact, comments and item texts are written with CR replaced by '{'
        ''' and LF by '}' so each record stays on one physical line; reading reverses the mapping,
        ''' so a literal brace in the data comes back as a line break.
        ''' </summary>
        Public CardCode As String
        Public Comments As String
        Public DocNumber As String
        Public Docentry As String

        Public Contact As String
        Public CardName As String
        Public NumAtCard As String
        

        ''' <summary>
        ''' In the non-LF export every line overwrites this, so the header carries the base key of
        ''' the last line read.
        ''' </summary>
        Public BaseEntry As String
        Public DocDate As Date
        Public DocDueDate As Date
        Public TaxDate As Date
        ''' <summary>
        ''' Backing store for typeDocument, kept as a plain integer so ReadDocument can assign the
        ''' two-character column directly; values follow En_EdiType, and 0 (Autre) until something
        ''' is set.
        ''' </summary>
        Private Type As Int32 = 0

        Public BaseType As Int32

        ''' <summary>
        ''' Keys are the consecutive integers 0..Count-1 handed out by addLine and ReadDocument;
        ''' GetStr and every caller loop over that range, so lines must never be stored under other
        ''' keys or removed.
        ''' </summary>
        Private _Lines As New Hashtable


        Public Enum En_EdiType
            MatierePremiere = 1
            SousTraitance = 2
            Vide = 3
            Autre = 0
        End Enum
        Public Property typeDocument() As En_EdiType
            Get
                Return CType([Type], En_EdiType)
            End Get
            Set(ByVal value As En_EdiType)
                [Type] = value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing instead of throwing for an index with no line, so indexing past Count
        ''' fails only at the next member access; Doc(i) elsewhere uses this default property.
        ''' </summary>
        Default Public ReadOnly Property Lines(ByVal i As Int32) As Edi_Documents_Lines
            Get
                If _Lines.Contains(i) Then
                    Return CType(_Lines(i), Edi_Documents_Lines)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _Lines.Count
            End Get
        End Property
        Public Class Edi_Documents_Lines

            Public ItemCode As String
            Public ItemName As String
            Public Quantity As Double
            Public Price As Double
            Public LineNum As Integer
            Public baseLine As Integer

            Public ShipDate As Date

            ''' <summary>
            ''' Text fields are cut with Left before padding so an over-long value cannot push later
            ''' columns out of place; the two line numbers are padded to 3 but not cut, so they must
            ''' fit in 3 characters to keep the columns aligned.
            ''' </summary>
            Public Function GetStr() As String
                Dim oBuilder As New Text.StringBuilder

                'Ligne de base
                oBuilder.Append(IXVINOR_ClassLib.Objets.ValClean(baseLine, False, True).PadRight(3, " "))
                'Ligne du document
                oBuilder.Append(IXVINOR_ClassLib.Objets.ValClean(LineNum, False, True).PadRight(3, " "))
                'ItemCode
                oBuilder.Append(Left(ItemCode.Replace(vbCr, "{").Replace(vbLf, "}"), PositionLgItemCode).PadRight(PositionLgItemCode, " "))
                'ItemName
                oBuilder.Append(Left(ItemName.Replace(vbCr, "{").Replace(vbLf, "}"), 100).PadRight(100, " "))
                'Quantity
                oBuilder.Append(IXVINOR_ClassLib.Objets.ValClean(Quantity, False, True).PadRight(PositionLgItemCode, " "))
                'Price
                oBuilder.Append(IXVINOR_ClassLib.Objets.ValClean(Price, False, True).PadRight(PositionLgItemCode, " "))
                'ShipDate
                oBuilder.Append(IXVINOR_ClassLib.Objets.Date2SQL(ShipDate, False, False))

                Return oBuilder.ToString
            End Function

            ''' <summary>
            ''' Consumes the record left to right, cutting each field off the front with Substring;
            ''' the record must carry the full 174 characters, since Substring throws when fewer
            ''' remain, whereas Left just returns what is left.
            ''' </summary>
            Public Shared Function ReadLine(ByVal pStr As String) As Edi_Documents_Lines
                Dim temp As New Edi_Documents_Lines

                'Ligne de base
                temp.baseLine = Left(pStr, 3)
                ' baseLine above and LineNum below rely on implicit string-to-Integer conversion
                ' of the space-padded column, so each column must hold a number.
                pStr = pStr.Substring(3)
                'Ligne du document
                temp.LineNum = Left(pStr, 3)
                pStr = pStr.Substring(3)
                'ItemCode
                temp.ItemCode = Left(pStr, PositionLgItemCode).Replace("{", vbCr).Replace("}", vbLf)
                pStr = pStr.Substring(PositionLgItemCode)
                'ItemName
                temp.ItemName = Left(pStr, 100).Replace("{", vbCr).Replace("}", vbLf)
                pStr = pStr.Substring(100)
                'Quantity
                temp.Quantity = Val(Left(pStr, PositionLgItemCode))
                ' Quantity above and price below go through Val, which skips spaces, stops at the
                ' first character that is not part of a number and always takes '.' as decimal
                ' separator; e.g. '12.5' followed by padding gives 12.5, a blank column gives 0.
                pStr = pStr.Substring(PositionLgItemCode)
                'Price
                temp.Price = Val(Left(pStr, PositionLgItemCode))
                pStr = pStr.Substring(PositionLgItemCode)
                'ShipDate
                temp.ShipDate = SBOTools.DStr2Date(Left(pStr, 8))
                ' The ship date is the last 8 characters and is decoded by SBOTools.DStr2Date;
                ' this final Substring only confirms those 8 characters were present.
                pStr = pStr.Substring(8)

                Return temp
            End Function
        End Class

        Public Function addLine() As Integer
            Dim i As Integer = _Lines.Count

            _Lines.Add(i, New Edi_Documents_Lines())
            Return i
        End Function

        ''' <summary>
        ''' Builds the header record, then puts a line break before each detail record, so the text
        ''' has no trailing newline and ReadDocument sees exactly one header line followed by Count
        ''' detail lines.
        ''' </summary>
        Public Function GetStr() As String
            ' Docentry and DocNumber are padded without Left, so they must already fit in 10 and
            ' 100 characters; the type is written last as two characters, e.g. '1 ' for
            ' MatierePremiere.
            Dim oBuilder As New Text.StringBuilder
            'Type de base
            oBuilder.Append(IXVINOR_ClassLib.Objets.ValClean(BaseType, False, True).PadRight(5, " "))

            'Document de base
            oBuilder.Append(IXVINOR_ClassLib.Objets.ValClean(BaseEntry, False, True).PadRight(10, " "))

            'Clé SAP
            oBuilder.Append(Docentry.ToString.PadRight(10, " "))

            'Numéro Document SAP
            oBuilder.Append(DocNumber.PadRight(100, " "))

            'Cardcode
            oBuilder.Append(Left(CardCode.Replace(vbCr, "{").Replace(vbLf, "}"), PositionEntCardCode).PadRight(PositionEntCardCode, " "))

            'CardName
            oBuilder.Append(Left(CardName.Replace(vbCr, "{").Replace(vbLf, "}"), 100).PadRight(100, " "))

            'NumAtCard
            oBuilder.Append(Left(NumAtCard.Replace(vbCr, "{").Replace(vbLf, "}"), 100).PadRight(100, " "))

            'Contact
            oBuilder.Append(Left(Contact.Replace(vbCr, "{").Replace(vbLf, "}"), 250).PadRight(250, " "))

            'DocDate
            oBuilder.Append(IXVINOR_ClassLib.Objets.Date2SQL(DocDate, False, False))
            'DocDueDate
            oBuilder.Append(IXVINOR_ClassLib.Objets.Date2SQL(DocDueDate, False, False))
            'TaxDate
            oBuilder.Append(IXVINOR_ClassLib.Objets.Date2SQL(TaxDate, False, False))


            'Commentaire
            oBuilder.Append(Left(Comments.Replace(vbCr, "{").Replace(vbLf, "}"), 254).PadRight(254, " "))
            'Type
            oBuilder.Append(Type.ToString.PadRight(2, " "))

            'détail
            For i = 0 To _Lines.Count - 1
                ' StringReader.ReadLine in ReadDocument accepts CR, LF or CRLF as line ends, so
                ' the Environment.NewLine written here splits back correctly.
                oBuilder.AppendLine()
                ' The loop index is an Integer, which matches the boxed Integer keys set by
                ' addLine.
                oBuilder.Append(CType(_Lines(i), Edi_Documents_Lines).GetStr)
            Next

            Return oBuilder.ToString
        End Function

        ''' <summary>
        ''' Parses text produced by GetStr: the first line is the header, every later line up to the
        ''' end is one detail record. Empty input leaves the header line Nothing and the first
        ''' Substring call fails, so the file must not be empty.
        ''' </summary>
        Public Shared Function ReadDocument(ByVal pStr As String) As Edi_Documents
            Dim oReader As New IO.StringReader(pStr)
            Dim temp As New Edi_Documents
            Dim str As String

            'lecture de l'entête
            str = oReader.ReadLine()

            'Type de base
            temp.BaseType = Left(str, 5)
            ' BaseType above comes from implicit conversion of the padded 5-character text.
            str = str.Substring(5)

            'Document de base
            temp.BaseEntry = Left(str, 10)
            ' BaseEntry and Docentry keep their trailing padding as read; SQL Server ignores
            ' trailing spaces in equality comparisons, so the padded text still matches stored
            ' keys in the later queries.
            str = str.Substring(10)

            'Clé SAP
            temp.Docentry = Left(str, 10)
            str = str.Substring(10)

            'Numéro Document SAP
            temp.DocNumber = Left(str, 100)
            ' DocNumber keeps its padding as well; UpdateDoc passes it through StrClean before
            ' using it as the receipt number.
            str = str.Substring(100)

            'Cardcode
            temp.CardCode = Left(str, PositionEntCardCode).Replace("{", vbCr).Replace("}", vbLf)
            ' Card code width comes from PositionEntCardCode (15), the same width GetStr wrote.
            str = str.Substring(PositionEntCardCode)

            'CardName
            temp.CardName = Left(str, 100).Replace("{", vbCr).Replace("}", vbLf)
            str = str.Substring(100)

            'NumAtCard
            temp.NumAtCard = Left(str, 100).Replace("{", vbCr).Replace("}", vbLf)
            str = str.Substring(100)

            'Contact
            temp.Contact = Left(str, 250).Replace("{", vbCr).Replace("}", vbLf)
            str = str.Substring(250)

            'DocDate
            temp.DocDate = SBOTools.DStr2Date(Left(str, 8))
            ' The three dates are consecutive 8-character columns decoded by SBOTools.DStr2Date.
            str = str.Substring(8)
            'DocDueDate
            temp.DocDueDate = SBOTools.DStr2Date(Left(str, 8))
            str = str.Substring(8)
            'TaxDate
            temp.TaxDate = SBOTools.DStr2Date(Left(str, 8))
            str = str.Substring(8)


            'Commentaire
            temp.Comments = Left(str, 254).Replace("{", vbCr).Replace("}", vbLf)
            str = str.Substring(254)
            'Type
            temp.Type = Left(str, 2)
            ' The two-character type converts implicitly into the Int32 backing field, e.g. '3 '
            ' becomes 3, read as Vide by typeDocument.
            str = str.Substring(2)

            'détail
            str = oReader.ReadLine
            ' ReadLine returns Nothing only at the end of the text, which ends the loop; each
            ' record is stored under the current Count, matching the keys addLine would give.
            Do While Not str Is Nothing
                temp._Lines.Add(temp.Count, Edi_Documents_Lines.ReadLine(str))
                str = oReader.ReadLine
            Loop

            Return temp
        End Function
    End Class

    ''' <summary>
    ''' State shared between export and import: GenereDoc replaces it for each document it writes,
    ''' and OpenFile replaces it with the parsed current file before any import method reads it.
    ''' </summary>
    Private Doc As New Edi_Documents
    ''' <summary>
    ''' Width of the card code column in the header record.
    ''' </summary>
    Private Const PositionEntCardCode As Integer = 15
    Private Const PositionEntDocDate As Integer = 23
    Private Const PositionEntDocDueDate As Integer = 31
    Private Const PositionEntTaxDate As Integer = 39
    Private Const PositionEntRemarques As Integer = 293
    Private Const PositionEntType As Integer = 295
    Private Const PositionEntID As Integer = 305
    Private Const PositionEntIDName As Integer = 405


    ''' <summary>
    ''' Width of the item code, quantity and price columns in line records, and also the size given
    ''' to several key fields in CheckInstall; changing it changes the file layout and the field
    ''' sizes of new installations together.
    ''' </summary>
    Private Const PositionLgItemCode As Integer = 20
    Private Const PositionLgItemName As Integer = 120
    Private Const PositionLgQte As Integer = 140
    Private Const PositionLgPrice As Integer = 160
    Private Const PositionLgID As Integer = 163

    Private Const PositionLgBase As Integer = 173
    Private Const PositionLgBaseLg As Integer = 176
    Private Const PositionLgBaseTp As Integer = 181

    ''' <summary>
    ''' Marks the format as usable for both export and import, without concatenation or master data;
    ''' FormatID identifies this format.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
        FormatID = "FLUX_CALVAREX"
        FormatName = "Flux interco. Calvarex"
    End Sub

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property


    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' One document per file; even when the LF export writes several files, each holds a single
    ''' document.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Keeps a copy of the first file beside it with '-SAV.txt' replacing the extension, e.g.
    ''' 'CF_12_x.txt' becomes 'CF_12_x-SAV.txt'; the name must contain a dot, since LastIndexOf
    ''' returning -1 makes Substring throw.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim tmp = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.txt"
        ' An older backup is deleted first because File.Copy without overwrite throws when the
        ' target exists.
        If IO.File.Exists(tmp) Then
            IO.File.Delete(tmp)
        End If
        ' Without an encoding the bytes are copied unchanged; with one, the file is decoded with
        ' it and rewritten as Unicode.
        If pEncoding Is Nothing Then
            System.IO.File.Copy(DirDest & Me(0), tmp)
        Else
            IXVINOR_ClassLib.Objets.FileWrite(tmp, IXVINOR_ClassLib.Objets.FileRead(DirDest & Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub

    ''' <summary>
    ''' Creates, when absent, every user table and field the flux queries use. Each block creates
    ''' the DI API metadata object, fills it, calls Add and, on a non-zero result, releases the COM
    ''' object before throwing with the company's last error. Tables are created before their fields
    ''' because a field's TableName must name an existing user table.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        ' Base tables and fields first; this override only adds those of this format.
        MyBase.CheckInstall(oCompany)

        Dim oUDTP As SAPbobsCOM.UserTablesMD
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        ' Parameter table read by CreateDocument: one row supplies the partner and the warehouse
        ' for each flux type, and only rows whose partner and warehouse both exist are used.
        If Not SBOTools.UDTExists("IXVINOR_EDI_PL_PARAMS") Then
            oUDTP = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDTP.TableName = "IXVINOR_EDI_PL_PARAMS"
            oUDTP.TableDescription = "Paramètres EDI (PL)"
            oUDTP.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUDTP.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDTP)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDTP)
        End If
        ' Warehouse codes, 10 characters each; CreateDocument reads StockFluxMP, StockFluxST or
        ' StockFluxV according to the file's flux type.
        If Not SBOTools.UDFExists("IXVINOR_EDI_PL_PARAMS", "StockFluxMP") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PL_PARAMS"
            oUDF.Name = "StockFluxMP"
            oUDF.Description = "Magasin ""Matière première"""
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_PL_PARAMS", "StockFluxST") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PL_PARAMS"
            oUDF.Name = "StockFluxST"
            oUDF.Description = "Magasin ""Sous traitance"""
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_PL_PARAMS", "StockFluxV") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PL_PARAMS"
            oUDF.Name = "StockFluxV"
            oUDF.Description = "Magasin ""Vide"""
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        ' Supplier code used for MatierePremiere and Vide imports; 15 characters, the same as the
        ' card code column of the file.
        If Not SBOTools.UDFExists("IXVINOR_EDI_PL_PARAMS", "Fournisseur") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PL_PARAMS"
            oUDF.Name = "Fournisseur"
            oUDF.Description = "Fournisseur"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 15
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        ' Customer code used for SousTraitance imports, which create sales orders.
        If Not SBOTools.UDFExists("IXVINOR_EDI_PL_PARAMS", "Client") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PL_PARAMS"
            oUDF.Name = "Client"
            oUDF.Description = "Client"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 15
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If


        ' Link table: the EDI_bs* fields identify the base document and line on the sending side,
        ' the SAP_* fields the document and line produced in this database. GenereDoc and
        ' CreateDocument insert rows; GetBaseNum, GetTypeBaseNum, UpdateDoc, the LF export and
        ' CreateDocument's duplicate check read them.
        If Not SBOTools.UDTExists("IXVINOR_EDI_FLUX") Then
            oUDTP = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDTP.TableName = "IXVINOR_EDI_FLUX"
            oUDTP.TableDescription = "Liens documents EDI"
            oUDTP.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUDTP.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDTP)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDTP)
        End If

        ' Single-character flux type; its four valid values are set in the same Add call.
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "EDI_Type") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "EDI_Type"
            oUDF.Description = "Type de flux"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            ' These values mirror En_EdiType and the codes returned by
            ' IXVINOR_EDIPRL_fnGetDocumentType.
            oUDF.ValidValues.Value = "1"
            oUDF.ValidValues.Description = "Matiere Premiere"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "2"
            oUDF.ValidValues.Description = "Sous traitance"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "3"
            oUDF.ValidValues.Description = "Gesiton du vide"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "0"
            oUDF.ValidValues.Description = "Non définis"
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        Else
            ' An existing field lacking the value '0' is loaded by key and given the values 2, 3
            ' and 0 through Update, leaving the field itself in place; a field that already lists
            ' '0' is left untouched.
            If Not SBOTools.ValidValueExists("IXVINOR_EDI_FLUX", "EDI_Type", "0") Then
                oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                If oUDF.GetByKey("@IXVINOR_EDI_FLUX", SBOTools.GetFieldID("IXVINOR_EDI_FLUX", "EDI_Type")) Then
                    oUDF.ValidValues.Add()
                    oUDF.ValidValues.Value = "2"
                    oUDF.ValidValues.Description = "Sous traitance"
                    oUDF.ValidValues.Add()
                    oUDF.ValidValues.Value = "3"
                    oUDF.ValidValues.Description = "Gesiton du vide"
                    oUDF.ValidValues.Add()
                    oUDF.ValidValues.Value = "0"
                    oUDF.ValidValues.Description = "Non définis"
                    If oUDF.Update <> 0 Then
                        Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
                    End If
                End If
                modFileFormatTools.ReleaseComObject(oUDF)
            End If
        End If

        ' Sending document type, three characters, e.g. '22' or '67' as written by GenereDoc and
        ' CreateDocument.
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "EDI_bsDocType") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "EDI_bsDocType"
            oUDF.Description = "Type de base EDI"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 3
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Sending document key, sized by PositionLgItemCode.
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "EDI_bsDocEntry") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "EDI_bsDocEntry"
            oUDF.Description = "Clé de base EDI"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = PositionLgItemCode
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        ' Sending line number; UpdateDoc uses it to look up the ship date of the matching file
        ' line.
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "EDI_bsDocLine") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "EDI_bsDocLine"
            oUDF.Description = "Ligne de base EDI"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUDF.EditSize = 5
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Object type of the document produced here, e.g. '22' as UpdateDoc filters on.
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "SAP_DocType") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "SAP_DocType"
            oUDF.Description = "Type de document généré"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 3
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Key of the document produced, stored as text so it compares with the quoted DocEntry
        ' values in the queries.
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "SAP_DocEntry") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "SAP_DocEntry"
            oUDF.Description = "Clé de document généré"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = PositionLgItemCode
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_FLUX", "SAP_DocLine") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_FLUX"
            oUDF.Name = "SAP_DocLine"
            oUDF.Description = "Ligne de document généré"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUDF.EditSize = 5
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If


        ' User fields defined on OINV/INV1 apply to all marketing documents. That is why purchase
        ' and sales orders created below can set U_IXVINOR_OBVITOR_* and U_IXVINOR_BsLineNum.
        If Not SBOTools.UDFExists("OINV", "IXVINOR_OBVITOR_Contact") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OINV"
            oUDF.Name = "IXVINOR_OBVITOR_Contact"
            oUDF.Description = "Contact document source"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 50
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        If Not SBOTools.UDFExists("OINV", "IXVINOR_OBVITOR_BaseDesc") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OINV"
            oUDF.Name = "IXVINOR_OBVITOR_BaseDesc"
            oUDF.Description = "Document source EDI"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("INV1", "IXVINOR_BsLineNum") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "INV1"
            oUDF.Name = "IXVINOR_BsLineNum"
            oUDF.Description = "Ligne de base EDI"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUDF.EditSize = 10
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Receipt quantities recorded against stock transfer lines for the Vide flux; UpdateDoc
        ' fills it and the view IXVINOR_vwStockTransfertRecep totals it.
        If Not SBOTools.UDTExists("IXVINOR_TRFReception") Then
            oUDTP = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDTP.TableName = "IXVINOR_TRFReception"
            oUDTP.TableDescription = "Réceptions flux vide"
            oUDTP.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUDTP.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDTP)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDTP)
        End If

        ' Stock transfer key and line that each receipt row belongs to.
        If Not SBOTools.UDFExists("IXVINOR_TRFReception", "BsTrfKey") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_TRFReception"
            oUDF.Name = "BsTrfKey"
            oUDF.Description = "Clé transfert de stock"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = PositionLgItemCode
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
        If Not SBOTools.UDFExists("IXVINOR_TRFReception", "BsTrfLine") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_TRFReception"
            oUDF.Name = "BsTrfLine"
            oUDF.Description = "Ligne transfert de stock"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUDF.EditSize = 5
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Receipt number taken from the file's DocNumber; UpdateDoc deletes by this value before
        ' re-inserting, so reprocessing the same receipt replaces its rows.
        If Not SBOTools.UDFExists("IXVINOR_TRFReception", "EDI_ReceptNum") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_TRFReception"
            oUDF.Name = "EDI_ReceptNum"
            oUDF.Description = "Réception EDI n°"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 200
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Quantity received, a float with the quantity subtype.
        If Not SBOTools.UDFExists("IXVINOR_TRFReception", "Qte") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_TRFReception"
            oUDF.Name = "Qte"
            oUDF.Description = "Qte réceptionnée"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

    End Sub

    ''' <summary>
    ''' Installs the SQL objects: redefines the export-flag procedure on every run, and creates the
    ''' document-type function and the receipt view only when they are missing, so a changed body of
    ''' those two reaches a database only after the object is dropped.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        ' ALTER PROC needs the procedure to exist already. For object types 67, 22 and 20 on add
        ' or update it resets export flags in OWTR, OPOR and OPDN: rows whose stored entry or type
        ' no longer match DocEntry/ObjType get the default TOEXP, ISEXP 'N' and a fresh
        ' ENTRY/TYPE, and rows not exported lose date, status and ID. The updates are not filtered
        ' on @docentry and run over whole tables; only the last three depend on the object type.
        cn.Execute("Alter proc [dbo].[IXVINOR_EDI_spCheckZU] " & vbCrLf &
            "@object_type nvarchar(20), " & vbTab & vbTab & vbTab & vbTab & "-- SBO Object Type " & vbCrLf &
            "@transaction_type nchar(1)," & vbTab & vbTab & vbTab & "-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose " & vbCrLf &
            "@list_of_cols_val_tab_del nvarchar(255) " & vbCrLf &
            "AS " & vbCrLf &
            "begin " & vbCrLf &
            "IF ((@object_type in ('67','22','20')) AND ((@transaction_type='A') OR (@transaction_type='U'))) --On ne met pas les factures et avoir (13,14) parceque OSRI n'est lié qu'aux BL/retour et non aux factures --finallement si, on les met, parceque pour une facture qui ne vient pas d'un BL c'est le cas. Par contre on ne fait l'update que si la zone était précédemment vide. " & vbCrLf &
            "     BEGIN " & vbCrLf &
            vbTab & vbTab & "DECLARE @docentry INT " & vbCrLf &
            vbTab & vbTab & "DECLARE @doctype INT " & vbCrLf &
            vbTab & vbTab & "DECLARE @Default char(1) " & vbCrLf &
            vbTab & vbTab & "SELECT @doctype=CAST(@object_type AS INT) " & vbCrLf &
            vbTab & vbTab & "SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf &
            vbTab & vbTab & "Select @Default=Dflt from CUFD where TableID='OINV' and AliasID='IXVINOR_B1E_TOEXP'; " & vbCrLf &
            vbTab & vbTab & "--Remise à zero des valeurs si clé systeme différent de clé de controle " & vbCrLf &
            vbTab & vbTab & "UPDATE OWTR SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf &
            vbTab & vbTab & "UPDATE OPOR SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf &
            vbTab & vbTab & "UPDATE OPDN SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf &
            vbTab & vbTab & "--Remise à zéro des valeur si on ne souhaite pas exporté le document " & vbCrLf &
            vbTab & vbTab & "UPDATE OWTR SET U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf &
            vbTab & vbTab & "UPDATE OPOR SET U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf &
            vbTab & vbTab & "UPDATE OPDN SET U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf &
            vbTab & vbTab & "--Cohérence DB Date et ID Export vide si Export <> Succés " & vbCrLf &
            vbTab & vbTab & "IF (@DocType=67) UPDATE OWTR SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf &
            vbTab & vbTab & "IF (@DocType=22) UPDATE OPOR SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf &
            vbTab & vbTab & "IF (@DocType=20) UPDATE OPDN SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf &
            "     End " & vbCrLf &
            "End ")


        ' object_id with type 'FN' finds a scalar function; an empty recordset (EOF) means it is
        ' missing.
        Dim oRes = cn.Execute("select 1 from sys.objects where object_id = object_id('IXVINOR_EDIPRL_fnGetDocumentType','FN')")
        If oRes.EOF Then
            ' Classifies a document: a purchase order (22) whose lines all use warehouse 'PL_68'
            ' gives '1', any other existing purchase order '2', a stock transfer (67) with Filler
            ' 'PL' and all lines in 'PL_68' gives '3', anything else '0'. E.g. an order with two
            ' lines in 'PL_68' and one elsewhere fails the NOT EXISTS test and gets '2'. The
            ' result is char(2), so '1' comes back as '1 '.
            cn.Execute(
            "Create Function [dbo].[IXVINOR_EDIPRL_fnGetDocumentType] (@DocType as integer,@DocEntry integer) " & vbCrLf &
            "returns Char(2) " & vbCrLf &
            "as " & vbCrLf &
            "begin  " & vbCrLf &
            "    --flux Matiere Premiere = 1 " & vbCrLf &
            "    --flux Sous traitance = 2 " & vbCrLf &
            "    --flux Gesiton du vide = 3 " & vbCrLf &
            "    --flux Non définis = 0 " & vbCrLf &
            "Declare @return as char(2) " & vbCrLf &
            "set @return='0' " & vbCrLf &
            "If @DocType = 22 Select @return = '1' from OPOR where DocEntry=@DocEntry and exists (select 1 from POR1 where WhsCode='PL_68' and DocEntry=@DocEntry) and not exists (select 1 from POR1 where WhsCode<>'PL_68' and DocEntry=@DocEntry) " & vbCrLf &
            "If @DocType = 22 Select @return = '2' from OPOR where DocEntry=@DocEntry and @return<>'1' " & vbCrLf &
            "If @DocType = 67 Select @return = '3' from OWTR where DocEntry=@DocEntry and Filler='PL' and exists (select 1 from WTR1 where WhsCode='PL_68' and DocEntry=@DocEntry) and not exists (select 1 from WTR1 where WhsCode<>'PL_68' and DocEntry=@DocEntry) " & vbCrLf &
            "return @return " & vbCrLf &
            "end")
        End If


        ' View summing received quantities per transfer key and line, read against stock transfer
        ' lines.
        oRes = cn.Execute("Select 1 from sys.views where name ='IXVINOR_vwStockTransfertRecep' ")
        If oRes.EOF Then
            cn.Execute("Create view IXVINOR_vwStockTransfertRecep as " & vbCrLf &
            "Select U_BsTrfKey as DocEntry, U_bsTrfLine as LineNum, Sum(U_Qte) as 'Receptions' " & vbCrLf &
            "from [@IXVINOR_TRFRECEPTION]  " & vbCrLf &
            "group by  U_BsTrfKey , U_bsTrfLine")
        End If

    End Sub

    ''' <summary>
    ''' Exports one SAP document. For any type other than LF the document becomes its own EDI base:
    ''' one file, and one link row per line pointing to itself. For LF (a receipt read from PDN1)
    ''' lines are grouped by the link rows of their base lines, one file per group of base type,
    ''' base key and flux type 1 or 3. Errors are not rethrown: the message goes to LastErrorString
    ''' and the file list is cleared.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Try
            Dim oRs As SAPbobsCOM.Recordset
            Dim StrSQL As String
            oRs = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            'Si le document est déjà archivé, on commence par le supprimer complétement pour ne pas avoir de problèmes de duplication
            oRs.DoQuery("Delete  from [@IXVINOR_EDI_FLUX] where [U_SAP_DocType]='" & DocType.ObjType & "' and  [U_SAP_DocEntry]='" & DocEntry.ToString & "'")

            ' TypeCourt also prefixes the file name, which is how import later tells CF from LF.
            If DocType.TypeCourt <> "LF" Then
                ' The function call classifies the document in the same query, and the OCPR left
                ' join keeps documents without a contact person.
                oRs.DoQuery("Select  T1.DocEntry,T1.CardCode,T1.cardName,T1.NumAtCard, T1.DocDate,T1.DocDueDate, T1.TaxDate, T1.Comments, T1.DocNum ,T2.Name Contact,T2.Tel1,T2.E_MailL, " & _
" dbo.IXVINOR_EDIPRL_fnGetDocumentType('" & DocType.ObjType & "', " & DocEntry.ToString & ") Type from O" & DocType.TableName & " T1 left Join OCPR T2 on T2.cntctCode=T1.cntctCode Where T1.DocEntry=" & DocEntry.ToString)

                ' A fresh model per document, so nothing from a previous export carries over.
                Doc = New Edi_Documents

                ' Documents classified '0' produce no file; the File.Count check at the end then
                ' reports that no flux data was found.
                If Not oRs.EoF And oRs.Fields.Item("Type").Value <> 0 Then
                    'Première ligne d'entête
                    Doc.CardCode = oRs.Fields.Item("CardCode").Value
                    Doc.CardName = oRs.Fields.Item("cardName").Value
                    Doc.NumAtCard = oRs.Fields.Item("NumAtCard").Value
                    Doc.Contact = oRs.Fields.Item("Contact").Value
                    ' Phone and e-mail are appended to the contact text when present; GetStr cuts
                    ' the result to 250 characters.
                    If oRs.Fields.Item("Tel1").Value <> "" Then Doc.Contact += " Tel. : " + oRs.Fields.Item("Tel1").Value
                    If oRs.Fields.Item("E_MailL").Value <> "" Then Doc.Contact += " Email : " + oRs.Fields.Item("E_MailL").Value

                    Doc.DocDate = oRs.Fields.Item("DocDate").Value
                    Doc.DocDueDate = oRs.Fields.Item("DocDueDate").Value
                    Doc.TaxDate = oRs.Fields.Item("TaxDate").Value
                    Doc.Comments = oRs.Fields.Item("Comments").Value
                    Doc.typeDocument = oRs.Fields.Item("Type").Value
                    Doc.Docentry = oRs.Fields.Item("DocEntry").Value
                    'Création flux base
                    Doc.DocNumber = DocType.TypeLong & " n° " & oRs.Fields.Item("DocNum").Value.ToString

                    ' File name is TypeCourt, DocNum and the current date, e.g.
                    ' CF_1234_<date>.txt; GetDocType later reads back its first two characters.
                    Me(0) = DocType.TypeCourt & "_" & oRs.Fields.Item("DocNum").Value.ToString & "_" & Objets.Date2SQL(DateTime.Now, False, False) & ".txt"


                    ' The line table is the header table name without its leading 'O' plus '1',
                    ' e.g. header OPOR, lines POR1.
                    oRs.DoQuery("Select LineNum, ItemCode,shipdate, Dscription,Quantity,Price, BaseEntry, BaseLine, BaseType  from " & DocType.TableName & "1 Where DocEntry=" & DocEntry.ToString)
                    StrSQL = ""
                    Do Until oRs.EoF
                        Doc.BaseEntry = oRs.Fields.Item("BaseEntry").Value
                        Doc.BaseType = oRs.Fields.Item("BaseType").Value

                        Dim tmp = Doc.addLine
                        Doc.Lines(tmp).ItemCode = oRs.Fields.Item("ItemCode").Value
                        Doc.Lines(tmp).ItemName = oRs.Fields.Item("Dscription").Value
                        Doc.Lines(tmp).ShipDate = oRs.Fields.Item("ShipDate").Value

                        Doc.Lines(tmp).Quantity = oRs.Fields.Item("Quantity").Value
                        Doc.Lines(tmp).Price = oRs.Fields.Item("Price").Value
                        Doc.Lines(tmp).LineNum = oRs.Fields.Item("LineNum").Value
                        Doc.Lines(tmp).baseLine = oRs.Fields.Item("BaseLine").Value

                        ' Each INSERT computes Code as MAX(Code)+1 over the table; the statements
                        ' are collected here and run as one batch after the file is written, each
                        ' seeing the rows inserted before it, e.g. with max code 40 and three
                        ' lines the rows get 41, 42 and 43. EDI side and SAP side hold the same
                        ' type, key and line.
                        StrSQL = StrSQL & vbCrLf & "INSERT INTO [@IXVINOR_EDI_FLUX] ([Code] ,[Name] ,[U_EDI_Type] ,[U_EDI_bsDocType],[U_EDI_bsDocEntry],[U_EDI_bsDocLine],[U_SAP_DocType],[U_SAP_DocEntry],[U_SAP_DocLine]) select cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  '" & (CInt(Doc.typeDocument)).ToString & "' , '" & DocType.ObjType & "','" & Doc.Docentry & "','" & oRs.Fields.Item("LineNum").Value.ToString & "', '" & DocType.ObjType & "','" & Doc.Docentry & "','" & oRs.Fields.Item("LineNum").Value.ToString & "' from [@IXVINOR_EDI_FLUX] "
                        oRs.MoveNext()
                    Loop
                    ' Written in ISO-8859-1 under Dir; the link rows are inserted only after the
                    ' write succeeds, so a failed write adds no new link rows.
                    Objets.FileWrite(Dir & "\" & Me(0), Doc.GetStr, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))


                    oRs.DoQuery(StrSQL)
                End If


            Else
                ' Finds each distinct EDI base reached through the receipt's lines: a PDN1 line
                ' matches a link row when its base document, type and line equal the row's SAP
                ' side, and only flux types 1 and 3 are kept.
                Dim oRsB1 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                'Sélection des propriétés des documents : la clé, mais aussi le type
                oRsB1.DoQuery("select  U_EDI_BsDocType, U_EDI_BsDocEntry, U_EDI_Type from PDN1 T0 Inner join [@IXVINOR_EDI_FLUX] T1 on T0.BaseEntry = T1.U_SAP_DocEntry and T0.basetype = T1.U_SAP_DocType and T0.BaseLine = T1.U_SAP_DocLine Where T0.DocEntry='" & DocEntry.ToString & "' and U_EDI_Type in ('1','3') group by  U_EDI_BsDocType, U_EDI_BsDocEntry, U_EDI_Type ")

                ' Counts files actually written and numbers their names, so TypeCourt is followed
                ' by the index, e.g. LF0_..., LF1_....
                Dim CptDoc As Integer = 0
                Do Until oRsB1.EoF
                    ' The receipt header is re-read for every group because oRs is reused for the
                    ' line query inside the loop.
                    oRs.DoQuery("Select T1.DocEntry,T1.CardCode,T1.cardName,T1.NumAtCard, T1.DocDate,T1.DocDueDate, T1.TaxDate, T1.Comments, T1.DocNum ,T2.Name Contact from O" & DocType.TableName & " T1 left Join OCPR T2 on T2.cntctCode=T1.cntctCode Where T1.DocEntry=" & DocEntry.ToString)

                    Doc = New Edi_Documents

                    If Not oRs.EoF Then
                        'Première ligne d'entête
                        Doc.CardCode = oRs.Fields.Item("CardCode").Value
                        Doc.CardName = oRs.Fields.Item("cardName").Value
                        Doc.NumAtCard = oRs.Fields.Item("NumAtCard").Value
                        Doc.Contact = oRs.Fields.Item("Contact").Value
                        Doc.DocDate = oRs.Fields.Item("DocDate").Value
                        Doc.DocDueDate = oRs.Fields.Item("DocDueDate").Value
                        Doc.TaxDate = oRs.Fields.Item("TaxDate").Value
                        Doc.Comments = oRs.Fields.Item("Comments").Value
                        Doc.Docentry = oRs.Fields.Item("DocEntry").Value
                        'Création flux base
                        Doc.DocNumber = DocType.TypeLong & " n° " & oRs.Fields.Item("DocNum").Value.ToString

                        ' Type and base come from the group, not from the receipt, so each file
                        ' points at its own EDI base.
                        Doc.typeDocument = oRsB1.Fields.Item("U_EDI_Type").Value
                        Doc.BaseEntry = oRsB1.Fields.Item("U_EDI_BsDocEntry").Value
                        Doc.BaseType = oRsB1.Fields.Item("U_EDI_BsDocType").Value
                        ' When a group writes no file, its name slot is reused by the next group,
                        ' because CptDoc advances only after a write.
                        Me(CptDoc) = DocType.TypeCourt & CptDoc.ToString & "_" & oRs.Fields.Item("DocNum").Value.ToString & "_" & Objets.Date2SQL(DateTime.Now, False, False) & ".txt"


                        ' Receipt lines of this group only; U_EDI_BsDocLine gives the sending
                        ' line, stored as baseLine.
                        oRs.DoQuery("Select T0.LineNum, T0.ItemCode,T0.shipdate, T0.Dscription,T0.Quantity,T0.Price , U_EDI_BsDocLine from PDN1 T0 Inner join [@IXVINOR_EDI_FLUX] T1 on T0.BaseEntry = T1.U_SAP_DocEntry and T0.basetype = T1.U_SAP_DocType and T0.BaseLine = T1.U_SAP_DocLine  Where DocEntry=" & DocEntry.ToString & " and T1.U_EDI_BsDocType='" & Doc.BaseType.ToString & "' and U_Edi_BsDocEntry='" & Replace(Doc.BaseEntry, "'", "''") & "' and U_Edi_Type='" & (CInt(Doc.typeDocument)).ToString & "' ")
                        StrSQL = ""
                        Do Until oRs.EoF
                            Dim tmp = Doc.addLine
                            Doc.Lines(tmp).ItemCode = oRs.Fields.Item("ItemCode").Value
                            Doc.Lines(tmp).ItemName = oRs.Fields.Item("Dscription").Value
                            Doc.Lines(tmp).ShipDate = oRs.Fields.Item("ShipDate").Value

                            Doc.Lines(tmp).Quantity = oRs.Fields.Item("Quantity").Value
                            Doc.Lines(tmp).Price = oRs.Fields.Item("Price").Value
                            Doc.Lines(tmp).LineNum = oRs.Fields.Item("LineNum").Value
                            Doc.Lines(tmp).baseLine = oRs.Fields.Item("U_EDI_BsDocLine").Value

                            ' Links the EDI base line to the receipt line, one row per receipt
                            ' line, with the same MAX+1 code scheme as above.
                            StrSQL = StrSQL & vbCrLf & "INSERT INTO [@IXVINOR_EDI_FLUX] ([Code] ,[Name] ,[U_EDI_Type] ,[U_EDI_bsDocType],[U_EDI_bsDocEntry],[U_EDI_bsDocLine],[U_SAP_DocType],[U_SAP_DocEntry],[U_SAP_DocLine]) select cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  '" & (CInt(Doc.typeDocument)).ToString & "' , '" & Doc.BaseType.ToString & "','" & Replace(Doc.BaseEntry, "'", "''") & "','" & Doc(tmp).baseLine.ToString & "', '" & DocType.ObjType & "','" & Replace(Doc.Docentry, "'", "''") & "','" & oRs.Fields.Item("LineNum").Value.ToString & "' from [@IXVINOR_EDI_FLUX] "
                            oRs.MoveNext()
                        Loop

                        ' Here the link rows are inserted before the file is written, the reverse
                        ' of the non-LF branch.
                        oRs.DoQuery(StrSQL)

                        ' A group with no matching lines writes no file.
                        If Doc.Count > 0 Then
                            Objets.FileWrite(Dir & "\" & Me(CptDoc), Doc.GetStr, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
                            CptDoc += 1
                        End If
                    End If
                    oRsB1.MoveNext()
                Loop
            End If
            ' An empty file list means neither branch produced a file; the message is left for the
            ' caller while the method returns normally.
            If File.Count = 0 Then
                LastErrorString = "Ce document ne contient pas de données liés à un flux"

            End If

        Catch ex As Exception
            ' Clearing the list makes a failed export report no files, even when the LF loop
            ' already wrote some.
            LastErrorString = ex.Message
            File.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' The base reads the current file into FileString; the header and lines are then parsed into
    ''' Doc, replacing its previous content.
    ''' </summary>
    Protected Overrides Sub OpenFile()
        MyBase.OpenFile()
        Doc = Edi_Documents.ReadDocument(FileString)
    End Sub


    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    ''' <summary>
    ''' Returns the DocNum of the document this database created for the file's EDI base, or
    ''' Nothing. The dummy query leaves an empty recordset, so when no case below runs the EoF test
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        Dim oRSTemp = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRSTemp.DoQuery("Select 1 where 1=2")

        Select Case Doc.typeDocument
            Case Edi_Documents.En_EdiType.MatierePremiere
                ' A CF file carries the sending order key in Docentry; only open purchase orders
                ' linked to EDI base type 22 with that key count.
                If GetDocType(0, ocomp) = "CF" Then
                    oRSTemp.DoQuery("Select DocNum from OPOR T0 inner join [@IXVINOR_EDI_FLUX] T1 on T0.DocEntry=T1.U_SAP_DocEntry and T0.ObjType=T1.U_SAP_DocType where T1.U_EDI_BsDocType='22' and T1.U_EDI_BsDocEntry='" & Replace(Doc.Docentry, "'", "''") & "' and U_EDI_Type='" & (CInt(Doc.typeDocument)).ToString & "' and T0.docStatus='O'")
                End If
                ' An LF file carries the sending order key in BaseEntry instead, set from the link
                ' group during export.
                If GetDocType(0, ocomp) = "LF" Then
                    oRSTemp.DoQuery("Select DocNum from OPOR T0 inner join [@IXVINOR_EDI_FLUX] T1 on T0.DocEntry=T1.U_SAP_DocEntry and T0.ObjType=T1.U_SAP_DocType where T1.U_EDI_BsDocType='22' and T1.U_EDI_BsDocEntry='" & Replace(Doc.BaseEntry, "'", "''") & "' and U_EDI_Type='" & (CInt(Doc.typeDocument)).ToString & "' and T0.docStatus='O'")
                End If
            Case Edi_Documents.En_EdiType.Vide
                ' Vide receipts look for a stock transfer linked to EDI base type 67, with no
                ' status filter.
                If GetDocType(0, ocomp) = "LF" Then
                    oRSTemp.DoQuery("Select DocNum from OWTR T0 inner join [@IXVINOR_EDI_FLUX] T1 on T0.DocEntry=T1.U_SAP_DocEntry and T0.ObjType=T1.U_SAP_DocType where T1.U_EDI_BsDocType='67' and T1.U_EDI_BsDocEntry='" & Replace(Doc.BaseEntry, "'", "''") & "' and U_EDI_Type='" & (CInt(Doc.typeDocument)).ToString & "'")
                End If
        End Select

        ' Only the first matching row is returned.
        If Not oRSTemp.EoF Then
            Return oRSTemp.Fields.Item(0).Value.ToString
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Same lookups as GetBaseNum, returning the literal code of the document found ('CF' for
    ''' purchase orders, 'TS' for stock transfers) instead of its number.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        Dim oRSTemp = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRSTemp.DoQuery("Select 1 where 1=2")

        Select Case Doc.typeDocument
            Case Edi_Documents.En_EdiType.MatierePremiere
                If GetDocType(0, ocomp) = "CF" Then
                    oRSTemp.DoQuery("Select 'CF' from OPOR T0 inner join [@IXVINOR_EDI_FLUX] T1 on T0.DocEntry=T1.U_SAP_DocEntry and T0.ObjType=T1.U_SAP_DocType where T1.U_EDI_BsDocType='22' and T1.U_EDI_BsDocEntry='" & Replace(Doc.Docentry, "'", "''") & "' and U_EDI_Type='" & (CInt(Doc.typeDocument)).ToString & "' and T0.docStatus='O'")
                End If
                If GetDocType(0, ocomp) = "LF" Then
                    oRSTemp.DoQuery("Select 'CF' from OPOR T0 inner join [@IXVINOR_EDI_FLUX] T1 on T0.DocEntry=T1.U_SAP_DocEntry and T0.ObjType=T1.U_SAP_DocType where T1.U_EDI_BsDocType='22' and T1.U_EDI_BsDocEntry='" & Replace(Doc.BaseEntry, "'", "''") & "' and U_EDI_Type='" & (CInt(Doc.typeDocument)).ToString & "' and T0.docStatus='O'")
                End If
            Case Edi_Documents.En_EdiType.Vide
                If GetDocType(0, ocomp) = "LF" Then
                    oRSTemp.DoQuery("Select 'TS' from OWTR T0 inner join [@IXVINOR_EDI_FLUX] T1 on T0.DocEntry=T1.U_SAP_DocEntry and T0.ObjType=T1.U_SAP_DocType where T1.U_EDI_BsDocType='67' and T1.U_EDI_BsDocEntry='" & Replace(Doc.BaseEntry, "'", "''") & "' and U_EDI_Type='" & (CInt(Doc.typeDocument)).ToString & "'")
                End If
        End Select

        If Not oRSTemp.EoF Then
            Return oRSTemp.Fields.Item(0).Value.ToString
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Ignores both arguments and returns the first two characters of the first file name, e.g.
    ''' 'LF' for 'LF0_1234_...txt'; every import method branches on it.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return Me(0).Substring(0, 2)
    End Function

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer

    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New Exception("La fonction GetItemCode n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer

    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

    ''' <summary>
    ''' Creates the receiving document from the file. The sending type must be 22 or 67; the flux
    ''' type then decides which target object accepts it (MatierePremiere and Vide: purchase order,
    ''' SousTraitance: sales order), and any other target returns Ignore. After a successful Add it
    ''' records one link row per created line, so a second import of the same file returns Ignore.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtract As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        OpenFile()

        Dim DocumentInfos As clsDocTypeDefinition
        ' Definitions are loaded before DocList is indexed by the file's two-letter type.
        clsDocTypeDefinition.LoadDocDefinition()

        DocumentInfos = clsDocTypeDefinition.DocList(GetDocType(0, ocomp))

        If DocumentInfos.ObjType <> "22" And DocumentInfos.ObjType <> "67" Then
            Throw New ExceptionSysteme("La création de document n'est pas géré pour le type de document " & GetDocType(0, ocomp))
        End If
        ' Each flux type accepts only one target object; the same file passed with another
        ' document object is ignored rather than rejected.
        If Doc.typeDocument = Edi_Documents.En_EdiType.MatierePremiere And Not oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseOrders Then Return en_ResultType.Ignore
        If Doc.typeDocument = Edi_Documents.En_EdiType.SousTraitance And Not oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then Return en_ResultType.Ignore
        If Doc.typeDocument = Edi_Documents.En_EdiType.Vide And Not oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseOrders Then Return en_ResultType.Ignore
        If Doc.typeDocument = Edi_Documents.En_EdiType.Autre Then Throw New ExceptionSBO("L'import définis n'est pas géré.")


        Dim oRsSys = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Duplicate check: any link row with this sending type and key means the file was already
        ' imported.
        oRsSys.DoQuery("Select 1 from [@IXVINOR_EDI_FLUX] where [U_EDI_bsDocType]='" & DocumentInfos.ObjType & "' and [U_EDI_bsDocEntry]='" & Replace(Doc.Docentry, "'", "''") & "'")
        If Not oRsSys.EoF Then Return en_ResultType.Ignore

        Select Case Doc.typeDocument
            Case Edi_Documents.En_EdiType.MatierePremiere
                ' Only parameter rows whose partner exists in OCRD and whose warehouse exists in
                ' OWHS qualify; column 0 is the partner, column 1 the warehouse used on every
                ' line.
                oRsSys.DoQuery("Select top 1 U_Fournisseur, U_StockFluxMP from [@IXVINOR_EDI_PL_PARAMS] T1 where exists (Select 1 from OCRD where CardCode=T1.U_Fournisseur) and exists (Select 1 from OWHS where WhsCode=T1.U_StockFluxMP)")
            Case Edi_Documents.En_EdiType.SousTraitance
                oRsSys.DoQuery("Select top 1 U_Client, U_StockFluxST from [@IXVINOR_EDI_PL_PARAMS] T1 where exists (Select 1 from OCRD where CardCode=T1.U_Client) and exists (Select 1 from OWHS where WhsCode=T1.U_StockFluxST)")
            Case Edi_Documents.En_EdiType.Vide
                oRsSys.DoQuery("Select top 1 U_Fournisseur, U_StockFluxV from [@IXVINOR_EDI_PL_PARAMS] T1 where exists (Select 1 from OCRD where CardCode=T1.U_Fournisseur) and exists (Select 1 from OWHS where WhsCode=T1.U_StockFluxV)")
        End Select
        ' Without a qualifying row the import stops.
        If oRsSys.EoF Then Throw New ExceptionSBO("Paramétrage insuffisant : vérifier le contenu de la table IXVINOR_EDI_PL_PARAMS")


        oDoc.CardCode = oRsSys.Fields.Item(0).Value.ToString
        ' Only MatierePremiere copies the sender's card name.
        If Doc.typeDocument = Edi_Documents.En_EdiType.MatierePremiere Then
            oDoc.CardName = Doc.CardName
        End If

        oDoc.Comments = Doc.Comments
        oDoc.DocDate = Doc.DocDate
        oDoc.TaxDate = Doc.TaxDate
        oDoc.DocDueDate = Doc.DocDueDate
        ' Vide documents keep their own NumAtCard.
        If Doc.typeDocument <> Edi_Documents.En_EdiType.Vide Then oDoc.NumAtCard = Doc.NumAtCard
        oDoc.UserFields.Fields.Item("U_IXVINOR_OBVITOR_Contact").Value = Doc.Contact
        oDoc.UserFields.Fields.Item("U_IXVINOR_OBVITOR_BaseDesc").Value = Doc.DocNumber

        ' A new DI API document starts with one line, so Add is called only from the second line
        ' on.
        For j = 0 To Doc.Count - 1
            If j <> 0 Then oDoc.Lines.Add()
            oDoc.Lines.ItemCode = Doc.Lines(j).ItemCode
            oDoc.Lines.ItemDescription = Doc.Lines(j).ItemName
            oDoc.Lines.Quantity = Doc.Lines(j).Quantity
            oDoc.Lines.WarehouseCode = oRsSys.Fields.Item(1).Value.ToString
            ' Only SousTraitance keeps the file price; the other types get unit price 0.
            If Doc.typeDocument <> Edi_Documents.En_EdiType.SousTraitance Then
                oDoc.Lines.UnitPrice = 0
            Else
                oDoc.Lines.UnitPrice = Doc.Lines(j).Price
            End If
            oDoc.Lines.ShipDate = Doc.Lines(j).ShipDate

            ' The sending line number is stored on the line so the link rows below can pair each
            ' created line with its EDI line.
            oDoc.Lines.UserFields.Fields.Item("U_IXVINOR_BsLineNum").Value = Doc.Lines(j).LineNum
        Next

        ' A failed Add throws before any link row exists, so a retry is not blocked by the
        ' duplicate check.
        If oDoc.Add <> 0 Then
            Throw New ExceptionSysteme("Erreur lors de la création du documents : " & ocomp.GetLastErrorDescription)
        End If
        ' The new document is reloaded to get its DocEntry for the queries below.
        If Not oDoc.GetByKey(CType(ocomp.GetNewObjectKey, Int32)) Then
            Throw New ExceptionSysteme("Impossible d'accéder au document créé")
        End If


        Select Case Doc.typeDocument
            Case Edi_Documents.En_EdiType.MatierePremiere, Edi_Documents.En_EdiType.Vide
                ' Created lines are read back from POR1 or RDR1 to get their actual LineNum and
                ' object type.
                oRsSys.DoQuery("Select objtype, LineNum, U_IXVINOR_BsLineNum from POR1 where DocEntry='" & oDoc.DocEntry.ToString & "'")
            Case Edi_Documents.En_EdiType.SousTraitance
                oRsSys.DoQuery("Select objtype, LineNum, U_IXVINOR_BsLineNum from RDR1 where DocEntry='" & oDoc.DocEntry.ToString & "'")
        End Select

        Dim StrSQL As String = ""
        Do Until oRsSys.EoF

            ' EDI side: sending type, file Docentry and stored sending line; SAP side: object
            ' type, new DocEntry and line. Codes are MAX+1 per statement within the single batch.
            StrSQL = StrSQL & "INSERT INTO [@IXVINOR_EDI_FLUX] ([Code] ,[Name] ,[U_EDI_Type] ,[U_EDI_bsDocType],[U_EDI_bsDocEntry],[U_EDI_bsDocLine],[U_SAP_DocType],[U_SAP_DocEntry],[U_SAP_DocLine]) select cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  '" & (CInt(Doc.typeDocument)).ToString & "' , '" & DocumentInfos.ObjType & "' ,'" & Replace(Doc.Docentry, "'", "''") & "','" & oRsSys.Fields.Item(2).Value.ToString & "','" & oRsSys.Fields.Item(0).Value.ToString & "'  ,'" & oDoc.DocEntry.ToString & "','" & oRsSys.Fields.Item(1).Value.ToString & "' from [@IXVINOR_EDI_FLUX] "

            oRsSys.MoveNext()
        Loop

        oRsSys.DoQuery(StrSQL)

        Return en_ResultType.Done

    End Function

    ''' <summary>
    ''' Applies a CF or LF file to an existing document. CF with MatierePremiere copies the due date
    ''' and open line ship dates onto the purchase order; LF with Vide records received quantities
    ''' against the stock transfer. Every other combination returns Ignore.
    ''' </summary>
    Public Overrides Function UpdateDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        OpenFile()

        If Not GetDocType(0, ocomp) = "CF" And Not GetDocType(0, ocomp) = "LF" Then
            Throw New ExceptionSysteme("La modification de document n'est pas géré pour le type de document " & GetDocType(0, ocomp))
        End If

        Dim oDocOrigine As SAPbobsCOM.Documents = Nothing
        Dim oTrfOrigine As SAPbobsCOM.StockTransfer = Nothing

        ' The assignments convert the late-bound source; if a conversion fails the source is of
        ' another kind and the call is ignored.
        Try
            If Doc.typeDocument = Edi_Documents.En_EdiType.Vide Then
                oTrfOrigine = oDocSource
            Else
                If oDocSource.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseOrders Then
                    oDocOrigine = oDocSource
                End If
            End If
        Catch
            Return en_ResultType.Ignore
        End Try

        Dim oRsSys = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If GetDocType(0, ocomp) = "CF" And Doc.typeDocument = Edi_Documents.En_EdiType.MatierePremiere Then
            ' When the source is a purchase order, oDocOrigine refers to the same object as
            ' oDocSource, so SetCurrentLine below moves oDocSource.Lines too.
            oDocSource.DocDueDate = Doc.DocDueDate

            ' Maps each file line number to its ship date; a line number repeated in the file
            ' makes Hashtable.Add throw.
            Dim h As New Hashtable
            For i = 0 To Doc.Count - 1
                h.Add(Doc.Lines(i).LineNum, Doc.Lines(i).ShipDate)
            Next

            For i = 0 To oDocOrigine.Lines.Count - 1
                oDocOrigine.Lines.SetCurrentLine(i)

                ' Finds the sending line linked to the current order line set just above.
                oRsSys.DoQuery("Select U_EDI_BsDocLine from [@IXVINOR_EDI_FLUX] where U_SAP_DocType ='22' and U_SAP_DocEntry='" & oDocSource.DocEntry.ToString & "' and U_Sap_DocLine='" & oDocSource.Lines.LineNum.ToString & "' and U_EDI_BsDocEntry='" & Replace(Doc.Docentry, "'", "''") & "' and U_EDI_BsDocType='22' and U_EDI_Type=" & CInt(Doc.typeDocument).ToString)
                If Not oRsSys.EoF And oDocOrigine.Lines.LineStatus = SAPbobsCOM.BoStatus.bost_Open Then
                    oDocOrigine.Lines.ShipDate = h(oRsSys.Fields.Item(0).Value)
                End If
            Next


            ' Closed documents are not updated and report Ignore.
            If oDocOrigine.DocumentStatus = SAPbobsCOM.BoStatus.bost_Open Then
                If oDocSource.Update <> 0 Then
                    Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents : " & ocomp.GetLastErrorDescription)
                End If
                Return en_ResultType.Done
            Else
                Return en_ResultType.Ignore
            End If


        End If
        If GetDocType(0, ocomp) = "LF" And Doc.typeDocument = Edi_Documents.En_EdiType.Vide Then

            ' Rows for this receipt number are removed first, so processing the same receipt again
            ' replaces its quantities instead of adding them twice.
            oRsSys.DoQuery("Delete from [@IXVINOR_TRFReception] where U_EDI_ReceptNum = '" & Objets.StrClean(Doc.DocNumber, False) & "' ")

            For i = 0 To Doc.Count - 1
                ' One row per file line: transfer key from BaseEntry (CInt needs it numeric),
                ' transfer line from baseLine, quantity from the file; Code is MAX+1 per insert.
                oRsSys.DoQuery("Insert Into [@IXVINOR_TRFReception] (code,name, U_BsTrfKey, U_BsTrfLine, U_EDI_ReceptNum, U_Qte) select cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  cast(isnull(MAX(CAST(Code as integer)),0)+1 as nvarchar(10)),  '" & CInt(Doc.BaseEntry).ToString & "' , '" & Doc.Lines(i).baseLine.ToString & "' ,'" & Objets.StrClean(Doc.DocNumber, False) & "','" & Objets.ValClean(Doc.Lines(i).Quantity, False, True) & "' from [@IXVINOR_TRFReception] ")
            Next
            Return en_ResultType.Done
        Else
            Return en_ResultType.Ignore
        End If
    End Function


    ''' <summary>
    ''' Creates a target document from an open source purchase order for LF files of type
    ''' MatierePremiere: header data come from the source and the file, and lines are based on the
    ''' document given by the file's BaseType and BaseEntry, with the file quantities and ship
    ''' dates. Other file types throw; other flux types or sources return Ignore.
    ''' </summary>
    Public Overrides Function TransformeDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, ByRef oDocDest As Object, ByVal ListOfTxtItems As String, Optional ByVal BaseDocOnSource As Boolean = True, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        OpenFile()

        If GetDocType(0, ocomp) <> "LF" Then
            Throw New ExceptionSysteme("La transformation de document n'est pas géré pour le type de document " & GetDocType(0, ocomp))
        End If

        If Not (Doc.typeDocument = Edi_Documents.En_EdiType.MatierePremiere And oDocSource.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseOrders) Then Return en_ResultType.Ignore

        oDocDest.CardCode = oDocSource.CardCode
        oDocDest.CardName = oDocSource.CardName
        ' Source and file comments joined by a space and cut to 250 characters, e.g. 200 + 1 + 80
        ' characters keeps the first 250.
        oDocDest.Comments = Left(oDocSource.Comments + " " + Doc.Comments, 250)
        oDocDest.DocDate = Doc.DocDate
        oDocDest.TaxDate = Doc.TaxDate
        oDocDest.DocDueDate = Doc.DocDueDate
        oDocDest.NumAtCard = oDocSource.NumAtCard
        ' User fields are copied from the source first, then BaseDesc is overwritten with the
        ' file's document number.
        SBOTools.DI.UserFieldsCopy(oDocSource, oDocDest, True)
        oDocDest.UserFields.Fields.Item("U_IXVINOR_OBVITOR_BaseDesc").Value = Doc.DocNumber

        For i = 0 To Doc.Count - 1
            ' The first line already exists on a new DI API document, as in CreateDocument.
            If i <> 0 Then oDocDest.Lines.Add()
            oDocDest.Lines.BaseEntry = Doc.BaseEntry
            oDocDest.Lines.BaseType = Doc.BaseType
            ' Each line refers to its sending base line through the default Lines property.
            oDocDest.Lines.BaseLine = Doc(i).baseLine
            oDocDest.Lines.Quantity = Doc(i).Quantity
            oDocDest.Lines.ShipDate = Doc(i).ShipDate
        Next

        If oDocDest.Add <> 0 Then
            Throw New ExceptionSysteme("Erreur lors de la création du documents : " & ocomp.GetLastErrorDescription)
        End If
        ' The created document is reloaded so oDocDest holds its stored state, including its key,
        ' for the caller.
        If Not oDocDest.GetByKey(ocomp.GetNewObjectKey) Then
            Throw New ExceptionSysteme("Impossible d'accéder au document créé")
        End If


        Return en_ResultType.Done

    End Function

End Class
