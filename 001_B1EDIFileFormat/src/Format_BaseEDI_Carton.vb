' Defines the Base EDI Carton file format for a SAP Business One add-on. The constructor registers
' its three form types and its export and import flags. CheckInstall prepares a company in a fixed
' order: base install, the ecotax mode and its dependencies, the user-field definition file,
' migration of obsolete parameter fields, and then the formatted searches on the carton forms. The
' private MAJDB helpers add or resize columns in the EDI header and line staging tables and in
' their "_INITIAL" history copies, and add user-field columns found by a database script.
' SQLCreateProcedureTNBaseEDI installs the transaction-notification procedure once, using the HANA
' or SQL Server script according to IsB1HVersion.
Imports System.Windows.Forms
Imports ADODB
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Private Variables"
    Private Shared isLoading As Boolean
    Private Shared isClosing As Boolean
#End Region

#Region "Never change these values"

    ''' <summary>
    ''' Shared by every instance of the format and set to 0 when the class is initialised.
    ''' </summary>
    Private Shared MG2S_EDI_B_Carton As Integer = 0

#End Region

    ''' <summary>
    ''' Fixed at False for this format, overriding whatever the base class answers.
    ''' </summary>
    Public Overrides ReadOnly Property ExportedDocAreDIDocuments() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Declares the format usable on the HANA variant, which is why the schema and procedure code
    ''' below picks HANA or SQL Server scripts and column types through IsB1HVersion.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Starts empty and is kept per instance, unlike the Shared flags above.
    ''' </summary>
    Dim OrderByFieldGridB As String = ""

    ''' <summary>
    ''' Header and line field tables are created empty with each format object, so two instances
    ''' never share entries.
    ''' </summary>
    Dim FieldEntete As New Hashtable
    Dim FieldLigne As New Hashtable

    ''' <summary>
    ''' Registers the single, detail and regroup carton forms under identical key and value, then
    ''' sets the identity and capability flags read through the base class.
    ''' </summary>
    Public Sub New()
        formType.Add("MG2S_EDI_B_Carton", "MG2S_EDI_B_Carton")
        formType.Add("MG2S_EDI_BC_Carton", "MG2S_EDI_BC_Carton")
        formType.Add("MG2S_EDI_BCRegroup_Carton", "MG2S_EDI_BCRegroup_Carton")

        ' FormatID is the internal key of the format, and FormatName is the label built from it.
        FormatID = "BASEEDICarton"

        FormatName = "Base EDI Carton"

        ' Import and export are both enabled, while concatenation and master data stay off.
        isExportable = True

        isImportable = True

        isConcatenable = False

        isMasterDataEnabled = False
    End Sub

    ''' <summary>
    ''' Fixed at False, so this format declares no import of taxes.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Throws ExceptionSysteme, carrying the company's last DI error text, as soon as one migration
    ''' or formatted search fails, so steps after the failing one are not run on that call.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        ' The company's own setting wins when it is UseMG2S; in any other case a per-company saved
        ' choice is used, and the user is prompted only when none is stored.
        Dim EcotaxeManagement As IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement = IXVINOR_SBOClass.clsEcotaxe.GetEcotaxeManagementInCompany(oCompany)
        If EcotaxeManagement <> IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement.UseMG2S Then
            Try
                ' The default of -1 marks "no stored choice", which is what triggers the prompt.
                Dim iTmp As Integer = GlobalGetSetting(B1_EDI_FileFormat.modFileFormatTools.AppName, "BaseEdi_EcotaxeManagement", oCompany.CompanyDB, -1)
                If iTmp = -1 Then
                    EcotaxeManagement = IXVINOR_SBOClass.clsEcotaxe.PromptEcotaxeManagement(oCompany.CompanyDB)
                Else
                    ' The stored integer is taken directly as the enum value.
                    EcotaxeManagement = iTmp
                End If
            Catch ex As Exception
            End Try
            ' Saved on every install where the company is not in UseMG2S mode, so later installs
            ' find the value and skip the prompt. If reading or prompting threw, the value
            ' obtained from the company is the one saved.
            GlobalSaveSetting(B1_EDI_FileFormat.modFileFormatTools.AppName, "BaseEdi_EcotaxeManagement", oCompany.CompanyDB, CInt(EcotaxeManagement))
        End If
        ' Only UseMG2S and KStools install anything; any other mode skips this block.
        Select Case EcotaxeManagement
            Case IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement.UseMG2S
                ' The shared company handle is assigned before clsEcotaxe.CheckInstall runs, so
                ' that call sees the company being installed.
                IXVINOR_SBOClass.SBOTools.SBOcomp = oCompany
                IXVINOR_SBOClass.clsEcotaxe.CheckInstall(True)
            Case IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement.KStools
                IXVINOR_SBOClass.SBOTools.ParamsStdO1.CheckInstallDEEE()
                IXVINOR_SBOClass.SBOTools.ParamsStdO1.CheckInstallSORECOP()
        End Select

        ' The definition file is looked up in the application's own directory, so it must ship
        ' next to the executable.
        IXVINOR_SBOClass.SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_BaseEDI_Carton.o1umd", True, False, False, False, Nothing, Nothing)

        'Suppression du champ lié à une option du module SBOControle
        'si utilisation des données de sbo controle, alors on force le contrôle des articles à non.
        If UDFExists("IXVINOR_EDI_PARAMBASE", "OptionControle") Then
            ' The UPDATE must run before RemoveUDF, because once the field is removed the
            ' U_OptionControle column can no longer be filtered on.
            SQLExec("UPDATE ""@IXVINOR_EDI_PARAMBASE"" SET ""U_StdCheckPrice"" = 'N' WHERE ""U_OptionControle"" = 'KSTOOLS' ")
            ' A nonzero return from RemoveUDF is a failure, reported with the company's last error
            ' description.
            If RemoveUDF("IXVINOR_EDI_PARAMBASE", "OptionControle") <> 0 Then
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
        End If

        'Suppression du champ lié à une option
        'si utilisation de l'adresse de facture alors met la facture dans le choix des adresses sinon on ne touche à rien
        If UDFExists("IXVINOR_EDI_PARAMBASE", "AdrDftBP") Then
            ' Same migrate-then-remove pattern: rows with AdrDftBP set to 'Y' get U_MetAdrS set to
            ' 'FP' before the field disappears.
            SQLExec("UPDATE ""@IXVINOR_EDI_PARAMBASE"" SET ""U_MetAdrS"" = 'FP' WHERE ""U_AdrDftBP""='Y' ")
            If RemoveUDF("IXVINOR_EDI_PARAMBASE", "AdrDftBP") <> 0 Then
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
        End If

        '===========================================================================
        'Ajout du 09/04/2019 pour tester l'alimentation ou non du port
        '===========================================================================

        Dim SQLFnd As String = "SELECT ""U_ReqPrix"" FROM ""@IXVINOR_EDI_PARAMBASE"""
        ' The recordset is released on both the success path and the error path.
        Dim rs As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim ReqPrix As String
        Try
            rs.DoQuery(SQLFnd)
            ' Only the presence of a parameter row is tested, and the U_ReqPrix value itself is
            ' never read. The search text is fixed and echoes the grid's expected-price cell. On
            ' HANA it ends with "SELECT $[$gLignes.Prix U attendu.0] FROM DUMMY", because HANA
            ' needs a FROM clause.
            If Not rs.EoF Then
                ReqPrix = "-- Cette recherche formatée est mise à jour par " & B1_EDI_FileFormat.modFileFormatTools.AppName & ". " & vbCrLf _
                        & "SELECT $[$gLignes.Prix U attendu.0]" & IIf(clsFileFormatType.IsB1HVersion, " FROM DUMMY", "")
            Else
                ReqPrix = ""
            End If
            modFileFormatTools.ReleaseComObject(rs)
        Catch ex As Exception
            ' A failing query, for example when the column does not exist yet, leaves ReqPrix
            ' empty and so skips the price and discount searches.
            ReqPrix = ""
            modFileFormatTools.ReleaseComObject(rs)
        End Try
        If ReqPrix <> "" Then
            ' The same search is attached to both the "Prix unitaire" and the "Prix U attendu"
            ' columns of grid gLignes on the detail form.
            If CheckFormatedSearch("MG2S_EDI", "Integration/Prix", ReqPrix, "MG2S_EDI_BC_Carton", "gLignes", "Prix unitaire", , True) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Prix' : " & vbCrLf & oCompany.GetLastErrorDescription)
            If CheckFormatedSearch("MG2S_EDI", "Integration/Prix", ReqPrix, "MG2S_EDI_BC_Carton", "gLignes", "Prix U attendu", , True) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Prix' : " & vbCrLf & oCompany.GetLastErrorDescription)
            ' Replacing the referenced column turns the body into "SELECT $[$gLignes.Remise
            ' attendue.0]", so the discount columns echo the expected discount instead.
            ReqPrix = ReqPrix.Replace("Prix U attendu", "Remise attendue")
            If CheckFormatedSearch("MG2S_EDI", "Integration/Remise", ReqPrix, "MG2S_EDI_BC_Carton", "gLignes", "Remise", , True) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Remise' : " & vbCrLf & oCompany.GetLastErrorDescription)
            If CheckFormatedSearch("MG2S_EDI", "Integration/Remise", ReqPrix, "MG2S_EDI_BC_Carton", "gLignes", "Remise attendue", , True) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Remise' : " & vbCrLf & oCompany.GetLastErrorDescription)
        End If

        ' The variable is reused for a fresh recordset because the previous one was already
        ' released.
        SQLFnd = "SELECT ""U_ReqPort"" FROM ""@IXVINOR_EDI_PARAMBASE"""
        rs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim ReqPort As String
        Try
            rs.DoQuery(SQLFnd)
            ReqPort = ""
            If Not rs.EoF Then
                ' Only the first parameter row is read, and an empty U_ReqPort produces no search.
                ' The stored SQL is wrapped as derived table "v" and its LineTotal summed, so it
                ' must expose a LineTotal column. For example, a stored "SELECT ... AS LineTotal
                ' FROM X" becomes SELECT SUM("v"."LineTotal") FROM (SELECT ... AS LineTotal FROM
                ' X) "v".
                If Not (rs.Fields.Item("U_ReqPort").Value.ToString = "") Then
                    ReqPort = "-- Cette recherche formatée est mise à jour suivant les paramétrages de la table MG2S_PARAMBASE." & vbCrLf _
                            & "SELECT SUM(""v"".""LineTotal"") FROM (" & rs.Fields.Item("U_ReqPort").Value.ToString & ") ""v"""
                End If
            End If
            modFileFormatTools.ReleaseComObject(rs)
        Catch ex As Exception
            ReqPort = ""
            modFileFormatTools.ReleaseComObject(rs)
        End Try
        If ReqPort <> "" Then
            ' The search is bound to item tPort with column id "-1".
            If CheckFormatedSearch("MG2S_EDI", "Integration/Port", ReqPort, "MG2S_EDI_BC_Carton", "tPort", "-1", , True) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Port' : " & vbCrLf & oCompany.GetLastErrorDescription)
        End If


        Dim Req As String

        '=======================================================================================
        'Paramétrage des requêtes pour les zu à ajouter sur les documents.
        '=======================================================================================

        Req = "SELECT COUNT(""Code"") + 1 FROM ""@IXVINOR_EDI_ZUDOC"""
        ' Suggests the next Code as row count plus one, so a table with 4 rows proposes 5.
        If CheckFormatedSearch("MG2S_EDI", "ParamsZUsBase/Code", Req, IXVINOR_SBOClass.SBOTools.GetUserTableFormID("IXVINOR_EDI_ZUDOC"), "3", "Code", , False) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsBase/Code' : " & vbCrLf & oCompany.GetLastErrorDescription)

        ' Lists user-field aliases of the sales order header (ORDR) from CUFD. The lines version
        ' below uses RDR1.
        Req = "SELECT ""AliasID"", ""Descr"" FROM ""CUFD"" WHERE ""TableID"" = 'ORDR'"
        If CheckFormatedSearch("MG2S_EDI", "ParamsZUsBase/Name", Req, IXVINOR_SBOClass.SBOTools.GetUserTableFormID("IXVINOR_EDI_ZUDOC"), "3", "Name", , False) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsBase/Name' : " & vbCrLf & oCompany.GetLastErrorDescription)

        Req = "SELECT COUNT(""Code"") + 1 FROM ""@IXVINOR_EDI_ZULDOC"""
        If CheckFormatedSearch("MG2S_EDI", "ParamsZUsLBase/Code", Req, IXVINOR_SBOClass.SBOTools.GetUserTableFormID("IXVINOR_EDI_ZULDOC"), "3", "Code", , False) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsLBase/Code' : " & vbCrLf & oCompany.GetLastErrorDescription)

        Req = "SELECT ""AliasID"", ""Descr"" FROM ""CUFD"" WHERE ""TableID"" = 'RDR1'"
        If CheckFormatedSearch("MG2S_EDI", "ParamsZUsLBase/Name", Req, IXVINOR_SBOClass.SBOTools.GetUserTableFormID("IXVINOR_EDI_ZULDOC"), "3", "Name", , False) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsLBase/Name' : " & vbCrLf & oCompany.GetLastErrorDescription)

        ' Offers only active employees for the owner parameter.
        Req = "SELECT ""empID"", ""lastName"", ""firstName"" FROM ""OHEM"" WHERE ""Active"" = 'Y'"
        If CheckFormatedSearch("MG2S_EDI", "ParamsBase/ProrioCmd", Req, IXVINOR_SBOClass.SBOTools.GetUserTableFormID("IXVINOR_EDI_PARAMBASE"), "3", "U_ProprioCmd", , False) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsBase/ProrioCmd' : " & vbCrLf & oCompany.GetLastErrorDescription)

        ' Lists additional expense codes from OEXD for the freight parameter.
        Req = "SELECT ""ExpnsCode"", ""ExpnsName"" FROM ""OEXD"""
        If CheckFormatedSearch("MG2S_EDI", "ParamBase/FretSAPPort", Req, IXVINOR_SBOClass.SBOTools.GetUserTableFormID("IXVINOR_EDI_PARAMBASE"), "3", "U_FretPortSAP", , False) <> 0 Then Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamBase/FretSAPPort' : " & vbCrLf & oCompany.GetLastErrorDescription)
    End Sub

#Region "Mise à jour des bases"

    ''' <summary>
    ''' Adds the column only when it is missing, and does the same on the "_INITIAL" copy when
    ''' pWithInitial is set. It returns True if either table gained the column. The type of an
    ''' existing column is never checked, so repeated calls are harmless.
    ''' </summary>
    Private Function MAJDB_AddColumn(ByRef pADOcn As ADODB.Connection, _
                                     ByVal pDBName As String, _
                                     ByVal pTableName As String, _
                                     ByVal pColumnName As String, _
                                     ByVal pType As String, _
                                     Optional ByVal pWithInitial As Boolean = False) As Boolean
        Dim _return As Boolean = False
        If Not ADOTools.ColumnExists(pADOcn, pDBName, pTableName, pColumnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) Then
            ADOTools.AddColumn(pADOcn, pDBName, pTableName, pColumnName, pType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            _return = True
        End If
        If pWithInitial Then
            If Not ADOTools.ColumnExists(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) Then
                ADOTools.AddColumn(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, pType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
                _return = True
            End If
        End If
        Return _return
    End Function

    ''' <summary>
    ''' Modification de la taille d'un champ.
    ''' </summary>
    ''' <param name="pADOcn">Connexion ADO</param>
    ''' <param name="pDBName">Base de donnée à traiter</param>
    ''' <param name="pTableName"></param>
    ''' <param name="pColumnName"></param>
    ''' <param name="pNewSize">Nouvelle taille du champ</param>
    ''' <param name="pWithInitial">Soit modifié aussi dans la table d'historique, soit non</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAJDB_ResizeTextColumn(ByRef pADOcn As ADODB.Connection, _
                                            ByVal pDBName As String, _
                                            ByVal pTableName As String, _
                                            ByVal pColumnName As String, _
                                            ByVal pNewSize As Integer, _
                                            Optional ByVal pWithInitial As Boolean = False)
        ' Compares with <> and so both widens and narrows. A column at 100 called with 50 becomes
        ' NVARCHAR(50), and the target is always NVARCHAR whatever the original type was.
        Dim _return As Boolean = False
        If ADOTools.ColumnSize(pADOcn, pDBName, pTableName, pColumnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) <> pNewSize Then
            ADOTools.ModifyColumn(pADOcn, pDBName, pTableName, pColumnName, "NVARCHAR(" & pNewSize.ToString & ")", IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            _return = True
        End If
        If pWithInitial Then
            If ADOTools.ColumnSize(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) <> pNewSize Then
                ADOTools.ModifyColumn(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, "NVARCHAR(" & pNewSize.ToString & ")", IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
                _return = True
            End If
        End If
        Return _return
    End Function

    ''' <summary>
    ''' Mise à jour des tables pour un document EnTete
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDBName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAJDB_ForEntete(ByRef pADOcn As ADODB.Connection, _
                                       ByVal pDBName As String) As Boolean

        Dim _columnName As String = ""
        Dim _columnType As String = ""
        Dim _WithInitial As Boolean = False
        Dim _Updated As Boolean = False

        ' The physical table name comes from the resource file, not from code.
        Dim _TableName As String = My.Resources.resBaseEDI.TableEntete

        'Vérifie si table "Historique" a été créée ou alimentée par l'application utilisateur.
        _WithInitial = ADOTools.TableExists(pADOcn, pDBName, _TableName & "_INITIAL", IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)

        _columnName = "PickRmrk"
        _columnType = "NVARCHAR(254)"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "EANDocCardCode"
        _columnType = "NVARCHAR(20)"
        ' Grown only when smaller than the target, never shrunk. Unlike the helpers, this also
        ' alters the "_INITIAL" table without checking _WithInitial.
        If ADOTools.ColumnSize(pADOcn, pDBName, _TableName, _columnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) < 20 Then
            ADOTools.ModifyColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            ADOTools.ModifyColumn(pADOcn, pDBName, _TableName & "_INITIAL", _columnName, _columnType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            _Updated = True
        End If

        _columnName = "DocCardClientName"
        _columnType = "NVARCHAR(100)"
        If ADOTools.ColumnSize(pADOcn, pDBName, _TableName, _columnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) < 100 Then
            ADOTools.ModifyColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            ADOTools.ModifyColumn(pADOcn, pDBName, _TableName & "_INITIAL", _columnName, _columnType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            _Updated = True
        End If

        _columnName = "DocClientNum"
        _columnType = "NVARCHAR(100)"
        If ADOTools.ColumnSize(pADOcn, pDBName, _TableName, _columnName, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) < 100 Then
            ADOTools.ModifyColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            ADOTools.ModifyColumn(pADOcn, pDBName, _TableName & "_INITIAL", _columnName, _columnType, IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)
            _Updated = True
        End If

        ' NVARCHAR(99) is carried over to the next three columns too, so reordering these blocks
        ' would change their types.
        _columnName = "EANCodeAddressB"
        _columnType = "NVARCHAR(99)"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "CodeAddressB"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "EANCodeAddressS"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "CodeAddressS"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "CntctName"
        _columnType = "NVARCHAR(70)"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "SubtractTaxes"
        ' Boolean on HANA and BIT on SQL Server, with NOT NULL DEFAULT 0 so existing rows get
        ' false.
        _columnType = IIf(IsB1HVersion, "BOOLEAN", "BIT") & " NOT NULL DEFAULT 0"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "DiscPrcnt"
        ' NOT NULL with default 0 fills existing rows, so later reads need no null handling.
        _columnType = "FLOAT NOT NULL DEFAULT 0"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "OwnerCode"
        _columnType = "INTEGER"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "SlpCode"
        _columnType = "INTEGER"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "DocCardClientCode"
        ' Forced to exactly 50, so a wider existing column would be narrowed.
        _Updated = _Updated Or MAJDB_ResizeTextColumn(pADOcn, pDBName, _TableName, _columnName, 50, _WithInitial)

        _columnName = "Series"
        _columnType = "INTEGER"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "ShippingCosts"
        _columnType = "FLOAT NOT NULL DEFAULT 0"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        ' True when at least one column was added or altered.
        Return _Updated
    End Function

    ''' <summary>
    ''' Mise à jour des tables pour un document Ligne
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDBName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAJDB_ForLigne(ByRef pADOcn As ADODB.Connection, _
                                       ByVal pDBName As String) As Boolean

        Dim _columnName As String = ""
        Dim _columnType As String = ""
        Dim _WithInitial As Boolean = False
        Dim _Updated As Boolean = False

        Dim _TableName As String = My.Resources.resBaseEDI.TableLigne

        'Vérifie si table "Historique" a été créée ou alimentée par l'application utilisateur.
        _WithInitial = ADOTools.TableExists(pADOcn, pDBName, _TableName & "_INITIAL", IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType)

        ' Nullable on lines, unlike the NOT NULL header DiscPrcnt.
        _columnName = "DiscPrcnt"
        _columnType = "FLOAT"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "Expected_UnitPrice"
        ' Existing rows receive -1. Expected_DiscPrcnt reuses this type string and so gets the
        ' same default.
        _columnType = "FLOAT NOT NULL DEFAULT -1"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "Expected_DiscPrcnt"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "WhsCode"
        _columnType = "NVARCHAR(20) NULL"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "LineNumSAP"
        _columnType = "INTEGER"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "ShipDate"
        _columnType = "DATETIME"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "OcrCode"
        _columnType = "NVARCHAR(8)"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)
        ' Appending "2" adds OcrCode2 with the same NVARCHAR(8) type.
        _columnName &= "2"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "Text"
        ' NCLOB on HANA and NTEXT on SQL Server hold long free text.
        _columnType = IIf(IsB1HVersion, "NCLOB", "NTEXT")
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "UoMEntry"
        _columnType = "INTEGER"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "UoMCode"
        _columnType = "NVARCHAR(20)"
        _Updated = _Updated Or MAJDB_AddColumn(pADOcn, pDBName, _TableName, _columnName, _columnType, _WithInitial)

        _columnName = "ItemCode"
        ' Each of the three code columns is set to an exact size of 50, 254 or 50.
        _Updated = _Updated Or MAJDB_ResizeTextColumn(pADOcn, pDBName, _TableName, _columnName, 50, _WithInitial)

        _columnName = "ItemEAN"
        _Updated = _Updated Or MAJDB_ResizeTextColumn(pADOcn, pDBName, _TableName, _columnName, 254, _WithInitial)

        _columnName = "ItemClientCode"
        _Updated = _Updated Or MAJDB_ResizeTextColumn(pADOcn, pDBName, _TableName, _columnName, 50, _WithInitial)

        Return _Updated
    End Function

    ''' <summary>
    ''' Selects the HANA or SQL Server script, fills its four placeholders with the source and
    ''' destination database and table names, and returns the rows as a DataTable.
    ''' </summary>
    Private Function MAJDB_ZUToSync(ByRef pADOCn As ADODB.Connection, ByVal pDBNameSrc As String, ByVal pDBNameDst As String, ByVal pTableNameSrc As String, ByVal pTableNameDst As String) As DataTable
        Dim sQuery As String = ""
        If IsB1HVersion Then
            '************* SCRIPT HANA ICI
            sQuery = My.Resources.resBaseEDI_HANA.MAJDB_ZUToSync
        Else
            '************* SCRIPT SQL ICI
            sQuery = My.Resources.resBaseEDI_MSSQL.MAJDB_ZUToSync
        End If
        sQuery = sQuery.Replace("[$DBSBO]", pDBNameSrc).Replace("[$DBEDI]", pDBNameDst).Replace("[$TABLESBO]", pTableNameSrc).Replace("[$TABLEEDI]", pTableNameDst)
        Return ADOTools.QueryToDataTable(pADOCn, sQuery, "")
    End Function

    ''' <summary>
    ''' Each row gives the column name, type, length, precision and scale. NVARCHAR with length 30
    ''' becomes "NVARCHAR(30)", DECIMAL with 19 and 6 becomes "DECIMAL(19, 6)", and other types pass
    ''' unchanged. Columns go only to the destination table, not its history copy. The result is
    ''' True whenever the script returned any row.
    ''' </summary>
    Private Function MAJDB_SynchroZU(ByRef pADOCn As ADODB.Connection, ByVal pDBNameSrc As String, ByVal pDBNameDst As String, ByVal pTableNameSrc As String, ByVal pTableNameDst As String) As Boolean
        Dim _Updated As Boolean = False
        Dim dt As DataTable = MAJDB_ZUToSync(pADOCn, pDBNameSrc, pDBNameDst, pTableNameSrc, pTableNameDst)
        For Each dr As DataRow In dt.Rows
            Dim sType As String = CType(dr(1), String)
            Select Case sType.ToUpper
                Case "NVARCHAR", "CHAR"
                    sType &= "(" & ValClean(dr(2), False, True) & ")"
                Case "DECIMAL", "NUMERIC"
                    sType &= "(" & ValClean(dr(3), False, True) & ", " & ValClean(dr(4), False, True) & ")"
            End Select
            MAJDB_AddColumn(pADOCn, pDBNameDst, pTableNameDst, CType(dr(0), String), sType, False)
            _Updated = True
        Next
        Return _Updated
    End Function
#End Region

#Region "Création des procédures de liaisons SBO/EDI"
    ''' <summary>
    ''' Created only when absent, so an existing procedure keeps its current body. The placeholder
    ''' receives the quoted business database name, for example "MYDB".
    ''' </summary>
    Private Sub SQLCreateProcedureTNBaseEDI(ByRef pADOCn As ADODB.Connection, ByVal pDBEDI As String, ByVal pDBSBO As String)
        If Not ADOTools.ProcedureExists(pADOCn, pDBEDI, "OPT1_B1EDI_spTransactionNotification_BaseEDI", IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType) Then
            Dim sQuery As String = ""
            If IsB1HVersion Then
                sQuery = My.Resources.resBaseEDI_HANA.CreateProcedure_TNBaseEDI
            Else
                sQuery = My.Resources.resBaseEDI_MSSQL.CreateProcedure_TNBaseEDI
            End If
            pADOCn.Execute(sQuery.Replace("@[DBNAMESBO]", """" & pDBSBO & """"))
        End If
    End Sub
#End Region


End Class
