' Stand-in for IXVINOR_GeneralServiceSettings, the maker's store of named connections (clsGeneralSetting):
' a list of named database connections and the log settings, kept as one XML text that the callers save and
' read back themselves (B1-EDI keeps it in the setting Cnx\XML).
' - FromXML("") gives empty settings; ToXML gives the text to store. Passwords are kept as typed in that text,
'   as the other connection settings of the program are.
' - DBItem(name or index) gives a DataBaseSettings: GetDICompany connects a company through the SAPbobsCOM
'   stand-in, GetADOcnx opens an ADODB connection through IXVINOR_ClassLib.ADOTools.CreateADOCnx.
' - ShowParamsWindows opens a small window to add, change, test and remove the named connections.
' - getLogger(file) gives a Logger writing dated lines into <log folder>\<file>; a line more detailed than
'   the settings' level is left out.
' The XML:
'   <GeneralSettings>
'     <Logger Directory="..." Detail="EDIDebug" />
'     <DataBases>
'       <DataBase Name="..." Server="..." ServerType="dst_HANADB" Database="..." DbUser="..." DbPassword="..."
'                 WinAuth="false" SapUser="..." SapPassword="..." />
'     </DataBases>
'   </GeneralSettings>
Imports System.IO
Imports System.Xml.Linq

Public Class clsGeneralSetting

    Private ReadOnly mDataBases As New List(Of DataBaseSettings)

    ''' <summary>Folder of the log files ("" = the Logs folder beside the program).</summary>
    Friend Property LogDirectory As String = ""
    ''' <summary>The most detailed level written.</summary>
    Friend Property LogDetail As Logger.En_LogDetail = Logger.En_LogDetail.EDIDebug

    Public Sub New()
    End Sub

#Region "XML"
    ''' <summary>Reads settings written by ToXML; an empty text gives empty settings.</summary>
    Public Shared Function FromXML(ByVal pXml As String) As clsGeneralSetting
        Dim lGS As New clsGeneralSetting
        If String.IsNullOrWhiteSpace(pXml) Then Return lGS
        Dim lRoot As XElement = XElement.Parse(pXml)
        Dim lLog As XElement = lRoot.Element("Logger")
        If lLog IsNot Nothing Then
            lGS.LogDirectory = Attr(lLog, "Directory")
            Dim lDetail As Logger.En_LogDetail
            If [Enum].TryParse(Attr(lLog, "Detail"), True, lDetail) Then lGS.LogDetail = lDetail
        End If
        Dim lDbs As XElement = lRoot.Element("DataBases")
        If lDbs IsNot Nothing Then
            For Each e As XElement In lDbs.Elements("DataBase")
                Dim lDb As New DataBaseSettings With {
                    .name = Attr(e, "Name"),
                    .P_SERVEUR = Attr(e, "Server"),
                    .P_SERVEUR_TYPE = Attr(e, "ServerType"),
                    .P_SERVEUR_DB = Attr(e, "Database"),
                    .P_SERVEUR_LOGIN = Attr(e, "DbUser"),
                    .P_SERVEUR_PASSWORD = Attr(e, "DbPassword"),
                    .P_SERVEUR_WINAUTH = (Attr(e, "WinAuth").ToLower() = "true"),
                    .P_SAP_USER = Attr(e, "SapUser"),
                    .P_SAP_PASSWORD = Attr(e, "SapPassword")}
                lGS.mDataBases.Add(lDb)
            Next
        End If
        Return lGS
    End Function

    Private Shared Function Attr(ByVal e As XElement, ByVal pName As String) As String
        Dim a As XAttribute = e.Attribute(pName)
        Return If(a Is Nothing, "", a.Value)
    End Function

    ''' <summary>The settings as the text FromXML reads.</summary>
    Public Function ToXML() As String
        Dim lDbs As New XElement("DataBases")
        For Each lDb As DataBaseSettings In mDataBases
            lDbs.Add(New XElement("DataBase",
                                  New XAttribute("Name", If(lDb.name, "")),
                                  New XAttribute("Server", If(lDb.P_SERVEUR, "")),
                                  New XAttribute("ServerType", If(lDb.P_SERVEUR_TYPE, "")),
                                  New XAttribute("Database", If(lDb.P_SERVEUR_DB, "")),
                                  New XAttribute("DbUser", If(lDb.P_SERVEUR_LOGIN, "")),
                                  New XAttribute("DbPassword", If(lDb.P_SERVEUR_PASSWORD, "")),
                                  New XAttribute("WinAuth", If(lDb.P_SERVEUR_WINAUTH, "true", "false")),
                                  New XAttribute("SapUser", If(lDb.P_SAP_USER, "")),
                                  New XAttribute("SapPassword", If(lDb.P_SAP_PASSWORD, ""))))
        Next
        Return New XElement("GeneralSettings",
                            New XElement("Logger", New XAttribute("Directory", If(LogDirectory, "")), New XAttribute("Detail", LogDetail.ToString())),
                            lDbs).ToString(SaveOptions.DisableFormatting)
    End Function
