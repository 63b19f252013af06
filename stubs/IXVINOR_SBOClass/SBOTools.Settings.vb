' Stand-in for the maker's SAP Business One helper library (IXVINOR_SBOClass), namespace SBOTools (continued):
' library settings and log, database server types, ADO and SQL Server connections to SBOcomp's database,
' SAP client form helpers (.srf files, form sizes). Settings go through IXVINOR_ClassLib.Objets.
Imports System.IO
Imports System.Globalization

Namespace SBOTools

Partial Public Module modSBOTools

#Region "Settings and log"
    Private _LogLevel As Integer = 3
    Private _LogFile As String = Nothing

    Friend Function SettingsAppName() As String
        If String.IsNullOrEmpty(LicenseLib.AppName) Then Return "B1-EDI"
        Return LicenseLib.AppName
    End Function

    ''' <summary>Reads the library's settings (log level 0-6, log folder) from section "SBOTools[\pSection]".</summary>
    Public Sub LoadSettings(Optional ByVal pSection As String = "")
        Dim section As String = "SBOTools" & If(String.IsNullOrEmpty(pSection), "", "\" & pSection)
        _LogLevel = CInt(Val(IXVINOR_ClassLib.Objets.GlobalGetSetting(SettingsAppName(), section, "LogLevel", "3", Nothing)))
        Dim folder As String = CStr(IXVINOR_ClassLib.Objets.GlobalGetSetting(SettingsAppName(), section, "LogPath", "", Nothing))
        If String.IsNullOrEmpty(folder) Then folder = Path.GetTempPath()
        _LogFile = Path.Combine(folder, SettingsAppName() & "_SBOTools.log")
    End Sub

    ''' <summary>Opens the library's log (the file named by the settings, created when missing).</summary>
    Public Sub InitLogTable()
        If _LogFile Is Nothing Then LoadSettings("")
        Dim dir As String = Path.GetDirectoryName(_LogFile)
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        If Not File.Exists(_LogFile) Then File.WriteAllText(_LogFile, "")
    End Sub

    ''' <summary>Writes a line to the library's log when pLevel (1 = error ... 6 = detail) is within the configured level.</summary>
    Public Sub AddLog(ByVal pText As String, Optional ByVal pLevel As Integer = 4)
        Trace.WriteLine("[" & pLevel.ToString() & "] " & pText)
        If pLevel > _LogLevel Then Return
        Try
            If _LogFile Is Nothing Then LoadSettings("")
            File.AppendAllText(_LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & vbTab & pLevel.ToString() & vbTab & pText & Environment.NewLine)
        Catch ex As Exception
            Trace.WriteLine("SBOTools.AddLog : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Server types"
    ''' <summary>Database servers the program supports, numbered as SAP's BoDataServerTypes.</summary>
    Public Enum SupportedServerType
        MsSQL2005 = 4
        MsSQL2008 = 6
        MsSQL2012 = 7
        MsSQL2014 = 8
        MsSQL2016 = 10
        MsSQL2017 = 11
        MsSQL2019 = 15
        HanaDB = 9
    End Enum

    Private ReadOnly ServerTypeNames As New List(Of KeyValuePair(Of String, SupportedServerType)) From {
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2005", SupportedServerType.MsSQL2005),
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2008", SupportedServerType.MsSQL2008),
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2012", SupportedServerType.MsSQL2012),
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2014", SupportedServerType.MsSQL2014),
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2016", SupportedServerType.MsSQL2016),
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2017", SupportedServerType.MsSQL2017),
        New KeyValuePair(Of String, SupportedServerType)("MSSQL2019", SupportedServerType.MsSQL2019),
        New KeyValuePair(Of String, SupportedServerType)("HANADB", SupportedServerType.HanaDB)}

    ''' <summary>Fills a combo box with the names of the server types, from pFirst (in the list's order) on.</summary>
    Public Sub CBLoadServerType(ByVal pCombo As Windows.Forms.ComboBox, Optional ByVal pFirst As SupportedServerType = SupportedServerType.MsSQL2005)
        pCombo.Items.Clear()
        Dim started As Boolean = False
        For Each kv In ServerTypeNames
            If kv.Value = pFirst Then started = True
            If started Then pCombo.Items.Add(kv.Key)
        Next
    End Sub

    ''' <summary>A server type's name (as the combo box shows it: "MSSQL2005"..., "HANADB"; also "MSSQL", "HANA", "dst_...") as SAP's type.</summary>
    Public Function Str2ServerType(ByVal pName As String) As SAPbobsCOM.BoDataServerTypes
        Dim s As String = If(pName, "").Trim().ToUpperInvariant()
        If s.StartsWith("DST_") Then s = s.Substring(4)
        For Each kv In ServerTypeNames
            If kv.Key = s Then Return CType(CInt(kv.Value), SAPbobsCOM.BoDataServerTypes)
        Next
        Select Case s
            Case "MSSQL", "SQLSERVER" : Return CType(1, SAPbobsCOM.BoDataServerTypes)
            Case "HANA", "HANA_DB" : Return SAPbobsCOM.BoDataServerTypes.dst_HANADB
        End Select
        Throw New ArgumentException("Type de serveur inconnu : '" & pName & "'")
    End Function

    Private Function IsSqlServer(ByVal t As SAPbobsCOM.BoDataServerTypes) As Boolean
        Dim i As Integer = CInt(t)
        Return i = 1 OrElse i = 4 OrElse i = 6 OrElse i = 7 OrElse i = 8 OrElse i = 10 OrElse i = 11 OrElse i = 15
    End Function
#End Region

