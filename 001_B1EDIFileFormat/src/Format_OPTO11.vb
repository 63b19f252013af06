' Exports one CSV catalogue file per business partner code and writes the outcome back onto that
' partner's record. CheckInstall and CheckSQLInstall prepare the company first: they install
' user-defined metadata and two formatted searches, and create a view and two table functions from
' the embedded SQL scripts, choosing HANA or SQL Server variants. getselect builds the query over
' that view, and its CardCode values are the keys that GenereDoc and CommitExport receive as
' DocEntry. GenereDoc streams the rows of the file-contents function into the file. CommitExport,
' or RollbackExport through it, then stamps the partner with a log message and, on success, the
' export date.
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

''' <summary>
''' Every export member acts only when the document type's ObjType is "-1". For any other type,
''' getselect returns an empty string and CommitExport touches nothing.
''' </summary>
Public Class Format_OPTO11
    Inherits clsFileFormatType

    ''' <summary>
    ''' Constructeur par defaut
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' FormatID is also the subfolder name under the application path where CheckInstall looks
        ' for the metadata file.
        Me.FormatID = "OPTO11"
        Me.FormatName = "OPTO11 Catalogue"
        ' Export-only: the import overrides further down have empty bodies, and generated files
        ' are never merged into one.
        Me.isExportable = True
        Me.isImportable = False
        Me.isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            ' The HANA branches in CheckSQLInstall and CommitExport are what make this format
            ' usable on HANA as well as SQL Server.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Retourne si le format integre les taxes
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            ' The catalogue carries no tax data, so nothing tax-related is read back for this
            ' format.
            Return False
        End Get
    End Property

    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)

        ' The base install runs first, so the common objects exist before the format-specific
        ' metadata and searches are added.
        MyBase.CheckInstall(oCompany)

        ' Installs the format's user-defined metadata from the .o1umd file shipped in the OPTO11
        ' folder of the application path.
        SBOTools.CheckInstall(Objets.AppPath(True) & "OPTO11\Format_OPTO11.o1umd", True, False, False, False, Nothing, Nothing)
        ' $[OCRD.CardCode] is formatted-search syntax that takes the partner code from the open
        ' form. Sorting on "Sort" shows the lines in the same order GenereDoc writes them.
        Dim req As String = "SELECT * FROM ""OPT1_fnEDI_OPTO11_FileContents""($[OCRD.CardCode]) " & _
                            "ORDER BY ""Sort"""
        ' CheckFormatedSearch signals failure with a nonzero return. The SDK's last error
        ' description is then raised so that installation stops.
        If SBOTools.CheckFormatedSearch(My.Resources.FMS_Category, "OPTO11 - Aperçu Fichier pour client", req, Nothing, Nothing, "-1", Nothing, False) <> 0 Then
            Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
        End If

        ' Same partner list that getselect returns when no filter is given. Registering it as a
        ' search lets users see which partners would be exported.
        req = "SELECT DISTINCT ""CardCode"" FROM ""OPT1_vwEDI_OPTO11_CardCodeToExport"""
        If SBOTools.CheckFormatedSearch(My.Resources.FMS_Category, "OPTO11 - Liste des parteneraires actifs", req, Nothing, Nothing, "-1", Nothing, False) <> 0 Then
            Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
        End If

    End Sub

    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        ' Creates each database object only when it is missing, so repeated runs are harmless. An
        ' object that already exists is never replaced, even if its resource script has changed.
        MyBase.CheckSQLInstall(cn)

        ' The database name and server type come from the shared SBOTools company, not from cn, so
        ' both must refer to the same company database.
        Dim DBName As String = SBOTools.SBOcomp.CompanyDB
        Dim DbType As ADOTools.en_DataServerTypes = SBOTools.SBOcomp.DbServerType

        If Not ADOTools.ViewExists(cn, DBName, "OPT1_vwEDI_OPTO11_CardCodeToExport", DbType) Then
            ' The view has a single script for both database servers.
            cn.Execute(My.Resources.resFormatOPTO11.SQL_CreateViewCardCodeToExport)
        End If

        If Not ADOTools.FunctionExists(cn, DBName, "OPT1_fnEDI_OPTO11_Controls", DbType) Then
            ' IsB1HVersion selects the HANA script; otherwise the SQL Server script runs.
            If IsB1HVersion Then
                cn.Execute(My.Resources.resFormatOPTO11.SQL_CreateFunctionControls_HANA)
            Else
                cn.Execute(My.Resources.resFormatOPTO11.SQL_CreateFunctionControls_MSSQL)
            End If
        End If
        ' FileContents is the function that GenereDoc and the preview formatted search read, so
        ' export fails until it exists.
        If Not ADOTools.FunctionExists(cn, DBName, "OPT1_fnEDI_OPTO11_FileContents", DbType) Then
            If IsB1HVersion Then
                cn.Execute(My.Resources.resFormatOPTO11.SQL_CreateFunctionFileContents_HANA)
            Else
                cn.Execute(My.Resources.resFormatOPTO11.SQL_CreateFunctionFileContents_MSSQL)
            End If
        End If

    End Sub

    '    '###############################  EXPORT  ##########################################
    Public Overrides Function getselect(ByVal DocDef As clsDocTypeDefinition, ByVal Export_AllowExportErrDocs As Boolean, ByVal complement As String, Optional ByRef oComp As SAPbobsCOM.Company = Nothing, Optional ByVal pListType As en_TypeListDoc = en_TypeListDoc.A_exporter) As String
        ' Stays empty for any ObjType other than "-1", so the caller receives no query for those
        ' types.
        Dim res As String = ""
        Select Case DocDef.ObjType
            Case "-1"
                ' The filter is wrapped in parentheses after WHERE so a caller's OR conditions
                ' stay grouped. For example, "A OR B" becomes " WHERE (A OR B) ", while an empty
                ' complement leaves the query unfiltered.
                If complement <> "" Then
                    complement = " WHERE (" & complement & ") "
                End If
                AddLog(AppName & "->" & Me.FormatName & " : getselect : Documents : Création de la liste des partenaires pour l'export du catalogue OTPO11", 5)
                ' DISTINCT lists each partner once, so a partner produces at most one file per
                ' run.
                res = "SELECT DISTINCT ""CardCode"" FROM ""OPT1_vwEDI_OPTO11_CardCodeToExport"" " & complement
        End Select
        Return res
    End Function

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        ' Entry point for one partner: DocEntry holds the partner code. Failures are not thrown to
        ' the caller; they end up in LastErrorString with File cleared.
        AddLog(AppName & "->" & Me.FormatName & " : Start GenereDoc(oComp is " & IIf(oComp.Connected, "", "not") & " connected, DocType = " & DocType.TypeCourt & ", DocEntry = " & DocEntry & ")", 4)

        With Me
            ' Cleared first so that an error from an earlier partner does not make this call look
            ' failed.
            Me.LastErrorString = ""

            ' The recordset is a COM object and is released on both the success path and the error
            ' path.
            Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Dim fichier, requete As String
                Dim FlEDI As System.IO.StreamWriter
                fichier = ""
                requete = ""

                Select Case DocType.ObjType
                    Case "-1"
                        AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Fichier généré = Export du catalogue", 5)

                        AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Création du nom du fichier", 5)
                        ' The name is a 14-digit timestamp to the second, an underscore, the
                        ' partner code and ".csv". Two runs for the same partner within one second
                        ' get the same name, and the second run overwrites the first.
                        fichier = Now.ToString("yyyyMMddHHmmss") & "_" & DocEntry & ".csv"
                        AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Nom du fichier = " & fichier, 5)

                        AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Récupération du contenu du fichier", 5)
                        ' Single quotes in the code are doubled for the SQL literal, so A'B
                        ' becomes 'A''B'. ORDER BY "Sort" fixes the line order in the file.
                        requete = "SELECT * FROM ""OPT1_fnEDI_OPTO11_FileContents""('" & Replace(DocEntry, "'", "''") & "') ORDER BY ""Sort"""
                        AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Requête = " & requete, 6)
                        oRs.DoQuery(requete)
                End Select

                ' A file is created only when the function returned at least one row. Otherwise
                ' the Else branch raises an error and nothing is written.
                If Not oRs.EoF Then
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Création du fichier """ & Me.DirectoryName & "\" & fichier & """", 5)
                    ' Written in ISO-8859-15. The False argument truncates any existing file of
                    ' the same name instead of appending.
                    FlEDI = New System.IO.StreamWriter(Me.DirectoryName & "\" & fichier, False, System.Text.Encoding.GetEncoding("iso-8859-15"))

                    Dim ligne As String = ""
                    Dim Statut As String = ""
                    ' Each row carries a Status. Only "OK" rows are written; any other status
                    ' aborts the whole file, so a file on disk is either complete or absent.
                    While Not oRs.EoF
                        Statut = oRs.Fields.Item("Status").Value.ToString
                        If Statut = "OK" Then
                            ligne = oRs.Fields.Item("Data").Value.ToString
                            ' An empty Data value on an OK row counts as invalid. The partial file
                            ' is closed and deleted, and the message names that row's Sort value.
                            If ligne = "" Then
                                FlEDI.Close()
                                FlEDI = Nothing
                                System.IO.File.Delete(Me.DirectoryName & "\" & fichier)
                                Throw New ExceptionSysteme("La Ligne n°" & oRs.Fields.Item("Sort").Value.ToString & " a renvoyé une valeur non valide")
                            End If
                            FlEDI.WriteLine(ligne)
                        Else
                            ' The writer is closed before deleting, because File.Delete cannot
                            ' remove a file that is still open for writing.
                            FlEDI.Close()
                            FlEDI = Nothing
                            System.IO.File.Delete(Me.DirectoryName & "\" & fichier)
                            ' Status "ARF" gets a fixed message; any other non-OK status text
                            ' becomes the error message itself.
                            If Statut = "ARF" Then
                                Throw New ExceptionSysteme("Le document contient plusieurs documents sources.")
                            Else
                                Throw New ExceptionSysteme(Statut)
                            End If
                        End If

                        oRs.MoveNext()
                    End While

                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Enregistrement du fichier " & Me.DirectoryName & "\" & fichier, 5)
                    ' Closing flushes the buffered writer, so the file content is only complete
                    ' after this call.
                    FlEDI.Close()

                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Ajout du fichier dans la liste EDI à traiter pour les envois", 5)
                    ' Only the file name is stored in the first slot of File; the folder is
                    ' DirectoryName.
                    Me.FILE(0) = fichier

                Else
                    ' The failed query is logged at level 4 before the empty result is raised as
                    ' an error.
                    AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : Il n'y a pas d'enregistrement pour la requête : " & requete, 4)
                    Select Case DocType.ObjType
                        Case "-1"
                            ' Thrown inside the Try, so it is caught below and becomes
                            ' LastErrorString rather than reaching the caller.
                            Throw New ExceptionSysteme("Il n'y a pas de catalogue OPTO11 pour le partenaire")
                    End Select
                End If

                ' Reached only on success; exceptions thrown earlier skip this line and are
                ' released in the Catch instead.
                modFileFormatTools.ReleaseComObject(oRs)

            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(oRs)
                .LastErrorString = ex.Message
                AddLog(AppName & "->" & Me.FormatName & " : GenereDoc n°" & DocEntry & " : ERREUR => " & .LastErrorString, 1)

                ' Clearing File leaves nothing queued for sending after a failure.
                .File.Clear()
            End Try

        End With
    End Sub

    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        ' Records the export result on the partner's OCRD row. An empty errorString means success;
        ' any other value is stored as the failure text.
        AddLog(AppName & "->" & Me.FormatName & " : Start CommitExport(oComp is " & IIf(oComp.Connected, "", "not") & " connected, DocType = " & DocType.TypeCourt & ", DocEntry = " & DocEntry & ", errorString = " & errorString & ")", 4)
        With Me
            ' Unlike GenereDoc, this method rethrows its failures, so a failed update reaches the
            ' caller.
            Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Try
                Select Case DocType.ObjType
                    Case "-1"
                        AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Mise à jour du partenaire", 5)

                        ' On success the SQL is: SET LogEx = 'Export effectué', DaExp = NOW() on
                        ' HANA or GETDATE() on SQL Server. With an error, only LogEx is set, to
                        ' the error text passed through StrClean, and the last successful export
                        ' date is kept. The CardCode literal has its quotes doubled as in
                        ' GenereDoc.
                        Dim sql As String = "UPDATE OCRD SET ""U_OPT1_EDI_O11_LogEx"" = '" & IIf(errorString = "", "Export effectué", IXVINOR_ClassLib.Objets.StrClean(errorString, False)) & "'" & _
                                            IIf(errorString = "", ", ""U_OPT1_EDI_O11_DaExp"" = " & IIf(IsB1HVersion, "NOW()", "GETDATE()"), "") & _
                                            " WHERE ""CardCode"" = '" & Replace(DocEntry.ToString(), "'", "''") & "'"

                        AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Requête = " & sql, 6)
                        oRs.DoQuery(sql)

                        AddLog(AppName & "->" & Me.FormatName & " : CommitExport : Vidage de la liste des fichiers à traiter", 5)
                        ' Clears the file list once the partner row is updated.
                        .File.Clear()

                End Select

                modFileFormatTools.ReleaseComObject(oRs)

            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(oRs)
                AddLog(AppName & "->" & Me.FormatName & " : CommitExport : ERREUR => " & ex.Message, 1)
                ' The "CommitExport : " prefix shows the caller which step failed.
                Throw New ExceptionSysteme("CommitExport : " & ex.Message)
            End Try
        End With

    End Sub

    ''' <summary>
    ''' A partner in error is not a document: its message goes to its log field (CommitExport).
    ''' </summary>
    Public Overrides Sub RollbackExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        ' An empty errorString is replaced by "Export annulé". Because the text is then never
        ' empty, a rollback never counts as success and never updates the export date.
        CommitExport(oComp, DocType, DocEntry, IIf(errorString = "", "Export annulé", errorString))
    End Sub

    ''' <summary>
    ''' Has no body, so it returns 0.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
    End Function

    '    '###############################  IMPORT  ##########################################
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
    End Sub

    ''' <summary>
    ''' Import is disabled for this format. These overrides have empty bodies and return the default
    ''' value of their type: 0, 0.0 or Nothing.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
    End Function

    Public Overrides Function GetExtNum() As String
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
    End Function

    Public Overrides Function GetLinesCount() As Integer
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
    End Function

    ''' <summary>
    ''' No master-data generation or import, in line with isMasterDataEnabled being False in the
    ''' constructor.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

End Class

Namespace My.Resources
    ''' <summary>
    ''' Typed access to the resFormatOPTO11 resources, which hold the SQL scripts that
    ''' CheckSQLInstall executes.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class resFormatOPTO11
        Inherits Object

        ''' <summary>
        ''' Cached manager, shared by every property of the class and created on first use.
        ''' </summary>
        Private Shared resourceMan As System.Resources.ResourceManager

        ''' <summary>
        ''' Left as Nothing unless Culture is set, in which case ResourceManager uses the current UI
        ''' culture.
        ''' </summary>
        Private Shared resourceCulture As System.Globalization.CultureInfo

        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As System.Resources.ResourceManager
            Get
                ' Lazy creation: the manager is built once, on the first property read.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must match the embedded resource name in the assembly. If it
                    ' does not, GetString raises a missing-resource exception.
                    Dim temp As System.Resources.ResourceManager = New System.Resources.ResourceManager("B1_EDI_FileFormat.resFormatOPTO11", GetType(resFormatOPTO11).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As System.Globalization.CultureInfo
            Get
                ' Setting Culture changes which localized script every later property returns.
                Return resourceCulture
            End Get
            Set(ByVal value As System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property SQL_CreateFunctionControls_HANA() As String
            Get
                ' GetString returns Nothing when the key is absent, and cn.Execute would then
                ' receive no command text.
                Return ResourceManager.GetString("SQL_CreateFunctionControls_HANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SQL_CreateFunctionControls_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_CreateFunctionControls_MSSQL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SQL_CreateFunctionFileContents_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_CreateFunctionFileContents_HANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SQL_CreateFunctionFileContents_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_CreateFunctionFileContents_MSSQL", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' The only script here without a HANA/MSSQL pair; CheckSQLInstall runs it on both servers.
        ''' </summary>
        Friend Shared ReadOnly Property SQL_CreateViewCardCodeToExport() As String
            Get
                Return ResourceManager.GetString("SQL_CreateViewCardCodeToExport", resourceCulture)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Exposes two strings, TableEntete and TableLigne, from the resBaseEDI resource.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class resBaseEDI
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' Same lazy pattern as resFormatOPTO11, bound to the resBaseEDI resource name.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resBaseEDI", GetType(resBaseEDI).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' TableEntete and TableLigne are read as plain strings; their content lives in the
        ''' resource file.
        ''' </summary>
        Friend Shared ReadOnly Property TableEntete() As String
            Get
                Return ResourceManager.GetString("TableEntete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TableLigne() As String
            Get
                Return ResourceManager.GetString("TableLigne", resourceCulture)
            End Get
        End Property
    End Class


    ''' <summary>
    ''' HANA scripts and queries for the shared EDI base objects, one property per resource key.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class resBaseEDI_HANA
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' Bound to the resBaseEDI_HANA resource; it must stay separate from the SQL
                    ' Server set because the two sets have different keys.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resBaseEDI_HANA", GetType(resBaseEDI_HANA).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property CreateFunction_GetDocsEDI() As String
            Get
                Return ResourceManager.GetString("CreateFunction_GetDocsEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_GetItemCode() As String
            Get
                Return ResourceManager.GetString("CreateFunction_GetItemCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_GetItemCodeByBarsCode() As String
            Get
                Return ResourceManager.GetString("CreateFunction_GetItemCodeByBarsCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_CheckData() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_CheckData", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' CreateProcedure_PreCheckPrice exists only in the HANA set; resBaseEDI_MSSQL has no
        ''' matching key.
        ''' </summary>
        Friend Shared ReadOnly Property CreateProcedure_PreCheckPrice() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_PreCheckPrice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_TNBaseEDI() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_TNBaseEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_TNDocs() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_TNDocs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_TNFormat() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_TNFormat", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' HANA creates its header and line tables with two scripts, CreateTable_Entete and
        ''' CreateTable_Lignes. The SQL Server class has a single CreateTables script instead.
        ''' </summary>
        Friend Shared ReadOnly Property CreateTable_Entete() As String
            Get
                Return ResourceManager.GetString("CreateTable_Entete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTable_Lignes() As String
            Get
                Return ResourceManager.GetString("CreateTable_Lignes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTrigger_InsertDocEDI() As String
            Get
                Return ResourceManager.GetString("CreateTrigger_InsertDocEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTrigger_InsertDocLineEDI() As String
            Get
                Return ResourceManager.GetString("CreateTrigger_InsertDocLineEDI", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' MAJDB_ZUToSync and the three Req_ properties that follow have the same key names in both
        ''' server classes. Code that switches between the two classes can therefore use the same
        ''' member name for them.
        ''' </summary>
        Friend Shared ReadOnly Property MAJDB_ZUToSync() As String
            Get
                Return ResourceManager.GetString("MAJDB_ZUToSync", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_GetFieldSQLInfo() As String
            Get
                Return ResourceManager.GetString("Req_GetFieldSQLInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_LoadDoc_ZUList() As String
            Get
                Return ResourceManager.GetString("Req_LoadDoc_ZUList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_MAJDoc_ZUList() As String
            Get
                Return ResourceManager.GetString("Req_MAJDoc_ZUList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_RFToReq_ZUList() As String
            Get
                Return ResourceManager.GetString("Req_RFToReq_ZUList", resourceCulture)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' SQL Server counterpart of resBaseEDI_HANA. It has a single CreateTables and no
    ''' PreCheckPrice, so not every member has a HANA twin.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class resBaseEDI_MSSQL
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' Bound to the resBaseEDI_MSSQL resource name; it is cached separately from
                    ' the HANA manager.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("B1_EDI_FileFormat.resBaseEDI_MSSQL", GetType(resBaseEDI_MSSQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property CreateFunction_GetDocsEDI() As String
            Get
                Return ResourceManager.GetString("CreateFunction_GetDocsEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_GetItemCode() As String
            Get
                Return ResourceManager.GetString("CreateFunction_GetItemCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateFunction_GetItemCodeByBarsCode() As String
            Get
                Return ResourceManager.GetString("CreateFunction_GetItemCodeByBarsCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_CheckData() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_CheckData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_TNBaseEDI() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_TNBaseEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_TNDocs() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_TNDocs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedure_TNFormat() As String
            Get
                Return ResourceManager.GetString("CreateProcedure_TNFormat", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' One script builds all tables, unlike the split Entete/Lignes scripts of the HANA class.
        ''' </summary>
        Friend Shared ReadOnly Property CreateTables() As String
            Get
                Return ResourceManager.GetString("CreateTables", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTrigger_InsertDocEDI() As String
            Get
                Return ResourceManager.GetString("CreateTrigger_InsertDocEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTrigger_InsertDocLineEDI() As String
            Get
                Return ResourceManager.GetString("CreateTrigger_InsertDocLineEDI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAJDB_ZUToSync() As String
            Get
                Return ResourceManager.GetString("MAJDB_ZUToSync", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_GetFieldSQLInfo() As String
            Get
                Return ResourceManager.GetString("Req_GetFieldSQLInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_LoadDoc_ZUList() As String
            Get
                Return ResourceManager.GetString("Req_LoadDoc_ZUList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Req_MAJDoc_ZUList() As String
            Get
                Return ResourceManager.GetString("Req_MAJDoc_ZUList", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' Last key of the SQL Server set; a key added to the .resx file is only reachable once a
        ''' matching property exists here.
        ''' </summary>
        Friend Shared ReadOnly Property Req_RFToReq_ZUList() As String
            Get
                Return ResourceManager.GetString("Req_RFToReq_ZUList", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
