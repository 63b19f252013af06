' Defines the Base EDI file format for the integration add-in and its install-time setup on the
' Business One company and on an external EDI database. The constructor registers the format's two
' forms and its import/export flags. CheckInstall settles the ecotax mode, runs the matching
' installers and loads the user-field definition file. It then migrates two obsolete user fields
' and registers formatted searches on the forms. The private MAJDB helpers add or resize columns
' through an ADO connection, apply the same change to a "_INITIAL" copy of a table when asked, and
' report through their Boolean results whether anything changed.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports System

Imports ADODB
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms
#End Region


Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

#Region "Vars & Cst"
    Private Shared isLoading As Boolean
    Private Shared isClosing As Boolean
    ''' <summary>
    ''' Shared fields are common to every instance of this format, not kept per form or per
    ''' document.
    ''' </summary>
    Private Shared IXVINOR_EDI_B As Integer = 0

#End Region


    Private OrderByFieldGridB As String = ""

    ''' <summary>
    ''' Non-generic per-instance tables for header and line fields; their keys and values are typed
    ''' as Object.
    ''' </summary>
    Private FieldEntete As New Hashtable
    Private FieldLigne As New Hashtable

#Region "Constructeurs et Init"
    ''' <summary>
    ''' Documents exported by this format are not reported as DI documents.
    ''' </summary>
    Public Overrides ReadOnly Property ExportedDocAreDIDocuments As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The format declares itself usable on HANA; the install code below uses IsB1HVersion to pick
    ''' HANA or SQL Server syntax.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        'Initialisé dans Objet Document'formType, FormatID, FormatName, IsExportable, didocumentRegExp
        formType.Add("IXVINOR_EDI_B", "IXVINOR_EDI_B", Nothing, Nothing)
        ' IXVINOR_EDI_BC is the form whose gLignes grid and tPort item receive the formatted
        ' searches registered in CheckInstall.
        formType.Add("IXVINOR_EDI_BC", "IXVINOR_EDI_BC", Nothing, Nothing)

        ' The format can be both imported and exported, but cannot be concatenated and does not
        ' handle master data.
        FormatID = "BASEEDI"
        FormatName = "Base EDI"
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False


    End Sub
    ''' <summary>
    ''' Taxes are not imported with documents of this format.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Install Routine"

    ''' <summary>
    ''' The base install runs first, then the ecotax choice, the UDF file, the field migrations and
    ''' the formatted searches, in that order.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        ' When the company's own ecotax mode is UseEditor, the stored per-database setting is
        ' neither read nor written, and that mode is used as is.
        Dim writeEcotaxeDoc As clsEcotaxe.en_EcotaxeManagement = clsEcotaxe.GetEcotaxeManagementInCompany(oCompany)
        If writeEcotaxeDoc <> clsEcotaxe.en_EcotaxeManagement.UseEditor Then
            Try
                ' The setting is keyed by company database, and the default -1 means no choice has
                ' been stored yet. In that case the user is prompted once, and the answer is saved
                ' just below. If reading or converting fails, the company value is kept and saved
                ' instead.
                Dim columnEcotaxe As Integer = CInt(Objets.GlobalGetSetting(AppName, "BaseEdi_EcotaxeManagement", oCompany.CompanyDB, -1, Nothing))
                If columnEcotaxe = -1 Then
                    writeEcotaxeDoc = clsEcotaxe.PromptEcotaxeManagement(oCompany.CompanyDB)
                Else
                    ' The stored integer is assigned straight to the enum variable.
                    writeEcotaxeDoc = columnEcotaxe
                End If
            Catch ex As Exception
            End Try
            Objets.GlobalSaveSetting(AppName, "BaseEdi_EcotaxeManagement", oCompany.CompanyDB, CInt(writeEcotaxeDoc), Nothing)
        End If

        ' Only the UseEditor and UseUnderlyingItem modes trigger installers here; any other mode
        ' installs nothing at this step.
        Select Case writeEcotaxeDoc
            Case clsEcotaxe.en_EcotaxeManagement.UseEditor
                SBOTools.SBOcomp = oCompany
                clsEcotaxe.CheckInstall(True)
            Case clsEcotaxe.en_EcotaxeManagement.UseUnderlyingItem
                SBOTools.ParamsStdO1.CheckInstallDEEE()
                SBOTools.ParamsStdO1.CheckInstallSORECOP()
        End Select

        ' Loads the user tables and fields from the .o1umd file in the application folder.
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_BaseEDI.o1umd",
                                                                True, False, False, False, Nothing, Nothing)

        ' The old OptionControle value KSTOOLS is carried over as U_StdCheckPrice = 'N' before the
        ' field is dropped, so the UPDATE must come first. A non-zero RemoveUDF result is raised
        ' with the company's last error. Once the field is gone, later installs skip this block.
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMBASE", "OptionControle") Then
            SBOTools.SQLExec("UPDATE ""@IXVINOR_EDI_PARAMBASE"" SET ""U_StdCheckPrice"" = 'N' WHERE ""U_OptionControle"" = 'KSTOOLS' ")
            If SBOTools.RemoveUDF("IXVINOR_EDI_PARAMBASE", "OptionControle") <> 0 Then
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
        End If
        ' Same migration pattern: rows with AdrDftBP = 'Y' get U_MetAdrS = 'FP' before AdrDftBP is
        ' removed.
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMBASE", "AdrDftBP") Then
            SBOTools.SQLExec("UPDATE ""@IXVINOR_EDI_PARAMBASE"" SET ""U_MetAdrS"" = 'FP' WHERE ""U_AdrDftBP""='Y' ")
            If SBOTools.RemoveUDF("IXVINOR_EDI_PARAMBASE", "AdrDftBP") <> 0 Then
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
        End If

        With oCompany
            Dim SQLrequest As String
            Dim oRecordset As SAPbobsCOM.Recordset

            ' Only whether the table has a row matters here; the U_ReqPrix value itself is never
            ' read.
            SQLrequest = "SELECT ""U_ReqPrix"" FROM ""@IXVINOR_EDI_PARAMBASE"""
            oRecordset = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRecordset.DoQuery(SQLrequest)
                If Not oRecordset.EoF Then
                    ' The search returns the current grid line's "Prix U attendu" cell. On HANA
                    ' the " FROM DUMMY" suffix is appended so the SELECT has a FROM clause.
                    SQLrequest = "-- Cette recherche formatée est mise à jour par " & AppName & ". " & vbNewLine &
                                "SELECT $[$gLignes.Prix U attendu.0]" &
                                IIf(clsFileFormatType.IsB1HVersion, " FROM DUMMY", "")
                Else
                    SQLrequest = ""
                End If
                modFileFormatTools.ReleaseComObject(oRecordset)
            Catch ex As Exception
                SQLrequest = ""
                modFileFormatTools.ReleaseComObject(oRecordset)
            End Try

            If SQLrequest <> "" Then
                ' The same query is bound to both the "Prix unitaire" and "Prix U attendu"
                ' columns. A non-zero result means the search could not be created or updated.
                If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "Integration/Prix", SQLrequest, "IXVINOR_EDI_BC", "gLignes", "Prix unitaire", Nothing, True) <> 0 Then
                    Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Prix' : " & vbNewLine &
                                           .GetLastErrorDescription)
                End If

                If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "Integration/Prix", SQLrequest, "IXVINOR_EDI_BC", "gLignes", "Prix U attendu", Nothing, True) <> 0 Then
                    Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Prix' : " & vbNewLine &
                                           .GetLastErrorDescription)
                End If

                ' Rewrites the cell reference, so "$[$gLignes.Prix U attendu.0]" becomes
                ' "$[$gLignes.Remise attendue.0]". This must follow both price registrations
                ' because it overwrites the shared SQL string.
                SQLrequest = SQLrequest.Replace("Prix U attendu", "Remise attendue")
                If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "Integration/Remise", SQLrequest, "IXVINOR_EDI_BC", "gLignes", "Remise", Nothing, True) <> 0 Then
                    Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Remise' : " & vbNewLine &
                                           .GetLastErrorDescription)
                End If

                ' The discount query is likewise bound to both "Remise" and "Remise attendue".
                If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "Integration/Remise", SQLrequest, "IXVINOR_EDI_BC", "gLignes", "Remise attendue", Nothing, True) <> 0 Then
                    Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Remise' : " & vbNewLine &
                                           .GetLastErrorDescription)
                End If
            End If

            'Recherche Formatée ReqExtraction/PortEntete --------------------------------------
            SQLrequest = "SELECT ""U_ReqPort"" FROM ""@IXVINOR_EDI_PARAMBASE"""
            ' Each block uses a new recordset, since the previous one has already been released.
            oRecordset = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRecordset.DoQuery(SQLrequest)
                ' Reset before testing the row, so an empty table or an empty U_ReqPort leaves no
                ' search to register.
                SQLrequest = ""
                If Not oRecordset.EoF Then
                    If oRecordset.Fields.Item("U_ReqPort").Value.ToString <> "" Then
                        ' The stored query is wrapped as derived table "v" and its LineTotal
                        ' column summed, so it must expose a column named LineTotal. For example,
                        ' SELECT "LineTotal" FROM X becomes SELECT SUM("v"."LineTotal") FROM
                        ' (SELECT "LineTotal" FROM X) "v".
                        SQLrequest =
                            "-- Cette recherche formatée est mise à jour suivant les paramétrages de la table IXVINOR_PARAMBASE." & vbNewLine &
                            "SELECT SUM(""v"".""LineTotal"") FROM (" & oRecordset.Fields.Item("U_ReqPort").Value.ToString & ") ""v"""
                    End If
                End If
                modFileFormatTools.ReleaseComObject(oRecordset)
            Catch exp As Exception
                SQLrequest = ""
                modFileFormatTools.ReleaseComObject(oRecordset)
            End Try

            If SQLrequest <> "" Then
                ' Column "-1" targets the tPort item itself rather than a grid column.
                If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "Integration/Port", SQLrequest, "IXVINOR_EDI_BC", "tPort", "-1", Nothing, True) <> 0 Then
                    Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'Integration/Port' : " & vbNewLine &
                                        .GetLastErrorDescription)
                End If
            End If

            'Table ParamsZUsBase
            SQLrequest = "SELECT COUNT(""Code"") + 1 FROM ""@IXVINOR_EDI_ZUDOC"""
            ' Suggests the next Code as the row count plus one; with 4 rows in the table the
            ' proposed Code is 5.
            If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "ParamsZUsBase/Code", SQLrequest,
                                        SBOTools.GetUserTableFormID("IXVINOR_EDI_ZUDOC"),
                                        "3", "Code", Nothing, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsBase/Code' : " & vbNewLine &
                                   .GetLastErrorDescription)
            End If
            ' The Name search lists user-field aliases defined on ORDR, the header table; the line
            ' table below uses RDR1 instead.
            SQLrequest = "SELECT ""AliasID"", ""Descr"" FROM ""CUFD"" WHERE ""TableID"" = 'ORDR'"
            If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "ParamsZUsBase/Name", SQLrequest,
                                        SBOTools.GetUserTableFormID("IXVINOR_EDI_ZUDOC"),
                                        "3", "Name", Nothing, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsBase/Name' : " & vbNewLine &
                                   .GetLastErrorDescription)
            End If

            'Table ParamsZULBase
            SQLrequest = "SELECT COUNT(""Code"") + 1 FROM ""@IXVINOR_EDI_ZULDOC"""
            If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "ParamsZUsLBase/Code", SQLrequest,
                                        SBOTools.GetUserTableFormID("IXVINOR_EDI_ZULDOC"),
                                        "3", "Code", Nothing, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsLBase/Code' : " & vbNewLine &
                                   .GetLastErrorDescription)
            End If
            SQLrequest = "SELECT ""AliasID"", ""Descr"" FROM ""CUFD"" WHERE ""TableID"" = 'RDR1'"
            If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "ParamsZUsLBase/Name", SQLrequest,
                                        SBOTools.GetUserTableFormID("IXVINOR_EDI_ZULDOC"),
                                        "3", "Name", Nothing, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsZUsLBase/Name' : " & vbNewLine &
                                   .GetLastErrorDescription)
            End If

            '-- Table @IXVINOR_EDI_PARAMBASE
            SQLrequest = "SELECT ""empID"", ""lastName"", ""firstName"" FROM ""OHEM"" WHERE ""Active"" = 'Y'"
            ' Lists only active employees (Active = 'Y') for the order-owner field.
            If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "ParamsBase/ProrioCmd", SQLrequest,
                                        SBOTools.GetUserTableFormID("IXVINOR_EDI_PARAMBASE"),
                                        "3", "U_ProprioCmd", Nothing, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamsBase/ProrioCmd' : " & vbNewLine &
                                   .GetLastErrorDescription)
            End If
            ' Lists freight expense codes and names from OEXD for the U_FretPortSAP field.
            SQLrequest = "SELECT ""ExpnsCode"", ""ExpnsName"" FROM ""OEXD"""
            If SBOTools.CheckFormatedSearch("IXVINOR_EDI", "ParamBase/FretSAPPort", SQLrequest,
                                        SBOTools.GetUserTableFormID("IXVINOR_EDI_PARAMBASE"),
                                        "3", "U_FretPortSAP", Nothing, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer ou modifier la requête 'ParamBase/FretSAPPort' : " & vbNewLine &
                                           .GetLastErrorDescription)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Adds the column only when it is missing, so repeated calls are harmless. Returns True when
    ''' either the main table or, if pWithInitial is set, the "_INITIAL" table gained the column.
    ''' </summary>
    Private Function MAJDB_AddColumn(ByRef pADOcn As ADODB.Connection, pDBName As String, pTableName As String, pColumnName As String, pType As String, Optional pWithInitial As Boolean = False) As Boolean
        MAJDB_AddColumn = False
        If Not ADOTools.ColumnExists(pADOcn, pDBName, pTableName, pColumnName, SBOTools.SBOcomp.DbServerType) Then
            ADOTools.AddColumn(pADOcn, pDBName, pTableName, pColumnName, pType, SBOTools.SBOcomp.DbServerType)
            MAJDB_AddColumn = True
        End If
        If pWithInitial Then
            If Not ADOTools.ColumnExists(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, SBOTools.SBOcomp.DbServerType) Then
                ADOTools.AddColumn(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, pType, SBOTools.SBOcomp.DbServerType)
                MAJDB_AddColumn = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Any size difference, larger or smaller, redefines the column as NVARCHAR(pNewSize). With no
    ''' declared return type, the result is an Object holding a Boolean, which callers combine with
    ''' Or.
    ''' </summary>
    Private Function MAJDB_ResizeTextColumn(ByRef pADOcn As ADODB.Connection, pDBName As String, pTableName As String, pColumnName As String, pNewSize As Integer, Optional pWithInitial As Boolean = False)
        MAJDB_ResizeTextColumn = False
        If ADOTools.ColumnSize(pADOcn, pDBName, pTableName, pColumnName, SBOTools.SBOcomp.DbServerType) <> pNewSize Then
            ADOTools.ModifyColumn(pADOcn, pDBName, pTableName, pColumnName, "NVARCHAR(" & pNewSize.ToString & ")", SBOTools.SBOcomp.DbServerType)
            MAJDB_ResizeTextColumn = True
        End If
        If pWithInitial Then
            If ADOTools.ColumnSize(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, SBOTools.SBOcomp.DbServerType) <> pNewSize Then
                ADOTools.ModifyColumn(pADOcn, pDBName, pTableName & "_INITIAL", pColumnName, "NVARCHAR(" & pNewSize.ToString & ")", SBOTools.SBOcomp.DbServerType)
                MAJDB_ResizeTextColumn = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Updates the header table named in the resources. Changes go to its "_INITIAL" copy only when
    ''' that table exists, and the result is True when any step altered the schema.
    ''' </summary>
    Private Function MAJDB_ForEntete(ByRef pADOcn As ADODB.Connection, pDBName As String) As Boolean
        Dim Columnname As String
        Dim ColumnType As String
        Dim hasInitial As Boolean

        MAJDB_ForEntete = False

        Dim TableName As String = My.Resources.resBaseEDI.TableEntete
        ' Detected once here and passed to every helper call below.
        hasInitial = ADOTools.TableExists(pADOcn, pDBName, TableName & "_INITIAL", SBOTools.SBOcomp.DbServerType)

        Columnname = "PickRmrk" : ColumnType = "NVARCHAR(254)"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)

        Columnname = "EANDocCardCode" : ColumnType = "NVARCHAR(20)"
        ' These three columns are only widened, never shrunk, since the test is "less than". Here
        ' the "_INITIAL" table is modified directly, without going through hasInitial.
        If ADOTools.ColumnSize(pADOcn, pDBName, TableName, Columnname, SBOTools.SBOcomp.DbServerType) < 20 Then
            ADOTools.ModifyColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, SBOTools.SBOcomp.DbServerType)
            ADOTools.ModifyColumn(pADOcn, pDBName, TableName & "_INITIAL", Columnname, ColumnType, SBOTools.SBOcomp.DbServerType)
            MAJDB_ForEntete = True
        End If

        Columnname = "DocCardClientName" : ColumnType = "NVARCHAR(100)"
        If ADOTools.ColumnSize(pADOcn, pDBName, TableName, Columnname, SBOTools.SBOcomp.DbServerType) < 100 Then
            ADOTools.ModifyColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, SBOTools.SBOcomp.DbServerType)
            ADOTools.ModifyColumn(pADOcn, pDBName, TableName & "_INITIAL", Columnname, ColumnType, SBOTools.SBOcomp.DbServerType)
            MAJDB_ForEntete = True
        End If

        Columnname = "DocClientNum" : ColumnType = "NVARCHAR(100)"
        If ADOTools.ColumnSize(pADOcn, pDBName, TableName, Columnname, SBOTools.SBOcomp.DbServerType) < 100 Then
            ADOTools.ModifyColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, SBOTools.SBOcomp.DbServerType)
            ADOTools.ModifyColumn(pADOcn, pDBName, TableName & "_INITIAL", Columnname, ColumnType, SBOTools.SBOcomp.DbServerType)
            MAJDB_ForEntete = True
        End If

        Columnname = "EANCodeAddressB" : ColumnType = "NVARCHAR(99)"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "CodeAddressB" : ColumnType = "NVARCHAR(99)"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "EANCodeAddressS" : ColumnType = "NVARCHAR(99)"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "CodeAddressS" : ColumnType = "NVARCHAR(99)"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "CntctName" : ColumnType = "NVARCHAR(70)"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        ' Uses BOOLEAN on HANA and BIT on SQL Server. NOT NULL DEFAULT 0 fills existing rows with
        ' 0 when the column is added.
        Columnname = "SubtractTaxes" : ColumnType = IIf(IsB1HVersion, "BOOLEAN", "BIT") + " NOT NULL DEFAULT 0"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "DiscPrcnt" : ColumnType = "FLOAT NOT NULL DEFAULT 0"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "OwnerCode" : ColumnType = "INTEGER"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "SlpCode" : ColumnType = "INTEGER"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "DocCardClientCode"
        ' Resized to exactly 50 characters whenever its current size differs.
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_ResizeTextColumn(pADOcn, pDBName, TableName, Columnname, 50, hasInitial)
        Columnname = "Series" : ColumnType = "INTEGER"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "ShippingCosts" : ColumnType = "FLOAT NOT NULL DEFAULT 0"
        MAJDB_ForEntete = MAJDB_ForEntete Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
    End Function
    ''' <summary>
    ''' Same pattern as the header update, applied to the line table named in the resources.
    ''' </summary>
    Private Function MAJDB_ForLigne(ByRef pADOcn As ADODB.Connection, pDBName As String) As Boolean
        Dim Columnname As String
        Dim ColumnType As String
        Dim hasInitial As Boolean

        MAJDB_ForLigne = False

        Dim TableName As String = My.Resources.resBaseEDI.TableLigne
        hasInitial = ADOTools.TableExists(pADOcn, pDBName, TableName & "_INITIAL", SBOTools.SBOcomp.DbServerType)

        Columnname = "DiscPrcnt" : ColumnType = "FLOAT"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        ' A default of -1 is given to existing rows.
        Columnname = "Expected_UnitPrice" : ColumnType = "FLOAT NOT NULL DEFAULT -1"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        ' ColumnType is not reassigned, so Expected_DiscPrcnt reuses "FLOAT NOT NULL DEFAULT -1".
        Columnname = "Expected_DiscPrcnt"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "WhsCode" : ColumnType = "NVARCHAR(20) NULL"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "LineNumSAP" : ColumnType = "INTEGER"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "ShipDate" : ColumnType = "DATETIME"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "OcrCode" : ColumnType = "NVARCHAR(8)"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        ' Appending "2" gives OcrCode2, which keeps the NVARCHAR(8) type.
        Columnname &= "2" : MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        ' Long text uses NCLOB on HANA and NTEXT on SQL Server.
        Columnname = "Text" : ColumnType = CStr(IIf(IsB1HVersion, "NCLOB", "NTEXT"))
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "UoMEntry" : ColumnType = "INTEGER"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "UoMCode" : ColumnType = "NVARCHAR(20)"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_AddColumn(pADOcn, pDBName, TableName, Columnname, ColumnType, hasInitial)
        Columnname = "ItemCode"
        ' ItemCode and ItemClientCode are set to 50 characters and ItemEAN to 254, each exactly.
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_ResizeTextColumn(pADOcn, pDBName, TableName, Columnname, 50, hasInitial)
        Columnname = "ItemEAN"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_ResizeTextColumn(pADOcn, pDBName, TableName, Columnname, 254, hasInitial)
        Columnname = "ItemClientCode"
        MAJDB_ForLigne = MAJDB_ForLigne Or MAJDB_ResizeTextColumn(pADOcn, pDBName, TableName, Columnname, 50, hasInitial)
    End Function

    ''' <summary>
    ''' Picks the HANA or SQL Server script from resources, fills in the two database names and two
    ''' table names, and returns the query result as a DataTable.
    ''' </summary>
    Private Function MAJDB_ZUToSync(ByRef pADOCn As ADODB.Connection, pDBNameSrc As String, pDBNameDst As String, pTableNameSrc As String, pTableNameDst As String) As DataTable

        Dim strSQL As String = ""
        If IsB1HVersion Then
            strSQL = My.Resources.resBaseEDI_HANA.MAJDB_ZUToSync
        Else
            strSQL = My.Resources.resBaseEDI_MSSQL.MAJDB_ZUToSync
        End If
        strSQL = strSQL.Replace("[$DBSBO]", pDBNameSrc).Replace("[$DBEDI]", pDBNameDst).Replace("[$TABLESBO]", pTableNameSrc).Replace("[$TABLEEDI]", pTableNameDst)

        Return IXVINOR_ClassLib.ADOTools.QueryToDataTable(pADOCn, strSQL, "")

    End Function

    ''' <summary>
    ''' Each returned row is read as name, type, length, precision and scale in columns 0 to 4. The
    ''' row adds that column to the destination table unless it already exists. The result is True
    ''' whenever at least one row came back, because the helper's own result is not used.
    ''' </summary>
    Private Function MAJDB_SynchroZU(ByRef pADOCn As ADODB.Connection, pDBNameSrc As String, pDBNameDst As String, pTableNameSrc As String, pTableNameDst As String) As Boolean
        Dim tableToSync As DataTable
        Dim rowData As DataRow
        Dim fieldType As String
        MAJDB_SynchroZU = False

        tableToSync = MAJDB_ZUToSync(pADOCn, pDBNameSrc, pDBNameDst, pTableNameSrc, pTableNameDst)
        For Each rowData In tableToSync.Rows
            fieldType = rowData(1)
            Select Case fieldType.ToUpper
                ' An NVARCHAR row with length 30 gives "NVARCHAR(30)", and a DECIMAL row with 19
                ' and 6 gives "DECIMAL(19, 6)". Any other type, such as INTEGER, passes through
                ' unchanged.
                Case "NVARCHAR", "CHAR" : fieldType &= "(" & Objets.ValClean(rowData(2), False, True) & ")"
                Case "DECIMAL", "NUMERIC" : fieldType &= "(" & Objets.ValClean(rowData(3), False, True) & ", " & Objets.ValClean(rowData(4), False, True) & ")"
            End Select
            MAJDB_AddColumn(pADOCn, pDBNameDst, pTableNameDst, rowData(0), fieldType, False)
            MAJDB_SynchroZU = True
        Next

    End Function
    ''' <summary>
    ''' Returns early when the procedure already exists, so an installed procedure is never replaced
    ''' by a newer script.
    ''' </summary>
    Private Sub SQLCreateProcedureTNBaseEDI(ByRef pADOCn As ADODB.Connection, pDBEDI As String, pDBSBO As String)

        If ADOTools.ProcedureExists(pADOCn, pDBEDI, "OPT1_B1EDI_spTransactionNotification_BaseEDI", SBOTools.SBOcomp.DbServerType) Then
            Return
        End If

        Dim strSQL As String = ""
        If IsB1HVersion Then
            strSQL = My.Resources.resBaseEDI_HANA.CreateProcedure_TNBaseEDI
        Else
            strSQL = My.Resources.resBaseEDI_MSSQL.CreateProcedure_TNBaseEDI
        End If

        ' The placeholder becomes the quoted company database name; for example, SBODB becomes
        ' "SBODB".
        pADOCn.Execute(strSQL.Replace("@[DBNAMESBO]", """" & pDBSBO & """"))

    End Sub
#End Region


End Class