#End Region

#Region "Connections"
    ''' <summary>Number of named connections.</summary>
    Public ReadOnly Property DBCount As Integer
        Get
            Return mDataBases.Count
        End Get
    End Property

    ''' <summary>The connection of that exact name; an unknown name is an error.</summary>
    Public Function DBItem(ByVal pName As String) As DataBaseSettings
        For Each lDb As DataBaseSettings In mDataBases
            If lDb.name = pName Then Return lDb
        Next
        Throw New Exception("La connexion '" & pName & "' n'existe pas dans les paramètres généraux.")
    End Function

    ''' <summary>The connection at pIndex (from 0).</summary>
    Public Function DBItem(ByVal pIndex As Integer) As DataBaseSettings
        Return mDataBases(pIndex)
    End Function

    Friend ReadOnly Property DataBases As List(Of DataBaseSettings)
        Get
            Return mDataBases
        End Get
    End Property

    ''' <summary>One named connection: where the database is and who logs in.</summary>
    Public Class DataBaseSettings
        Public Property name As String = ""
        ''' <summary>The database (the company database for SAP).</summary>
        Public Property P_SERVEUR_DB As String = ""
        Friend Property P_SERVEUR As String = ""
        ''' <summary>Name of a SAPbobsCOM.BoDataServerTypes value.</summary>
        Friend Property P_SERVEUR_TYPE As String = ""
        Friend Property P_SERVEUR_LOGIN As String = ""
        Friend Property P_SERVEUR_PASSWORD As String = ""
        Friend Property P_SERVEUR_WINAUTH As Boolean
        Friend Property P_SAP_USER As String = ""
        Friend Property P_SAP_PASSWORD As String = ""

        Private mADOcnx As ADODB.Connection

        Friend Function ServerType() As SAPbobsCOM.BoDataServerTypes
            Dim lType As SAPbobsCOM.BoDataServerTypes
            If P_SERVEUR_TYPE <> "" AndAlso [Enum].TryParse(P_SERVEUR_TYPE, True, lType) Then Return lType
            Dim lNum As Integer
            If Integer.TryParse(P_SERVEUR_TYPE, lNum) Then Return CType(lNum, SAPbobsCOM.BoDataServerTypes)
            Throw New Exception("Le type de serveur '" & P_SERVEUR_TYPE & "' de la connexion '" & name & "' n'est pas reconnu.")
        End Function

        ''' <summary>A company connected through the DI API with this connection's logins.</summary>
        Public Function GetDICompany() As SAPbobsCOM.Company
            Dim lComp As New SAPbobsCOM.Company
            lComp.Server = P_SERVEUR
            lComp.DbServerType = ServerType()
            lComp.CompanyDB = P_SERVEUR_DB
            lComp.DbUserName = P_SERVEUR_LOGIN
            lComp.DbPassword = P_SERVEUR_PASSWORD
            lComp.UseTrusted = P_SERVEUR_WINAUTH
            lComp.UserName = P_SAP_USER
            lComp.Password = P_SAP_PASSWORD
            If lComp.Connect() <> 0 Then
                Throw New Exception("Connexion à la société " & P_SERVEUR_DB & " (" & name & ") impossible : " & lComp.GetLastErrorDescription())
            End If
            Return lComp
        End Function

        ''' <summary>An open ADO connection to the database.</summary>
        ''' <param name="pShared">True: the connection this setting keeps (opened on first use, reopened when
        ''' closed); False: a new connection of the caller's own.</param>
        Public Function GetADOcnx(Optional ByVal pShared As Boolean = True) As ADODB.Connection
            If pShared AndAlso mADOcnx IsNot Nothing AndAlso mADOcnx.State = ADODB.ObjectStateEnum.adStateOpen Then Return mADOcnx
            Dim lCnx As ADODB.Connection = IXVINOR_ClassLib.ADOTools.CreateADOCnx(P_SERVEUR, ServerType(), P_SERVEUR_LOGIN, P_SERVEUR_PASSWORD, P_SERVEUR_WINAUTH, P_SERVEUR_DB)
            If pShared Then mADOcnx = lCnx
            Return lCnx
        End Function
    End Class