#Region "Connections to SBOcomp's database"
    ''' <summary>An open ADO connection to SBOcomp's database (same server, database and login as the company).</summary>
    Public Function GetADOcnx() As ADODB.Connection
        Dim c As SAPbobsCOM.Company = Comp()
        Dim cn As New ADODB.Connection
        Dim cs As String
        If c.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
            cs = "Driver={HDBODBC};ServerNode=" & c.Server & ";Server=" & c.Server & ";CS=" & c.CompanyDB & ";Database=" & c.CompanyDB & ";UID=" & c.DbUserName & ";PWD=" & DbPassword(c) & ";"
        ElseIf c.UseTrusted Then
            cs = "Provider=SQLOLEDB;Data Source=" & c.Server & ";Initial Catalog=" & c.CompanyDB & ";Integrated Security=SSPI;"
        Else
            cs = "Provider=SQLOLEDB;Data Source=" & c.Server & ";Initial Catalog=" & c.CompanyDB & ";User ID=" & c.DbUserName & ";Password=" & DbPassword(c) & ";"
        End If
        cn.Open(cs)
        Return cn
    End Function

    ''' <summary>An open SQL Server (SqlClient) connection to SBOcomp's database; SQL Server companies only.</summary>
    Public Function GetSQLDataConnexion() As SqlClient.SqlConnection
        Dim c As SAPbobsCOM.Company = Comp()
        If Not IsSqlServer(c.DbServerType) Then Throw New NotSupportedException("GetSQLDataConnexion : la société " & c.CompanyDB & " n'est pas sur SQL Server (" & c.DbServerType.ToString() & ").")
        Dim b As New SqlClient.SqlConnectionStringBuilder
        b.DataSource = c.Server
        b.InitialCatalog = c.CompanyDB
        If c.UseTrusted Then
            b.IntegratedSecurity = True
        Else
            b.UserID = c.DbUserName
            b.Password = DbPassword(c)
        End If
        Dim cn As New SqlClient.SqlConnection(b.ConnectionString)
        cn.Open()
        Return cn
    End Function

    ' The company's database password (write-only in SAP's interface: read when the stand-in lets it be read).
    Private Function DbPassword(ByVal c As SAPbobsCOM.Company) As String
        Try
            Dim o As Object = c
            Return CStr(o.DbPassword)
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

#Region "SAP client forms"
    ''' <summary>Loads a Screen Painter form file (.srf) for LoadBatchActions, without comments and blank text.</summary>
    Public Function LoadAndCleanSRF(ByVal pFile As String) As Xml.XmlDocument
        Dim path As String = pFile
        If Not File.Exists(path) Then path = pFile.Replace("\"c, IO.Path.DirectorySeparatorChar)
        If Not File.Exists(path) Then Throw New FileNotFoundException("Fichier de formulaire introuvable : " & pFile, pFile)
        Dim x As New Xml.XmlDocument With {.PreserveWhitespace = False}
        Using r = Xml.XmlReader.Create(path, New Xml.XmlReaderSettings With {.IgnoreComments = True, .IgnoreWhitespace = True})
            x.Load(r)
        End Using
        Return x
    End Function

    ''' <summary>Puts a SAP client form back where and how big it was (settings of FormSaveSettings).</summary>
    Public Sub FormLoadSettings(ByVal pAppName As String, ByVal pFormUID As String, ByVal pPosition As Boolean, ByVal pSize As Boolean, ByVal pSuffix As String)
        Dim f As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim key As String = FormKey(f, pSuffix)
        If pPosition Then
            Dim l As Integer = CInt(Val(IXVINOR_ClassLib.Objets.GlobalGetSetting(pAppName, "FormsSettings", key & ".L", "-1", Nothing)))
            Dim t As Integer = CInt(Val(IXVINOR_ClassLib.Objets.GlobalGetSetting(pAppName, "FormsSettings", key & ".T", "-1", Nothing)))
            If l >= 0 Then f.Left = l
            If t >= 0 Then f.Top = t
        End If
        If pSize Then
            Dim w As Integer = CInt(Val(IXVINOR_ClassLib.Objets.GlobalGetSetting(pAppName, "FormsSettings", key & ".W", "-1", Nothing)))
            Dim h As Integer = CInt(Val(IXVINOR_ClassLib.Objets.GlobalGetSetting(pAppName, "FormsSettings", key & ".H", "-1", Nothing)))
            If w > 0 Then f.Width = w
            If h > 0 Then f.Height = h
        End If
    End Sub

    ''' <summary>Keeps a SAP client form's position and/or size in the settings.</summary>
    Public Sub FormSaveSettings(ByVal pAppName As String, ByVal pFormUID As String, ByVal pPosition As Boolean, ByVal pSize As Boolean, ByVal pSuffix As String)
        Dim f As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim key As String = FormKey(f, pSuffix)
        If pPosition Then
            IXVINOR_ClassLib.Objets.GlobalSaveSetting(pAppName, "FormsSettings", key & ".L", f.Left.ToString(), Nothing)
            IXVINOR_ClassLib.Objets.GlobalSaveSetting(pAppName, "FormsSettings", key & ".T", f.Top.ToString(), Nothing)
        End If
        If pSize Then
            IXVINOR_ClassLib.Objets.GlobalSaveSetting(pAppName, "FormsSettings", key & ".W", f.Width.ToString(), Nothing)
            IXVINOR_ClassLib.Objets.GlobalSaveSetting(pAppName, "FormsSettings", key & ".H", f.Height.ToString(), Nothing)
        End If
    End Sub

    Private Function FormKey(ByVal f As SAPbouiCOM.Form, ByVal pSuffix As String) As String
        Return CStr(f.TypeEx) & If(pSuffix, "")
    End Function
#End Region

End Module

End Namespace
