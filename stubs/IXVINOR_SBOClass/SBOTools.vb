' Stand-in for the maker's SAP Business One helper library (IXVINOR_SBOClass), namespace SBOTools (module modSBOTools): the shared DI
' company (SBOcomp) and UI application (SBOapp), one-value queries, transactions, user tables / fields / keys,
' date and number helpers, the library log, server types and the ADO / SQL Server connections to SBOcomp's
' database. Written from what the callers of B1-EDI ask of it; it works through the SAPbobsCOM, SAPbouiCOM
' and ADODB stand-ins.
' SBOTools is a namespace holding a module: "SBOTools.X" and "Imports IXVINOR_SBOClass.SBOTools" both reach the
' members, and an unqualified name a caller's own class or an imported type also declares resolves to that one.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace SBOTools

Partial Public Module modSBOTools

#Region "Shared company / application"
    Private _SBOcomp As SAPbobsCOM.Company
    Private _SBOapp As SAPbouiCOM.Application

    ''' <summary>The DI company every helper of this module works on.</summary>
    Public Property SBOcomp As SAPbobsCOM.Company
        Get
            Return _SBOcomp
        End Get
        Set(ByVal value As SAPbobsCOM.Company)
            _SBOcomp = value
        End Set
    End Property

    ''' <summary>The UI application (SAP client), Nothing when running without the client.</summary>
    Public Property SBOapp As SAPbouiCOM.Application
        Get
            Return _SBOapp
        End Get
        Set(ByVal value As SAPbouiCOM.Application)
            _SBOapp = value
        End Set
    End Property
    ''' <summary>Where the last caught error came from (callers set it before logging).</summary>
    Public LastErrorSource As String = ""

    ''' <summary>The open forms of SBOapp.</summary>
    Public ReadOnly Property SBOforms As SAPbouiCOM.Forms
        Get
            If SBOapp Is Nothing Then Throw New InvalidOperationException("SBOTools.SBOapp n'est pas initialisé (pas de client SAP).")
            Return SBOapp.Forms
        End Get
    End Property

    ''' <summary>True when SBOcomp runs on SAP HANA.</summary>
    Public ReadOnly Property IsB1HVersion As Boolean
        Get
            Return SBOcomp IsNot Nothing AndAlso SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
        End Get
    End Property

    Private Function Comp() As SAPbobsCOM.Company
        If SBOcomp Is Nothing Then Throw New InvalidOperationException("SBOTools.SBOcomp n'est pas initialisé.")
        Return SBOcomp
    End Function

    Private Function NewRecordset() As SAPbobsCOM.Recordset
        Return CType(Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
    End Function
#End Region

#Region "Queries"
    ''' <summary>First column of the first row of a query on SBOcomp, as text ("" when there is no row or a NULL).</summary>
    Public Function GetSelect(ByVal pSQL As String) As String
        Dim rs As SAPbobsCOM.Recordset = NewRecordset()
        rs.DoQuery(pSQL)
        If rs.EoF Then Return ""
        Return ValueToString(rs.Fields.Item(0).Value)
    End Function

    ''' <summary>SELECT pField FROM pTable WHERE pWhereField = pWhereValue; pWhereValue is an SQL expression the caller built.</summary>
    Public Function GetSelectFromWhere(ByVal pField As String, ByVal pTable As String, ByVal pWhereField As String, ByVal pWhereValue As String) As String
        Return GetSelect("SELECT " & QuoteIdent(pField) & " FROM " & QuoteIdent(pTable) & " WHERE " & QuoteIdent(pWhereField) & " = " & pWhereValue)
    End Function

    ''' <summary>Runs a statement on SBOcomp (no result expected).</summary>
    Public Sub SQLExec(ByVal pSQL As String)
        Dim rs As SAPbobsCOM.Recordset = NewRecordset()
        rs.DoQuery(pSQL)
    End Sub

    ''' <summary>Rows of a query as a list of arrays (values as returned by the DI recordset).</summary>
    Friend Function QueryRows(ByVal pSQL As String) As List(Of Object())
        Dim l As New List(Of Object())
        Dim rs As SAPbobsCOM.Recordset = NewRecordset()
        rs.DoQuery(pSQL)
        Dim n As Integer = rs.Fields.Count
        While Not rs.EoF
            Dim row(n - 1) As Object
            For i As Integer = 0 To n - 1
                row(i) = rs.Fields.Item(i).Value
            Next
            l.Add(row)
            rs.MoveNext()
        End While
        Return l
    End Function

    Friend Function ValueToString(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function

    Friend Function QuoteIdent(ByVal pName As String) As String
        pName = pName.Trim()
        If pName.StartsWith("""") Then Return pName
        Return """" & pName.Replace("""", """""") & """"
    End Function

    ''' <summary>True when a probe query runs (the objects it names exist).</summary>
    Private Function QueryRuns(ByVal pSQL As String) As Boolean
        Try
            NewRecordset().DoQuery(pSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Transactions"
    Private _TransactionName As String = ""

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return SBOcomp IsNot Nothing AndAlso SBOcomp.InTransaction
        End Get
    End Property

    ''' <summary>Starts a DI transaction on SBOcomp (none is nested: an open one is kept).</summary>
    Public Sub StartTransaction(Optional ByVal pName As String = "")
        If Not Comp().InTransaction Then Comp().StartTransaction()
        _TransactionName = If(pName, "")
        AddLog("StartTransaction " & _TransactionName, 6)
    End Sub

    ''' <summary>Ends the open DI transaction (commit or roll back); optionally tells the user on the status bar.
    ''' Returns 0, or the company's last error code when ending failed.</summary>
    Public Function EndTransaction(Optional ByVal pOption As SAPbobsCOM.BoWfTransOpt = SAPbobsCOM.BoWfTransOpt.wf_Commit,
                                   Optional ByVal pShowMessage As Boolean = False,
                                   Optional ByVal pMessageTime As Integer = 3,
                                   Optional ByVal pIsError As Boolean = False,
                                   Optional ByVal pMessage As String = "") As Integer
        Dim ret As Integer = 0
        If SBOcomp IsNot Nothing AndAlso SBOcomp.InTransaction Then
            Try
                SBOcomp.EndTransaction(pOption)
            Catch ex As Exception
                ret = -1
                AddLog("EndTransaction " & _TransactionName & " : " & ex.Message, 1)
            End Try
        End If
        AddLog("EndTransaction " & _TransactionName & " (" & pOption.ToString() & ")", 6)
        _TransactionName = ""
        If pShowMessage AndAlso pOption = SAPbobsCOM.BoWfTransOpt.wf_RollBack AndAlso Not String.IsNullOrEmpty(pMessage) Then
            SetStatusBarMessage(pMessage, MessageTime(pMessageTime), pIsError)
        End If
        Return ret
    End Function

    Private Function MessageTime(ByVal pSeconds As Integer) As SAPbouiCOM.BoMessageTime
        If pSeconds <= 3 Then Return SAPbouiCOM.BoMessageTime.bmt_Short
        If pSeconds <= 10 Then Return SAPbouiCOM.BoMessageTime.bmt_Medium
        Return SAPbouiCOM.BoMessageTime.bmt_Long
    End Function
#End Region

#Region "Status bar"
    ''' <summary>Message on the SAP client's status bar; logged when there is no client.</summary>
    Public Sub SetStatusBarMessage(ByVal pText As String, Optional ByVal pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Medium, Optional ByVal pIsError As Boolean = True)
        AddLog(pText, If(pIsError, 2, 4))
        If SBOapp IsNot Nothing Then SBOapp.SetStatusBarMessage(pText, pTime, pIsError)
    End Sub
#End Region

#Region "User tables, fields, keys"
    ' A user table is named without "@" by the callers; its database table is "@" & name.
    Private Function UdtDbName(ByVal pTable As String) As String
        If pTable.StartsWith("@") Then Return pTable
        Return "@" & pTable
    End Function

    ' Database table holding the fields of pTable: a system table (OITM, ORDR...) as named, else the user table.
    Private Function FieldTableDbName(ByVal pTable As String) As String
        If pTable.StartsWith("@") Then Return pTable
        If QueryRuns("SELECT 1 FROM " & QuoteIdent(pTable) & " WHERE 1 = 0") Then Return pTable
        Return "@" & pTable
    End Function

    Private Function UdfColumn(ByVal pField As String) As String
        If pField.StartsWith("U_", StringComparison.OrdinalIgnoreCase) Then Return pField
        Return "U_" & pField
    End Function

    ''' <summary>True when the user table exists in SBOcomp.</summary>
    Public Function UDTExists(ByVal pTableName As String) As Boolean
        Return QueryRuns("SELECT 1 FROM " & QuoteIdent(UdtDbName(pTableName)) & " WHERE 1 = 0")
    End Function

    ''' <summary>True when the user field (name without "U_") exists on the table (system table, or user table named without "@").</summary>
    Public Function UDFExists(ByVal pTableName As String, ByVal pFieldName As String) As Boolean
        Dim t As String = FieldTableDbName(pTableName)
        ' A qualified column: a missing one is an error on every server (never read as a string literal).
        Return QueryRuns("SELECT T0." & QuoteIdent(UdfColumn(pFieldName)) & " FROM " & QuoteIdent(t) & " T0 WHERE 1 = 0")
    End Function

    ''' <summary>FieldID of a user field in SAP's field catalogue (CUFD), -1 when absent.</summary>
    Public Function GetFieldID(ByVal pTableName As String, ByVal pFieldName As String) As Integer
        Dim t As String = FieldTableDbName(pTableName)
        Dim aliasId As String = If(pFieldName.StartsWith("U_", StringComparison.OrdinalIgnoreCase), pFieldName.Substring(2), pFieldName)
        For Each r In QueryRows("SELECT ""TableID"", ""AliasID"", ""FieldID"" FROM ""CUFD""")
            If String.Equals(ValueToString(r(0)), t, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(ValueToString(r(1)), aliasId, StringComparison.OrdinalIgnoreCase) Then
                Return CInt(r(2))
            End If
        Next
        Return -1
    End Function

    ''' <summary>True when pValue is one of the valid values of the user field (SAP's UFD1).</summary>
    Public Function ValidValueExists(ByVal pTableName As String, ByVal pFieldName As String, ByVal pValue As String) As Boolean
        Dim t As String = FieldTableDbName(pTableName)
        Dim id As Integer = GetFieldID(pTableName, pFieldName)
        If id < 0 Then Return False
        For Each r In QueryRows("SELECT ""TableID"", ""FieldID"", ""FldValue"" FROM ""UFD1""")
            If String.Equals(ValueToString(r(0)), t, StringComparison.OrdinalIgnoreCase) AndAlso CInt(r(1)) = id AndAlso ValueToString(r(2)) = pValue Then Return True
        Next
        Return False
    End Function

    ''' <summary>Removes a user field through the DI API. 0 = done (or absent), else the company's error code.</summary>
    Public Function RemoveUDF(ByVal pTableName As String, ByVal pFieldName As String) As Integer
        Dim id As Integer = GetFieldID(pTableName, pFieldName)
        If id < 0 Then Return 0
        Dim oFld As Object = Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not oFld.GetByKey(FieldTableDbName(pTableName), id) Then Return -1
        Dim ret As Integer = CInt(oFld.Remove())
        ReleaseCom(oFld)
        Return ret
    End Function

    ''' <summary>True when the index exists on the table (catalogue of SBOcomp's server).</summary>
    Public Function IndexExists(ByVal pTableName As String, ByVal pIndexName As String) As Boolean
        For Each r In ListIndexes()
            If String.Equals(r(0), pIndexName, StringComparison.OrdinalIgnoreCase) AndAlso
               (String.Equals(r(1), pTableName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(r(1), UdtDbName(pTableName), StringComparison.OrdinalIgnoreCase)) Then Return True
        Next
        Return False
    End Function

    ' (index name, table name) of every index of SBOcomp's database.
    Private Function ListIndexes() As List(Of String())
        Dim sqls As New List(Of String)
        If IsB1HVersion Then
            sqls.Add("SELECT ""INDEX_NAME"", ""TABLE_NAME"" FROM ""SYS"".""INDEXES"" WHERE ""SCHEMA_NAME"" = CURRENT_SCHEMA")
        Else
            sqls.Add("SELECT T0.""name"", OBJECT_NAME(T0.""object_id"") FROM sys.indexes T0 WHERE T0.""name"" IS NOT NULL")
        End If
        ' The SQLite file of the stand-in server keeps its catalogue in sqlite_master.
        sqls.Add("SELECT ""name"", ""tbl_name"" FROM sqlite_master WHERE ""type"" = 'index'")
        Dim lastErr As Exception = Nothing
        For Each s In sqls
            Try
                Dim l As New List(Of String())
                For Each r In QueryRows(s)
                    l.Add(New String() {ValueToString(r(0)), ValueToString(r(1))})
                Next
                Return l
            Catch ex As Exception
                lastErr = ex
            End Try
        Next
        Throw New Exception("Lecture des index impossible : " & lastErr.Message, lastErr)
    End Function

    ''' <summary>Creates an index on user fields (names without "U_", comma separated). 0 = done, -1 = failed (see the log).</summary>
    Public Function CreateIndex(ByVal pTableName As String, ByVal pIndexName As String, ByVal pFields As String, ByVal pUnique As Boolean) As Integer
        Try
            Dim cols As New List(Of String)
            For Each f In pFields.Split(","c)
                If f.Trim() <> "" Then cols.Add(QuoteIdent(UdfColumn(f.Trim())))
            Next
            SQLExec("CREATE " & If(pUnique, "UNIQUE ", "") & "INDEX " & QuoteIdent(pIndexName) & " ON " & QuoteIdent(FieldTableDbName(pTableName)) & " (" & String.Join(", ", cols) & ")")
            Return 0
        Catch ex As Exception
            AddLog("CreateIndex " & pTableName & "." & pIndexName & " : " & ex.Message, 1)
            Return -1
        End Try
    End Function

    ''' <summary>Form type of the SAP client's window on a user table (no-object table): "UDT_" and the table name.</summary>
    Public Function GetUserTableFormID(ByVal pTableName As String) As String
        Return "UDT_" & UdtDbName(pTableName).Substring(1)
    End Function

    Friend Sub ReleaseCom(ByVal o As Object)
        If o IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(o) Then Runtime.InteropServices.Marshal.ReleaseComObject(o)
    End Sub
#End Region

#Region "Formatted searches"
    ''' <summary>Makes sure the user query pQueryName (category pCategory) holds pQuery and, when pFormID is given,
    ''' that the formatted search of pFormID / pItemID / pColID runs it. 0 = done, else an error code (message in the log
    ''' and in LastFormatedSearchError).</summary>
    Public Function CheckFormatedSearch(ByVal pCategory As String, ByVal pQueryName As String, ByVal pQuery As String,
                                        Optional ByVal pFormID As String = Nothing, Optional ByVal pItemID As String = Nothing,
                                        Optional ByVal pColID As String = "-1", Optional ByVal pFieldID As String = Nothing,
                                        Optional ByVal pRefresh As Boolean = False) As Integer
        Try
            Dim catId As Integer = -1
            For Each r In QueryRows("SELECT ""CategoryId"", ""CatName"" FROM ""OQCN""")
                If String.Equals(ValueToString(r(1)), pCategory, StringComparison.OrdinalIgnoreCase) Then catId = CInt(r(0))
            Next
            If catId = -1 Then
                Dim oCat As Object = Comp().GetBusinessObject(DIObjectType("oQueryCategories"))
                oCat.Name = pCategory
                If oCat.Add() <> 0 Then Return FsError("catégorie " & pCategory)
                catId = CInt(Comp().GetNewObjectKey())
            End If

            Dim qKey As Integer = -1
            For Each r In QueryRows("SELECT ""IntrnalKey"", ""QCategory"", ""QName"" FROM ""OUQR""")
                If CInt(r(1)) = catId AndAlso String.Equals(ValueToString(r(2)), pQueryName, StringComparison.OrdinalIgnoreCase) Then qKey = CInt(r(0))
            Next
            Dim oQry As Object = Comp().GetBusinessObject(DIObjectType("oUserQueries"))
            If qKey = -1 Then
                oQry.QueryCategory = catId
                oQry.QueryDescription = pQueryName
                oQry.Query = pQuery
                If oQry.Add() <> 0 Then Return FsError("requête " & pQueryName)
                qKey = CInt(Split(CStr(Comp().GetNewObjectKey()), vbTab)(0))
            ElseIf oQry.GetByKey(qKey, catId) AndAlso CStr(oQry.Query) <> pQuery Then
                oQry.Query = pQuery
                If oQry.Update() <> 0 Then Return FsError("requête " & pQueryName)
            End If

            If String.IsNullOrEmpty(pFormID) Then Return 0
            Dim item As String = If(pItemID, "")
            Dim col As String = If(String.IsNullOrEmpty(pColID), "-1", pColID)
            Dim fsKey As Integer = -1
            For Each r In QueryRows("SELECT ""IndexID"", ""FormID"", ""ItemID"", ""ColID"" FROM ""CSHS""")
                If ValueToString(r(1)) = pFormID AndAlso ValueToString(r(2)) = item AndAlso ValueToString(r(3)) = col Then fsKey = CInt(r(0))
            Next
            Dim oFs As Object = Comp().GetBusinessObject(DIObjectType("oFormattedSearches"))
            Dim isNew As Boolean = Not (fsKey <> -1 AndAlso oFs.GetByKey(fsKey))
            oFs.FormID = pFormID
            oFs.ItemID = item
            oFs.ColumnID = col
            oFs.Action = 2 ' run a user query
            oFs.QueryID = qKey
            oFs.Refresh = If(pRefresh, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            If Not String.IsNullOrEmpty(pFieldID) Then oFs.FieldID = pFieldID
            Dim ret As Integer = If(isNew, CInt(oFs.Add()), CInt(oFs.Update()))
            If ret <> 0 Then Return FsError("recherche formatée " & pFormID & "/" & item & "/" & col)
            Return 0
        Catch ex As Exception
            LastFormatedSearchError = ex.Message
            AddLog("CheckFormatedSearch " & pCategory & "/" & pQueryName & " : " & ex.Message, 1)
            Return -1
        End Try
    End Function

    Friend LastFormatedSearchError As String = ""

    Private Function FsError(ByVal pWhat As String) As Integer
        Dim code As Integer = Comp().GetLastErrorCode()
        LastFormatedSearchError = pWhat & " : " & Comp().GetLastErrorDescription()
        AddLog("CheckFormatedSearch " & LastFormatedSearchError, 1)
        Return If(code = 0, -1, code)
    End Function

    ' A DI object type named as in BoObjectTypes (the DI API offers it, or this fails with its name).
    Friend Function DIObjectType(ByVal pName As String) As SAPbobsCOM.BoObjectTypes
        If Not [Enum].IsDefined(GetType(SAPbobsCOM.BoObjectTypes), pName) Then Throw New NotSupportedException("L'API DI ne propose pas l'objet " & pName & ".")
        Return CType([Enum].Parse(GetType(SAPbobsCOM.BoObjectTypes), pName), SAPbobsCOM.BoObjectTypes)
    End Function
#End Region

#Region "Install file (.o1umd)"
    ''' <summary>Creates the user tables, fields and keys that an install file describes and the company lacks.
    ''' The file is an XML document in the DI API's XML layout:
    ''' &lt;BOM&gt;&lt;BO&gt;&lt;UserTablesMD&gt;&lt;row&gt;&lt;TableName/&gt;&lt;TableDescription/&gt;&lt;TableType/&gt;&lt;/row&gt;...&lt;/UserTablesMD&gt;
    ''' &lt;UserFieldsMD&gt;&lt;row&gt;&lt;TableName/&gt;&lt;Name/&gt;&lt;Description/&gt;&lt;Type/&gt;&lt;SubType/&gt;&lt;Size/&gt;&lt;EditSize/&gt;&lt;DefaultValue/&gt;&lt;LinkedTable/&gt;
    ''' &lt;ValidValues&gt;&lt;row&gt;&lt;Value/&gt;&lt;Description/&gt;&lt;/row&gt;&lt;/ValidValues&gt;&lt;/row&gt;&lt;/UserFieldsMD&gt;
    ''' &lt;UserKeysMD&gt;&lt;row&gt;&lt;TableName/&gt;&lt;KeyName/&gt;&lt;Unique/&gt;&lt;Elements&gt;&lt;row&gt;&lt;ColumnAlias/&gt;&lt;/row&gt;&lt;/Elements&gt;&lt;/row&gt;&lt;/UserKeysMD&gt;&lt;/BO&gt;&lt;/BOM&gt;.
    ''' pCreate: create what is missing (False: only check that the file reads). pThrowOnError: the first refused creation
    ''' throws (else it is logged and the next one is tried). pCreateKeys: also the user keys. pCheckObjects: user-defined
    ''' objects (UserObjectsMD) in the file are refused with an error, this library does not register them.
    ''' A missing file throws.</summary>
    Public Sub CheckInstall(ByVal pFile As String, Optional ByVal pCreate As Boolean = True, Optional ByVal pThrowOnError As Boolean = False,
                            Optional ByVal pCreateKeys As Boolean = False, Optional ByVal pCheckObjects As Boolean = False,
                            Optional ByVal pProgress As Object = Nothing, Optional ByVal pLog As Object = Nothing)
        Dim path As String = pFile
        If Not File.Exists(path) Then path = pFile.Replace("\"c, IO.Path.DirectorySeparatorChar)
        If Not File.Exists(path) Then Throw New FileNotFoundException("Fichier d'installation introuvable : " & pFile, pFile)
        Dim x As New Xml.XmlDocument
        x.Load(path)
        If pCheckObjects AndAlso x.SelectNodes("//UserObjectsMD/row").Count > 0 Then
            Throw New NotSupportedException("CheckInstall " & pFile & " : les objets utilisateur (UserObjectsMD) ne sont pas pris en charge.")
        End If
        If Not pCreate Then Return
        Dim errors As New List(Of String)
        For Each t As Xml.XmlNode In x.SelectNodes("//UserTablesMD/row")
            Dim name As String = NodeText(t, "TableName")
            If name = "" OrElse UDTExists(name) Then Continue For
            Dim oUdt As SAPbobsCOM.UserTablesMD = CType(Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUdt.TableName = name
            oUdt.TableDescription = NodeText(t, "TableDescription")
            Dim tt As String = NodeText(t, "TableType")
            If tt <> "" Then oUdt.TableType = CType(EnumValue(GetType(SAPbobsCOM.BoUTBTableType), tt), SAPbobsCOM.BoUTBTableType)
            If oUdt.Add() <> 0 Then InstallError(errors, pThrowOnError, "Création de la table " & name & " : " & Comp().GetLastErrorDescription())
            ReleaseCom(oUdt)
        Next
        For Each f As Xml.XmlNode In x.SelectNodes("//UserFieldsMD/row")
            Dim tname As String = NodeText(f, "TableName"), fname As String = NodeText(f, "Name")
            If tname = "" OrElse fname = "" OrElse UDFExists(tname, fname) Then Continue For
            Dim oFld As SAPbobsCOM.UserFieldsMD = CType(Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oFld.TableName = tname
            oFld.Name = fname
            oFld.Description = NodeText(f, "Description")
            If NodeText(f, "Type") <> "" Then oFld.Type = CType(EnumValue(GetType(SAPbobsCOM.BoFieldTypes), NodeText(f, "Type")), SAPbobsCOM.BoFieldTypes)
            If NodeText(f, "SubType") <> "" Then oFld.SubType = CType(EnumValue(GetType(SAPbobsCOM.BoFldSubTypes), NodeText(f, "SubType")), SAPbobsCOM.BoFldSubTypes)
            If NodeText(f, "Size") <> "" Then oFld.Size = CInt(NodeText(f, "Size"))
            If NodeText(f, "EditSize") <> "" Then oFld.EditSize = CInt(NodeText(f, "EditSize"))
            If NodeText(f, "DefaultValue") <> "" Then oFld.DefaultValue = NodeText(f, "DefaultValue")
            If NodeText(f, "LinkedTable") <> "" Then oFld.LinkedTable = NodeText(f, "LinkedTable")
            Dim first As Boolean = True
            For Each v As Xml.XmlNode In f.SelectNodes("ValidValues/row")
                If Not first Then oFld.ValidValues.Add()
                oFld.ValidValues.Value = NodeText(v, "Value")
                oFld.ValidValues.Description = NodeText(v, "Description")
                first = False
            Next
            If oFld.Add() <> 0 Then InstallError(errors, pThrowOnError, "Création du champ " & tname & "." & fname & " : " & Comp().GetLastErrorDescription())
            ReleaseCom(oFld)
        Next
        If pCreateKeys Then
            For Each k As Xml.XmlNode In x.SelectNodes("//UserKeysMD/row")
                Dim tname As String = NodeText(k, "TableName"), kname As String = NodeText(k, "KeyName")
                If tname = "" OrElse kname = "" OrElse IndexExists(tname, kname) Then Continue For
                Dim cols As New List(Of String)
                For Each e As Xml.XmlNode In k.SelectNodes("Elements/row")
                    cols.Add(NodeText(e, "ColumnAlias"))
                Next
                Dim uq As String = NodeText(k, "Unique").ToUpperInvariant()
                If CreateIndex(tname, kname, String.Join(",", cols), uq = "TYES" OrElse uq = "Y" OrElse uq = "1") <> 0 Then
                    InstallError(errors, pThrowOnError, "Création de la clé " & tname & "." & kname)
                End If
            Next
        End If
        If errors.Count > 0 Then AddLog("CheckInstall " & pFile & " : " & String.Join(" ; ", errors), 1)
    End Sub

    Private Sub InstallError(ByVal errors As List(Of String), ByVal pThrow As Boolean, ByVal pMessage As String)
        If pThrow Then Throw New Exception(pMessage)
        errors.Add(pMessage)
    End Sub

    Private Function NodeText(ByVal n As Xml.XmlNode, ByVal pName As String) As String
        Dim c As Xml.XmlNode = n.SelectSingleNode(pName)
        If c Is Nothing Then Return ""
        Return c.InnerText.Trim()
    End Function

    Private Function EnumValue(ByVal t As Type, ByVal s As String) As Integer
        Dim i As Integer
        If Integer.TryParse(s, i) Then Return i
        Return CInt([Enum].Parse(t, s, True))
    End Function
#End Region

#Region "Strings, numbers, dates"
    ''' <summary>A number as SAP writes it in SQL and XML: invariant culture, point as decimal separator.</summary>
    Public Function SBOStr(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return "0"
        If TypeOf pValue Is String Then Return SBOVal(CStr(pValue)).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToDouble(pValue).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A number typed in the SAP client ("1 234,50", "1234.5", "12 %", "10 EUR") as a Double; "" gives 0.</summary>
    Public Function SBOVal(ByVal pValue As String) As Double
        If pValue Is Nothing Then Return 0
        Dim sb As New StringBuilder
        For Each c As Char In pValue
            If Char.IsDigit(c) OrElse c = "-"c Then
                sb.Append(c)
            ElseIf c = ","c OrElse c = "."c Then
                sb.Append("."c)
            End If
        Next
        Dim s As String = sb.ToString()
        ' Several separators: all but the last one group thousands.
        Dim lastSep As Integer = s.LastIndexOf("."c)
        If lastSep >= 0 Then s = s.Substring(0, lastSep).Replace(".", "") & s.Substring(lastSep)
        If s = "" OrElse s = "-" OrElse s = "." Then Return 0
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date written as text: "yyyyMMdd" (SAP / EDI), "yyyy-MM-dd[ HH:mm:ss]", "dd/MM/yyyy" or "ddMMyy"... ;
    ''' an empty text gives Nothing (Date.MinValue).</summary>
    Public Function DStr2Date(ByVal pStr As Object) As Date
        If pStr Is Nothing OrElse IsDBNull(pStr) Then Return Nothing
        If TypeOf pStr Is Date Then Return CDate(pStr)
        Dim s As String = CStr(pStr).Trim()
        If s = "" Then Return Nothing
        Dim formats As String() = {"yyyyMMdd", "yyyyMMddHHmmss", "yyyyMMddHHmm", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss",
                                   "yyyy-MM-dd HH:mm:ss.fff", "dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss", "dd.MM.yyyy", "dd-MM-yyyy", "ddMMyy", "yyMMdd", "dd/MM/yy"}
        Dim d As Date
        If s.Length = 6 AndAlso IsNumeric(s) Then
            ' Six digits: EDI's YYMMDD.
            If Date.TryParseExact(s, "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        End If
        If Date.TryParseExact(s, formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        If Date.TryParse(s, CultureInfo.GetCultureInfo("fr-FR"), DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Throw New FormatException("Date invalide : '" & s & "'")
    End Function

    ''' <summary>A date as SAP's text "yyyyMMdd" ("" for no date).</summary>
    Public Function Date2DStr(ByVal pDate As Date) As String
        If pDate = Nothing Then Return ""
        Return pDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Addresses"
    ''' <summary>Text of a business partner's address (ship-to or bill-to), as clsAddressFormater writes it; "" when absent.</summary>
    Public Function GetAddressDescription(ByVal pCardCode As String, ByVal pAddressName As String, ByVal pType As SAPbobsCOM.BoAddressType) As String
        If String.IsNullOrEmpty(pCardCode) Then Return ""
        Dim oBP As SAPbobsCOM.BusinessPartners = CType(Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners), SAPbobsCOM.BusinessPartners)
        Try
            If Not oBP.GetByKey(pCardCode) Then Return ""
            For i As Integer = 0 To oBP.Addresses.Count - 1
                oBP.Addresses.SetCurrentLine(i)
                If oBP.Addresses.AddressType = pType AndAlso String.Equals(CStr(oBP.Addresses.AddressName), If(pAddressName, ""), StringComparison.OrdinalIgnoreCase) Then
                    Dim a As Object = oBP.Addresses
                    Dim f As New clsAddressFormater
                    f.Rue = PropText(a, "Street")
                    f.Batiments = PropText(a, "Block")
                    f.CP = PropText(a, "ZipCode")
                    f.Ville = PropText(a, "City")
                    f.CodeEtatFederal = PropText(a, "State")
                    f.CodePays = PropText(a, "Country")
                    Return f.ToString()
                End If
            Next
            Return ""
        Finally
            ReleaseCom(oBP)
        End Try
    End Function

    ' A text property of a DI object ("" when the object has no such property).
    Friend Function PropText(ByVal o As Object, ByVal pName As String) As String
        Dim p = o.GetType().GetProperty(pName)
        If p Is Nothing Then Return ""
        Return ValueToString(p.GetValue(o, Nothing))
    End Function

    ''' <summary>Writes an address as SAP shows it on documents: street, building, "zip city", state, country.</summary>
    Public Class clsAddressFormater
        Public Rue As String = ""
        Public Batiments As String = ""
        Public CP As String = ""
        Public Ville As String = ""
        Public CodeEtatFederal As String = ""
        Public CodePays As String = ""

        Public Overrides Function ToString() As String
            Dim lines As New List(Of String)
            If Not String.IsNullOrEmpty(Rue) Then lines.Add(Rue.Trim())
            If Not String.IsNullOrEmpty(Batiments) Then lines.Add(Batiments.Trim())
            Dim cpVille As String = (If(CP, "").Trim() & " " & If(Ville, "").Trim()).Trim()
            If cpVille <> "" Then lines.Add(cpVille)
            If Not String.IsNullOrEmpty(CodeEtatFederal) Then lines.Add(CodeEtatFederal.Trim())
            If Not String.IsNullOrEmpty(CodePays) Then lines.Add(CodePays.Trim())
            Return String.Join(vbCr, lines)
        End Function
    End Class
#End Region

#Region "Object types"
    ''' <summary>Names of the DI object types the program handles, keyed by their number as text ("17" ...).</summary>
    Public Function GetObjectTypeList() As ObjectTypeNames
        Return New ObjectTypeNames()
    End Function

    Public Class ObjectTypeNames
        Inherits Dictionary(Of String, String)
        Public Sub New()
            Add("2", "Partenaire") : Add("4", "Article")
            Add("13", "Facture client") : Add("14", "Avoir client") : Add("15", "Livraison") : Add("16", "Retour")
            Add("17", "Commande client") : Add("18", "Facture fournisseur") : Add("19", "Avoir fournisseur")
            Add("20", "Réception de marchandises") : Add("21", "Retour fournisseur") : Add("22", "Commande fournisseur")
            Add("23", "Offre") : Add("59", "Entrée de marchandises") : Add("60", "Sortie de marchandises")
            Add("67", "Transfert de stock") : Add("112", "Document préliminaire")
        End Sub
        ''' <summary>The name of a type; an unknown number is returned as it is.</summary>
        Default Public Shadows ReadOnly Property Item(ByVal pType As Object) As String
            Get
                Dim k As String = CStr(pType).Trim()
                Dim v As String = Nothing
                If TryGetValue(k, v) Then Return v
                Return k
            End Get
        End Property
    End Class
#End Region

End Module

End Namespace