#End Region

#Region "Window"
    ''' <summary>Opens the settings window; answers the settings as left by the user (OK), or these
    ''' unchanged (Cancel).</summary>
    ''' <param name="pShowLogSettings">True: the log folder and level can be changed too.</param>
    ''' <param name="pReadOnly">True: the settings are only shown.</param>
    ''' <param name="pShowDataBases">True: the named connections are shown.</param>
    Public Function ShowParamsWindows(Optional ByVal pShowLogSettings As Boolean = True, Optional ByVal pReadOnly As Boolean = False, Optional ByVal pShowDataBases As Boolean = True) As clsGeneralSetting
        Dim lCopy As clsGeneralSetting = FromXML(ToXML())
        Using f As New frmGeneralSetting(lCopy, pShowLogSettings, pReadOnly, pShowDataBases)
            If f.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso Not pReadOnly Then Return lCopy
        End Using
        Return Me
    End Function
#End Region

#Region "Logger"
    ''' <summary>A logger writing into pFileName in the log folder.</summary>
    ''' <param name="pDirectory">Folder of the file (Nothing: the settings' log folder).</param>
    Public Function getLogger(ByVal pFileName As String, Optional ByVal pDirectory As String = Nothing) As Logger
        Dim lDir As String = pDirectory
        If String.IsNullOrEmpty(lDir) Then lDir = LogDirectory
        If String.IsNullOrEmpty(lDir) Then lDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")
        Return New Logger(Path.Combine(lDir, pFileName), LogDetail)
    End Function

    ''' <summary>Writes dated lines into one log file.</summary>
    Public Class Logger

        ''' <summary>Levels, from the least to the most detailed.</summary>
        Public Enum En_LogDetail
            [Error] = 1
            IsError = 1
            Info = 2
            EDIDebug = 3
        End Enum

        Private Shared ReadOnly WriteLock As New Object
        Private ReadOnly mFile As String
        Private ReadOnly mDetail As En_LogDetail

        Friend Sub New(ByVal pFile As String, ByVal pDetail As En_LogDetail)
            mFile = pFile
            mDetail = pDetail
        End Sub

        ''' <summary>Adds a line, unless pLevel is more detailed than the settings' level. A log that
        ''' can't be written never stops the caller (the failure is traced).</summary>
        Public Sub AddLog(ByVal pMessage As String, Optional ByVal pLevel As En_LogDetail = En_LogDetail.Info)
            If pLevel > mDetail Then Exit Sub
            Dim lLevel As String = If(pLevel = En_LogDetail.Error, "ERREUR", pLevel.ToString().ToUpper())
            Try
                SyncLock WriteLock
                    Directory.CreateDirectory(Path.GetDirectoryName(mFile))
                    File.AppendAllText(mFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & lLevel & vbTab & If(pMessage, "") & Environment.NewLine, System.Text.Encoding.UTF8)
                End SyncLock
            Catch ex As Exception
                Trace.TraceError("Log " & mFile & " : " & ex.Message & " / " & pMessage)
            End Try
        End Sub
    End Class
#End Region

End Class
