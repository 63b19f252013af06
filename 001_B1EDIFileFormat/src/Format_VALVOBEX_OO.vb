' Imports purchase orders from XML files into EDI staging documents of an SAP Business One
' company, and sets up the tables it needs at install time. OpenFile parses the first file of the
' set into XmlDoc once and caches it; the Item and DirectoryName setters clear that cache so the
' next read parses again. CreateDocument walks the order segments under the root and hands each
' one that has a PO_ID to Add_DocVALVOBEX_ORDERS_InDBEDI, which fills a clsDocBaseEDI header,
' builds and sorts its lines and saves it. CreateDocument_old is a separate path: it reads
' semicolon-separated records from FileString and writes header and line rows through an ADO
' transaction.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports System.Xml

''' <summary>
''' VALVOBEX order import class
''' </summary>
Public Class Format_VALVOBEX_OO
    Inherits clsFileFormatType

    ''' <summary>
    ''' Cache of the parsed file, shared by OpenFile, GetDocType and CreateDocument. Nothing means
    ''' the next OpenFile call must load the file from disk again, which is how the property setters
    ''' below force a reload.
    ''' </summary>
    Protected XmlDoc As Xml.XmlDocument

    Private Const FileVersionV2 As String = "v2.0"

    ''' <summary>
    ''' Changing a file name drops the cached document. Without the reset, OpenFile would keep
    ''' returning the document parsed from the previous name, because it only loads when XmlDoc is
    ''' Nothing.
    ''' </summary>
    Default Public Overrides Property Item(i As Integer) As String
        Get
            Return MyBase.Item(i)
        End Get
        Set(value As String)
            MyBase.Item(i) = value
            XmlDoc = Nothing
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Dir, the same directory OpenFile combines with Me(0). The setter stores
    ''' the value through the base property and then clears the cache, for the same reason as Item.
    ''' </summary>
    Public Overrides Property DirectoryName As String
        Get
            Return Dir
        End Get
        Set(value As String)
            MyBase.DirectoryName = value
            XmlDoc = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Always True, so the framework treats this format as usable on the B1H variant.
    ''' Add_DocVALVOBEX_ORDERS_InDBEDI checks IsB1HVersion separately when it builds its
    ''' staging-table query.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Marks the handler as import-only, not concatenable and without master-data exchange. This
    ''' matches the empty export and master-data overrides further down.
    ''' </summary>
    Public Sub New()
        FormatID = "BaseVALVOBEX"
        FormatName = "BASEGSF"
        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    ''' <summary>
    ''' Always True. CreateDocument ANDs it with the caller's pSubtractTaxes, so the caller's flag
    ''' alone decides SubtractTaxes on each staged document.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs setup in a fixed order: the base class, then the BaseEDI, _GP and COLIPOSTE formats,
    ''' then this format's metadata file, then seeding of the unit table, and last the formatted
    ''' search. The search refers to the U_UoMCode column of the seeded unit table.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        Dim oFormat_BaseEDI As New Format_BaseEDI
        oFormat_BaseEDI.CheckInstall(oCompany)

        Dim oFormat__GP As New Format__GP
        oFormat__GP.CheckInstall(oCompany)

        Dim oFormat_COLIPOSTE As New Format_COLIPOSTE
        oFormat_COLIPOSTE.CheckInstall(oCompany)

        ' The .o1umd metadata file is read from the application's own directory, so it must be
        ' deployed next to the executable. The flags are passed to SBOTools unchanged.
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_VALVOBEX_OO.o1umd", True, False, False, False, Nothing, Nothing)

        '****** UoM ******
        If CInt(SBOTools.GetSelect("SELECT COUNT(""Code"") FROM ""@SYMETIX_EDI_ATGP_UM""")) = 0 Then
            ' Seeding happens only while the unit table is empty. Existing rows, including names
            ' edited by users, are never overwritten, and a table that is only partly filled is
            ' left as it is.
            Dim Dico_UM As New Collections.Hashtable
            Dico_UM.Add("KGM", "kilogramme")
            Dico_UM.Add("TNE", "tonne")
            Dico_UM.Add("LTR", "litre")
            Dico_UM.Add("HLT", "hectolitre")
            Dico_UM.Add("MTQ", "metre cube")
            Dico_UM.Add("MTK", "metre carre")
            Dico_UM.Add("MTR", "metre lineaire")
            Dico_UM.Add("NRL", "rouleau")
            Dico_UM.Add("PCE", "piece")
            Dico_UM.Add("ST", "plaque")
            Dico_UM.Add("MMT", "millimetre")
            Dico_UM.Add("CMT", "centimetre")
            Dico_UM.Add("DMT", "decimetre")
            Dico_UM.Add("KMT", "kilometre")

            ' One recordset serves every INSERT. It is released on both the success path and the
            ' failure path, so the COM object does not outlive the loop.
            Dim oRequest As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Try
                Dim strUMATGP As String
                For Each strUMATGP In Dico_UM.Keys
                    ' Each code and name goes through StrClean before being spliced into the SQL
                    ' text. A Hashtable does not keep the Add order, so the rows may be inserted
                    ' in any order.
                    oRequest.DoQuery("INSERT INTO ""@SYMETIX_EDI_ATGP_UM""(""Code"", ""Name"") VALUES('" & StrClean(strUMATGP) & "', '" & StrClean(Dico_UM(strUMATGP)) & "')")
                Next
                modFileFormatTools.ReleaseComObject(oRequest)
            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(oRequest)
                ' The rethrown message comes from the company's last DI API error, not from the
                ' caught exception.
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End Try
        End If

        '****** Correspondances ******
        If SBOTools.CheckFormatedSearch(My.Resources.FMS_Category, "CorrespondancesUM@GP/UoMCode", "SELECT ""UomCode"", ""UomName"" FROM OUOM", "@SYMETIX_EDI_ATGP_UM", "U_UoMCode", "-1", Nothing, False) <> 0 Then
            ' CheckFormatedSearch reports failure with a non-zero return. The search offers the
            ' OUOM unit codes for U_UoMCode in the unit table, which is what GetUoMCode later
            ' reads.
            Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
        End If
    End Sub

    ''' <summary>
    ''' Runs the base setup, then delegates database setup to the BASEEDI handler registered in
    ''' FileTypes. A failed lookup there is reported as the BASEEDI interpreter being absent from
    ''' the licence options, and the original exception is dropped.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        Dim oBaseEDI As Format_BaseEDI = Nothing
        Try
            oBaseEDI = clsFormatTypeDefinition.FileTypes.Item("BASEEDI")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats BASEEDI n'est pas la liste des options de la licence")
        End Try
        ' Uses the same ADO connection the caller passed in.
        oBaseEDI.CheckSQLInstall(cn)
    End Sub

    ''' <summary>
    ''' isExportable is False, so generating an outgoing document does nothing for this format.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, DocEntry As String)

    End Sub

    ''' <summary>
    ''' isMasterDataEnabled is False, so master-data generation is a no-op and leaves CptOk and
    ''' cptErr untouched.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    ''' <summary>
    ''' Master-data import is a no-op for the same reason, and both counters are left unchanged.
    ''' </summary>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

    ''' <summary>
    ''' The framework always sees one document per file, even though CreateDocument can stage
    ''' several orders from one file.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copies the first file into DirDest under its base name with -SAV.csv appended, replacing any
    ''' earlier copy. The source is also taken from DirDest, not Dir, so the file must already be
    ''' there. When an encoding is given, the text goes through FileRead with that encoding and is
    ''' written back with Encoding.Unicode.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' Everything after the last dot is cut off. Example: "po.xml" gives DirDest &
        ' "po-SAV.csv". A name without a dot makes LastIndexOf return -1, and Substring then
        ' throws.
        Dim DestFileName As String = DirDest & Me.FileName(0).Substring(0, Me.FileName(0).LastIndexOf(".")) & "-SAV.csv"

        ' The destination is removed first because IO.File.Copy without the overwrite flag throws
        ' when the target exists.
        If IO.File.Exists(DestFileName) Then IO.File.Delete(DestFileName)
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me.FileName(0), DestFileName)
        Else
            FileWrite(DestFileName, FileRead(DirDest & Me.FileName(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub

    ''' <summary>
    ''' No base document number is read from this format.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "CC" or "" for the file. docType is overwritten for each child of the root, so the
    ''' last child decides.
    ''' </summary>
    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' Loads or reuses XmlDoc. A file that still fails to parse after OpenFile's fallback
        ' throws here.
        OpenFile()

        Dim docType As String = ""
        'get the root element
        Dim xmlRoot As Xml.XmlElement = XmlDoc.DocumentElement

        ' ChildNodes also yields comment nodes, whose name never matches, so a comment as the last
        ' child clears the result.
        For Each xmlSegment As Xml.XmlNode In xmlRoot.ChildNodes
            If xmlSegment.Name = "G1_INT_508A_01" Then
                If Not IsNothing(xmlSegment.SelectSingleNode("PO_ID")) Then
                    docType = "CC"
                End If
            Else
                ' If the last child is a G1_INT_508A_01 without PO_ID, neither branch runs, and
                ' docType keeps the value set by an earlier child.
                docType = ""
            End If
        Next

        Return docType
    End Function

    ''' <summary>
    ''' No external number is read from the file.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    ''' <summary>
    ''' Always 0; lines are counted only while CreateDocument runs.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Builds "&lt;date&gt; &lt;time&gt;:00" text for Str2DateFr, using midnight when no time is
    ''' given. Example: time "14:30" gives "&lt;date&gt; 14:30:00", and "" gives "&lt;date&gt;
    ''' 00:00:00".
    ''' </summary>
    Private Function StrATGPDateToDate(pStrDate As String, pStrTime As String) As DateTime
        Return Str2DateFr(pStrDate & " " & IIf(pStrTime = "", "00:00", pStrTime) & ":00")
    End Function

    ''' <summary>
    ''' Checks that text is a finite number in invariant culture and returns it trimmed but
    ''' otherwise unchanged, ready to splice into SQL as a literal. Nothing, empty, NaN and infinity
    ''' throw. Example: " 12.5 " returns "12.5". "12,5" is rejected because NumberStyles.Float
    ''' allows no thousands separator, which is why callers replace commas with dots first.
    ''' </summary>
    Private Function SqlNumber(pValue As String) As String
        Dim dValue As Double
        Dim strValue As String = If(pValue, "").Trim()
        ' The text "NaN" parses successfully in invariant culture, so the explicit NaN and
        ' infinity checks are needed to reject it.
        If Not Double.TryParse(strValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValue) OrElse Double.IsNaN(dValue) OrElse Double.IsInfinity(dValue) Then
            Throw New Exception("La valeur '" & pValue & "' n'est pas numérique")
        End If
        ' The trimmed text is returned, not dValue formatted again, so an exponent form such as
        ' "1e3" reaches the SQL as written.
        Return strValue
    End Function

    ''' <summary>
    ''' Each G1_INT_508A_01 segment with PO_ID is staged as its own EDI document; other segments are
    ''' logged and skipped. A save that does not return Done has its result passed on; otherwise
    ''' Done is returned unless an exception escapes.
    ''' </summary>
    Public Overrides Function CreateDocument(ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional pEMAILADRERRSBO As String = "") As en_ResultType
        ' Starts as Done. Any non-Done save result replaces it, and a later Done does not restore
        ' it, so the last non-Done result of the file is returned.
        Dim Result As en_ResultType = en_ResultType.Done

        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn is " & IIf(ADOcn Is Nothing, "", "not") & " nothing)", 4)
        Try
            Dim oCC As clsDocBaseEDI
            '********* Alimentation des données **********
            Dim StrModeAdressageEAN As String = SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@MG2S_EDI_PARAMAGP""")
            Dim CCOptsCardCodeFrom As String = SBOTools.GetSelect("SELECT ""U_CardCodeFrom"" FROM ""@MG2S_EDI_PARAMAGP""")
            Dim pGereShToTrf As String = SBOTools.GetSelect("SELECT ""U_GereShipTo"" FROM ""@MG2S_EDI_PARAMAGP""") = "Y"

            Dim TestOK As Boolean = False
            ' Parses or reuses XmlDoc before the loop. A parse failure is caught by the handler
            ' below and rethrown as ExceptionSysteme with LastErrorString set.
            OpenFile()

            Dim CardCode As String = ""
            'get the root element
            Dim xmlRoot As Xml.XmlElement = XmlDoc.DocumentElement
            Dim i As Integer = 0
            ' An XPath with a bare element name selects only direct children of the root, so order
            ' segments nested deeper are not staged.
            For Each xmlSegment As Xml.XmlNode In xmlRoot.SelectNodes("G1_INT_508A_01")
                i += 1
                ' A segment without PO_ID is logged and skipped. It does not change Result.
                If Not IsNothing(xmlSegment.SelectSingleNode("PO_ID")) Then
                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Commande", 5)
                    ' Each order segment gets a new staging document, so one file with several
                    ' orders becomes several EDI documents.
                    oCC = New clsDocBaseEDI(ocomp)
                    With oCC
                        ' Each staged document starts at status 0, with no acknowledgement, and
                        ' typed CC.
                        .StatusB1EDI = 0

                        .AccuseB1EDI = False
                        .DocTypeB1EDI = "CC"
                        ' Taxes are subtracted only when the format allows it and the caller asks
                        ' for it.
                        .SubtractTaxes = withImportTaxes AndAlso pSubtractTaxes

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", 5)

                        ' pSubtractTaxes is also passed on, because the segment routine does its
                        ' own tax handling. An exception thrown here ends the loop, so segments
                        ' after a failing one are not processed.
                        Dim SegResult As en_ResultType = Add_DocVALVOBEX_ORDERS_InDBEDI(oCC, xmlSegment, ocomp, pSubtractTaxes)
                        If SegResult <> en_ResultType.Done Then Result = SegResult

                    End With
                    ' Drops the reference so that each segment starts from a new object.
                    oCC = Nothing
                Else
                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Autre document => Ignore", 5)
                End If
            Next
        Catch ex As Exception
            ' Keeps the plain message for the caller, then rethrows with the stack trace appended.
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try
        ' Reached only when no exception escaped. The value is Done unless a save returned
        ' something else.
        Return Result
    End Function

    Private Sub File_ATGP_ORDERS_ToDataSet(ByRef pDsATGP As System.Data.DataSet, FileString As String)
        Dim sr As New IO.StringReader(FileString)

        ' StrSplitWithDblQuote is expected to keep semicolons that sit inside double quotes, so a
        ' quoted field does not shift the positions of later fields.
        Dim StrLine As String = sr.ReadLine
        Dim LineSplit() As String = StrSplitWithDblQuote(StrLine, ";")
        Dim NitLigID As String = ""
        Dim NitParID As String = ""
        ' The loop is driven only by the first field of each record, and the tag is also stored in
        ' column "1" of its row.
        While LineSplit(0) <> "@ND" AndAlso LineSplit(0) <> "END"
            Select Case LineSplit(0)
                Case "CTA"
                    AddLineInDsATGP_WithLink(pDsATGP, LineSplit, LineSplit(0), "PAR", NitParID)
                Case "LID"
                    AddLineInDsATGP_WithLink(pDsATGP, LineSplit, LineSplit(0), "LIG", NitLigID)
                Case Else
                    AddLineInDsATGP(pDsATGP, LineSplit, LineSplit(0))
            End Select
            ' The ids are captured after the row is added, so they apply to the CTA or LID rows
            ' that follow, not to the PAR or LIG row itself. Example: "PAR;P1;…" followed by
            ' "CTA;BU;…" stores P1 in the CTA row's PAR column.
            If LineSplit(0) = "PAR" Then NitParID = LineSplit(1)
            If LineSplit(0) = "LIG" Then NitLigID = LineSplit(1)
            StrLine = sr.ReadLine
            LineSplit = StrSplitWithDblQuote(StrLine, ";")
        End While

        sr.Close()
    End Sub
    ''' <summary>
    ''' Maps field k of the split record to column k. Missing trailing fields become "", and fields
    ''' beyond the column count are dropped. Example: a 3-column table and ["LIG","5"] give the row
    ''' ["LIG","5",""].
    ''' </summary>
    Private Sub AddLineInDsATGP(ByRef pDsATGP As System.Data.DataSet, pLineSplit() As String, pTableName As String)
        If pDsATGP.Tables.Contains(pTableName) = False Then Throw New Exception("La partie '" & pTableName & "' n'est pas géré par le format @GP_OO")

        Dim dt As System.Data.DataTable = pDsATGP.Tables(pTableName)

        ' The array is sized to the table, not to the record, so DataRowCollection.Add always
        ' receives exactly one value per column.
        Dim strTab(dt.Columns.Count - 1) As Object
        For i As Integer = 1 To dt.Columns.Count
            If i <= pLineSplit.Length Then
                strTab(i - 1) = pLineSplit(i - 1)
            Else
                strTab(i - 1) = ""
            End If
        Next

        dt.Rows.Add(strTab)
    End Sub

    ''' <summary>
    ''' Same mapping as AddLineInDsATGP, except that the column named pFieldLink receives pValueLink
    ''' and the record field at that position is discarded. Tables built by AddTableInDsATGP have
    ''' columns named "1" to n, so the link applies only if a table has a column with that exact
    ''' name.
    ''' </summary>
    Private Sub AddLineInDsATGP_WithLink(ByRef pDsATGP As System.Data.DataSet, pLineSplit() As String, pTableName As String, pFieldLink As String, pValueLink As String)
        If pDsATGP.Tables.Contains(pTableName) = False Then Throw New Exception("La partie '" & pTableName & "' n'est pas géré par le format @GP_OO")

        Dim dt As System.Data.DataTable = pDsATGP.Tables(pTableName)

        Dim strTab(dt.Columns.Count - 1) As Object
        For i As Integer = 1 To dt.Columns.Count
            ' Matching is by column name, not position, so the link column can sit anywhere in the
            ' table.
            If dt.Columns(i - 1).ColumnName = pFieldLink Then
                strTab(i - 1) = pValueLink
            Else
                If i <= pLineSplit.Length Then
                    strTab(i - 1) = pLineSplit(i - 1)
                Else
                    strTab(i - 1) = ""
                End If
            End If
        Next

        dt.Rows.Add(strTab)
    End Sub

    ''' <summary>
    ''' Creates a table of pNbCol string columns named "1" to pNbCol. DataTableCollection.Add throws
    ''' if a table with that name is already in the DataSet.
    ''' </summary>
    Private Sub AddTableInDsATGP(ByRef pDsATGP As System.Data.DataSet, pTableName As String, pNbCol As Integer)
        Dim dt As System.Data.DataTable = pDsATGP.Tables.Add(pTableName)

        For i As Integer = 1 To pNbCol
            dt.Columns.Add(i.ToString, GetType(String))
        Next
    End Sub

    ''' <summary>
    ''' Fills one staging document from one order segment and saves it, returning the save result.
    ''' Header fields are read first. The customer is then found by SIRET, and the billing and
    ''' delivery texts are assembled. The lines are gathered in dtLine so they can be sorted before
    ''' being added. A segment without any G1_INT_508A_06 line is saved with no lines only when it
    ''' is a cancellation; otherwise the routine throws.
    ''' </summary>
    Private Function Add_DocVALVOBEX_ORDERS_InDBEDI(ByRef pDocBaseEDI As clsDocBaseEDI, ByRef pNode As XmlNode, ByRef pComp As SAPbobsCOM.Company, pSubtractTaxes As Boolean) As en_ResultType
        '********* Alimentation des données **********
        Dim StrModeAdressageEAN As String = SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@MG2S_EDI_PARAMAGP""")
        Dim CCOptsCardCodeFrom As String = SBOTools.GetSelect("SELECT ""U_CardCodeFrom"" FROM ""@MG2S_EDI_PARAMAGP""")
        Dim pGereShToTrf As String = SBOTools.GetSelect("SELECT ""U_GereShipTo"" FROM ""@MG2S_EDI_PARAMAGP""") = "Y"

        Dim TestOK As Boolean = False
        Dim CardCode As String = ""
        Dim Pays_Facture As String = ""

        Dim IsCancellation As Boolean = False

        AddLog(AppName & "->" & FormatName & " : CreateDocument : Entête", 5)
        ' Each optional element is checked for Nothing before use, so a missing element leaves the
        ' matching document field at its default.
        If Not (pNode.SelectSingleNode("PO_ID") Is Nothing) Then
            pDocBaseEDI.DocClientNum = pNode.SelectSingleNode("PO_ID").InnerText
        End If

        If Not (pNode.SelectSingleNode("PO_STATUS") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_Status") = pNode.SelectSingleNode("PO_STATUS").InnerText

            ' Only status X marks a cancellation. The flag matters only when the segment has no
            ' line elements.
            If pNode.SelectSingleNode("PO_STATUS").InnerText = "X" Then
                IsCancellation = True
            End If
        End If

        If Not (pNode.SelectSingleNode("PO_DT") Is Nothing) Then
            ' PO_DT must be exactly yyyy-MM-dd, and any other shape throws FormatException and
            ' aborts the segment. When PO_DT is absent, DocClientDate keeps the default of a new
            ' document, and that default is what the price lookups below receive.
            pDocBaseEDI.DocClientDate = Date.ParseExact(pNode.SelectSingleNode("PO_DT").InnerText, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        End If

        If Not (pNode.SelectSingleNode("G1_COMMENTS_HDR") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_Comments") = pNode.SelectSingleNode("G1_COMMENTS_HDR").InnerText
        End If

        '**** Recherche du codee client SAP ****
        Dim EDI_NAD_IV As Boolean = True
        ' Both flags start as True and are turned off only for a customer found by SIRET and
        ' flagged in OCRD. IsClientB1EDIOK_OrFault seeds TestPrice and EDI_NAD_IV seeds
        ' TestDiscount for every line of this order.
        Dim IsClientB1EDIOK_OrFault As Boolean = True
        Dim CardClientB1EDI As String = ""

        Dim ClientSIRET As String
        ' Without a G1_SIRET element no partner is resolved. DocCardCode stays unset and
        ' CardClientB1EDI stays "", which is then the card code passed to GetPrice and
        ' GetDiscount.
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/G1_SIRET") Is Nothing) Then
            ' Spaces are removed before the lookup. Example: "123 456 789" matches an AddID of
            ' "123456789".
            ClientSIRET = pNode.SelectSingleNode("G1_INT_508A_03/G1_SIRET").InnerText.Replace(" ", "")
            ' When several partners share the AddID, TOP 1 with ORDER BY 1 DESC picks the highest
            ' CardCode.
            CardClientB1EDI = SBOTools.GetSelect("SELECT TOP 1 ""CardCode"" FROM OCRD WHERE ""AddID"" = '" & StrClean(ClientSIRET) & "' ORDER BY 1 DESC")
            ' A second query confirms that the code exists. An empty result from the first query
            ' fails this check and leads to the fallback.
            Dim CardClientB1EDIOK = SBOTools.GetSelect("SELECT '1' FROM OCRD WHERE ""CardCode"" = '" & StrClean(CardClientB1EDI) & "'") = "1"
            If CardClientB1EDIOK = False Then
                AddLog("Il n'existe aucun client avec le SIRET " & ClientSIRET, 1)
                ' An unknown SIRET falls back to the fixed code C9999 and is logged at level 1.
                ' Both flags stay True, so file prices are used and line texts get the IMMO
                ' suffix.
                CardClientB1EDI = "C9999"
            Else
                AddLog("La partenaire '" & CardClientB1EDI & "' a été trouvé pour le SIRET " & ClientSIRET, 5)
                ' U_MG2S_EDI_IgnTrf = Y makes TestDiscount False for every line of this order.
                ' Unit price and discount are then looked up through GetPrice and GetDiscount
                ' instead of being read from the file.
                EDI_NAD_IV = Not SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & StrClean(CardClientB1EDI) & "' AND ""U_MG2S_EDI_IgnTrf"" = 'Y'") = "1"
                ' U_MG2S_EDI_IgnDsc = Y makes TestPrice False. This only changes how each line's
                ' DocText is built: the SAP item name is used alone.
                IsClientB1EDIOK_OrFault = Not SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & StrClean(CardClientB1EDI) & "' AND ""U_MG2S_EDI_IgnDsc"" = 'Y'") = "1"
                pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_TVAIntra") = SBOTools.GetSelect("SELECT COALESCE(""LicTradNum"",'') FROM OCRD WHERE ""CardCode"" = '" & StrClean(CardClientB1EDI) & "'")
                ' A missing VAT number is only logged at level 1; the import continues.
                If pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_TVAIntra") = "" Then
                    AddLog("Le numéro de TVA Intracommunautaire n'est pas renseigné dans SAP pour le client " & CardClientB1EDI, 1)
                End If
            End If
            ' DocCardCode is set even for the fallback code. DocCardClientCode keeps the SIRET as
            ' received, with its spaces removed.
            pDocBaseEDI.DocCardCode = CardClientB1EDI
            pDocBaseEDI.DocCardClientCode = ClientSIRET
            If Not (pNode.SelectSingleNode("G1_INT_508A_03/G1_COMMENTS_ETAB") Is Nothing) Then pDocBaseEDI.DocCardClientName = pNode.SelectSingleNode("G1_INT_508A_03/G1_COMMENTS_ETAB").InnerText
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_TVAIntra") = SBOTools.GetSelect("SELECT COALESCE(""LicTradNum"",'') FROM OCRD WHERE ""CardCode"" = '" & StrClean(CardClientB1EDI) & "'")
        End If

        AddLog(AppName & "->" & FormatName & " : CreateDocument : Adresse de facturation", 5)

        'Adresse
        Dim StrAdresseTier As String = ""
        ' The billing text is the establishment comment, then each non-empty address line on its
        ' own line, then postal code and city on one line, then the country. Example: name N,
        ' ADDRESS1 A1, empty ADDRESS2_BILL, POSTAL_BILL P, CITY_BILL C and COUNTRY_BILL FRA give
        ' "N", "A1", "P C" and "France" on separate lines.
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/G1_COMMENTS_ETAB") Is Nothing) Then StrAdresseTier = pNode.SelectSingleNode("G1_INT_508A_03/G1_COMMENTS_ETAB").InnerText
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS1") Is Nothing) Then StrAdresseTier &= IIf(pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS1").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS1").InnerText, "")
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS2_BILL") Is Nothing) Then StrAdresseTier &= IIf(pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS2_BILL").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS2_BILL").InnerText, "")
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS3_BILL") Is Nothing) Then StrAdresseTier &= IIf(pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS3_BILL").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS3_BILL").InnerText, "")
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS4_BILL") Is Nothing) Then StrAdresseTier &= IIf(pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS4_BILL").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_03/ADDRESS4_BILL").InnerText, "")
        ' Unlike the address lines, the postal code adds a line break even when the element is
        ' empty.
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/POSTAL_BILL") Is Nothing) Then StrAdresseTier &= vbCrLf & pNode.SelectSingleNode("G1_INT_508A_03/POSTAL_BILL").InnerText
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/CITY_BILL") Is Nothing) Then StrAdresseTier &= " " & pNode.SelectSingleNode("G1_INT_508A_03/CITY_BILL").InnerText
        If Not (pNode.SelectSingleNode("G1_INT_508A_03/COUNTRY_BILL") Is Nothing) Then
            ' Only the code FRA becomes a readable country name; any other code is copied as is.
            If pNode.SelectSingleNode("G1_INT_508A_03/COUNTRY_BILL").InnerText = "FRA" Then
                StrAdresseTier &= vbCrLf & "France"
            Else
                StrAdresseTier &= vbCrLf & pNode.SelectSingleNode("G1_INT_508A_03/COUNTRY_BILL").InnerText
            End If
        End If

        pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_FAC") = StrAdresseTier
        ' CountryB is always FR, whatever COUNTRY_BILL contains. CountryS below is set the same
        ' way.
        pDocBaseEDI.CountryB = "FR"

        AddLog(AppName & "->" & FormatName & " : CreateDocument : Adresse de livraison", 5)

        ' The delivery text uses the billing layout. Without DESCRIPTION_CHANTIER, the later parts
        ' are appended to whatever the user field already holds, so the text then starts with a
        ' line break.
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/DESCRIPTION_CHANTIER") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") = pNode.SelectSingleNode("G1_INT_508A_05/DESCRIPTION_CHANTIER").InnerText
        End If

        If Not (pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS1") Is Nothing) Then
            ' An empty address element adds nothing, so no blank lines appear between the parts.
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= IIf(pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS1").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS1").InnerText, "")
        End If
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS2") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= IIf(pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS2").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS2").InnerText, "")
        End If
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS3") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= IIf(pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS3").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS3").InnerText, "")
        End If
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS4") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= IIf(pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS4").InnerText <> "", vbCrLf & pNode.SelectSingleNode("G1_INT_508A_05/ADDRESS4").InnerText, "")
        End If

        ' As for billing, an existing postal element always adds a line break, even when it is
        ' empty.
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/POSTAL") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= vbCrLf & pNode.SelectSingleNode("G1_INT_508A_05/POSTAL").InnerText
        End If
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/CITY") Is Nothing) Then
            pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= " " & pNode.SelectSingleNode("G1_INT_508A_05/CITY").InnerText
        End If
        If Not (pNode.SelectSingleNode("G1_INT_508A_05/COUNTRY") Is Nothing) Then
            If pNode.SelectSingleNode("G1_INT_508A_05/COUNTRY").InnerText = "FRA" Then
                pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= vbCrLf & "France"
            Else
                pDocBaseEDI.UserFields.Item("U_SYMETIX_EDI_VALVOBEX_LIV") &= vbCrLf & pNode.SelectSingleNode("G1_INT_508A_05/COUNTRY").InnerText
            End If
        End If

        ' Fixed to FR, like CountryB, whatever COUNTRY says.
        pDocBaseEDI.CountryS = "FR"


        '**** Entete ****


        pDocBaseEDI.DocClientDueDate = Date.ParseExact("2099-12-31", "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)


        '**** Lignes ****

        AddLog(AppName & "->" & FormatName & " : CreateDocument : Lignes", 5)

        ' iLineNum counts G1_INT_508A_06 elements for error messages. iLineB1EDI numbers the rows
        ' actually added to the document after sorting, comment rows included.
        Dim iLineNum As Integer = 0
        Dim iLineB1EDI As Integer = 0

        ' Lines and their comment rows are collected here so they can be reordered before they
        ' reach the document. Every Rows.Add below passes its values by position in exactly this
        ' column order, so adding or moving a column means changing each of those calls.
        Dim dtLine As New Data.DataTable("dtLine")
        dtLine.Columns.Add("U_EDI_N_LIGNE", Type.GetType("System.Int32"))
        dtLine.Columns.Add("U_EDI_N_SUBLIGNE", Type.GetType("System.Int32"))
        dtLine.Columns.Add("ShipDate", Type.GetType("System.DateTime"))
        dtLine.Columns.Add("ItemEAN", Type.GetType("System.String"))
        dtLine.Columns.Add("ItemClient", Type.GetType("System.String"))
        dtLine.Columns.Add("ItemCode", Type.GetType("System.String"))
        dtLine.Columns.Add("U_ItemCode_VALVOBEX_File", Type.GetType("System.String"))
        dtLine.Columns.Add("U_SYMETIX_EDI_ItemsCodes", Type.GetType("System.String"))
        dtLine.Columns.Add("U_SYMETIX_EDI_NumImmo", Type.GetType("System.String"))
        dtLine.Columns.Add("ItemDescription", Type.GetType("System.String"))
        dtLine.Columns.Add("Quantity", Type.GetType("System.Double"))
        dtLine.Columns.Add("PriceBase", Type.GetType("System.Double"))
        dtLine.Columns.Add("UnitPrice", Type.GetType("System.Double"))
        dtLine.Columns.Add("DiscPrcnt", Type.GetType("System.Double"))
        dtLine.Columns.Add("Expected_UnitPrice", Type.GetType("System.Double"))
        dtLine.Columns.Add("Expected_DiscPrcnt", Type.GetType("System.Double"))
        dtLine.Columns.Add("U_SYMETIX_EDI_CURRENCY", Type.GetType("System.String"))
        dtLine.Columns.Add("LineTotal", Type.GetType("System.Double"))
        dtLine.Columns.Add("Text", Type.GetType("System.String"))
        dtLine.Columns.Add("U_Commentaire_EDI", Type.GetType("System.String"))
        dtLine.Columns.Add("U_Commentaire2_EDI", Type.GetType("System.String"))

        '**** Lignes ****
        If Not pNode.SelectSingleNode("G1_INT_508A_06") Is Nothing Then

            ' Each G1_INT_508A_06 is one order line. The Try wraps any failure with the line's
            ' position so the message says which line broke.
            For Each xLigne As XmlNode In pNode.SelectNodes("G1_INT_508A_06")
                Try

                    iLineNum += 1

                    ' These are per-line copies, because an empty or unmatched item reference
                    ' forces both tests to True for that line only.
                    Dim TestPrice As Boolean = IsClientB1EDIOK_OrFault
                    Dim TestDiscount As Boolean = EDI_NAD_IV

                    '****** Initialisation des données utilisées ******

                    Dim LineNumEDI As Integer = -1
                    Dim LineNumSAP As Integer = 1
                    ' Default ship date when no schedule gives DUE_DT. Comment rows use the same
                    ' early date, so within a line and schedule number they sort ahead of an item
                    ' row that carries a later date.
                    Dim ShipDate As Date = Date.ParseExact("1980-01-01", "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                    Dim CodeUM As String = ""
                    Dim ItemCodeEAN_ClientFile As String = ""
                    Dim ItemCodeClient As String = ""
                    Dim ItemCodeText As String = ""
                    Dim GroupeArticle As String = ""
                    Dim IMMO As String = ""
                    Dim DocText As String = ""
                    Dim Quantite As Double = 0
                    ' -1 marks a price that is not yet known. It stays -1 in the row when no
                    ' schedule supplies one, or, for the expected price, for the placeholder item.
                    Dim BaseUnitPrice As Double = -1
                    Dim UnitPrice As Double = -1
                    Dim DiscPrcnt As Double = 0
                    Dim Expected_UnitPrice As Double = -1
                    Dim Expected_DiscPrcnt As Double = 0
                    Dim CodeDevise As String = ""
                    Dim lINETOTAL As Double = 0
                    Dim ItemDescription As String = ""
                    Dim CommentatireLigne As String = ""
                    Dim Commentaire2Ligne As String = ""
                    Dim ItemNameSAP As String = ""
                    Dim PriceBase As Integer = 1
                    Dim ItemCodeSAP As String = ""

                    ' Val reads the leading number. A missing LINE_NBR leaves -1, and non-numeric
                    ' text gives 0.
                    If Not xLigne.SelectSingleNode("LINE_NBR") Is Nothing Then LineNumEDI = Val(xLigne.SelectSingleNode("LINE_NBR").InnerText)
                    If Not xLigne.SelectSingleNode("INV_ITEM_ID") Is Nothing Then ItemCodeEAN_ClientFile = xLigne.SelectSingleNode("INV_ITEM_ID").InnerText

                    ' An empty vendor reference marks a free line. The item code becomes "-", no
                    ' OITM lookup is done, and both tests are forced to True, so file prices are
                    ' used and the text gets the IMMO suffix.
                    If Not xLigne.SelectSingleNode("ITM_ID_VNDR") Is Nothing Then ItemCodeText = xLigne.SelectSingleNode("ITM_ID_VNDR").InnerText
                    If ItemCodeText = "" Then
                        ItemCodeClient = "-"
                        TestPrice = True
                        TestDiscount = True
                    End If
                    ' Lookup order: first any unblocked item whose code contains "/" followed by
                    ' the reference, excluding codes that start with PZ or MC. If none matches, an
                    ' exact code match is tried. If that also fails, the placeholder item
                    ' PR9/EDI_NON_CONF is used.
                    If ItemCodeClient <> "-" Then
                        '--> Recherche Article sur NumImmo + Libellé Fournisseur
                        ' Exclusion des articles bloqués et des articles PZ / MC
                        Dim StrSql As String = "SELECT ""ItemCode"", ""ItemName"" FROM ""OITM"" WHERE ""U_BLOQUE""<>'O' AND ""ItemCode"" LIKE '%/" & StrClean(ItemCodeText) & "%' AND LEFT(""ItemCode"",2)<>'PZ' AND LEFT(""ItemCode"",2)<>'MC' ORDER BY 1"
                        AddLog("Requête de récupération des/du code et description de l'article(s): " & StrSql, 6)
                        Dim oRequest As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Try
                            oRequest.DoQuery(StrSql)
                            ' A single match is used directly, with its SAP name kept for the line
                            ' text.
                            If oRequest.RecordCount = 1 Then
                                ItemCodeClient = oRequest.Fields.Item(0).Value.ToString
                                ItemNameSAP = oRequest.Fields.Item(1).Value.ToString
                            ElseIf oRequest.RecordCount > 1 Then 'l'article peut être un article avec UM. On affecte les Codes Articles des Unités de Vente au champ complémentaire
                                ' When several codes match, the lowest one becomes the line item,
                                ' and all of them are listed in U_SYMETIX_EDI_ItemsCodes.
                                ItemCodeClient = ""
                                ' Results come back in ascending code order, so the first record
                                ' gives the item used on the line, and GroupeArticle lists them
                                ' all.
                                Dim CptArticleUM As Integer = 0
                                While oRequest.EoF = False
                                    CptArticleUM += 1
                                    GroupeArticle &= oRequest.Fields.Item(0).Value.ToString & " - "
                                    If CptArticleUM = 1 Then
                                        ItemCodeClient = oRequest.Fields.Item(0).Value.ToString
                                        ItemNameSAP = oRequest.Fields.Item(1).Value.ToString
                                    End If
                                    oRequest.MoveNext()
                                End While
                                ' Each code was followed by " - ", and Left removes only the last
                                ' two characters. Example: codes X/1 and X/2 give "X/1 - X/2 - ",
                                ' which becomes "X/1 - X/2 " with one trailing space.
                                GroupeArticle = Left(GroupeArticle, GroupeArticle.Length - 2)
                            Else
                                ' The exact-match query uses the same blocked-item filter but not
                                ' the PZ/MC exclusion.
                                StrSql = "SELECT ""ItemCode"", ""ItemName"" FROM ""OITM"" WHERE ""U_BLOQUE""<>'O' AND ""ItemCode"" = '" & StrClean(ItemCodeText) & "'"
                                oRequest.DoQuery(StrSql)
                                If oRequest.RecordCount = 1 Then
                                    ItemCodeClient = oRequest.Fields.Item(0).Value.ToString
                                    ItemNameSAP = oRequest.Fields.Item(1).Value.ToString
                                Else
                                    TestPrice = True
                                    TestDiscount = True
                                    ' ItemCodeClient is still "" on this path, so the name is
                                    ' cleared before the placeholder code replaces it.
                                    ItemNameSAP = ItemCodeClient
                                    ' Placeholder for an unmatched reference. Expected price and
                                    ' discount stay at -1 and 0, because the expected lookups
                                    ' below skip this code.
                                    ItemCodeClient = "PR9/EDI_NON_CONF"
                                    Expected_UnitPrice = -1
                                    Expected_DiscPrcnt = 0
                                End If
                            End If
                        Catch ex As Exception
                            ' A failed query is logged and the line is rejected.
                            AddLog("La requête de sélection des articles a échoué", 5)
                            Throw
                        Finally
                            ' Released in Finally so the COM recordset is freed whether the lookup
                            ' succeeds or throws.
                            modFileFormatTools.ReleaseComObject(oRequest)
                        End Try
                    End If

                    ' A line-level comment adds its own text row: item "-", quantity 1, zero
                    ' prices, and LineNumSAP still at its default of 1. Its description reads
                    ' "Commentaire article" followed by the item code.
                    If xLigne.SelectSingleNode("COMMENTS_2000") Is Nothing = False AndAlso xLigne.SelectSingleNode("COMMENTS_2000").InnerText <> "" Then
                        dtLine.Rows.Add(LineNumEDI, LineNumSAP, ShipDate, CodeUM, "", "-", "", "", IMMO, "Commentaire article " & ItemCodeClient, 1, 0, 0, 0, 0, 0, CodeDevise, lINETOTAL, ItemDescription, CommentatireLigne, Commentaire2Ligne)
                        ' The comment is stored only after its row was added, so that row's
                        ' U_Commentaire_EDI is blank, while the item row added later carries the
                        ' comment.
                        CommentatireLigne = xLigne.SelectSingleNode("COMMENTS_2000").InnerText
                    End If
                    ' IMMO is read only after the line-comment row, so that row never carries it.
                    If Not (xLigne.SelectSingleNode("PO_GROUP_ID") Is Nothing) Then IMMO = xLigne.SelectSingleNode("PO_GROUP_ID").InnerText


                    ' With TestPrice, a placeholder item takes its text from the reference plus
                    ' the long description, cut to 100 characters, or, failing that, the short
                    ' description, which is not cut. A matched item uses its SAP name. IMMO is
                    ' appended in each case. A placeholder with neither description leaves DocText
                    ' empty. Without TestPrice, the SAP name is used alone.
                    If TestPrice = True Then
                        If ItemCodeClient = "PR9/EDI_NON_CONF" AndAlso xLigne.SelectSingleNode("DESCR254_MIXED") Is Nothing = False AndAlso xLigne.SelectSingleNode("DESCR254_MIXED").InnerText <> "" Then
                            ' Example: reference R1, long description D and IMMO 42 give "R1 - D -
                            ' IMMO 42".
                            DocText = ItemCodeText & " - " & xLigne.SelectSingleNode("DESCR254_MIXED").InnerText & IIf(IMMO <> "", " - IMMO " & IMMO, "")
                            DocText = Left(DocText, 100)
                        ElseIf ItemCodeClient = "PR9/EDI_NON_CONF" AndAlso (xLigne.SelectSingleNode("DESCR254_MIXED") Is Nothing OrElse xLigne.SelectSingleNode("DESCR254_MIXED").InnerText = "") AndAlso xLigne.SelectSingleNode("DESCR60") Is Nothing = False AndAlso xLigne.SelectSingleNode("DESCR60").InnerText <> "" Then
                            DocText = ItemCodeText & " - " & xLigne.SelectSingleNode("DESCR60").InnerText & IIf(IMMO <> "", " - IMMO " & IMMO, "")
                        ElseIf ItemCodeClient <> "PR9/EDI_NON_CONF" Then
                            DocText = ItemNameSAP & IIf(IMMO <> "", " - IMMO " & IMMO, "")
                        End If
                    Else
                        DocText = ItemNameSAP
                    End If

                    ' The file description is the short text, then the long text after a space,
                    ' then the IMMO suffix. Example: DESCR60 S, DESCR254_MIXED L and IMMO 7 give
                    ' "S L - IMMO 7".
                    If Not xLigne.SelectSingleNode("DESCR60") Is Nothing Then ItemDescription = xLigne.SelectSingleNode("DESCR60").InnerText
                    If (Not xLigne.SelectSingleNode("DESCR254_MIXED") Is Nothing) AndAlso (xLigne.SelectSingleNode("DESCR254_MIXED").InnerText <> "") Then ItemDescription &= " " & xLigne.SelectSingleNode("DESCR254_MIXED").InnerText

                    If IMMO <> "" Then ItemDescription &= " - IMMO " & IMMO

                    ' A line without G1_INT_508A_07 schedules gets no item row at all. Only the
                    ' line-comment row above, if any, is kept for it.
                    If Not xLigne.SelectSingleNode("G1_INT_508A_07") Is Nothing Then
                        'Collection utilisée pour gérer les lignes de commentaire
                        Dim dtEcheance As New Microsoft.VisualBasic.Collection
                        ' Totals across the schedules of this line. They give the row's quantity,
                        ' its LineTotal and its averaged unit price.
                        Dim mntTotalLigne As Double = 0
                        Dim qtyTotalLigne As Double = 0

                        For Each xEcheancier As XmlNode In xLigne.SelectNodes("G1_INT_508A_07")

                            ' Each schedule overwrites LineNumSAP, so the item row and its comment
                            ' rows keep the last schedule's SCHED_NBR.
                            If Not (xEcheancier.SelectSingleNode("SCHED_NBR") Is Nothing) Then LineNumSAP = Val(xEcheancier.SelectSingleNode("SCHED_NBR").InnerText)

                            If xEcheancier.SelectSingleNode("COMMENTS_2000") Is Nothing = False AndAlso xEcheancier.SelectSingleNode("COMMENTS_2000").InnerText <> "" Then
                                ' Schedule comments are kept and written only after the item row,
                                ' as 100-character text rows.
                                dtEcheance.Add(xEcheancier.SelectSingleNode("COMMENTS_2000").InnerText)
                            End If

                            ' ShipDate is overwritten by each dated schedule, so the item row
                            ' carries the last DUE_DT.
                            If Not xEcheancier.SelectSingleNode("DUE_DT") Is Nothing Then
                                ShipDate = Date.ParseExact(xEcheancier.SelectSingleNode("DUE_DT").InnerText, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                                ' DocClientDueDate starts at a far-future sentinel set before the
                                ' lines. It therefore ends as the earliest DUE_DT across all
                                ' schedules of all lines, or stays at the sentinel when no
                                ' schedule has a date.
                                If pDocBaseEDI.DocClientDueDate > ShipDate Then
                                    pDocBaseEDI.DocClientDueDate = ShipDate
                                End If
                            End If

                            If Not xEcheancier.SelectSingleNode("QTY_PO") Is Nothing Then
                                ' Quantite holds the current schedule's quantity, which the
                                ' lookups below use. The line quantity is the running sum.
                                Quantite = xVal(xEcheancier.SelectSingleNode("QTY_PO").InnerText)
                                qtyTotalLigne += Quantite
                            End If

                            ' With TestDiscount, currency, unit price, base price and amount come
                            ' from the schedule. An element missing from one schedule keeps the
                            ' value of the previous schedule of the same line. DiscPrcnt then
                            ' stays 0.
                            If TestDiscount = True Then
                                If Not xEcheancier.SelectSingleNode("CURRENCY_CD_BASE") Is Nothing Then CodeDevise = xEcheancier.SelectSingleNode("CURRENCY_CD_BASE").InnerText
                                If Not xEcheancier.SelectSingleNode("PRICE_PO") Is Nothing Then UnitPrice = xVal(xEcheancier.SelectSingleNode("PRICE_PO").InnerText)
                                If Not xEcheancier.SelectSingleNode("PRICE_PO_BSE") Is Nothing Then BaseUnitPrice = xVal(xEcheancier.SelectSingleNode("PRICE_PO_BSE").InnerText)
                                If Not xEcheancier.SelectSingleNode("MERCHANDISE_AMT") Is Nothing Then lINETOTAL = xVal(xEcheancier.SelectSingleNode("MERCHANDISE_AMT").InnerText)
                            Else
                                ' Without TestDiscount, the currency is fixed to EUR, and price
                                ' and discount are looked up for this schedule's quantity, with
                                ' the amount recomputed net of discount.
                                CodeDevise = "EUR"
                                UnitPrice = Format_BaseEDI.GetPrice(pComp, CardClientB1EDI, pDocBaseEDI.DocClientDate, CodeUM, ItemCodeEAN_ClientFile, ItemCodeClient, Quantite)
                                DiscPrcnt = Format_BaseEDI.GetDiscount(pComp, CardClientB1EDI, pDocBaseEDI.DocClientDate, CodeUM, ItemCodeEAN_ClientFile, ItemCodeClient, Quantite)
                                ' Example: quantity 10, price 20 and discount 5 give 10 × (20 − 1)
                                ' = 190.
                                lINETOTAL = Quantite * (UnitPrice - UnitPrice * DiscPrcnt / 100)
                            End If
                            ' The amount of each schedule is added up. The sum becomes the row's
                            ' LineTotal and the numerator of the averaged price.
                            mntTotalLigne += lINETOTAL
                            If ItemCodeClient <> "PR9/EDI_NON_CONF" Then
                                ' Expected price and discount are recomputed for each schedule,
                                ' and the last schedule's values win. The placeholder item keeps
                                ' -1 and 0.
                                Expected_UnitPrice = Format_BaseEDI.GetPrice(pComp, CardClientB1EDI, pDocBaseEDI.DocClientDate, CodeUM, ItemCodeEAN_ClientFile, ItemCodeClient, Quantite)
                                Expected_DiscPrcnt = Format_BaseEDI.GetDiscount(pComp, CardClientB1EDI, pDocBaseEDI.DocClientDate, CodeUM, ItemCodeEAN_ClientFile, ItemCodeClient, Quantite)
                            End If
                            ' DocTotalHT adds quantity times unit price before discount for every
                            ' schedule of every line, and is shown in the header comment. With
                            ' file prices it uses PRICE_PO, not MERCHANDISE_AMT.
                            pDocBaseEDI.DocTotalHT += Quantite * UnitPrice
                        Next


                        ' The unit price is the quantity-weighted average over all schedules. For
                        ' example, 4 units totalling 400 and 6 units totalling 540 give 940 / 10 =
                        ' 94. With a total quantity of 0, the last schedule's unit price is
                        ' kept.
                        If qtyTotalLigne <> 0 Then UnitPrice = mntTotalLigne / qtyTotalLigne


                        ' Values are mapped by position: DocText fills the ItemDescription column
                        ' and the file description fills Text. CodeUM, always "" here, fills
                        ' ItemEAN, and the file's INV_ITEM_ID fills ItemClient. DiscPrcnt is the
                        ' last schedule's value.
                        dtLine.Rows.Add(LineNumEDI, LineNumSAP, ShipDate, CodeUM, ItemCodeEAN_ClientFile, ItemCodeClient, ItemCodeText, GroupeArticle, IMMO, DocText, qtyTotalLigne, BaseUnitPrice, UnitPrice, DiscPrcnt, Expected_UnitPrice, Expected_DiscPrcnt, CodeDevise, mntTotalLigne, ItemDescription, CommentatireLigne, Commentaire2Ligne)

                        'Génération des lignes de commentaires
                        For Each strCurrentCmt As String In dtEcheance
                            ' Each stored comment is cut into chunks of 100 characters. Example:
                            ' 230 characters give rows of 100, 100 and 30.
                            Dim str2BeCreated As String = strCurrentCmt

                            ' An empty comment never reaches this loop, because only non-empty
                            ' texts were added to the collection.
                            While str2BeCreated <> ""
                                ' Comment rows reuse the last schedule number and the early
                                ' default date, with quantity 1 and zero amounts, so they sort
                                ' next to their item row.
                                dtLine.Rows.Add(LineNumEDI, LineNumSAP, Date.ParseExact("1980-01-01", "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), CodeUM, "", "-", "", "", "", Left(str2BeCreated, 100), 1, 0, 0, 0, 0, 0, CodeDevise, 0, "", "", Commentaire2Ligne)
                                If str2BeCreated.Length > 100 Then
                                    str2BeCreated = str2BeCreated.Substring(100)
                                Else
                                    str2BeCreated = ""
                                End If
                            End While
                        Next

                    End If


                Catch ex As Exception
                    ' The message gives iLineNum, the 1-based position among the line elements,
                    ' not LINE_NBR. Only the inner message text is kept.
                    Throw New Exception("ERREUR sur la ligne " & iLineNum & " : " & vbCrLf & ex.Message)
                End Try
            Next

            ' The rows are read through a sorted view; the order in which they were added to
            ' dtLine does not matter.
            Dim dv As New DataView(dtLine)
            ' The sort is by file line, then schedule number, then ship date, then second comment.
            ' Text rows with the early default date therefore come before their item row when that
            ' row has a later date.
            dv.Sort = "U_EDI_N_LIGNE, U_EDI_N_SUBLIGNE, ShipDate, U_Commentaire2_EDI"

            ' Document lines are numbered from 1 in sorted order, so LineNum differs from
            ' LINE_NBR. U_EDI_N_SUBLIGNE is used only for sorting and is not copied to the line.
            For Each drv As DataRowView In dv
                Dim line As clsDocBaseEDI.clsDocBaseEDI_Lines = pDocBaseEDI.AddLine()
                iLineB1EDI += 1
                line.LineNum = iLineB1EDI
                ' U_EDI_N_LIGNE keeps the file's line number, so a document line can be traced
                ' back to its order line.
                line.UserFields.Item("U_EDI_N_LIGNE") = drv.Item("U_EDI_N_LIGNE")
                line.ShipDate = drv.Item("ShipDate")
                line.ItemEAN = drv.Item("ItemEAN")
                line.ItemClientCode = drv.Item("ItemClient")
                line.ItemCode = drv.Item("ItemCode")
                line.UserFields.Item("U_ItemCode_VALVOBEX_File") = drv.Item("U_ItemCode_VALVOBEX_File")
                line.UserFields.Item("U_SYMETIX_EDI_ItemsCodes") = drv.Item("U_SYMETIX_EDI_ItemsCodes")
                line.UserFields.Item("U_SYMETIX_EDI_NumImmo") = drv.Item("U_SYMETIX_EDI_NumImmo")
                line.ItemDescription = drv.Item("ItemDescription")
                line.Quantity = drv.Item("Quantity")
                line.PriceBase = drv.Item("PriceBase")
                line.UnitPrice = drv.Item("UnitPrice")
                line.DiscPrcnt = drv.Item("DiscPrcnt")
                line.Expected_UnitPrice = drv.Item("Expected_UnitPrice")
                line.Expected_DiscPrcnt = drv.Item("Expected_DiscPrcnt")
                line.UserFields.Item("U_SYMETIX_EDI_CURRENCY") = drv.Item("U_SYMETIX_EDI_CURRENCY")
                line.LineTotal = drv.Item("LineTotal")
                line.Text = drv.Item("Text")
                line.UserFields.Item("U_Commentaire_EDI") = drv.Item("U_Commentaire_EDI")
                line.UserFields.Item("U_Commentaire2_EDI") = drv.Item("U_Commentaire2_EDI")
            Next

            ' The predicted entry number is used only in the header comment text. The document is
            ' saved separately below.
            Dim tableName As String = clsFileFormatType.buildImportDBName(pComp)

            Dim iEntry As Integer = 0

            ' An empty staging table gives COALESCE 0, so the first import is numbered 1. Example:
            ' a MAX of 41 gives "Import EDI n° 42".
            Dim SQLString As String = "SELECT COALESCE(MAX(""EntryB1EDI""), 0) FROM """ & tableName & """..""Import_Entete"""
            ' On the B1H variant the database..table separator becomes a single dot.
            If SBOTools.IsB1HVersion = True Then SQLString = SQLString.Replace("..", ".")
            iEntry = CInt(SBOTools.GetSelect(SQLString)) + 1

            ' The total is formatted with the current culture's ToString and labelled EUR,
            ' whatever currency the lines carry.
            pDocBaseEDI.Commentaire = "Import EDI n° " & iEntry.ToString & vbCrLf & "Montant total avant remise = " & pDocBaseEDI.DocTotalHT.ToString & " EUR"
        Else
            ' A cancellation with no lines is still saved. Any other order without lines throws
            ' before Save.
            If IsCancellation = False Then
                Throw New Exception("Manque la partie G1_INT_508A_06(ligne) dans le fichier")
            End If
        End If

        ' The save result goes back to CreateDocument unchanged, where any non-Done value is kept.
        Return pDocBaseEDI.Save(pComp, False, TestOK, False, False, False, True)
    End Function

    ''' <summary>
    ''' Compares the OITM UgpEntry text with "-1". Any other text, including what GetSelect returns
    ''' for an unknown item, counts as an item with units.
    ''' </summary>
    Private Function isUMItem(pItemCode As String) As Boolean
        Return SBOTools.GetSelect("SELECT ""UgpEntry"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(pItemCode) & "'") <> "-1"
    End Function

    ''' <summary>
    ''' Maps a unit code from the seeded unit table, such as KGM, to the U_UoMCode filled through
    ''' the formatted search that CheckInstall registers.
    ''' </summary>
    Private Function GetUoMCode(pUMATGP As String) As String
        Return SBOTools.GetSelect("SELECT ""U_UoMCode"" FROM ""@SYMETIX_EDI_ATGP_UM"" WHERE ""Code"" = '" & StrClean(pUMATGP) & "'")
    End Function

    ''' <summary>
    ''' Fills the @[Field], @[ItemCode], @[ItemEAN], @[CardCode] and @[ItemClient] placeholders of a
    ''' query template from resources, each value passed through StrClean, and returns the GetSelect
    ''' result. pFieldInfo is spliced in where the template expects a column, so it must be a valid
    ''' column expression.
    ''' </summary>
    Private Function GetInfoFromOITM(pFieldInfo As String, pItemCode As String, pItemEAN As String, pCardCode As String, pItemClient As String) As Object
        Dim strSQL As New System.Text.StringBuilder(My.Resources.resFormat_GP_HANA.ReqRecupInfoOITM)
        strSQL = strSQL.Replace("@[Field]", StrClean(pFieldInfo))
        strSQL = strSQL.Replace("@[ItemCode]", StrClean(pItemCode))
        strSQL = strSQL.Replace("@[ItemEAN]", StrClean(pItemEAN))
        strSQL = strSQL.Replace("@[CardCode]", StrClean(pCardCode))
        strSQL = strSQL.Replace("@[ItemClient]", StrClean(pItemClient))

        Return SBOTools.GetSelect(strSQL.ToString)
    End Function

    ''' <summary>
    ''' Import path for a semicolon-separated record file held in FileString. It runs only when
    ''' GetDocType, which reads the XML document, returns CC. Records must come in a fixed order,
    ''' and each loop reads until the tag changes. The header goes into one INSERT and each line
    ''' into its own INSERT with a $[ID] placeholder. All are written in one serializable
    ''' transaction, followed by a notification procedure and the import controls.
    ''' </summary>
    Private Function CreateDocument_old(ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType

        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn is " & IIf(ADOcn Is Nothing, "", "not") & " nothing)", 4)

        Dim StrSQL As String = ""
        Dim oRSCmp As SAPbobsCOM.Recordset
        ' A separate connection to the import database, built from ADOcn's server and credentials.
        ' ADOcn must be supplied despite being Optional, or the property reads below throw.
        Dim B1EDICn As New ADODB.Connection
        Try

            oRSCmp = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try

                '************************************
                '********* Init Connexion AD0 *******
                '************************************
                AddLog(AppName & "->" & FormatName & " : CreateDocument : Initialisation de la connexion ADO pour la BaseEDI", 5)

                ' The catalog is the import database name derived from the company, the same name
                ' buildImportDBName gives the controls later.
                B1EDICn.Provider = "sqloledb"
                B1EDICn.Properties("Data Source").Value = ADOcn.Properties("Data Source").Value
                B1EDICn.Properties("Initial Catalog").Value = clsFileFormatType.buildImportDBName(ocomp)
                B1EDICn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' Windows authentication is reused when the source connection uses SSPI; otherwise
                ' user and password are copied over.
                If ADOcn.Properties("Integrated Security").Value = "SSPI" Then
                    B1EDICn.Properties("Integrated Security").Value = "SSPI"
                Else
                    B1EDICn.Properties("User ID").Value = ADOcn.Properties("User ID").Value
                    B1EDICn.Properties("Password").Value = ADOcn.Properties("Password").Value
                End If
                B1EDICn.Open()

                ' Bracket syntax, so this path assumes SQL Server rather than the B1H variant.
                Dim StrOptionFormat As String = SBOTools.GetSelect("SELECT U_OptionFormat FROM [@MG2S_EDI_PARAMAGP]")
                ' Defaults to True, and the ENT record's field 10 replaces it. It decides the
                ' test/production check before the inserts.
                Dim TestOK As Boolean = True

                '************************************
                '******* Identification du Doc ******
                '************************************
                Select Case GetDocType(0, ocomp)
                    ' Only orders are imported. Any other type is logged and returns Ignore
                    ' without writing anything.
                    Case "CC"
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Commande", 5)
                        Dim StrSQLColumns As String
                        Dim StrSQLValues As String
                        Dim DocDate As Date

                        ' Columns and values are built in parallel, and every fragment ends with
                        ' ", ". The last two characters are cut once before the INSERT is
                        ' assembled.
                        StrSQLColumns = "INSERT INTO Import_Entete(StatusB1EDI, AccuseB1EDI, DocTypeB1EDI, SubtractTaxes, "

                        StrSQLValues = "VALUES(0, 0, 'CC', " & IIf(withImportTaxes AndAlso pSubtractTaxes, "1", "0") & ", "

                        '********* Alimentation des données **********
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", 5)

                        ' Records are read one at a time. Each loop below stops at the first tag
                        ' it does not handle, so records out of order end the import early or
                        ' throw.
                        Dim srFileContent As New IO.StringReader(FileString)

                        Dim StrLine As String = srFileContent.ReadLine
                        Dim LineSplit() As String = StrSplitWithDblQuote(StrLine, ";")

                        Dim CardCode As String = ""

                        Dim TestOK_Price As Boolean = True

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie @GP", 5)
                        Dim FileVersion As String = ""
                        ' Field 3 holds the file version, compared with v2.0 later. Fields 8, 6
                        ' and 9/10 feed the interchange code, the sender and the interchange date
                        ' plus time.
                        If LineSplit(0) = "@GP" Then
                            FileVersion = LineSplit(3)
                            StrSQLColumns &= "InterchangeCode, InterchangeDate, EmetteurCode, "
                            ' The date is converted by the server with style 103 (dd/mm/yyyy) and
                            ' the time with style 108, after ":00" is appended. An empty time
                            ' becomes midnight.
                            StrSQLValues &= "'" & StrClean(LineSplit(8)) & "', CONVERT(DATETIME, '" & StrClean(LineSplit(9)) & "', 103) + CONVERT(DATETIME, '" & IIf(StrClean(LineSplit(10)) = "", "00:00", StrClean(LineSplit(10))) & ":00', 108), '" & StrClean(LineSplit(6)) & "', "
                        Else
                            Throw New ExceptionSysteme("Il n'y a pas d'enregistrement @GP.")
                        End If

                        Dim BaseNum As String = ""

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie ENT", 5)
                        StrLine = srFileContent.ReadLine
                        LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        If LineSplit(0) = "ENT" Then
                            ' Only an empty type, 220 or ORD is accepted. Any other ENT type
                            ' leaves these columns out and DocDate unset, and the import
                            ' continues.
                            If LineSplit(1) = "" Or LineSplit(1) = "220" Or LineSplit(1) = "ORD" Then
                                BaseNum = StrClean(LineSplit(2))
                                StrSQLColumns &= "DocClientNum, DocClientDate, DocClientDueDate, TestCode, "
                                StrSQLValues &= "'" & BaseNum & "', "
                                StrSQLValues &= "CONVERT(DATETIME, '" & StrClean(LineSplit(3)) & "', 103) + CONVERT(DATETIME, '" & IIf(LineSplit(4) = "", "00:00", StrClean(LineSplit(4))) & ":00', 108), "
                                ' An empty due date is stored as NULL rather than a converted
                                ' date.
                                StrSQLValues &= IIf(LineSplit(6) = "", "NULL", "CONVERT(DATETIME, '" & StrClean(LineSplit(6)) & "', 103) + CONVERT(DATETIME, '" & IIf(LineSplit(7) = "", "00:00", StrClean(LineSplit(7))) & ":00', 108)") & ", "
                                ' TestCode must be numeric, because SqlNumber throws otherwise.
                                StrSQLValues &= SqlNumber(LineSplit(10)) & ", "
                                ' DocDate is produced by the database converting the same text, so
                                ' it matches the date part of the stored DocClientDate; it is used
                                ' for the price lookups.
                                oRSCmp.DoQuery("SELECT CONVERT(DATETIME, '" & StrClean(LineSplit(3)) & "', 103) ")
                                DocDate = oRSCmp.Fields.Item(0).Value
                                ' TestCode 1 marks a test file.
                                TestOK = IIf(LineSplit(10) = "1", True, False)
                            End If
                        Else
                            Throw New ExceptionSysteme("Il n'y a pas d'enregistrement ENT.")
                        End If

                        StrLine = srFileContent.ReadLine
                        LineSplit = StrSplitWithDblQuote(StrLine, ";")

                        ' DTM and REF records are read past without being stored.
                        While LineSplit(0) = "DTM" Or LineSplit(0) = "REF"
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        ' Each COM record adds a comment code and text, the text cut to 254
                        ' characters.
                        While LineSplit(0) = "COM"
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            StrSQLColumns &= "CommentaireCode, Commentaire, "
                            StrSQLValues &= "'" & StrClean(LineSplit(1)) & "', '" & StrClean(Left(LineSplit(2), 254)) & "', "
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While


                        ' ETI records are read past without being stored.
                        While LineSplit(0) = "ETI"
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        '*** Récupération des Code filles ***
                        Dim EANDocCardCode As String = ""
                        Dim AdresseShipTo As String = ""
                        Dim EANDocStCode As String = ""
                        Dim EANDocStCode_ShipTo As String = ""

                        Dim IsShipToOK As Boolean = False

                        Dim Pays_Facture As String = ""

                        ' Partner records: BY fills the buyer and billing columns, DP the delivery
                        ' columns. A list of other qualifiers is logged and skipped, and an
                        ' unknown qualifier throws.
                        While LineSplit(0) = "PAR"

                            Select Case LineSplit(1)

                                ' In the buyer record, field 11 is the SAP customer code and field
                                ' 2 an EAN used when that code is empty. Field 4 is kept for the
                                ' DROP/STD choice.
                                Case "BY" 'Partenaire acheteur (SAP)

                                    EANDocStCode = LineSplit(2)
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1), 5)
                                    EANDocCardCode = LineSplit(4)
                                    CardCode = LineSplit(11)


                                    oRSCmp.DoQuery("SELECT 1 FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "' AND U_MG2S_EDI_IgnTrf= 'Y' ")

                                    ' TestOK_Price is True unless the partner has
                                    ' U_MG2S_EDI_IgnTrf = Y. An empty code matches no row, so it
                                    ' is True in that case.
                                    TestOK_Price = oRSCmp.EoF

                                    ' With no code in the record, the customer is looked up by its
                                    ' EAN field. A miss leaves IsShipToOK False, and the check
                                    ' after the loop then throws unless a DP record resolves the
                                    ' customer.
                                    If CardCode = "" Then
                                        oRSCmp.DoQuery("SELECT CardCode FROM OCRD WHERE U_MG2S_EDI_EAN = '" & StrClean(EANDocStCode) & "'")
                                        If oRSCmp.EoF Then
                                            IsShipToOK = False
                                        Else
                                            IsShipToOK = True

                                            CardCode = oRSCmp.Fields.Item("CardCode").Value.ToString

                                            oRSCmp.DoQuery("SELECT 1 FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "' AND U_MG2S_EDI_IgnTrf= 'Y' ")
                                        End If
                                    Else
                                        ' A code given in the file must exist in OCRD; otherwise
                                        ' the import stops with ExceptionSBO.
                                        oRSCmp.DoQuery("SELECT 1 FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "'")
                                        If oRSCmp.EoF Then
                                            Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code client SAP = " & CardCode & "!")
                                        Else
                                            IsShipToOK = True
                                            AddLog("La partenaire '" & CardCode & "' a été trouvé", 5)
                                        End If
                                    End If

                                    ' The name is cut to 35 characters, and the address lines and
                                    ' city to 99. Field 7 is not used.
                                    StrSQLColumns &= "EANDocCardCode, DocCardName, AddressB, Address2B, ZipCodeB, CityB, CountryB, "
                                    StrSQLValues &= "'" & StrClean(LineSplit(2)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(4), 35)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(5), 99)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(6), 99)) & "', "
                                    StrSQLValues &= "'" & StrClean(LineSplit(8)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(9), 99)) & "', "
                                    StrSQLValues &= "'" & StrClean(LineSplit(10)) & "', "

                                ' In the delivery-point record, field 2 is the EAN used to
                                ' re-resolve the customer after the loop, field 3 the customer's
                                ' own code and field 4 the delivery name.
                                Case "DP" 'Lieu de livraison
                                    EANDocStCode_ShipTo = LineSplit(2)
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1), 5)

                                    AdresseShipTo = LineSplit(4)


                                    StrSQLColumns &= "DocCardClientCode, DocCardClientName, AddressS, Address2S, ZipCodeS, CityS, CountryS, "

                                    StrSQLValues &= "'" & StrClean(LineSplit(3)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(AdresseShipTo, 35)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(5), 99)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(6), 99)) & "', "
                                    StrSQLValues &= "'" & StrClean(LineSplit(8)) & "', "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(9), 99)) & "', "
                                    ' The DP country is stored as the delivery country and also
                                    ' kept in Pays_Facture, which later decides whether line
                                    ' prices are reduced by DEEE and SORECOP amounts.
                                    Pays_Facture = LineSplit(10)
                                    StrSQLValues &= "'" & StrClean(Pays_Facture) & "', "
                                    ' Only the CALVAREX option with a v2 file adds these four
                                    ' columns, cut to 3, 8, 8 and 30 characters.
                                    If StrOptionFormat = "CALVAREX" Then
                                        If FileVersion = FileVersionV2 Then
                                            AddLog(AppName & "->" & FormatName & " " & FileVersion & " : CreateDocument : Alimentation des zones pour Coliposte", 5)
                                            StrSQLColumns &= "U_MG2S_EDI_CPTyPart, U_MG2S_EDI_CPPorte, U_MG2S_EDI_CPPorte2, U_MG2S_EDI_CPInter, "
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(12), 3)) & "', "
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(13), 8)) & "', "
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(14), 8)) & "', "
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(15), 30)) & "', "
                                        End If
                                    End If

                                ' These qualifiers are accepted but only logged as warnings.
                                Case "SU", "OY", "UC", "FG", "IC", "UD", "SF", "IV", "CN" 'N° émetteur, contrat et autres partenaires non traités
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1) & " : Pas d'écriture", EventLogEntryType.Warning)

                                ' Any other qualifier stops the import, so a new partner type must
                                ' be added to one of the cases above.
                                Case Else
                                    Throw New ExceptionSysteme("Le type de partenaire '" & LineSplit(1) & "' n'est pas géré par B1-EDI.")
                            End Select

                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        ' A DP EAN takes precedence. The customer is re-resolved from it,
                        ' replacing any BY code, and TestOK_Price is recomputed for that partner.
                        If EANDocStCode_ShipTo <> "" Then
                            CardCode = SBOTools.GetSelect("SELECT CardCode FROM OCRD WHERE U_MG2S_EDI_EAN = '" & StrClean(EANDocStCode_ShipTo) & "'")
                            If CardCode = "" Then
                                Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & EANDocStCode_ShipTo & ".")
                            Else
                                TestOK_Price = SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "' AND U_MG2S_EDI_IgnTrf = 'Y' ") <> "1"
                            End If
                        Else
                            ' Without a DP EAN, the BY record must have resolved a partner;
                            ' otherwise the import stops quoting the BY EAN.
                            If IsShipToOK Then
                                CardCode = CardCode
                            Else
                                Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & EANDocStCode & ".")
                            End If
                        End If


                        StrSQLColumns &= "DocCardCode, "
                        StrSQLValues &= "'" & StrClean(CardCode) & "', "

                        ' For the CALVAREX option, the preparation flow is DROP when the buyer's
                        ' field 4 differs from the delivery's field 4, and STD when they are
                        ' equal.
                        If StrOptionFormat = "CALVAREX" Then

                            StrSQLColumns &= "U_MG2S_EDI_CPTypPrp, "
                            If EANDocCardCode <> AdresseShipTo Then
                                StrSQLValues &= "'DROP', "
                            Else
                                StrSQLValues &= "'STD', "
                            End If
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Document aura le flux de préparation """ & IIf(EANDocCardCode <> AdresseShipTo, "DROP", "STD"), 5)
                        End If

                        ' Only BU contacts are accepted. Any other contact qualifier throws.
                        While LineSplit(0) = "CTA"

                            Select Case LineSplit(1)

                                ' For options other than CALVAREX, a BU record is read past
                                ' without storing anything.
                                Case "BU" 'Contact acheteur
                                    If StrOptionFormat = "CALVAREX" Then
                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1), 5)

                                        AddLog(AppName & "->" & FormatName & " " & FileVersion & " : CreateDocument : Alimentation des zones du contact", 5)
                                        ' The v1 layout has contact name (70), phone (20) and
                                        ' email. The v2 layout has civility (3), surname (30),
                                        ' first name (30), phone (20) and email. An email longer
                                        ' than 35 characters is stored empty rather than cut.
                                        If FileVersion <> FileVersionV2 Then

                                            StrSQLColumns &= "U_MG2S_EDI_CPCtcDes, U_MG2S_EDI_CPTelDes, U_MG2S_EDI_CPMelDes, "
                                            ' L300 - Contact Destinataire'
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(2), 70)) & "', "
                                            ' Tel Destinataire'
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(3), 20)) & "', "
                                            ' Email Destinataire (si <= 35char)'
                                            StrSQLValues &= "'" & IIf(LineSplit(4).Length > 35, "", StrClean(LineSplit(4))) & "', "

                                        Else

                                            ' v2 layout with civility, surname and first name in
                                            ' separate fields, so the column list differs from v1.
                                            StrSQLColumns &= "U_MG2S_EDI_CPCtcDesC, U_MG2S_EDI_CPCtcDesN, U_MG2S_EDI_CPCtcDesP, U_MG2S_EDI_CPTelDes, U_MG2S_EDI_CPMelDes, "
                                            ' L300 - Civilité Contact Destinataire'
                                            Dim CiviliteCntcDes As String = Left(LineSplit(2), 3)
                                            ' An empty civility defaults to "M.".
                                            StrSQLValues &= "'" & StrClean(IIf(CiviliteCntcDes <> "", CiviliteCntcDes, "M.")) & "', "
                                            ' L301 - Nom Contact Destinataire'
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(3), 30)) & "', "
                                            ' L302 - Prénom Contact Destinataire'
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(4), 30)) & "', "
                                            ' Tel Destinataire'
                                            StrSQLValues &= "'" & StrClean(Left(LineSplit(5), 20)) & "', "
                                            ' Email Destinataire (si <= 35char)'
                                            StrSQLValues &= "'" & IIf(LineSplit(6).Length > 35, "", StrClean(LineSplit(6))) & "', "

                                        End If

                                    End If

                                Case Else
                                    Throw New ExceptionSysteme("Le type de contact '" & LineSplit(1) & "' n'est pas géré par B1-EDI.")
                            End Select

                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")

                        End While

                        ' Carrier records: the CALVAREX option accepts only type 20, the other
                        ' options only type 5. Field 4 is the carrier name.
                        While LineSplit(0) = "TDT"

                            ' The accepted carrier type depends on the format option, so the same
                            ' file can pass under one option and throw under another.
                            If StrOptionFormat = "CALVAREX" Then

                                Select Case LineSplit(1)
                                    Case "20"
                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1), 5)
                                        StrSQLColumns &= "TrnspName, "
                                        StrSQLValues &= "'" & StrClean(LineSplit(4)) & "', " '<=> 35
                                    Case Else
                                        Throw New ExceptionSysteme("Le type de transporteur '" & LineSplit(1) & "' n'est pas géré par B1-EDI.")
                                End Select

                                ' A v2 file under the CALVAREX option also stores field 8 as the
                                ' relay point, cut to 30 characters.
                                If FileVersion = FileVersionV2 Then
                                    StrSQLColumns &= "U_MG2S_EDI_CPPoint, "
                                    StrSQLValues &= "'" & StrClean(Left(LineSplit(8), 30)) & "', "
                                End If

                            Else

                                ' For the non-CALVAREX options, only carrier type 5 is accepted.
                                Select Case LineSplit(1)
                                    Case "5" 'Transporteur demandé par l'acheteur
                                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1), 5)
                                        StrSQLColumns &= "TrnspName, "
                                        StrSQLValues &= "'" & StrClean(LineSplit(4)) & "', " '<=> 35
                                    Case Else
                                        Throw New ExceptionSysteme("Le type de transporteur '" & LineSplit(1) & "' n'est pas géré par B1-EDI.")
                                End Select


                            End If

                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        ' TOD, LOC and EXP records are read past without being stored.
                        While LineSplit(0) = "TOD" Or LineSplit(0) = "LOC" Or LineSplit(0) = "EXP"
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        '*** Lignes ***------------------------------------
                        Dim DocLines As SAPbobsCOM.Document_Lines = oDoc.Lines
                        ' Line column lists and value lists are kept in two hashtables keyed by
                        ' the same line index, so they can be paired again by index when the
                        ' inserts are built.
                        Dim StrSQLDetailColumns As String = ""
                        Dim StrSQLDetailValues As New Collections.Hashtable
                        Dim StrSQLDetailBody As String = ""
                        Dim StrSQLInsert As String
                        Dim StrSQLDetailInsert As New Collections.Hashtable

                        ' Starts at -1 so that the first LIG record gets index 0.
                        Dim NumLigne As Integer = -1
                        Dim oBaseEDI As Format_BaseEDI = clsFormatTypeDefinition.FileTypes.Item("BASEEDI")
                        Dim InEAN As String = ""
                        Dim CodeUM As String = ""
                        Dim ItemCodeClient As String = ""
                        Dim Quantity As Double = -1
                        Dim Price As Double
                        Dim Discount As Double
                        Dim CodeCauseRemise As String
                        ' Set when the LID lookahead has already read the next LIG record, so the
                        ' loop does not read another line and skip it.
                        Dim NextLineRead As Boolean = False

                        ' A line group is a LIG record followed by its detail records. Only LIG
                        ' records produce an INSERT.
                        While LineSplit(0) = "LIG" Or LineSplit(0) = "LID" Or LineSplit(0) = "RFF" Or LineSplit(0) = "FTX" Or LineSplit(0) = "PIA" Or LineSplit(0) = "PAC" Or LineSplit(0) = "IDC" Or LineSplit(0) = "COL" Or LineSplit(0) = "LID"
                            ' NumLigne goes up on each LIG, giving 0, 1, 2 and so on. The detail
                            ' records reuse the current index.
                            If LineSplit(0) = "LIG" Then
                                NumLigne += 1
                            End If

                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "(" & NumLigne.ToString & ")", 5)

                            If LineSplit(0) = "LIG" Then

                                Try
                                    StrSQLDetailColumns = "INSERT INTO Import_Ligne(EntryB1EDI, LineNum, ItemEAN, ItemClientCode, ItemCode, ItemDescription, Quantity, UnitPrice, PriceBase, DiscPrcnt, LineTotal, Expected_UnitPrice, Expected_DiscPrcnt"
                                    ' The STDKS option prefixes a zero to the EAN, which may then
                                    ' be 21 characters long. Example: "123" becomes "0123".
                                    If StrOptionFormat = "STDKS" Then
                                        InEAN = "0" & Left(LineSplit(2), 20)
                                    Else
                                        InEAN = Left(LineSplit(2), 20)
                                    End If

                                    Price = -1
                                    Discount = -1
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "(" & NumLigne.ToString & ") : UseFilePrice = " & IIf(TestOK_Price, "Oui", "Non"), 6)

                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "(" & NumLigne.ToString & ") : Option " & StrOptionFormat, 6)
                                    ' With TestOK_Price, quantity, unit price, price base,
                                    ' discount and total come from the file, and the computed
                                    ' price and discount are stored only as the expected values.
                                    ' Otherwise the computed values fill the price columns too.
                                    If TestOK_Price Then
                                        StrSQLDetailBody = "VALUES($[ID], "
                                        ' In this branch LineNum comes from LIG field 1; in the
                                        ' other branch it is NumLigne.
                                        StrSQLDetailBody &= SqlNumber(LineSplit(1)) & ", "
                                        StrSQLDetailBody &= "'" & StrClean(InEAN) & "', "

                                        ' Value positions: CodeUM is stored as ItemClientCode and
                                        ' the client item code as ItemCode. Field positions differ
                                        ' between the CALVAREX option and the others.
                                        If StrOptionFormat = "CALVAREX" Then
                                            CodeUM = Left(LineSplit(3), 20)
                                            ItemCodeClient = Left(LineSplit(4), 20)
                                            ' The decimal comma is replaced before Val. Example:
                                            ' "2,5" gives 2.5, and non-numeric text gives 0.
                                            Quantity = Val(LineSplit(5).Replace(",", "."))

                                            Price = Format_BaseEDI.GetPrice(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 
                                            Discount = Format_BaseEDI.GetDiscount(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 

                                            StrSQLDetailBody &= "'" & StrClean(CodeUM) & "', "
                                            StrSQLDetailBody &= "'" & StrClean(ItemCodeClient) & "', "
                                            StrSQLDetailBody &= "N'" & StrClean(Left(LineSplit(8), 100)) & "', " '<= 35	Libellé article	
                                            StrSQLDetailBody &= Double2SQL(Quantity) & ", "
                                            StrSQLDetailBody &= SqlNumber(LineSplit(7).Replace(",", ".")) & ", "
                                            ' An empty price-base field counts as 1. Any other
                                            ' value must be numeric.
                                            StrSQLDetailBody &= "" & If(LineSplit(22) = "", "1", SqlNumber(LineSplit(22))) & ", "
                                            ' Reads one record ahead to take the discount from a
                                            ' following LID record's field 6. A LID read here is
                                            ' consumed. A LIG is kept through NextLineRead. Any
                                            ' other tag is also consumed and never processed by
                                            ' the loop.
                                            StrLine = srFileContent.ReadLine
                                            Dim NextLineSplit() As String = StrSplitWithDblQuote(StrLine, ";")
                                            ' Without a LID record the discount column gets 0.
                                            If NextLineSplit(0) = "LID" Then
                                                StrSQLDetailBody &= "" & SqlNumber(NextLineSplit(6).Replace(",", ".")) & ", "
                                            Else
                                                StrSQLDetailBody &= "0, "
                                                ' A following LIG must not be read again, or that
                                                ' line would be lost.
                                                If NextLineSplit(0) = "LIG" Then NextLineRead = True
                                            End If
                                            StrSQLDetailBody &= "" & If(LineSplit(23) = "", "0", SqlNumber(LineSplit(23).Replace(",", "."))) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Price, False, True) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Discount, False, True) & ""
                                        Else
                                            ' For the other options, item and unit swap positions
                                            ' and quantity comes from field 6.
                                            CodeUM = Left(LineSplit(4), 20)
                                            ItemCodeClient = Left(LineSplit(3), 20)
                                            Quantity = Val(LineSplit(6).Replace(",", "."))

                                            Price = Format_BaseEDI.GetPrice(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE   
                                            ' Takes the first code from either an OITM item
                                            ' matching by code or barcode, or the partner's OSCN
                                            ' substitute equal to CodeUM; it is used only for the
                                            ' tax amounts below.
                                            Dim Anc_ItemCode As String = SBOTools.GetSelect("SELECT ItemCode FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(ItemCodeClient) & "' OR ""CodeBars"" = '" & StrClean(InEAN) & "' UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(CardCode) & "' AND ""Substitute"" = '" & StrClean(CodeUM) & "'")

                                            ' For a delivery country of FR with tax subtraction
                                            ' requested, the price is reduced by the DEEE amount
                                            ' minus the SORECOP amount. Example: price 100, DEEE 2
                                            ' and SORECOP 0.5 give 100 − 1.5 = 98.5.
                                            If Pays_Facture = "FR" Then
                                                If pSubtractTaxes Then
                                                    Price -= SBOTools.ParamsStdO1.GetDEEEPriceForItm(Anc_ItemCode) - SBOTools.ParamsStdO1.GetSORECOPPriceForItm(Anc_ItemCode)
                                                End If
                                            End If

                                            Discount = Format_BaseEDI.GetDiscount(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 

                                            StrSQLDetailBody &= "'" & StrClean(CodeUM) & "', "
                                            StrSQLDetailBody &= "'" & StrClean(ItemCodeClient) & "', "
                                            StrSQLDetailBody &= "N'" & StrClean(Left(LineSplit(8), 100)) & "', "
                                            StrSQLDetailBody &= Double2SQL(Quantity) & ", "
                                            StrSQLDetailBody &= SqlNumber(LineSplit(8).Replace(",", ".")) & ", "
                                            StrSQLDetailBody &= "" & If(LineSplit(23) = "", "1", SqlNumber(LineSplit(23))) & ", "
                                            StrLine = srFileContent.ReadLine
                                            Dim NextLineSplit() As String = StrSplitWithDblQuote(StrLine, ";")
                                            If NextLineSplit(0) = "LID" Then
                                                StrSQLDetailBody &= "" & SqlNumber(NextLineSplit(6).Replace(",", ".")) & ", "
                                            Else
                                                StrSQLDetailBody &= "0, "
                                                If NextLineSplit(0) = "LIG" Then NextLineRead = True
                                            End If
                                            StrSQLDetailBody &= "" & If(LineSplit(24) = "", "0", SqlNumber(LineSplit(24).Replace(",", "."))) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Price, False, True) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Discount, False, True)
                                        End If
                                    Else

                                        ' Computed-price branch. LineNum is the running index, and
                                        ' price and discount come from GetPrice and GetDiscount.
                                        StrSQLDetailBody = "VALUES($[ID], "
                                        StrSQLDetailBody &= NumLigne.ToString & ", "
                                        StrSQLDetailBody &= "'" & StrClean(InEAN) & "', "

                                        If StrOptionFormat = "CALVAREX" Then
                                            CodeUM = Left(LineSplit(3), 20)
                                            ItemCodeClient = Left(LineSplit(4), 20)
                                            Quantity = Val(LineSplit(5).Replace(",", "."))

                                            Price = Format_BaseEDI.GetPrice(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 
                                            Discount = Format_BaseEDI.GetDiscount(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 

                                            StrSQLDetailBody &= "'" & StrClean(CodeUM) & "', "
                                            StrSQLDetailBody &= "'" & StrClean(ItemCodeClient) & "', "
                                            StrSQLDetailBody &= "N'" & StrClean(Left(LineSplit(8), 100)) & "', " '<= 35	Libellé article	
                                            StrSQLDetailBody &= Double2SQL(Quantity) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Price, False, True) & ", "
                                            ' The price base is fixed to 1 when prices are
                                            ' computed.
                                            StrSQLDetailBody &= "1, "
                                            StrSQLDetailBody &= "" & ValClean(Discount, False, True) & ", "
                                            ' LineTotal is sent as an SQL expression and evaluated
                                            ' by the server. Example: quantity 3, price 10,
                                            ' discount 10 and field 23 equal to 2 give 3*(9*2) =
                                            ' 54. Here field 23 must be numeric.
                                            StrSQLDetailBody &= Double2SQL(Quantity) & "*(" & ValClean(Price - (Price * Discount / 100), False, True) & "*" & SqlNumber(LineSplit(23).Replace(",", ".")) & "), "
                                            StrSQLDetailBody &= "" & ValClean(Price, False, True) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Discount, False, True)

                                        Else
                                            CodeUM = Left(LineSplit(4), 20)
                                            ItemCodeClient = Left(LineSplit(3), 20)
                                            Quantity = Val(LineSplit(6).Replace(",", "."))

                                            Price = Format_BaseEDI.GetPrice(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 
                                            Dim Anc_ItemCode As String = SBOTools.GetSelect("SELECT ItemCode FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(ItemCodeClient) & "' OR ""CodeBars"" = '" & StrClean(InEAN) & "' UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(CardCode) & "' AND ""Substitute"" = '" & StrClean(CodeUM) & "'")

                                            If Pays_Facture = "FR" Then
                                                If pSubtractTaxes Then
                                                    Price -= SBOTools.ParamsStdO1.GetDEEEPriceForItm(Anc_ItemCode) - SBOTools.ParamsStdO1.GetSORECOPPriceForItm(Anc_ItemCode)
                                                End If
                                            End If

                                            Discount = Format_BaseEDI.GetDiscount(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, -1) ' GERENT LES PRIX/REMISE 

                                            StrSQLDetailBody &= "'" & StrClean(CodeUM) & "', "
                                            StrSQLDetailBody &= "'" & StrClean(ItemCodeClient) & "', "
                                            StrSQLDetailBody &= "N'" & StrClean(Left(LineSplit(9), 100)) & "', " '<= 35	Libellé article	
                                            StrSQLDetailBody &= Double2SQL(Quantity) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Price, False, True) & ", "
                                            StrSQLDetailBody &= "1, "
                                            StrSQLDetailBody &= "" & ValClean(Discount, False, True) & ", "
                                            ' Same expression with field 24, where an empty field
                                            ' counts as 1.
                                            StrSQLDetailBody &= Double2SQL(Quantity) & "*(" & ValClean(Price - (Price * Discount / 100), False, True) & "*" & If(LineSplit(24).Replace(",", ".") = "", "1", SqlNumber(LineSplit(24).Replace(",", "."))) & "), "
                                            StrSQLDetailBody &= "" & ValClean(Price, False, True) & ", "
                                            StrSQLDetailBody &= "" & ValClean(Discount, False, True)

                                            ' The STDKS option also stores the discount cause
                                            ' returned by GetValueForPriceReq with argument 2, and
                                            ' adds its column to this line's list.
                                            If StrOptionFormat = "STDKS" Then

                                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de la cause de remise '" & InEAN & "'/'" & CodeUM & "'/'" & ItemCodeClient & "'", 5)
                                                CodeCauseRemise = Format_BaseEDI.GetValueForPriceReq(ocomp, CardCode, DocDate, InEAN, CodeUM, ItemCodeClient, Quantity, 2, -1)
                                                StrSQLDetailColumns &= ", U_MG2S_CauseRemise"
                                                ' Without a discount cause, the text "Pas de prix
                                                ' ElraNia" is stored instead.
                                                StrSQLDetailBody &= ", '" & StrClean(IIf(CodeCauseRemise Is Nothing, "Pas de prix ElraNia", CodeCauseRemise)) & "'"
                                            End If
                                        End If
                                    End If
                                    '----
                                    StrSQLDetailValues.Add(NumLigne, StrSQLDetailColumns & ")")
                                    ' Both hashtables use NumLigne as key. Each LIG has its own
                                    ' index, so no key is added twice.
                                    StrSQLDetailInsert.Add(NumLigne, StrSQLDetailBody & ")")
                                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Ajout de la requête d'INSERT pour les lignes : " & StrSQLDetailValues(NumLigne) & " " & StrSQLDetailInsert(NumLigne), 5)
                                Catch ex As Exception
                                    ' The message gives LIG field 1, the column list stored for
                                    ' this index (if any), the raw record text and the inner
                                    ' message.
                                    Throw New Exception("ERREUR sur la ligne " & LineSplit(1) & " : " & vbCrLf & StrSQLDetailValues(NumLigne) & vbCrLf & StrLine & vbCrLf & ex.Message)
                                End Try
                            End If

                            ' The flag is used for one iteration only, then reset so the next
                            ' record is read normally.
                            If NextLineRead = False Then
                                StrLine = srFileContent.ReadLine
                            End If
                            NextLineRead = False
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")

                        End While

                        ' A file without any LIG record aborts with ExceptionPrestataire before
                        ' anything is written.
                        If StrSQLDetailValues.Count = 0 Then
                            Throw New ExceptionPrestataire("Il n'y a pas de ligne de document dans le fichier !")
                        End If

                        ' PID records are read past without being stored.
                        While LineSplit(0) = "PID"
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        ' Of the MOA records, only qualifier 79 is stored, as DocTotalHT.
                        While LineSplit(0) = "MOA"
                            If LineSplit(1) = "79" Then 'HT
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0) & "-" & LineSplit(1), 5)
                                StrSQLColumns &= "DocTotalHT, "
                                StrSQLValues &= SqlNumber(LineSplit(2).Replace(",", ".")) & ", " '<= 17
                            End If
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End While

                        ' END and @ND are both optional; the import goes on without them.
                        If LineSplit(0) = "END" Then
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            StrLine = srFileContent.ReadLine
                            LineSplit = StrSplitWithDblQuote(StrLine, ";")
                        End If

                        ' The reader is closed only when @ND is present.
                        If LineSplit(0) = "@ND" Then
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & LineSplit(0), 5)
                            srFileContent.Close()
                        End If

                        ' Cuts the trailing ", " and closes the lists. Example: "INSERT INTO
                        ' Import_Entete(A, B, " becomes "INSERT INTO Import_Entete(A, B)".
                        StrSQLColumns = Left(StrSQLColumns, StrSQLColumns.Length - 2) & ")"
                        StrSQLValues = Left(StrSQLValues, StrSQLValues.Length - 2) & ")"

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Contrôle sur les fichier Test et Base Test", 5)
                        Dim SQLString As New Microsoft.VisualBasic.Collection
                        ' A test file is written only into a company whose database name contains
                        ' TEST (in any case), and a non-test file only into one whose name does
                        ' not. A mismatch returns Ignore without writing.
                        If TestOK = True Then
                            'Test
                            If ocomp.CompanyDB.ToUpper.Contains("TEST") Then
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier Test et Base de Test", 5)
                                StrSQLInsert = StrSQLColumns & " " & StrSQLValues & ";"
                                ' Looking up 0 to Count-1 matches the keys, because NumLigne
                                ' starts at 0 and goes up by one per LIG.
                                For i As Integer = 0 To StrSQLDetailValues.Count - 1
                                    SQLString.Add(StrSQLDetailValues(i) & " " & StrSQLDetailInsert(i) & ";")
                                Next
                            Else
                                'Base Non Test
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier Test et Base de nonTest", 5)
                                ' Test file on a production database: nothing is written.
                                Return en_ResultType.Ignore
                            End If
                        Else
                            'Base Non Test
                            If Not ocomp.CompanyDB.ToUpper.Contains("TEST") Then
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier nonTest et Base de nonTest", 5)
                                StrSQLInsert = StrSQLColumns & " " & StrSQLValues & ";"
                                For i As Integer = 0 To StrSQLDetailValues.Count - 1
                                    SQLString.Add(StrSQLDetailValues(i) & " " & StrSQLDetailInsert(i) & ";")
                                Next
                            Else
                                'Test
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier nonTest et Base de nonTest", 5)
                                Return en_ResultType.Ignore
                            End If

                        End If

                        Dim DocEntry As Integer

                        '************************************
                        '******** INSERTS Base EDI **********
                        '************************************

                        Try
                            ' Serializable isolation keeps the header insert and the MAX read
                            ' below in one consistent view, so the id found is the row just
                            ' inserted.
                            B1EDICn.IsolationLevel = ADODB.IsolationLevelEnum.adXactSerializable
                            B1EDICn.BeginTrans()

                            '******* Insert Données de la base EDI ******
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Requêtes d'INSERTS pour l'import dans la BaseEDI", 5)

                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête = " & StrSQLInsert, 6)
                            B1EDICn.Execute(StrSQLInsert)

                            ' The entry number is read as the highest EntryB1EDI after the header
                            ' insert. It is then substituted for $[ID] in every line INSERT.
                            Dim rs As ADODB.Recordset = B1EDICn.Execute("SELECT CAST(MAX(EntryB1EDI) AS nvarchar(20)) FROM Import_Entete")
                            DocEntry = rs.Fields(0).Value

                            For Each instrsql As String In SQLString
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête = " & instrsql.Replace("$[ID]", DocEntry.ToString), 6)
                                B1EDICn.Execute(instrsql.Replace("$[ID]", DocEntry.ToString))
                            Next
                            B1EDICn.CommitTrans()
                        Catch exhead As Exception
                            ' Any failing insert rolls back the header and all lines together
                            ' before rethrowing.
                            B1EDICn.RollbackTrans()
                            Throw
                        End Try
                        '************************************
                        '******* DONNEES ADDITIONNELLES******
                        '************************************
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Exécution de la procédure de personalisation", 5)
                        ' Runs after the commit and outside the transaction, so a failure here
                        ' leaves the staged rows in place.
                        StrSQL = "EXEC dbo.SYMETIX_B1EDI_spTransactionNotification_BaseATGPOO " & DocEntry.ToString
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête = " & StrSQL, 6)
                        B1EDICn.Execute(StrSQL)

                        '************************************
                        '***** Lance les controles SAP *****
                        '************************************

                        Dim cont As New clsControles
                        ' The controls run with no UI application or form, only the company, the
                        ' new entry and the import database name.
                        cont.sboapp = Nothing
                        cont.sbocomp = ocomp
                        cont.form = Nothing
                        cont.entry = DocEntry
                        cont.importDBName = buildImportDBName(ocomp)

                        cont.setPersoFields()

                        ' If the controls pass, the document moves to status 2 with its logs
                        ' cleared. Otherwise it stays at status 0 and is flagged for an error
                        ' acknowledgement.
                        If cont.ControlImport = True Then

                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Validation du document EDI n°" & DocEntry.ToString, 5)
                            StrSQL = "UPDATE Import_Entete SET StatusB1EDI = 2, LogsB1EDI = '' WHERE EntryB1EDI = " & DocEntry.ToString
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête = " & StrSQL, 6)
                            B1EDICn.Execute(StrSQL)
                        Else
                            ' The failed document keeps StatusB1EDI 0, and only AccuseB1EDI is
                            ' set.
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Mise en accusé d'erreur du document EDI n°" & DocEntry.ToString, 5)
                            StrSQL = "UPDATE Import_Entete SET AccuseB1EDI = 1 WHERE EntryB1EDI = " & DocEntry.ToString
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Requête = " & StrSQL, 6)
                            B1EDICn.Execute(StrSQL)
                        End If

                    Case Else
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Autre document => Ignore", 5)
                        Return en_ResultType.Ignore
                End Select
            Catch ex As Exception
                ' The inner handler wraps the error with the stack trace in parentheses. The outer
                ' one then wraps it again, so the final message can hold two stack traces.
                Throw New ExceptionSysteme(ex.Message & vbCrLf & " (" & ex.StackTrace & ")")
            End Try

            ' The import connection is closed on the normal path and in the outer handler.
            B1EDICn.Close()
            Return en_ResultType.Done
        Catch ex As Exception
            ' Closes the connection before wrapping, and keeps the message in LastErrorString for
            ' the caller.
            B1EDICn.Close()
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Line-level queries are not supported for this format and return neutral values: -1, 0 or
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' The framework always receives 0 here, whatever file line it asks about.
    ''' </summary>
    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    ''' <summary>
    ''' Loads Dir\Me(0) only when XmlDoc is Nothing. If the first load fails, the text is read
    ''' again, cleaned, written to a temporary file and loaded from there. A failure of that second
    ''' load propagates to the caller.
    ''' </summary>
    Protected Overrides Sub OpenFile()
        If XmlDoc Is Nothing Then
            XmlDoc = New Xml.XmlDocument
            ' With no resolver, the parser does not fetch external DTDs or entities that the file
            ' refers to.
            XmlDoc.XmlResolver = Nothing
            Try
                ' Me(0) is the default Item property, the first file name of the set.
                XmlDoc.Load(Dir & "\" & Me(0))
            Catch exload As Exception
                ' The fallback works on the raw text, so the replacements below act on characters
                ' that stopped the first parse.
                Dim FileContent As String = FileRead(Dir & "\" & Me(0), True, True, Nothing, True)

                ' Every ampersand that does not start a character or predefined entity reference
                ' is escaped before reloading, so a bare "&" in a text node no longer stops the
                ' parser.
                FileContent = modFileFormatTools.EscapeAmpersands(FileContent)
                ' The euro sign and one further literal sequence are both replaced by "EUR".
                FileContent = FileContent.Replace("€", "EUR")
                FileContent = FileContent.Replace("â‚¬", "EUR")
                ' Order matters: the "Â" plus non-breaking-space pair is removed first, then any
                ' remaining non-breaking spaces become normal spaces. Reversed, the stray "Â"
                ' would survive and turn into "A" below.
                FileContent = FileContent.Replace("Â" & ChrW(&HA0), "")
                FileContent = FileContent.Replace(ChrW(&HA0), " ")

                ' Only the listed accented letters are replaced by plain ones. Example: "Élément"
                ' becomes "Element". Other accented letters stay as they are.
                FileContent = FileContent.Replace("É", "E")
                FileContent = FileContent.Replace("È", "E")
                FileContent = FileContent.Replace("é", "e")
                FileContent = FileContent.Replace("è", "e")
                FileContent = FileContent.Replace("à", "a")
                FileContent = FileContent.Replace("ê", "e")
                FileContent = FileContent.Replace("ù", "u")
                ' Runs after the pair removal above, so only a "Â" not followed by a non-breaking
                ' space is turned into "A".
                FileContent = FileContent.Replace("Â", "A")
                FileContent = FileContent.Replace("â", "a")

                ' Each fallback load uses its own temporary file in the temp folder, removed once
                ' loaded.
                Dim TmpFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
                ' A new GUID name per call keeps concurrent loads from overwriting each other's
                ' temporary file.
                FileWrite(TmpFile, FileContent, False, False, Nothing)
                XmlDoc.Load(TmpFile)
                ' The temporary copy is deleted once it has loaded; the original file is never
                ' rewritten.
                IO.File.Delete(TmpFile)
            End Try
        End If
    End Sub
End Class
