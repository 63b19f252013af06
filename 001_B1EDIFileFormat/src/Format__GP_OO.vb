' Imports order files in a semicolon-delimited, tag-per-line layout and turns each one into a
' clsDocBaseEDI sales document. CreateDocument calls GetDocType, which opens the file and fills
' FileString. Init_DsATGP_ORDERS then builds a DataSet with one string table per segment tag, and
' File_ATGP_ORDERS_ToDataSet loads the lines into it. Add_DocATGP_ORDERS_InDBEDI reads that
' DataSet in a fixed order: header, parties, contacts, customer resolution, carrier, lines with
' free goods, charges and totals, and then saves. Settings come from the format's parameter table
' and customer flags from OCRD, and both are read again on every import. The installation methods
' chain to the base EDI, GP and Coliposte formats and seed a unit-of-measure mapping table.
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports IXVINOR_ExcelLibrary
Imports System.Net.Mail
Imports System.Data.SqlClient

''' <summary>
''' Import-only handler. Export, concatenation and master-data members are empty or return fixed
''' values, and the constructor flags match this.
''' </summary>
Public Class Format__GP_OO
    Inherits clsFileFormatType

    Private Const FileVersionV2 As String = "v2.0"

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only isImportable is True. The empty GenereDoc and master-data methods below agree with the
    ''' three flags that are False.
    ''' </summary>
    Public Sub New()
        FormatID = "BaseATGP"
        FormatName = "BASE@GP"

        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    ''' <summary>
    ''' CreateDocument combines this value with the caller's pSubtractTaxes flag to set the
    ''' document's SubtractTaxes.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Installation"
    ''' <summary>
    ''' The order of steps matters. The base structures and the three related formats are installed
    ''' first, then the user-defined metadata file found next to the executable. Only after that
    ''' does the unit mapping table exist, and the COUNT query and the inserts need it.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        Dim myFormat_BaseEDI As New Format_BaseEDI
        myFormat_BaseEDI.CheckInstall(oCompany)

        Dim myFormat_GP As New Format__GP
        myFormat_GP.CheckInstall(oCompany)

        Dim myFormat_Coliposte As New Format_COLIPOSTE
        myFormat_Coliposte.CheckInstall(oCompany)

        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_@GP.o1umd", True)

        ' Seeding runs only while the table is empty. Running the install again adds no duplicates
        ' and keeps rows the user has edited, but if even one row exists, none of the defaults are
        ' added.
        If CInt(SBOTools.GetSelect("SELECT COUNT(""Code"") FROM ""@SYMETIX_EDI_ATGP_UM""")) = 0 Then
            ' Keys are the unit codes found in the files and values go to the Name column. The
            ' inserts do not set U_UoMCode, so GetUoMCode returns that column's unfilled value
            ' until a user maps each code through the formatted search registered below.
            Dim myHasTable As New Hashtable
            myHasTable.Add("KGM", "kilogramme")
            myHasTable.Add("TNE", "tonne")
            myHasTable.Add("LTR", "litre")
            myHasTable.Add("HLT", "hectolitre")
            myHasTable.Add("MTQ", "metre cube")
            myHasTable.Add("MTK", "metre carre")
            myHasTable.Add("MTR", "metre lineaire")
            myHasTable.Add("NRL", "rouleau")
            myHasTable.Add("PCE", "piece")
            myHasTable.Add("ST", "plaque")
            myHasTable.Add("MMT", "millimetre")
            myHasTable.Add("CMT", "centimetre")
            myHasTable.Add("DMT", "decimetre")
            myHasTable.Add("KMT", "kilometre")

            Dim mydrCorreUM As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                ' Hashtable enumeration order is unspecified, so rows are inserted in no fixed
                ' order. Each insert stands alone, so the order has no effect.
                For Each myKey As String In myHasTable.Keys
                    mydrCorreUM.DoQuery("INSERT INTO ""@SYMETIX_EDI_ATGP_UM""(""Code"", ""Name"") VALUES('" & StrClean(myKey, False) & "', '" & StrClean(CStr(myHasTable(myKey)), False) & "')")
                Next
                modFileFormatTools.ReleaseComObject(mydrCorreUM)
                mydrCorreUM = Nothing
            Catch ex As Exception
                ' The recordset is released on the error path as well. Rows inserted before the
                ' failing one stay in the table, and the error raised carries the company's last
                ' error description.
                modFileFormatTools.ReleaseComObject(mydrCorreUM)
                mydrCorreUM = Nothing
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End Try
        End If
        ' Registers a formatted search on U_UoMCode of the mapping table, listing OUOM codes and
        ' names. Any non-zero return code is treated as a failure.
        If CheckFormatedSearch(My.Resources.FMS_Category, "CorrespondancesUM@GP/UoMCode", "SELECT ""UomCode"", ""UomName"" FROM OUOM", "@SYMETIX_EDI_ATGP_UM", "U_UoMCode") <> 0 Then Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
    End Sub
    ''' <summary>
    ''' Unlike CheckInstall, this uses the instances already registered in
    ''' clsFormatTypeDefinition.FileTypes rather than new ones, and it does not cover the Coliposte
    ''' format. A failed lookup is reported as the format being absent from the licence options.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        Dim myFormatBaseEDI As Format_BaseEDI = Nothing
        Try
            myFormatBaseEDI = clsFormatTypeDefinition.FileTypes("BASEEDI")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats BASEEDI n'est pas la liste des options de la licence")
        End Try
        ' Runs only after a successful lookup, so the dependent formats' SQL objects are created
        ' on the same connection before this method returns.
        myFormatBaseEDI.CheckSQLInstall(cn)

        Dim myFormatATGP As Format__GP = Nothing
        Try
            myFormatATGP = clsFormatTypeDefinition.FileTypes("ATGP")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats ATGP n'est pas la liste des options de la licence")
        End Try
        myFormatATGP.CheckSQLInstall(cn)
    End Sub
#End Region

#Region "Documents"
    ''' <summary>
    ''' Export is not supported, which is consistent with isExportable = False.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

    End Sub
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub
    ''' <summary>
    ''' Each file holds exactly one document. GetDocType and Extract ignore their index or number
    ''' arguments, in line with this.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
    ''' <summary>
    ''' Saves a copy of the file named by Me(0) in DirDest. The extension is replaced by "-SAV.csv",
    ''' so "CMD001.txt" becomes "CMD001-SAV.csv". A file name without a dot makes LastIndexOf return
    ''' -1, and Substring then throws.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim PATHFileSave As String
        PATHFileSave = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.csv"
        ' File.Copy without overwrite throws when the destination exists, so any earlier save copy
        ' is deleted first.
        If IO.File.Exists(PATHFileSave) Then IO.File.Delete(PATHFileSave)
        ' With no encoding given, the bytes are copied as they are. Otherwise the text is read
        ' with pEncoding through FileRead and written back through FileWrite.
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me(0), PATHFileSave)
        Else
            FileWrite(PATHFileSave, FileRead(DirDest & Me(0), False, True, pEncoding))
        End If
    End Sub
    ''' <summary>
    ''' Orders are not based on another document, so there is no base number to report.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Dim myLineField As String()
        Me.OpenFile()

        myLineField = Me.FileString.Split(";")
        ' Only ORDERS is recognised. Any other value returns "", and CreateDocument turns that
        ' into en_ResultType.Ignore.
        Select Case myLineField(2)
            Case "ORDERS"
                GetDocType = "CC"
            Case Else
                GetDocType = ""
        End Select
    End Function
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function
    ''' <summary>
    ''' Lines are built directly in Add_DocATGP_ORDERS_InDBEDI, so no line count is exposed.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Joins date and time and appends seconds before parsing with Str2DateFr. An empty time
    ''' becomes 00:00, so (D, "14:30") parses "D 14:30:00" and (D, "") parses "D 00:00:00".
    ''' </summary>
    Private Function StrATGPDateToDate(ByVal pStrDate As String, ByVal pStrTime As String) As Date
        Return Str2DateFr(pStrDate & " " & IIf(pStrTime = "", "00:00", pStrTime) & ":00")
    End Function
    ''' <summary>
    ''' Entry point for one file. It classifies the file, loads it into the segment DataSet and
    ''' delegates building and saving. Every exception is stored in LastErrorString and rethrown as
    ''' ExceptionSysteme with the stack trace appended, so an ExceptionSBO raised deeper down
    ''' reaches the caller in that wrapped form.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents _
                                             , ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        ' The regular expression hides credentials before logging. "Server=x;Pwd = abc;" is logged
        ' as "Server=x;Pwd=***;", and Password is matched the same way, without regard to case.
        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn.ConnectionString = " & System.Text.RegularExpressions.Regex.Replace(ADOcn.ConnectionString, "(Password|Pwd)\s*=[^;]*", "$1=***", System.Text.RegularExpressions.RegexOptions.IgnoreCase) & ")", 4)
        Try
            Dim pOutEnvoi As New clsDocBaseEDI(ocomp)
            Dim pOptionFormat As String = SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@IXVINOR_EDI_PARAMAGP""")
            Dim pCardCodeFrom As String = SBOTools.GetSelect("SELECT ""U_CardCodeFrom"" FROM ""@IXVINOR_EDI_PARAMAGP""")
            Dim pomIsGereShipTo As Boolean = (SBOTools.GetSelect("SELECT ""U_GereShipTo"" FROM ""@IXVINOR_EDI_PARAMAGP""") = "Y")
            Dim UseFilePrice As Boolean = False
            ' GetDocType must run before File_ATGP_ORDERS_ToDataSet, because it is the call that
            ' opens the file and fills FileString.
            Select Case GetDocType(0, ocomp)
                Case "CC"

                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Commande", 5)

                    ' A new order starts with status 0 and no acknowledgment. DocTypeB1EDI "CC" is
                    ' passed on to the MG eco-tax lookups for every line.
                    pOutEnvoi.StatusB1EDI = 0
                    pOutEnvoi.AccuseB1EDI = False
                    pOutEnvoi.DocTypeB1EDI = "CC"
                    ' The document flag is the format capability combined with the request. The
                    ' per-line eco-tax subtraction in Add_DocATGP_ORDERS_InDBEDI receives the
                    ' caller's pSubtractTaxes directly.
                    pOutEnvoi.SubtractTaxes = withImportTaxes AndAlso pSubtractTaxes

                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", 5)
                    ' The schema must exist before parsing, because AddLineInDsATGP throws on any
                    ' tag that has no table.
                    Dim pDsATGP As DataSet = Init_DsATGP_ORDERS()
                    File_ATGP_ORDERS_ToDataSet(pDsATGP, Me.FileString)

                    Return Add_DocATGP_ORDERS_InDBEDI(pOutEnvoi, pDsATGP, ocomp, pSubtractTaxes)

                Case Else
                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Autre document => Ignore", 5)
                    Return en_ResultType.Ignore
            End Select
        Catch ex As Exception
            ' The message is kept on the instance before wrapping, so callers can read it after
            ' catching the ExceptionSysteme.
            Me.LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Declares one table per segment tag, with columns named "1" to n as strings. Column "1"
    ''' receives the tag itself, since the whole split line is stored from index 0. The count is the
    ''' number of fields kept per tag, so LIG keeps 29 fields and the rest of a longer line is
    ''' dropped.
    ''' </summary>
    Private Function Init_DsATGP_ORDERS() As DataSet
        Dim pDsATGP As New DataSet()
        AddTableInDsATGP(pDsATGP, "@GP", 11)
        AddTableInDsATGP(pDsATGP, "ENT", 13)
        AddTableInDsATGP(pDsATGP, "DTM", 5)
        AddTableInDsATGP(pDsATGP, "REF", 4)
        AddTableInDsATGP(pDsATGP, "COM", 3)
        AddTableInDsATGP(pDsATGP, "ETI", 4)
        AddTableInDsATGP(pDsATGP, "PAR", 16)
        AddTableInDsATGP(pDsATGP, "CTA", 7)
        pDsATGP.Tables("CTA").Columns.Add("PAR", GetType(String)) 'On va le lier à une partie PAR
        ' CTA and LID get an extra last column holding a parent key. CTA therefore has columns "1"
        ' to "7" and then "PAR", and LID has "1" to "10" and then "LIG".
        AddTableInDsATGP(pDsATGP, "TDT", 9)
        AddTableInDsATGP(pDsATGP, "TOD", 6)
        AddTableInDsATGP(pDsATGP, "LOC", 4)
        AddTableInDsATGP(pDsATGP, "EXP", 6)
        AddTableInDsATGP(pDsATGP, "LIG", 29)
        AddTableInDsATGP(pDsATGP, "IMD", 4)
        AddTableInDsATGP(pDsATGP, "RFF", 3)
        AddTableInDsATGP(pDsATGP, "FTX", 3)
        AddTableInDsATGP(pDsATGP, "PIA", 3)
        AddTableInDsATGP(pDsATGP, "QTY", 4)
        AddTableInDsATGP(pDsATGP, "PAC", 4)
        AddTableInDsATGP(pDsATGP, "PCI", 7)
        AddTableInDsATGP(pDsATGP, "IDC", 5)
        AddTableInDsATGP(pDsATGP, "COL", 3)
        AddTableInDsATGP(pDsATGP, "LID", 10)
        pDsATGP.Tables("LID").Columns.Add("LIG", GetType(String)) 'On va le lier à une partie LIG
        AddTableInDsATGP(pDsATGP, "PID", 10)
        AddTableInDsATGP(pDsATGP, "MOA", 3)
        ' END and @ND tables are declared, but the parser stops on those tags without storing
        ' them, so both stay empty.
        AddTableInDsATGP(pDsATGP, "END", 1)
        AddTableInDsATGP(pDsATGP, "@ND", 1)
        Return pDsATGP
    End Function
    Private Sub File_ATGP_ORDERS_ToDataSet(ByRef pDsATGP As DataSet, ByVal FileString As String)
        Dim pLineString As String
        Dim pLineSplit() As String

        Dim pValueLID_LIG, pValuePAR_CTA As String
        pValuePAR_CTA = ""
        pValueLID_LIG = ""

        Dim pFileText As New StringReader(FileString)
        pLineString = pFileText.ReadLine
        pLineSplit = StrSplitWithDblQuote(pLineString, ";")
        ' The first line is read before the loop and each next line at its end, so the loop
        ' condition always tests the tag of the line about to be stored.
        Do While pLineSplit(0) <> "@ND" AndAlso pLineSplit(0) <> "END"
            'Récupération de la partie à laquelle chaque partie est rattachée
            Select Case pLineSplit(0)
                Case "CTA"
                    AddLineInDsATGP_WithLink(pDsATGP, pLineSplit, pLineSplit(0), "PAR", pValuePAR_CTA)
                Case "LID"
                    AddLineInDsATGP_WithLink(pDsATGP, pLineSplit, pLineSplit(0), "LIG", pValueLID_LIG)
                Case Else
                    AddLineInDsATGP(pDsATGP, pLineSplit, pLineSplit(0))
            End Select


            ' The link values are updated after the current row is stored. A CTA or LID line
            ' therefore links only to a PAR or LIG above it, and one appearing before any parent
            ' gets "". For example, CTA lines following "PAR;BY;..." get "BY" in their PAR column.
            If pLineSplit(0) = "PAR" Then pValuePAR_CTA = pLineSplit(1)
            If pLineSplit(0) = "LIG" Then pValueLID_LIG = pLineSplit(1)

            pLineString = pFileText.ReadLine
            pLineSplit = StrSplitWithDblQuote(pLineString, ";")
        Loop
        pFileText.Close()

    End Sub
    ''' <summary>
    ''' Copies fields by position into the tag's table. Missing fields become "" and fields beyond
    ''' the column count are dropped, so a 12-field LIG line fills columns "1" to "12" and leaves
    ''' "13" to "29" as "". Because every cell is a string, later code compares items to "" without
    ''' DBNull checks.
    ''' </summary>
    Private Sub AddLineInDsATGP(ByRef pDsATGP As DataSet, ByVal pLineSplit() As String, ByVal pTableName As String)
        If pDsATGP.Tables.Contains(pTableName) = False Then Throw New Exception("La partie '" & pTableName & "' n'est pas géré par le format @GP_OO")
        Dim pDtTab As DataTable = pDsATGP.Tables(pTableName)
        Dim pValues(pDtTab.Columns.Count - 1) As Object
        For i As Integer = 1 To pDtTab.Columns.Count
            If i <= pLineSplit.Length Then
                pValues(i - 1) = pLineSplit(i - 1)
            Else
                pValues(i - 1) = ""
            End If
        Next
        pDtTab.Rows.Add(pValues)
    End Sub
    ''' <summary>
    ''' Same positional copy, except that the named link column always takes pValueLink. Since that
    ''' column is the last one, any field the line has at that position is replaced by the parent
    ''' value.
    ''' </summary>
    Private Sub AddLineInDsATGP_WithLink(ByRef pDsATGP As DataSet, ByVal pLineSplit() As String, ByVal pTableName As String, ByVal pFieldLink As String, ByVal pValueLink As String)
        If pDsATGP.Tables.Contains(pTableName) = False Then Throw New Exception("La partie '" & pTableName & "' n'est pas géré par le format @GP_OO")
        Dim pDtTab As DataTable = pDsATGP.Tables(pTableName)
        Dim pValues(pDtTab.Columns.Count - 1) As Object
        For i As Integer = 1 To pDtTab.Columns.Count
            If pDtTab.Columns(i - 1).ColumnName = pFieldLink Then
                pValues(i - 1) = pValueLink
            Else
                If i <= pLineSplit.Length Then
                    pValues(i - 1) = pLineSplit(i - 1)
                Else
                    pValues(i - 1) = ""
                End If
            End If
        Next
        pDtTab.Rows.Add(pValues)
    End Sub
    ''' <summary>
    ''' Tables.Add throws if a table of that name already exists, so each tag may be declared only
    ''' once per DataSet.
    ''' </summary>
    Private Sub AddTableInDsATGP(ByRef pDsATGP As DataSet, ByVal pTableName As String, ByVal pNbCol As Integer)
        Dim pDtTab As DataTable = pDsATGP.Tables.Add(pTableName)
        For i As Integer = 1 To pNbCol
            pDtTab.Columns.Add(i.ToString, GetType(String))
        Next
    End Sub
    ''' <summary>
    ''' Builds the document in a fixed order, and later steps depend on earlier ones. The
    ''' delivery-at-date decision must precede the PAR loop, which chooses the ship-to source. The
    ''' PAR loop provides the EAN codes and countries that customer resolution and the eco-tax
    ''' lookups use. The resolved customer code in value_item feeds every price, discount and
    ''' free-goods query. Save runs only if no step threw.
    ''' </summary>
    Private Function Add_DocATGP_ORDERS_InDBEDI(ByRef pDocBaseEDI As clsDocBaseEDI, ByRef dsDocATGP As DataSet, ByRef pComp As SAPbobsCOM.Company _
                                                , ByVal pSubtractTaxes As Boolean) As clsFileFormatType.en_ResultType
        Try
            ' Three settings drive the mapping: the format option (CALVAREX, STDKS or other),
            ' which party supplies the customer (DP, BY or other) and whether ship-to addresses
            ' are managed ("Y").
            Dim pOptionFormat As String = SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@IXVINOR_EDI_PARAMAGP""")
            Dim pCardCodeFrom As String = SBOTools.GetSelect("SELECT ""U_CardCodeFrom"" FROM ""@IXVINOR_EDI_PARAMAGP""")
            Dim pomIsGereShipTo As Boolean = (SBOTools.GetSelect("SELECT ""U_GereShipTo"" FROM ""@IXVINOR_EDI_PARAMAGP""") = "Y")


            ' Becomes True only when ship-to is managed, and is then passed to Save.
            Dim pIsShipToSet As Boolean = False

            Dim pCardClientCode As String = ""

            Dim pFormatVersion As String = ""
            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de la partie @GP", 5)
            ' When the DataSet comes from Init_DsATGP_ORDERS, every Contains check on a declared
            ' tag passes. A missing mandatory segment then shows up as an error on Rows(0)
            ' instead, and only the first row of @GP and ENT is read.
            If dsDocATGP.Tables.Contains("@GP") = False Then Throw New Exception("Manque la partie @GP dans le fichier")
            With dsDocATGP.Tables("@GP")
                With .Rows(0)
                    AddLog(" - .Item(""1"") : " & .Item("1").ToString & _
                           " - .Item(""2"") : " & .Item("2").ToString & _
                           " - .Item(""3"") : " & .Item("3").ToString & _
                           " - .Item(""4"") : " & .Item("4").ToString, 5)

                    ' Field 4 carries the format version, field 9 the interchange code and field 7
                    ' the sender. Fields 10 and 11 hold the interchange date and time, and when
                    ' the date is empty the import time is used.
                    pFormatVersion = .Item("4")
                    pDocBaseEDI.InterchangeCode = .Item("9")
                    If .Item("10") <> "" Then
                        pDocBaseEDI.InterchangeDate = StrATGPDateToDate(.Item("10"), .Item("11"))
                    Else
                        pDocBaseEDI.InterchangeDate = Now
                    End If
                    pDocBaseEDI.EmetteurCode = .Item("7")
                End With
            End With
            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie ENT", 5)
            If dsDocATGP.Tables.Contains("ENT") = False Then Throw New Exception("Manque la partie ENT dans le fichier")
            With dsDocATGP.Tables("ENT")
                With .Rows(0)
                    ' Only an empty type, 220 or ORD is treated as a customer order. Any other
                    ' value leaves the client number, dates and test flag unset without raising an
                    ' error.
                    If .Item("2") = "" OrElse .Item("2") = "220" OrElse .Item("2") = "ORD" Then 'Document de vente client
                        AddLog(AppName & "->" & FormatName & " : CreateDocument ENT DocClientNum : " & .Item("3"), 3)
                        pCardClientCode = .Item("3")
                        pDocBaseEDI.DocClientNum = pCardClientCode
                        pDocBaseEDI.DocClientDate = StrATGPDateToDate(.Item("4"), .Item("5"))
                        ' A due-date value that starts with "00" is treated like an empty one, and
                        ' the due date stays unset.
                        If .Item("7") <> "" AndAlso .Item("7").ToString.StartsWith("00") = False Then
                            pDocBaseEDI.DocClientDueDate = StrATGPDateToDate(.Item("7"), .Item("8"))
                        End If
                        ' TestCode is True only when field 11 is exactly "1".
                        pDocBaseEDI.TestCode = (.Item("11") = "1")
                        pDocBaseEDI.UserFields("U_SYMETIX_EDI_ATGP_TC") = .Item("12")
                    End If
                End With
            End With

            'Récupération des dates de sorties
            Dim pIsExistsDateSF As Boolean = (dsDocATGP.Tables.Contains("PAR") AndAlso dsDocATGP.Tables.Contains("TOD") AndAlso dsDocATGP.Tables("PAR").Select("[2] = 'SF'").Length = 1)
            ' Delivery at a date applies only when the file has exactly one SF party and the
            ' first TOD row has code 4. In that case the DTM 200 date replaces the ENT due
            ' date, and the SF address replaces the DP address. A file with exactly one SF
            ' party and no TOD line is not delivered at a date.
            Dim pIsDeliveryAtDate As Boolean = pIsExistsDateSF AndAlso dsDocATGP.Tables("TOD").Rows.Count > 0 AndAlso dsDocATGP.Tables("TOD").Rows(0).Item("2") = "4"
            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passsage dans la partie DTM", 5)
            ' DTM is required only when delivering at a date. Its time is forced to 00:00, the
            ' first row with qualifier 200 wins, and with no such row the ENT due date is kept.
            If pIsDeliveryAtDate Then
                If dsDocATGP.Tables.Contains("DTM") = False Then Throw New Exception("Manque la partie DTM dans le fichier")
                Dim pDrs() As DataRow = dsDocATGP.Tables("DTM").Select("[2] = '200'")
                If pDrs.Length >= 1 Then
                    pDocBaseEDI.DocClientDueDate = StrATGPDateToDate(pDrs(0).Item("3"), "00:00")
                End If
            End If

            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie COM", 5)
            ' Multiple COM rows are accumulated. Codes are joined with "+" and texts with a line
            ' break, so codes AAA and BBB give "AAA+BBB".
            If dsDocATGP.Tables.Contains("COM") Then
                For Each pDrCOM As DataRow In dsDocATGP.Tables("COM").Rows
                    pDocBaseEDI.CommentaireCode += IIf(pDocBaseEDI.CommentaireCode <> "", "+", "") + pDrCOM.Item("2")
                    pDocBaseEDI.Commentaire += IIf(pDocBaseEDI.Commentaire <> "", vbCrLf, "") + pDrCOM.Item("3")
                Next
            End If

            ' Ends up holding the SAP CardCode of the customer. Every later price, discount, flag
            ' and free-goods query uses it.
            Dim value_item As String = ""
            Dim pCardCode_PAR_BY As String = ""
            Dim pFile_PAR_DP_SU As String = ""
            Dim pFileParty_CardCode As String = ""
            Dim pDPCardCode As String = ""

            Dim pIsCardFind As Boolean = False
            Dim pUseFilePrice As Boolean = True
            Dim pUseFileDescription As Boolean = True
            Dim pIsGratuit As Boolean = False

            ' Read once per document and reused for the eco-tax subtraction on every line and
            ' every free-goods line.
            Dim pEcotaxeMgm As clsEcotaxe.en_EcotaxeManagement = clsEcotaxe.GetEcotaxeManagementInCompany(pComp)

            If dsDocATGP.Tables.Contains("PAR") = False Then Throw New Exception("Manque la partie PAR dans le fichier")
            For Each pDr As DataRow In dsDocATGP.Tables("PAR").Rows
                Select Case pDr.Item("2")

                    ' BY gives the EAN in field 3, the name in field 5 and an optional SAP
                    ' CardCode in field 12. An explicit code that does not exist throws at once.
                    ' An EAN with no matching partner only sets pIsCardFind to False, and whether
                    ' that is an error is decided at customer resolution.
                    Case "BY"
                        pFileParty_CardCode = pDr.Item("3")

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDr.Item("1") & "-" & pDr.Item("2"), 5)
                        pCardCode_PAR_BY = pDr.Item("5")
                        value_item = pDr.Item("12")

                        If value_item = "" Then
                            Dim myStrSelect As String = SBOTools.GetSelect("SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(pFileParty_CardCode, False) & "'")
                            If myStrSelect = "" Then
                                pIsCardFind = False
                            Else
                                pIsCardFind = True
                                value_item = myStrSelect
                            End If
                        Else
                            Dim pbIsCardFind As Boolean = (SBOTools.GetSelect("SELECT '1' FROM OCRD WHERE ""CardCode"" = '" & StrClean(value_item, False) & "'") = "1")
                            If pbIsCardFind = False Then
                                Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code client SAP = " & value_item & "!")
                            End If
                            pIsCardFind = True
                            AddLog("La partenaire '" & value_item & "' a été trouvé", 5)
                        End If
                        'On inscrit les infos du Business Partners
                        pDocBaseEDI.EANDocCardCode = pFileParty_CardCode
                        ' The bill-to data comes from BY. Left truncates the name to 35 characters
                        ' and the addresses and city to 99, while the zip code and country are
                        ' copied as they are.
                        pDocBaseEDI.DocCardName = Left(pDr.Item("5"), 35)
                        pDocBaseEDI.AddressB = Left(pDr.Item("6"), 99)
                        pDocBaseEDI.Address2B = Left(pDr.Item("7"), 99)
                        pDocBaseEDI.ZipCodeB = pDr.Item("9")
                        pDocBaseEDI.CityB = Left(pDr.Item("10"), 99)
                        pDocBaseEDI.CountryB = pDr.Item("11")

                    ' DP gives the EAN in field 3, used for customer resolution and ship-to, a
                    ' client code of up to 50 characters in field 4 and a name in field 5. Its
                    ' address becomes the ship-to address unless the order is delivered at a date,
                    ' in which case SF supplies it.
                    Case "DP"
                        pDPCardCode = pDr.Item("3")
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDr.Item("1") & "-" & pDr.Item("2"), 5)
                        pFile_PAR_DP_SU = pDr.Item("5")
                        pDocBaseEDI.DocCardClientCode = Left(pDr.Item("4"), 50)
                        pDocBaseEDI.DocCardClientName = Left(pFile_PAR_DP_SU, 35)
                        If pIsDeliveryAtDate = False Then
                            pDocBaseEDI.AddressS = Left(pDr.Item("6"), 99)
                            pDocBaseEDI.Address2S = Left(pDr.Item("7"), 99)
                            pDocBaseEDI.ZipCodeS = pDr.Item("9")
                            pDocBaseEDI.CityS = Left(pDr.Item("10"), 99)
                            pDocBaseEDI.CountryS = pDr.Item("11")
                        End If

                        ' Only CALVAREX v2 files carry the four Coliposte fields in PAR 13 to
                        ' 16, which is why the PAR table has 16 columns.
                        If pOptionFormat = "CALVAREX" Then
                            'Si version 2
                            If pFormatVersion = FileVersionV2 Then
                                AddLog(AppName & "->" & FormatName & " " & pFormatVersion & " : CreateDocument : Alimentation des zones pour Coliposte", 5)

                                pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPTyPart") = Left(pDr.Item("13"), 3)
                                pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPPorte") = Left(pDr.Item("14"), 8)
                                pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPPorte2") = Left(pDr.Item("15"), 8)
                                pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPInter") = Left(pDr.Item("16"), 30)

                            End If
                        End If

                    ' Writes the same ship-to fields as DP. Because DP skips its address in
                    ' exactly this case, the two parties never overwrite each other, whatever
                    ' their row order.
                    Case "SF"
                        If pIsDeliveryAtDate Then
                            pDocBaseEDI.AddressS = Left(pDr.Item("6"), 99)
                            pDocBaseEDI.Address2S = Left(pDr.Item("7"), 99)
                            pDocBaseEDI.ZipCodeS = pDr.Item("9")
                            pDocBaseEDI.CityS = Left(pDr.Item("10"), 99)
                            pDocBaseEDI.CountryS = pDr.Item("11")
                        End If


                    ' Roles other than BY, DP and SF are only logged as warnings.
                    Case Else
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDr.Item("1") & "-" & pDr.Item("2") & " : Pas d'écriture", System.Diagnostics.EventLogEntryType.Warning)

                End Select

            Next
            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie CTA", 5)
            ' Only BU contacts under CALVAREX are mapped, and the PAR link column is not read. The
            ' pre-v2 layout has name, phone and email in fields 3 to 5. The v2 layout has title,
            ' name, first name, phone and email in fields 3 to 7. An email longer than 35
            ' characters is stored empty rather than truncated.
            If dsDocATGP.Tables.Contains("CTA") Then
                For Each pDrCTA As DataRow In dsDocATGP.Tables("CTA").Rows
                    Select Case pDrCTA.Item("2")
                        Case "BU"
                            If pOptionFormat = "CALVAREX" Then

                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrCTA.Item("1") & "-" & pDrCTA.Item("2"), 5)
                                AddLog(AppName & "->" & FormatName & " " & pFormatVersion & " : CreateDocument : Alimentation des zones du contact", 5)
                                If pFormatVersion <> FileVersionV2 Then
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPCtcDes") = Left(pDrCTA.Item("3"), 70)
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPTelDes") = Left(pDrCTA.Item("4"), 20)
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPMelDes") = IIf(pDrCTA.Item("5").Length > 35, "", pDrCTA.Item("5"))
                                Else
                                    Dim ValueType_CTA_BU As String = Left(pDrCTA.Item("3"), 3)
                                    ' The title is cut to 3 characters and defaults to "M." when
                                    ' the field is empty.
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPCtcDesC") = IIf(ValueType_CTA_BU <> "", ValueType_CTA_BU, "M.")
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPCtcDesN") = Left(pDrCTA.Item("4"), 30)
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPCtcDesP") = Left(pDrCTA.Item("5"), 30)
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPTelDes") = Left(pDrCTA.Item("6"), 20)
                                    pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPMelDes") = IIf(pDrCTA.Item("7").Length > 35, "", pDrCTA.Item("7"))
                                End If
                            End If
                        Case Else
                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrCTA.Item("1") & "-" & pDrCTA.Item("2") & " : Pas d'écriture", System.Diagnostics.EventLogEntryType.Warning)

                    End Select
                Next
            End If

            ' Chooses the customer. With DP, the DP EAN must match OCRD.U_IXVINOR_EDI_EAN. With
            ' BY, the partner found in the PAR loop is used. Otherwise DP is preferred when
            ' present and BY is the fallback. With DP, the EAN match replaces any code the BY
            ' party supplied, and a missing party yields an error naming an empty EAN.
            Select Case pCardCodeFrom
                Case "DP"
                    value_item = SBOTools.GetSelect("SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(pDPCardCode, False) & "'")
                    If value_item = "" Then
                        Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & pDPCardCode & ".")
                    End If
                Case "BY"
                    If pIsCardFind = False Then
                        Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & pFileParty_CardCode & ".")
                    End If
                Case Else
                    If pDPCardCode <> "" Then
                        value_item = SBOTools.GetSelect("SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(pDPCardCode, False) & "'")
                        If value_item = "" Then
                            Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & pDPCardCode & ".")
                        End If
                    Else
                        If pIsCardFind = False Then
                            Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & pFileParty_CardCode & ".")
                        End If
                    End If
            End Select


            'Controle si l'on utilise les prix du fichier
            pUseFilePrice = (SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & StrClean(value_item, False) & "' AND ""U_IXVINOR_EDI_IgnTrf"" = 'Y'") <> "1") 'Using File Price?
            ' These customer flags drive every line. pUseFilePrice is True unless
            ' U_IXVINOR_EDI_IgnTrf is 'Y', and True means file prices. pUseFileDescription is
            ' True unless U_IXVINOR_EDI_IgnDsc is 'Y', and True means descriptions come from the
            ' file rather than OITM. pIsGratuit enables free goods.
            pUseFileDescription = (SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & StrClean(value_item, False) & "' AND ""U_IXVINOR_EDI_IgnDsc"" = 'Y'") <> "1")
            pIsGratuit = (SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & StrClean(value_item, False) & "' AND ""U_SYMETIX_EDI_GrtDvt"" = 'Y'") = "1") 'Gestion de la gratuité

            ' When ship-to is managed, the DP EAN becomes the key of the ship-to address, and Save
            ' is told so through pIsShipToSet.
            If pomIsGereShipTo Then
                pDocBaseEDI.EANCodeAddressS = pDPCardCode
                pIsShipToSet = True
            End If
            pDocBaseEDI.DocCardCode = value_item

            If pOptionFormat = "CALVAREX" Then
                ' Compares field 5 of the BY party with field 5 of the DP party. Different names
                ' give "DROP" and equal names give "STD", so when both parties are absent the two
                ' values are "" and the result is "STD".
                pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPTypPrp") = IIf(pCardCode_PAR_BY <> pFile_PAR_DP_SU, "DROP", "STD")
                AddLog(AppName & "->" & FormatName & " : CreateDocument : Document aura le flux de préparation """ & IIf(pCardCode_PAR_BY <> pFile_PAR_DP_SU, "DROP", "STD"), 5)

            End If

            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie TDT", 5)
            If dsDocATGP.Tables.Contains("TDT") Then
                For Each pDrTDT As DataRow In dsDocATGP.Tables("TDT").Rows
                    ' CALVAREX accepts only carrier type 20 and other options accept only type
                    ' 5. Any other TDT type aborts the import.
                    If pOptionFormat = "CALVAREX" Then
                        Select Case pDrTDT.Item("2")
                            Case "20"
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrTDT.Item("1") & "-" & pDrTDT.Item("2"), 5)
                                ' The carrier name is in field 5. The v2 CALVAREX layout also
                                ' takes the relay point from field 9, cut to 30 characters.
                                pDocBaseEDI.TrnspName = pDrTDT.Item("5")
                            Case Else
                                Throw New ExceptionSysteme("Le type de transporteur '" & pDrTDT.Item("2") & "' n'est pas géré par B1-EDI.")
                        End Select

                        If pFormatVersion = FileVersionV2 Then
                            pDocBaseEDI.UserFields("U_IXVINOR_EDI_CPPoint") = Left(pDrTDT.Item("9"), 30)
                        End If

                    Else
                        Select Case pDrTDT.Item("2")
                            Case "5"
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrTDT.Item("1") & "-" & pDrTDT.Item("2"), 5)
                                pDocBaseEDI.TrnspName = pDrTDT.Item("5")
                            Case Else
                                Throw New ExceptionSysteme("Le type de transporteur '" & pDrTDT.Item("2") & "' n'est pas géré par B1-EDI.")
                        End Select
                    End If
                Next
            End If

            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie TOD", 5)
            ' Each TOD row overwrites the same two user fields, so the last row wins. The
            ' delivery-at-date test above looks only at the first row.
            If dsDocATGP.Tables.Contains("TOD") Then
                For Each pDrTOD As DataRow In dsDocATGP.Tables("TOD").Rows
                    pDocBaseEDI.UserFields("U_SYMETIX_EDI_ATGP_CL") = pDrTOD.Item("2")
                    pDocBaseEDI.UserFields("U_SYMETIX_EDI_ATGP_CI") = pDrTOD.Item("3")
                Next
            End If
            'LIG;;;;2.8844;760;XSG;1.99; ; ;F7;1;
            Dim pLineNum As Integer = 0
            ' These values persist across loop passes. Price, discount and unit are reset at the
            ' top of each line, and the codes and quantity are reassigned in every branch.
            Dim EANCodeItem As String = ""
            Dim CodeItemClient As String = ""
            Dim CodeArticle As String = ""
            Dim CodeUDM As String = ""
            Dim value_quantite As Double = 0.0
            ' Groups free-goods lines. It grows only when an ordered line actually produced free
            ' lines, so all free lines generated by one ordered line share the same ID.
            Dim indexGratuit As Integer = 1
            Dim dPrice As Double = -1.0
            Dim dDisc As Double = -1.0

            If dsDocATGP.Tables.Contains("LIG") = False Then Throw New Exception("Manque la partie LIG dans le fichier")
            Dim IsExistsPartLID As Boolean = dsDocATGP.Tables.Contains("LID")
            For Each pDrLIG As DataRow In dsDocATGP.Tables("LIG").Rows
                'Compteur
                pLineNum += 1

                AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrLIG.Item("1") & "(" & pLineNum.ToString & ")", 5)
                Try
                    ' The line is added before its fields are known. Any exception inside this
                    ' block is rethrown with the file's line number, taken from field 2.
                    Dim pDocLineEDI As clsDocBaseEDI.clsDocBaseEDI_Lines = pDocBaseEDI.AddLine

                    ' STDKS prefixes a "0" after truncating to 20 characters, so its EAN can reach
                    ' 21 characters. For example, "3012345678901" becomes "03012345678901".
                    If pOptionFormat = "STDKS" Then
                        EANCodeItem = "0" & Left(pDrLIG.Item("3"), 20)
                    Else
                        EANCodeItem = Left(pDrLIG.Item("3"), 20)
                    End If
                    dPrice = -1.0
                    dDisc = -1.0
                    CodeUDM = ""

                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrLIG.Item("1") & "(" & pLineNum.ToString & ") : UseFilePrice = " & IIf(pUseFilePrice, "Oui", "Non"), 6)
                    AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrLIG.Item("1") & "(" & pLineNum.ToString & ") : Option " & pOptionFormat, 6)
                    ' File-price branch. The unit price, price base and line total come from the
                    ' file, while the B1 price and discount are computed only to fill
                    ' Expected_UnitPrice and Expected_DiscPrcnt for comparison.
                    If pUseFilePrice Then 'Utilisation du prix du fichier

                        pDocLineEDI.LineNum = pLineNum
                        pDocLineEDI.ItemEAN = EANCodeItem
                        ' Column layout depends on the option. CALVAREX uses 4 client code, 5
                        ' item, 6 qty, 7 unit, 8 price, 9 text, 23 price base, 24 total. Other
                        ' options use 4 item, 5 client code, 7 qty, 8 unit, 9 price, 10 text,
                        ' 24 price base, 25 total.
                        If pOptionFormat = "CALVAREX" Then

                            CodeItemClient = Left(pDrLIG.Item("4"), 20)
                            CodeArticle = Left(pDrLIG.Item("5"), 20)
                            ' xVal parses the quantity here, whereas the matrix branch uses Val
                            ' after turning commas into dots.
                            value_quantite = xVal(pDrLIG.Item("6"))

                            ' The file's unit code is used only when the item's UgpEntry is not
                            ' "-1". Otherwise an empty code is looked up in the mapping table.
                            If isUMItem(CodeArticle) Then
                                CodeUDM = pDrLIG.Item("7")
                            Else
                                CodeUDM = ""
                            End If

                            ' Maps the file unit code, such as KGM, to a B1 unit through
                            ' @SYMETIX_EDI_ATGP_UM, which CheckInstall seeds.
                            pDocLineEDI.UoMCode = GetUoMCode(CodeUDM)
                            pDocLineEDI.UoMEntry = Format_BaseEDI.GetUoMEntry(pDocLineEDI.UoMCode)


                            ' Price and discount depend on the customer, the client document date,
                            ' the three item identifiers, the quantity and the resolved unit
                            ' entry, so all of these must be set first.
                            dPrice = Format_BaseEDI.GetPrice(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)
                            dDisc = Format_BaseEDI.GetDiscount(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)

                            pDocLineEDI.ItemClientCode = CodeItemClient
                            pDocLineEDI.ItemCode = CodeArticle
                            If pUseFileDescription Then
                                pDocLineEDI.ItemDescription = Left(pDrLIG.Item("9"), 100)
                            Else
                                pDocLineEDI.ItemDescription = GetInfoFromOITM("ItemName", CodeArticle, EANCodeItem, value_item, CodeItemClient)
                            End If
                            pDocLineEDI.Quantity = value_quantite
                            pDocLineEDI.UnitPrice = xVal(pDrLIG.Item("8"))
                            ' An empty price-base column gives "1".
                            pDocLineEDI.PriceBase = IIf(pDrLIG.Item("23") = "", "1", pDrLIG.Item("23"))
                            If IsExistsPartLID Then
                                'Vérif s'il y a les remises
                                Dim pDrsLID() As DataRow = dsDocATGP.Tables("LID").Select("[LIG] = '" & pDrLIG.Item("2") & "'", "[4] ASC")
                                If pDrsLID.Length > 0 Then
                                    Dim pRemise As Double = 1.0
                                    For Each pDrLID As DataRow In pDrsLID
                                        AddLog("xVal(drLID(""7"")): " & xVal(pDrLID.Item("7")).ToString, 6)
                                        pRemise *= ((100 - xVal(pDrLID.Item("7"))) / 100)
                                    Next
                                    AddLog("calcul:" & pRemise.ToString, 6)
                                    pDocLineEDI.DiscPrcnt = (1 - pRemise) * 100
                                Else
                                    pDocLineEDI.DiscPrcnt = 0
                                End If
                            Else
                                pDocLineEDI.DiscPrcnt = 0
                            End If
                            AddLog("DiscPrcnt: " & pDocLineEDI.DiscPrcnt.ToString, 6)
                            ' In the CALVAREX layout the file line total is column 24, and an
                            ' empty column counts as 0.
                            pDocLineEDI.LineTotal = xVal(IIf(pDrLIG.Item("24") = "", "0", pDrLIG.Item("24")))
                            AddLog("LineTotal: " & pDocLineEDI.LineTotal.ToString, 6)
                            pDocLineEDI.Expected_UnitPrice = dPrice
                            AddLog("ItemPrice: " & dPrice.ToString, 6)
                            pDocLineEDI.Expected_DiscPrcnt = dDisc
                        Else
                            CodeItemClient = Left(pDrLIG.Item("5"), 20)
                            CodeArticle = Left(pDrLIG.Item("4"), 20)
                            value_quantite = xVal(pDrLIG.Item("7"))

                            If isUMItem(CodeArticle) Then
                                CodeUDM = pDrLIG.Item("8")
                            Else
                                CodeUDM = ""
                            End If

                            pDocLineEDI.UoMCode = GetUoMCode(CodeUDM)
                            pDocLineEDI.UoMEntry = Format_BaseEDI.GetUoMEntry(pDocLineEDI.UoMCode)


                            dPrice = Format_BaseEDI.GetPrice(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)
                            ' The lookup key for eco-taxes unions items matched by code or barcode
                            ' with the customer's catalog substitute, and GetSelect's result on
                            ' that union is used.
                            Dim pStrRequest2 As String = "SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(CodeArticle, False) & "' OR ""CodeBars"" = '" & StrClean(EANCodeItem, False) & "' " & _
                                    "UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(value_item, False) & "' AND ""Substitute"" = '" & StrClean(CodeItemClient, False) & "'"
                            Dim pItemCodeToControl As String = SBOTools.GetSelect(pStrRequest2)


                            ' Eco-taxes are taken only from the expected B1 price, never from
                            ' the file price, and only on non-CALVAREX lines when the caller
                            ' asked for subtraction.
                            If pSubtractTaxes Then
                                Select Case pEcotaxeMgm
                                    Case clsEcotaxe.en_EcotaxeManagement.IXVINOR
                                        ' In IXVINOR mode the DEEE and SORECOP amounts are
                                        ' subtracted only when the ship-to country is FR. In MG
                                        ' mode each of the three eco-tax slots with a positive
                                        ' code subtracts its amount. In this branch the reduced
                                        ' price reaches only Expected_UnitPrice, because UnitPrice
                                        ' comes from the file.
                                        If pDocBaseEDI.CountryS = "FR" Then dPrice -= ParamsStdO1.GetDEEEPriceForItm(pItemCodeToControl) + ParamsStdO1.GetSORECOPPriceForItm(pItemCodeToControl)
                                    Case clsEcotaxe.en_EcotaxeManagement.MG
                                        Dim pEcoTaxeCode As Integer
                                        For i As Integer = 0 To 2
                                            pEcoTaxeCode = clsEcotaxe.GetFretCode(pItemCodeToControl, i + 1, pDocBaseEDI.CountryS, pDocBaseEDI.CountryB, clsEcotaxe.CardCodeIsExclude(value_item), pDocBaseEDI.DocTypeB1EDI)
                                            If pEcoTaxeCode > 0 Then dPrice -= clsEcotaxe.GetAmount(pItemCodeToControl, i + 1, pDocBaseEDI.DocClientDate, pDocBaseEDI.CountryS, pDocBaseEDI.CountryB, clsEcotaxe.CardCodeIsExclude(value_item), pDocLineEDI.Quantity, pDocBaseEDI.DocTypeB1EDI)
                                        Next
                                End Select
                            End If

                            dDisc = Format_BaseEDI.GetDiscount(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)
                            pDocLineEDI.ItemClientCode = CodeItemClient
                            pDocLineEDI.ItemCode = CodeArticle
                            If pUseFileDescription Then
                                pDocLineEDI.ItemDescription = Left(pDrLIG.Item("10"), 100)
                            Else
                                pDocLineEDI.ItemDescription = GetInfoFromOITM("ItemName", CodeArticle, EANCodeItem, value_item, CodeItemClient)
                            End If
                            pDocLineEDI.Quantity = value_quantite
                            pDocLineEDI.UnitPrice = xVal(pDrLIG.Item("9"))
                            ' In the non-CALVAREX layout the price base is column 24, with 1 when
                            ' it is empty.
                            If pDrLIG.Item("24") <> "" Then
                                pDocLineEDI.PriceBase = pDrLIG.Item("24")
                            Else
                                pDocLineEDI.PriceBase = 1
                            End If
                            If IsExistsPartLID Then
                                'Vérif s'il y a les remises
                                Dim pDrsLID() As DataRow = dsDocATGP.Tables("LID").Select("[LIG] = '" & pDrLIG.Item("2") & "'", "[4] ASC")
                                If pDrsLID.Length > 0 Then
                                    Dim pRemise As Double = 1.0
                                    For Each pDrLID As DataRow In pDrsLID
                                        pRemise *= ((100 - xVal(pDrLID.Item("7"))) / 100)
                                        ' STDKS also records the first two discounts by their
                                        ' field 2 number, "1" or "2". Any other number throws, and
                                        ' the error is reported against this file line.
                                        If pOptionFormat = "STDKS" Then
                                            Select Case pDrLID.Item("2")
                                                Case "1" : pDocLineEDI.UserFields("SYMETIX_DiscPrcnt1") = xVal(pDrLID.Item("7"))
                                                Case "2" : pDocLineEDI.UserFields("SYMETIX_DiscPrcnt2") = xVal(pDrLID.Item("7"))
                                                Case Else : Throw New Exception("Il ne peut pas y avoir plus de 2 remises pour la ligne n°" & pDrLIG.Item("2"))
                                            End Select
                                        End If
                                    Next
                                    pDocLineEDI.DiscPrcnt = (1 - pRemise) * 100
                                Else
                                    pDocLineEDI.DiscPrcnt = 0
                                End If
                            Else
                                pDocLineEDI.DiscPrcnt = 0
                            End If
                            ' In the non-CALVAREX layout the line total is column 25, and an empty
                            ' column counts as 0.
                            pDocLineEDI.LineTotal = xVal(IIf(pDrLIG.Item("25") = "", "0", pDrLIG.Item("25")))
                            pDocLineEDI.Expected_UnitPrice = dPrice
                            pDocLineEDI.Expected_DiscPrcnt = dDisc
                        End If
                    Else 'Utilisation du prix matrix
                        ' Matrix-price branch. The B1 price and discount replace the file values,
                        ' and the file price is not read.
                        pDocLineEDI.LineNum = pLineNum
                        pDocLineEDI.ItemEAN = EANCodeItem
                        If pOptionFormat = "CALVAREX" Then

                            CodeItemClient = Left(pDrLIG.Item("4"), 20)
                            CodeArticle = Left(pDrLIG.Item("5"), 20)
                            ' Commas become dots before Val, so "12,5" parses as 12.5. Val stops
                            ' at the first character it cannot read, so trailing text is ignored.
                            value_quantite = Val(pDrLIG.Item("6").Replace(",", "."))

                            If isUMItem(CodeArticle) Then
                                CodeUDM = pDrLIG.Item("7")
                            Else
                                CodeUDM = ""
                            End If

                            pDocLineEDI.UoMCode = GetUoMCode(CodeUDM)
                            pDocLineEDI.UoMEntry = Format_BaseEDI.GetUoMEntry(pDocLineEDI.UoMCode)

                            dPrice = Format_BaseEDI.GetPrice(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)
                            dDisc = Format_BaseEDI.GetDiscount(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)
                            pDocLineEDI.ItemClientCode = CodeItemClient
                            pDocLineEDI.ItemCode = CodeArticle
                            If pUseFileDescription Then
                                pDocLineEDI.ItemDescription = Left(pDrLIG.Item("9"), 100)
                            Else
                                pDocLineEDI.ItemDescription = GetInfoFromOITM("ItemName", CodeArticle, EANCodeItem, value_item, CodeItemClient)
                            End If
                            pDocLineEDI.Quantity = value_quantite
                            pDocLineEDI.UnitPrice = dPrice
                            ' The price base is fixed at 1 here, whereas the non-CALVAREX matrix
                            ' branch reads it from column 24.
                            pDocLineEDI.PriceBase = 1
                            pDocLineEDI.DiscPrcnt = dDisc
                            ' The total is recomputed from the B1 price and discount.
                            pDocLineEDI.LineTotal = value_quantite * (dPrice - dPrice * dDisc / 100)
                            pDocLineEDI.Expected_UnitPrice = dPrice
                            pDocLineEDI.Expected_DiscPrcnt = dDisc
                        Else
                            CodeItemClient = Left(pDrLIG.Item("5"), 20)
                            CodeArticle = Left(pDrLIG.Item("4"), 20)
                            value_quantite = Val(pDrLIG.Item("7").Replace(",", "."))

                            If isUMItem(CodeArticle) Then
                                CodeUDM = pDrLIG.Item("8")
                            Else
                                CodeUDM = ""
                            End If

                            pDocLineEDI.UoMCode = GetUoMCode(CodeUDM)
                            pDocLineEDI.UoMEntry = Format_BaseEDI.GetUoMEntry(pDocLineEDI.UoMCode)

                            dPrice = Format_BaseEDI.GetPrice(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)


                            Dim pStrRequest As String = "SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & StrClean(CodeArticle, False) & "' OR ""CodeBars"" = '" & StrClean(EANCodeItem, False) & "' " & _
                                    "UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & StrClean(value_item, False) & "' AND ""Substitute"" = '" & StrClean(CodeItemClient, False) & "'"
                            Dim pItemCodeToControl As String = SBOTools.GetSelect(pStrRequest)


                            ' Unlike the file-price branch, the reduced price here also becomes
                            ' UnitPrice and drives LineTotal. The CALVAREX matrix branch subtracts
                            ' no eco-tax.
                            If pSubtractTaxes Then
                                Select Case pEcotaxeMgm
                                    Case clsEcotaxe.en_EcotaxeManagement.IXVINOR
                                        If pDocBaseEDI.CountryS = "FR" Then dPrice -= ParamsStdO1.GetDEEEPriceForItm(pItemCodeToControl) + ParamsStdO1.GetSORECOPPriceForItm(pItemCodeToControl)
                                    Case clsEcotaxe.en_EcotaxeManagement.MG
                                        Dim pEcoTaxeCode As Integer
                                        For i As Integer = 0 To 2
                                            pEcoTaxeCode = clsEcotaxe.GetFretCode(pItemCodeToControl, i + 1, pDocBaseEDI.CountryS, pDocBaseEDI.CountryB, clsEcotaxe.CardCodeIsExclude(value_item), pDocBaseEDI.DocTypeB1EDI)
                                            If pEcoTaxeCode > 0 Then dPrice -= clsEcotaxe.GetAmount(pItemCodeToControl, i + 1, pDocBaseEDI.DocClientDate, pDocBaseEDI.CountryS, pDocBaseEDI.CountryB, clsEcotaxe.CardCodeIsExclude(value_item), pDocLineEDI.Quantity, pDocBaseEDI.DocTypeB1EDI)
                                        Next
                                End Select
                            End If

                            dDisc = Format_BaseEDI.GetDiscount(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, pDocLineEDI.UoMEntry)
                            pDocLineEDI.ItemClientCode = CodeItemClient
                            pDocLineEDI.ItemCode = CodeArticle
                            If pUseFileDescription Then
                                pDocLineEDI.ItemDescription = Left(pDrLIG.Item("10"), 100)
                            Else
                                pDocLineEDI.ItemDescription = GetInfoFromOITM("ItemName", CodeArticle, EANCodeItem, value_item, CodeItemClient)
                            End If
                            pDocLineEDI.Quantity = value_quantite
                            pDocLineEDI.UnitPrice = dPrice
                            If pDrLIG.Item("24") <> "" Then
                                pDocLineEDI.PriceBase = pDrLIG.Item("24")
                            Else
                                pDocLineEDI.PriceBase = 1
                            End If
                            pDocLineEDI.DiscPrcnt = dDisc
                            ' Computed from the B1 values. A quantity of 10, a price of 4 and a
                            ' 25% discount give 10 × (4 − 1) = 30.
                            pDocLineEDI.LineTotal = value_quantite * (dPrice - dPrice * dDisc / 100)
                            pDocLineEDI.Expected_UnitPrice = dPrice
                            pDocLineEDI.Expected_DiscPrcnt = dDisc
                            If pOptionFormat = "STDKS" Then
                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de la cause de remise '" & EANCodeItem & "'/'" & CodeItemClient & "'/'" & CodeArticle & "'", 5)
                                ' The STDKS discount cause is fetched with selector 2 of the price
                                ' request. When that yields Nothing, a fixed text is stored
                                ' instead.
                                Dim causeRemise As String = CStr(Format_BaseEDI.GetValueForPriceReq(pComp, value_item, pDocBaseEDI.DocClientDate, EANCodeItem, CodeItemClient, CodeArticle, value_quantite, 2, pDocLineEDI.UoMEntry))
                                pDocLineEDI.UserFields("U_IXVINOR_CauseRemise") = IIf(causeRemise Is Nothing, "Pas de prix GT-One", causeRemise)
                            End If
                        End If

                    End If
                    ' Free goods are looked up per ordered line using the customer, its group
                    ' and subgroup, the item code resolved by SYMETIX_fnGetItemCode, the
                    ' quantity and the current time.
                    If pIsGratuit Then
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération de la hiérarchie du client '" & value_item & "'", 5)
                        ' COALESCE turns a missing group or subgroup into "", so the free-goods
                        ' function always receives a string.
                        Dim Grpmt_OCRD_BPG As String = SBOTools.GetSelect("SELECT COALESCE(""U_IXVINOR_Grpmt"", '') FROM ""OCRD"" WHERE ""CardCode"" = '" & StrClean(value_item, False) & "'")
                        Dim SsGrpmt_OCRD_BPG As String = SBOTools.GetSelect("SELECT COALESCE(""U_IXVINOR_SsGrpmt"", '') FROM ""OCRD"" WHERE ""CardCode"" = '" & StrClean(value_item, False) & "'")

                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Contrôle de gratuité de l'article '" & EANCodeItem & "'/'" & CodeItemClient & "'/'" & CodeArticle & "'", 5)
                        ' A database function resolves the item from its code, EAN, client code
                        ' and the customer, and its result is the key of the free-goods search.
                        Dim strReqItemCode As String = "SELECT ""ItemCode"" FROM ""SYMETIX_fnGetItemCode""('" & StrClean(CodeArticle, False) & "', '" & StrClean(EANCodeItem, False) & "', '" & StrClean(CodeItemClient, False) & "', '" & StrClean(value_item, False) & "')"
                        Dim pStrItemCodeToSearch As String = SBOTools.GetSelect(strReqItemCode)

                        ' Passes the item, quantity, current time, customer, group and subgroup,
                        ' and expects one row per free item with its quantity. The timestamp
                        ' expression is chosen by IsB1HVersion.
                        Dim pStrRequest As String = "SELECT ""U_ArtGratuit"", ""QteGrt"" FROM ""SYMETIX_fn_DVTC_FreeItems""('" & StrClean(pStrItemCodeToSearch, False) & "', " & ValClean(value_quantite, False, True) & _
                                ", " & IIf(IsB1HVersion, "CURRENT_TIMESTAMP", "GETDATE()") & ", '" & StrClean(value_item, False) & "', '" & StrClean(Grpmt_OCRD_BPG, False) & "', '" & StrClean(SsGrpmt_OCRD_BPG, False) & "')"
                        AddLog(pStrRequest, 6)
                        Dim oRSGRT As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' A failing query, for example when the function is absent from the
                        ' database, is only logged. Control jumps to the release step, and the
                        ' ordered line is kept without free goods.
                        Try
                            oRSGRT.DoQuery(pStrRequest)
                        Catch ex As Exception
                            AddLog("La fonction 'SYMETIX_fn_DVTC_FreeItems' n'est pas créé dans la base de données pour appliquer des gratuits", 5)
                            GoTo NoGratuit
                        End Try

                        Dim isAddedGratuit As Boolean = False
                        Try
                        ' Each returned row becomes a new document line placed right after the
                        ' ordered line, using the next line number.
                        While (Not oRSGRT.EoF)
                            isAddedGratuit = True
                            AddLog("Ajout de la gratuité", 5)
                            Dim pNewLine As clsDocBaseEDI.clsDocBaseEDI_Lines = pDocBaseEDI.AddLine()
                            pLineNum += 1
                            pNewLine.LineNum = pLineNum
                            pNewLine.ItemCode = oRSGRT.Fields.Item("U_ArtGratuit").Value.ToString
                            pNewLine.ItemDescription = SBOTools.GetSelect("SELECT ""ItemName"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(pNewLine.ItemCode, False) & "'")
                            pNewLine.Quantity = oRSGRT.Fields.Item("QteGrt").Value
                            ' Priced by item code alone, with no EAN, no client code and unit
                            ' entry -1.
                            Dim dGrtPrice As Double = Format_BaseEDI.GetPrice(pComp, value_item, pDocBaseEDI.DocClientDate, "", "", pNewLine.ItemCode, pNewLine.Quantity, -1)

                            If pSubtractTaxes Then
                                Select Case pEcotaxeMgm
                                    Case clsEcotaxe.en_EcotaxeManagement.IXVINOR
                                        If pDocBaseEDI.CountryS = "FR" Then dGrtPrice -= ParamsStdO1.GetDEEEPriceForItm(pNewLine.ItemCode) + ParamsStdO1.GetSORECOPPriceForItm(pNewLine.ItemCode)
                                    Case clsEcotaxe.en_EcotaxeManagement.MG
                                        Dim pEcoTaxeCode As Integer
                                        For i As Integer = 0 To 2
                                            pEcoTaxeCode = clsEcotaxe.GetFretCode(pNewLine.ItemCode, i + 1, pDocBaseEDI.CountryS, pDocBaseEDI.CountryB, clsEcotaxe.CardCodeIsExclude(value_item), pDocBaseEDI.DocTypeB1EDI)
                                            If pEcoTaxeCode > 0 Then dGrtPrice -= clsEcotaxe.GetAmount(pNewLine.ItemCode, i + 1, pDocBaseEDI.DocClientDate, pDocBaseEDI.CountryS, pDocBaseEDI.CountryB, clsEcotaxe.CardCodeIsExclude(value_item), pNewLine.Quantity, pDocBaseEDI.DocTypeB1EDI)
                                        Next
                                End Select
                            End If

                            pNewLine.UnitPrice = dGrtPrice
                            pNewLine.PriceBase = 1
                            ' A full discount with a zero total makes the line free.
                            ' Expected_DiscPrcnt is also 100, so the expected and actual discounts
                            ' agree.
                            pNewLine.DiscPrcnt = 100.0
                            pNewLine.LineTotal = 0
                            pNewLine.Expected_UnitPrice = dGrtPrice
                            pNewLine.Expected_DiscPrcnt = 100.0
                            pNewLine.UserFields("U_IXVINOR_CauseRemise") = "Article Gratuit"
                            pNewLine.UserFields("U_IXVINOR_DVTC_IDGRT") = indexGratuit

                            oRSGRT.MoveNext()
                        End While
                        Catch ex As Exception
                            modFileFormatTools.ReleaseComObject(oRSGRT)
                            oRSGRT = Nothing
                            Throw
                        End Try
                        ' The group index advances only when free lines were actually added.
                        If isAddedGratuit Then indexGratuit += 1
NoGratuit:
                        modFileFormatTools.ReleaseComObject(oRSGRT)
                        oRSGRT = Nothing
                    End If

                Catch ex As Exception
                    ' Wraps the error with the file line number from field 2. Only the inner
                    ' message is kept.
                    Throw New Exception("ERREUR sur la ligne " & pDrLIG.Item("2") & " : " & vbCrLf & ex.Message)
                End Try
            Next
            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie PID", 5)
            If dsDocATGP.Tables.Contains("PID") Then
                ' A "charge" row (case-insensitive) with code FC and a value in field 10 sets the
                ' shipping costs. A "réduction" row with a value in field 7 sets the header
                ' discount percent. With several matching rows, the last one wins.
                For Each pDrPID As DataRow In dsDocATGP.Tables("PID").Rows
                    If pDrPID.Item("3").ToString.ToLower = "charge" AndAlso pDrPID.Item("5") = "FC" AndAlso pDrPID.Item("10") <> "" Then
                        pDocBaseEDI.ShippingCosts = xVal(pDrPID.Item("10"))
                    End If

                    If pDrPID.Item("3").ToString.ToLower = "réduction" AndAlso pDrPID.Item("7") <> "" Then
                        pDocBaseEDI.DiscPrcnt = xVal(pDrPID.Item("7"))
                    End If
                Next
            End If

            AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie MOA", 5)
            If dsDocATGP.Tables.Contains("MOA") Then
                For Each pDrMOA As DataRow In dsDocATGP.Tables("MOA").Rows
                    ' Only qualifier 79 is mapped, to the header total excluding tax, and the last
                    ' such row wins.
                    If pDrMOA.Item("2") = "79" Then
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Passage dans la partie " & pDrMOA.Item("1") & "-" & pDrMOA.Item("2"), 5)
                        pDocBaseEDI.DocTotalHT = xVal(pDrMOA.Item("3"))
                    End If
                Next
            End If

            ' Saves with the ship-to flag computed above, and the result type of Save becomes the
            ' import result.
            Return pDocBaseEDI.Save(pComp, False, pIsShipToSet, False, False, False, True)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the UgpEntry read is anything other than "-1", so only items whose
    ''' UgpEntry is -1 ignore the file's unit code.
    ''' </summary>
    Private Function isUMItem(ByVal pItemCode As String) As Boolean
        Return SBOTools.GetSelect("SELECT ""UgpEntry"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(pItemCode, False) & "'") <> "-1"
    End Function
    ''' <summary>
    ''' Maps a file unit code, such as KGM, to the B1 code stored in U_UoMCode of the row with that
    ''' Code.
    ''' </summary>
    Private Function GetUoMCode(ByVal pUMATGP As String) As String
        Return SBOTools.GetSelect("SELECT ""U_UoMCode"" FROM ""@SYMETIX_EDI_ATGP_UM"" WHERE ""Code"" = '" & StrClean(pUMATGP, False) & "'")
    End Function

    ''' <summary>
    ''' Fills a query template from the resources by replacing its placeholders with cleaned values,
    ''' including the column name to return. It is called only with "ItemName", and it returns
    ''' GetSelect's single value.
    ''' </summary>
    Private Function GetInfoFromOITM(ByVal pFieldInfo As String, ByVal pItemCode As String, ByVal pItemEAN As String, ByVal pCardCode As String, ByVal pItemClient As String)
        Dim pstrReq As New Text.StringBuilder(My.Resources.resFormat_GP_HANA.ReqRecupInfoOITM)
        pstrReq = pstrReq.Replace("@[Field]", StrClean(pFieldInfo, False))
        pstrReq = pstrReq.Replace("@[ItemCode]", StrClean(pItemCode, False))
        pstrReq = pstrReq.Replace("@[ItemEAN]", StrClean(pItemEAN, False))
        pstrReq = pstrReq.Replace("@[CardCode]", StrClean(pCardCode, False))
        pstrReq = pstrReq.Replace("@[ItemClient]", StrClean(pItemClient, False))
        Return SBOTools.GetSelect(pstrReq.ToString)
    End Function
#End Region
#Region "Lignes"
    ''' <summary>
    ''' Order lines are not linked to a base document, so -1 is returned.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return -1
    End Function
    ''' <summary>
    ''' Returning Nothing from a Double function yields 0. The per-line accessors are not used by
    ''' this import path, which builds lines directly.
    ''' </summary>
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return Nothing
    End Function
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return Nothing
    End Function
#End Region

End Class
