' Links SAP Business One delivery notes to a parcel carrier's flat files in both directions.
' CheckInstall and CheckSQLInstall prepare the company database: user fields on business partners,
' orders and packages, three user tables for shipment details, tracking rows and event codes, and
' a SQL Server table-valued function. GenereDoc reads that function to write one export CSV per
' delivery note. On import, the file name kept in Me(0) picks the path: GetExtentionFile reads its
' extension, UpdateDoc parses a .DAT end-of-day file or a .CSV tracking file into the tables,
' Extract splits the file per line, and GetBaseNum ties it back to a delivery note. The install
' methods have to run before any export or import, because the function, tables and fields they
' create are later addressed by name.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports System.IO
Imports System.Text

''' <summary>
''' Specialises the file-format base type for this carrier; everything specific to the format lives
''' in the overrides below, and the rest comes from clsFileFormatType.
''' </summary>
Public Class Format_Chronopost
    Inherits clsFileFormatType

    ''' <summary>
    ''' Fixed at False for this format, whatever file is loaded.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sets the identity and capability flags of the format: export and import are on,
    ''' concatenation and master data are off. Master data being off matches the empty
    ''' GenereMasterData and ImportMasterData bodies at the end of the class.
    ''' </summary>
    Public Sub New()
        Me.FormatID = "CHRONOPOST"
        Me.FormatName = "Chronopost"
        Me.isExportable = True
        Me.isImportable = True
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False
        Me.updateCloturedDocs = True
    End Sub

    ''' <summary>
    ''' Fixed at False: this format carries no import tax handling.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Schema setup that can be repeated. Each field and table is created only when SBOTools
    ''' reports it absent, so the method can run on every start. MyBase runs first so that shared
    ''' structures exist before these. The first failed Add releases its COM object and throws
    ''' ExceptionSysteme with the DI API's last error text. Items created before that point stay in
    ''' place, so a rerun resumes at the first missing one. The later blocks also repair two
    ''' existing fields and reload the event code table.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oUDF As SAPbobsCOM.UserFieldsMD
        Dim oUDT As SAPbobsCOM.UserTablesMD

        ' Three-character sub-account held on each business partner (OCRD).
        If Not SBOTools.UDFExists("OCRD", "IXVINOR_EDI_CPSsCpt") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OCRD"
            oUDF.Name = "IXVINOR_EDI_CPSsCpt"
            oUDF.Description = "Sous compte Chronopost"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 3
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Default carrier product for a business partner. It uses the same four codes (13H, 10H,
        ' EI, CI) as the order-level field created further down, so the two hold comparable
        ' values.
        If Not SBOTools.UDFExists("OCRD", "IXVINOR_EDI_CPTypExp") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OCRD"
            oUDF.Name = "IXVINOR_EDI_CPTypExp"
            oUDF.Description = "Produit Chronopost par défaut"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.ValidValues.Value = "13H"
            oUDF.ValidValues.Description = "Chrono13"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "10H"
            oUDF.ValidValues.Description = "Chrono10"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "EI"
            oUDF.ValidValues.Description = "Express International"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "CI"
            oUDF.ValidValues.Description = "Classic International"
            oUDF.Size = 10
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Mandatory one-character field with the values L and S and the default S. Because it is
        ' mandatory with a default, partners that have no explicit choice hold S.
        If Not SBOTools.UDFExists("OCRD", "IXVINOR_EDI_CPLiv") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OCRD"
            oUDF.Name = "IXVINOR_EDI_CPLiv"
            oUDF.Description = "Livraison Samedi"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.ValidValues.Value = "L"
            oUDF.ValidValues.Description = "Lundi"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "S"
            oUDF.ValidValues.Description = "Samedi"
            oUDF.Size = 1
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "S"
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Order-level preparation type, DROP or STD. It is mandatory and defaults to STD, so
        ' orders entered without a choice get STD.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPTypPrp") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "ORDR"
            oUDF.Name = "IXVINOR_EDI_CPTypPrp"
            oUDF.Description = "Type de préparation"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.ValidValues.Value = "DROP"
            oUDF.ValidValues.Description = "Drop"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "STD"
            oUDF.ValidValues.Description = "Standard"
            oUDF.Size = 10
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUDF.DefaultValue = "STD"
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Carrier product chosen on the order, with the same four codes as the business-partner
        ' default above.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPTypExp") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "ORDR"
            oUDF.Name = "IXVINOR_EDI_CPTypExp"
            oUDF.Description = "Produit Chronopost"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.ValidValues.Value = "13H"
            oUDF.ValidValues.Description = "Chrono13"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "10H"
            oUDF.ValidValues.Description = "Chrono10"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "EI"
            oUDF.ValidValues.Description = "Express International"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "CI"
            oUDF.ValidValues.Description = "Classic International"
            oUDF.Size = 10
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' End-customer contact on the order, limited to 70 characters; the phone and email fields
        ' that follow are limited to 20 and 35.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPCtcDes") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "ORDR"
            oUDF.Name = "IXVINOR_EDI_CPCtcDes"
            oUDF.Description = "Contact du client final"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 70
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPTelDes") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "ORDR"
            oUDF.Name = "IXVINOR_EDI_CPTelDes"
            oUDF.Description = "Téléphone du client final"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 20
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPMelDes") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "ORDR"
            oUDF.Name = "IXVINOR_EDI_CPMelDes"
            oUDF.Description = "Email du client final"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Thirteen-character parcel number on the package lines. In SAP Business One a field
        ' defined on RDR7 also appears on the package table of the other marketing documents. That
        ' is why UpdateDoc writes it on delivery-note packages and GetBaseNum reads it from DLN7.
        If Not SBOTools.UDFExists("RDR7", "IXVINOR_EDI_CPNumCol") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "RDR7"
            oUDF.Name = "IXVINOR_EDI_CPNumCol"
            oUDF.Description = "Numéro de colis Chronopost"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 13
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Shipment-details table of the no-object type. Rows are written straight through
        ' UserTable with Code and Name, which is how UpdateDoc fills it.
        If Not SBOTools.UDTExists("IXVINOR_EDI_CPINFOEXP") Then
            'Création de la table
            oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDT.TableDescription = "Infos expéditions Chronopost"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUDT.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDT)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDT)
        End If

        ' The fields of this table follow the columns of an end-of-day line in order, from SiteCP
        ' for column 0 to ItemCodeGeo for column 25. Their sizes cap what UpdateDoc can store from
        ' each column.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "SiteCP") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "SiteCP"
            oUDF.Description = "N° de site Chronopost"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 3
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "ObjCP") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "ObjCP"
            oUDF.Description = "N° d'objet Chronopost"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 13
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "RefDest") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "RefDest"
            oUDF.Description = "Référence du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 15
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Weight is kept as six characters of text, so UpdateDoc copies the file's value as it
        ' stands without parsing a number.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "Poids") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "Poids"
            oUDF.Description = "Poids du colis (kg)"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 6
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "CodePostal") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "CodePostal"
            oUDF.Description = "Code postal du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 9
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "Pays") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "Pays"
            oUDF.Description = "Code pays du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 9
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "RefExp1") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "RefExp1"
            oUDF.Description = "Référence expéditeur 1"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 40
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "RefExp2") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "RefExp2"
            oUDF.Description = "Référence expéditeur 2"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 40
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Insured value, cash-on-delivery amount, price and currency are all 10-character text
        ' fields, filled verbatim from columns 8 to 11.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "ValeurAssure") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "ValeurAssure"
            oUDF.Description = "Valeur assurée"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "MontantREP") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "MontantREP"
            oUDF.Description = "Montant du REP"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "PrixEnvoi") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "PrixEnvoi"
            oUDF.Description = "Prix de l'envoi"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "CodeDevise") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "CodeDevise"
            oUDF.Description = "Code devise"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 10
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' The only real date in this table; UpdateDoc builds it from six digits read as day, month
        ' and two-digit year.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "DateEnvoi") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "DateEnvoi"
            oUDF.Description = "Date de saisie de l'envoi"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Time subtype; UpdateDoc passes column 13 of the end-of-day line to it unchanged.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "HeureEnvoi") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "HeureEnvoi"
            oUDF.Description = "Heure de saisie de l'envoi"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "NomDest") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "NomDest"
            oUDF.Description = "Nom du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "CmpNomDest") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "CmpNomDest"
            oUDF.Description = "Complément du nom"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "Adresse1") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "Adresse1"
            oUDF.Description = "Addresse 1 du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "Adresse2") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "Adresse2"
            oUDF.Description = "Addresse 2 du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "VilleDest") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "VilleDest"
            oUDF.Description = "Ville du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 30
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "TelDest") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "TelDest"
            oUDF.Description = "Téléphone du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 20
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "EmailDest") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "EmailDest"
            oUDF.Description = "Email du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 40
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "NumCompteExp") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "NumCompteExp"
            oUDF.Description = "N° de compte expéditeur"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "NumColisRetour") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "NumColisRetour"
            oUDF.Description = "N° de colis retour associé"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 13
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Requested delivery day as a one-character code: 0 for the week, 1 for Monday, 6 for
        ' Saturday. UpdateDoc stores column 23 directly into it.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "JourLiv") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "JourLiv"
            oUDF.Description = "Jour de livraison demandé"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "0"
            oUDF.ValidValues.Description = "Semaine"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "1"
            oUDF.ValidValues.Description = "Lundi"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "6"
            oUDF.ValidValues.Description = "Samedi"
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Shared by the two branches below that adjust fields that already exist instead of
        ' creating them.
        Dim oRs As SAPbobsCOM.Recordset
        Dim strRequest As String
        Dim fieldId As Integer
        Dim i As Integer

        ' When the field is missing it is created with size 2. When it exists, the Else branch
        ' brings its description back to "Code facturation" and clears its valid values.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "ItemCodeCP") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "ItemCodeCP"
            oUDF.Description = "Code facturation"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 2
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        Else
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' User-table fields are registered in CUFD under the table name with the '@' prefix.
            ' The FieldID read here is the key that GetByKey needs.
            strRequest = "SELECT FieldID FROM CUFD WHERE TableID = '@IXVINOR_EDI_CPINFOEXP' AND AliasID = 'ItemCodeCP'"
            oRs.DoQuery(strRequest)
            fieldId = CInt(oRs.Fields.Item("FieldID").Value)
            modFileFormatTools.ReleaseComObject(oRs)

            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' If the field cannot be loaded by key, the method stops with an exception instead of
            ' going on with a half-checked schema.
            If oUDF.GetByKey("@IXVINOR_EDI_CPINFOEXP", fieldId) Then
                ' The update only happens when the description differs, so normal restarts cause
                ' no schema change.
                If oUDF.Description <> "Code facturation" Then
                    oUDF.Description = "Code facturation"

                    For i = 0 To oUDF.ValidValues.Count - 1
                        oUDF.ValidValues.SetCurrentLine(0)
                        oUDF.ValidValues.Delete()
                    Next

                    ' A failed Update raises a plain Exception with the DI API message, not
                    ' ExceptionSysteme like the creation blocks.
                    If oUDF.Update() <> 0 Then
                        Throw New Exception("Impossible de modifier le champ 'Code facturation' pour la table 'IXVINOR_EDI_CPINFOEXP' : " & oCompany.GetLastErrorDescription)
                    End If
                End If
            Else
                Throw New Exception("Impossible de modifier le champ 'Code facturation' pour la table 'IXVINOR_EDI_CPINFOEXP' : " & oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Three-character product code. The repair branch only renames the description and leaves
        ' valid values alone. If GetByKey fails here, the object is simply released, with no
        ' exception.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPINFOEXP", "ItemCodeGeo") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPINFOEXP"
            oUDF.Name = "ItemCodeGeo"
            oUDF.Description = "Code produit"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 3
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        Else
            oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            strRequest = "SELECT FieldID FROM CUFD WHERE TableID = '@IXVINOR_EDI_CPINFOEXP' AND AliasID = 'ItemCodeGeo'"
            oRs.DoQuery(strRequest)
            fieldId = CInt(oRs.Fields.Item("FieldID").Value)
            modFileFormatTools.ReleaseComObject(oRs)

            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If oUDF.GetByKey("@IXVINOR_EDI_CPINFOEXP", fieldId) Then
                If oUDF.Description <> "Code produit" Then
                    oUDF.Description = "Code produit"

                    If oUDF.Update() <> 0 Then
                        Throw New Exception("Impossible de modifier le champ 'Code produit' pour la table 'IXVINOR_EDI_CPINFOEXP' : " & oCompany.GetLastErrorDescription)
                    End If
                End If
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Reference table of carrier event codes. The tracking table's Statut and Raison fields
        ' are linked to it.
        If Not SBOTools.UDTExists("IXVINOR_EDI_CPEVT") Then
            'Création de la table
            oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_EDI_CPEVT"
            oUDT.TableDescription = "Événements Chronopost"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUDT.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDT)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDT)
        End If

        ' French and English labels of up to 100 characters each, loaded from the second and third
        ' columns of the events CSV.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPEVT", "DescFR") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPEVT"
            oUDF.Name = "DescFR"
            oUDF.Description = "Description FR"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 100
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPEVT", "DescEN") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPEVT"
            oUDF.Name = "DescEN"
            oUDF.Description = "Description EN"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 100
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' All codes are read once. The row count decides whether a reload happens, and the same
        ' rows drive the deletion loop.
        oRecordSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery("SELECT Code FROM [@IXVINOR_EDI_CPEVT]")

        ' Any count other than 103 causes a full delete-and-reload, so missing or extra rows are
        ' replaced by the file's content. On a first install the table holds 0 rows, so nothing is
        ' deleted and every line is loaded.
        If oRecordSet.RecordCount <> 103 Then
            Dim oUDTEvents As SAPbobsCOM.UserTable = oCompany.UserTables.Item("IXVINOR_EDI_CPEVT")
            While Not oRecordSet.EoF
                ' Rows whose code can no longer be loaded are skipped. A failed Remove stops the
                ' method, leaving the table partly emptied.
                If oUDTEvents.GetByKey(oRecordSet.Fields.Item("Code").Value.ToString) AndAlso oUDTEvents.Remove() <> 0 Then
                    Throw New ExceptionSysteme("Erreur lors de l'initialisation dans la table 'IXVINOR_EDI_CPEVT' : " + oCompany.GetLastErrorDescription)
                End If
                oRecordSet.MoveNext()
            End While

            Dim line As String
            Dim aLine As String()
            ' The event list is read from a CSV file placed next to the running executable.
            Dim listEvt As String = Objets.FileRead(My.Application.Info.DirectoryPath & "\Evenements_Chronopost.csv", False, True, Nothing, True)
            Dim reader As New StringReader(listEvt)
            line = reader.ReadLine

            ' Each line has the form Code;DescFR;DescEN, and the code also serves as Name. The
            ' loop ends at the first empty line or at the end of the text, because VB treats a
            ' Nothing string as equal to "".
            aLine = line.Split(";"c)
            While line <> ""
                oUDTEvents.Code = aLine(0)
                oUDTEvents.Name = oUDTEvents.Code
                oUDTEvents.UserFields.Fields.Item("U_DescFR").Value = aLine(1)
                oUDTEvents.UserFields.Fields.Item("U_DescEN").Value = aLine(2)
                If oUDTEvents.Add <> 0 Then
                    Throw New ExceptionSysteme("Erreur lors de l'ajout dans la table 'IXVINOR_EDI_CPEVT' : " + oCompany.GetLastErrorDescription)
                End If
                line = reader.ReadLine
                ' Splitting only when a line was read avoids calling Split on Nothing; the While
                ' test then ends the loop.
                If line IsNot Nothing Then aLine = line.Split(";"c)
            End While
            modFileFormatTools.ReleaseComObject(oUDTEvents)
        End If
        modFileFormatTools.ReleaseComObject(oRecordSet)

        ' Tracking table. Each imported tracking CSV adds one row here, through UpdateDoc.
        If Not SBOTools.UDTExists("IXVINOR_EDI_CPSUIVI") Then
            'Création de la table
            oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDT.TableDescription = "Infos suivis colis Chronopost"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUDT.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDT)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDT)
        End If

        ' These fields follow the 13 columns of a tracking line. Columns 2 and 9 are each split
        ' into a week part and a date part.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "NumCpt") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "NumCpt"
            oUDF.Description = "N° de compte"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "SouCpt") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "SouCpt"
            oUDF.Description = "N° de sous compte"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 3
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Holds the first two characters of column 2; the remaining six become DatDep_Date.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "DatDep_Sem") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "DatDep_Sem"
            oUDF.Description = "Date d'éxpédition : Semaine"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 2
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "DatDep_Date") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "DatDep_Date"
            oUDF.Description = "Date d'éxpédition : Date"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Sender and recipient references, 35 characters each, from columns 3 and 4.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "RefExp") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "RefExp"
            oUDF.Description = "Référence de l'expéditeur"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "RefDes") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "RefDes"
            oUDF.Description = "Référence du destinataire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Carrier waybill number from column 5. Extract also uses this value to name the split
        ' .CSV files.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "NumLtChr") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "NumLtChr"
            oUDF.Description = "N° de la LT Chronopost"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 13
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Client barcode from column 6, up to 45 characters.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "IdColCli") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "IdColCli"
            oUDF.Description = "Code barre de colis du client"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 45
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Status code from column 7, linked to the event table so that the stored code points to a
        ' row loaded above.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "Statut") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "Statut"
            oUDF.Description = "Statut"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            oUDF.LinkedTable = "IXVINOR_EDI_CPEVT"
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Reason code from column 8, linked to the same event table as Statut.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "Raison") Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "Raison"
            oUDF.Description = "Raison"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 8
            oUDF.LinkedTable = "IXVINOR_EDI_CPEVT"
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Week part of the event date, from the first two characters of column 9.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "DatEvt_Sem") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "DatEvt_Sem"
            oUDF.Description = "Date de l'événement : Semaine"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 2
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "DatEvt_Date") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "DatEvt_Date"
            oUDF.Description = "Date de l'événement : Date"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Time subtype; UpdateDoc fills it as "HH:MM" built from the four characters of column 10.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "HeuEvt") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "HeuEvt"
            oUDF.Description = "Heure de l'événement"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Postal code where the event happened, from column 11.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "CodePosEvt") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "CodePosEvt"
            oUDF.Description = "Code postal de l'événement"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 9
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Name of the person who received the parcel, from column 12.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "NomRec") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "NomRec"
            oUDF.Description = "Nom du réceptionnaire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 35
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' Date-typed field in the tracking table; the CSV import below does not set it.
        If Not SBOTools.UDFExists("IXVINOR_EDI_CPSUIVI", "EDIExpDate") Then
            'Création de champ utilisateur
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_CPSUIVI"
            oUDF.Name = "EDIExpDate"
            oUDF.Description = "Suivi BL : Date Envoi"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUDF.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If
    End Sub

    ''' <summary>
    ''' Creates the SQL Server function that GenereDoc selects from, after the base class has done
    ''' its own SQL setup.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        ' In sys.objects, type 'IF' marks an inline table-valued function. The script file beside
        ' the executable runs as one ADO command only when the function is absent, so later edits
        ' to the script do not reach a database that already has it.
        If IsMissing(cn, "SELECT 1 FROM sys.objects WHERE name = 'IXVINOR_EDI_fnChronopost' AND type = 'IF'") Then
            'Creation de la fonction de génération Chronopost
            cn.Execute(Objets.FileRead(My.Application.Info.DirectoryPath & "\fnt_IXVINOR_EDI_Chronopost.sql", False, True, Nothing, True))
        End If
    End Sub

    ''' <summary>
    ''' Returns the second dot-separated part of the name in Me(0), in upper case. For example,
    ''' "EOD.dat" gives "DAT", while "a.b.dat" gives "B". A name with no dot makes the index 1
    ''' lookup throw. Every caller compares the result with "DAT" or "CSV".
    ''' </summary>
    Public Function GetExtentionFile() As String
        Return Me(0).Split("."c)(1).ToUpper
    End Function

    ''' <summary>
    ''' Writes the shipment file for one delivery note to DirectoryName as DocNum.csv, one line
    ''' per row returned by IXVINOR_EDI_fnChronopost. Errors never propagate. They end up in
    ''' LastErrorString, with File emptied.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        ' One recordset serves both queries; it is released on the success path and in the Catch.
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            ' "O" plus the document type's table name gives the header table, for example "DLN"
            ' becomes ODLN. CInt makes DocEntry numeric before it goes into the SQL, and
            ' non-numeric text raises an exception that the Catch handles.
            Dim strRequest As String = "SELECT DocNum FROM O" & DocType.TableName & " WHERE DocEntry = " & CInt(DocEntry).ToString
            oRs.DoQuery(strRequest)
            ' The output file is named after DocNum, not DocEntry. For example, DocNum 4521 gives
            ' "4521.csv".
            Dim FileName As String = oRs.Fields.Item("DocNum").Value.ToString & ".csv"

            'Construction de la requete
            strRequest = "SELECT txt FROM IXVINOR_EDI_fnChronopost(" & CInt(DocEntry).ToString & ")"
            ' The function returns one txt column. Each row becomes one output line, in the order
            ' the rows are returned.
            oRs.DoQuery(strRequest)

            ' No rows means the delivery note yields nothing to ship, reported as a missing
            ' package.
            If Not oRs.EoF Then
                Dim newLine As String
                ' The second argument False overwrites any earlier file with the same DocNum, and
                ' the text is written in ISO-8859-15.
                Dim sw As New StreamWriter(DirectoryName & "\" & FileName, False, Encoding.GetEncoding("iso-8859-15"))
                newLine = ""

                While Not oRs.EoF
                    newLine = oRs.Fields.Item("txt").Value.ToString
                    ' The empty-string test catches a NULL txt as well as a real empty string. The
                    ' writer is closed and the partial file deleted, so no cut-off file is left
                    ' behind before the error is raised.
                    If newLine = "" Then
                        sw.Close()
                        sw = Nothing
                        IO.File.Delete(DirectoryName & "\" & FileName)
                        Throw New ExceptionSysteme("Il y a une valeur NULL dans le document")
                    End If

                    sw.WriteLine(newLine)
                    oRs.MoveNext()
                End While
                sw.Close()

                ' Only the bare file name is stored, without the directory; GetExtentionFile later
                ' reads it as "CSV".
                Me(0) = FileName
            Else
                Throw New ExceptionSysteme("Il n'y a pas d'emballage dans le bon de livraison avec le DocEntry = '" & DocEntry & "'")
            End If
            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            Me.LastErrorString = ex.Message
            Me.File.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Each file is treated as a single document.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Splits the loaded file into one output file per line in DirDest. The output name is built
    ''' from the current file name plus values taken from the line.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        Me.OpenFile()

        Dim line As String
        Dim aLine As String()
        Dim newName As String
        ' FileString holds the text loaded by OpenFile just above; the loop walks it one line at a
        ' time.
        Dim reader As New StringReader(FileString)
        line = reader.ReadLine
        aLine = line.Split(";"c)

        ' Stops at the end of the text or at the first blank line; lines after a blank line are
        ' not written.
        While line <> ""
            aLine = line.Split(";"c)
            ' The extension is checked on every line. A name other than .DAT or .CSV writes
            ' nothing but still reads to the end.
            Select Case GetExtentionFile()
                Case "DAT"
                    ' DirDest is joined with no separator, so it has to end with one. For example,
                    ' Me(0) "J01.dat" and parcel number "XA123" in column 1 give DirDest &
                    ' "J01-XA123.DAT". The base name is cut at the last dot.
                    newName = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-" & FileNamePart(aLine(1)) & ".DAT"
                    ' Deleting first makes a rerun replace an earlier split file instead of adding
                    ' to it.
                    If IO.File.Exists(newName) Then IO.File.Delete(newName)
                    Objets.FileWrite(newName, line, True, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
                Case "CSV"
                    ' Tracking lines are named by waybill (column 5) and status code (column 7),
                    ' for example "T01-XB456-S1.CSV". Two lines with the same waybill and status
                    ' map to one name, so the later line replaces the earlier file.
                    newName = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-" & FileNamePart(aLine(5)) & "-" & FileNamePart(aLine(7)) & ".CSV"
                    If IO.File.Exists(newName) Then IO.File.Delete(newName)
                    Objets.FileWrite(newName, line, True, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
            End Select

            line = reader.ReadLine
        End While
    End Sub

    ''' <summary>
    ''' Replaces every character that Windows forbids in file names with '_'. For example, "A/B"
    ''' becomes "A_B", so values taken from a line cannot add folders or break the output path.
    ''' </summary>
    Private Shared Function FileNamePart(value As String) As String
        For Each c As Char In Path.GetInvalidFileNameChars()
            value = value.Replace(c, "_"c)
        Next
        Return value
    End Function

    ''' <summary>
    ''' No line-level link to a base document; the format only works at document level.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Finds the delivery note that the loaded file belongs to, using a different key for each file
    ''' type.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Me.OpenFile()
        Select Case GetExtentionFile()
            Case "DAT"
                ' Splits the whole text, not just the first line. Index 6 is the first line's
                ' sender reference 1 as long as that line has at least seven fields; end-of-day
                ' lines have 27.
                Return Me.FileString.Split(";"c)(6)
            Case "CSV"
                ' Matches column 5 (the waybill) against the package parcel number that the .DAT
                ' import wrote. Single quotes are doubled so the value stays one SQL literal, and
                ' TOP 1 returns a single DocNum even if several packages share the number.
                Return SBOTools.GetSelect("SELECT TOP 1 DocNum FROM ODLN BL INNER JOIN DLN7 Emb ON Emb.DocEntry = BL.DocEntry AND U_IXVINOR_EDI_CPNumCol = '" & Me.FileString.Split(";"c)(5).Replace("'", "''") & "'")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Quantities are not carried by this format, so this always returns 0.
    ''' </summary>
    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    ''' <summary>
    ''' Returns "LC" for every index. UpdateDoc branches on this value, so its LC branch is the one
    ''' taken.
    ''' </summary>
    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "LC"
    End Function

    ''' <summary>
    ''' No external document number is read from these files.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    ''' <summary>
    ''' These files carry no item lines.
    ''' </summary>
    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports zero lines, in line with the line-level getters above that return 0 or Nothing.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    ''' <summary>
    ''' A .DAT end-of-day file sets parcel numbers on delivery-note packages and fills
    ''' IXVINOR_EDI_CPINFOEXP. A .CSV tracking file adds one row to IXVINOR_EDI_CPSUIVI. Any
    ''' other extension returns Done without changing anything.
    ''' </summary>
    Public Overrides Function UpdateDoc(ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As clsFileFormatType.en_ResultType
        ' The recordset is used only to count existing rows when a new Code is built, and it is
        ' released on every exit path.
        Dim oRs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim strRequest As String = ""
        Dim Result As clsFileFormatType.en_ResultType
        Try
            Select Case GetDocType(0, ocomp)
                Case "LC"
                    Select Case GetExtentionFile()
                        Case "DAT"
                            'Traitement du fichier de fin de journée
                            ocomp.StartTransaction()
                            Try
                                Me.OpenFile()
                                Dim fileLine As String
                                Dim aFileLine As String()
                                Dim FileStr As New StringReader(Me.FileString)
                                fileLine = FileStr.ReadLine
                                ' Columns are split on ';'. Every line has to have exactly 27
                                ' fields, and the first line that does not rolls back all lines
                                ' before it.
                                aFileLine = fileLine.Split(";"c)

                                While Not fileLine Is Nothing
                                    If aFileLine.Length <> 27 Then Throw New ExceptionPrestataire("Le fichier de fin de journée Chronopost n'a pas le bon format.")
                                    'Récupération du DG
                                    Dim oDoc As SAPbobsCOM.Documents = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                    ' Column 7 has the form DocEntry_PackageNumber. For example,
                                    ' "1234_2" loads delivery note 1234 and targets its package 2.
                                    ' A value with no underscore throws and rolls back. When the
                                    ' delivery note does not exist, the line is skipped with no
                                    ' detail row.
                                    If oDoc.GetByKey(CInt(aFileLine(7).Split("_"c)(0))) Then
                                        'Référencement du numéro de colis
                                        With oDoc.Packages
                                            ' Packages are searched by their Number value, not by
                                            ' their position in the collection.
                                            For i As Integer = 0 To .Count - 1
                                                .SetCurrentLine(i)
                                                If CInt(aFileLine(7).Split("_"c)(1)) = .Number Then
                                                    ' A parcel number is only written on an empty
                                                    ' package. A package that already has one throws, so
                                                    ' importing the same end-of-day file again fails and
                                                    ' rolls back instead of duplicating rows.
                                                    If .UserFields.Fields.Item("U_IXVINOR_EDI_CPNumCol").Value = "" Then
                                                        .UserFields.Fields.Item("U_IXVINOR_EDI_CPNumCol").Value = aFileLine(1)
                                                        If oDoc.Update <> 0 Then
                                                            Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents de base : " & ocomp.GetLastErrorDescription)
                                                        End If
                                                    Else
                                                        Throw New ExceptionSysteme("L'emballage du BL n°" & oDoc.DocNum.ToString & " a déjà un numéro de colis Chronopost (" & .UserFields.Fields.Item("U_IXVINOR_EDI_CPNumCol").Value.ToString & ")")
                                                    End If
                                                    ' Only the first matching package is updated. If no
                                                    ' package matches, the document is left as it is but
                                                    ' the detail row below is still added.
                                                    Exit For
                                                End If
                                            Next
                                        End With

                                        'Insertion des infos exp dans la nouvelle table
                                        Dim oUDT As SAPbobsCOM.UserTable = ocomp.UserTables.Item("IXVINOR_EDI_CPINFOEXP")

                                        ' The new Code is the current row count; for example, 12
                                        ' existing rows give Code "12". The count runs on the same
                                        ' company connection inside the transaction, so rows added
                                        ' for earlier lines of this file are counted, and
                                        ' consecutive lines get consecutive codes.
                                        strRequest = "SELECT COUNT(Code) AS 'CountCode' FROM [@IXVINOR_EDI_CPINFOEXP]"
                                        oRs.DoQuery(strRequest)
                                        If oRs.EoF Then
                                            oUDT.Code = "0"
                                            oUDT.Name = "0"
                                        Else
                                            oUDT.Code = oRs.Fields.Item("CountCode").Value.ToString
                                            oUDT.Name = oUDT.Code
                                        End If

                                        ' Columns 0 to 25 go to the table fields in order. Column
                                        ' 26 is not stored.
                                        oUDT.UserFields.Fields.Item("U_SiteCP").Value = aFileLine(0)
                                        oUDT.UserFields.Fields.Item("U_ObjCP").Value = aFileLine(1)
                                        oUDT.UserFields.Fields.Item("U_RefDest").Value = aFileLine(2)
                                        oUDT.UserFields.Fields.Item("U_Poids").Value = aFileLine(3)
                                        oUDT.UserFields.Fields.Item("U_CodePostal").Value = aFileLine(4)
                                        oUDT.UserFields.Fields.Item("U_Pays").Value = aFileLine(5)
                                        oUDT.UserFields.Fields.Item("U_RefExp1").Value = aFileLine(6)
                                        oUDT.UserFields.Fields.Item("U_RefExp2").Value = aFileLine(7)
                                        oUDT.UserFields.Fields.Item("U_ValeurAssure").Value = aFileLine(8)
                                        oUDT.UserFields.Fields.Item("U_MontantREP").Value = aFileLine(9)
                                        oUDT.UserFields.Fields.Item("U_PrixEnvoi").Value = aFileLine(10)
                                        oUDT.UserFields.Fields.Item("U_CodeDevise").Value = aFileLine(11)
                                        ' The last six characters of column 12 are read as DDMMYY:
                                        ' characters 5 and 6 plus 2000 give the year, characters 3
                                        ' and 4 the month, and characters 1 and 2 the day. Digits
                                        ' that do not form a valid date throw and roll the file
                                        ' back.
                                        Dim sTmp As String = Right(aFileLine(12), 6)
                                        oUDT.UserFields.Fields.Item("U_DateEnvoi").Value = New System.DateTime(CInt(Right(sTmp, 2)) + 2000, CInt(Right(Left(sTmp, 4), 2)), CInt(Left(sTmp, 2)))
                                        oUDT.UserFields.Fields.Item("U_HeureEnvoi").Value = aFileLine(13)
                                        oUDT.UserFields.Fields.Item("U_NomDest").Value = aFileLine(14)
                                        oUDT.UserFields.Fields.Item("U_CmpNomDest").Value = aFileLine(15)
                                        oUDT.UserFields.Fields.Item("U_Adresse1").Value = aFileLine(16)
                                        oUDT.UserFields.Fields.Item("U_Adresse2").Value = aFileLine(17)
                                        oUDT.UserFields.Fields.Item("U_VilleDest").Value = aFileLine(18)
                                        oUDT.UserFields.Fields.Item("U_TelDest").Value = aFileLine(19)
                                        oUDT.UserFields.Fields.Item("U_EmailDest").Value = aFileLine(20)
                                        oUDT.UserFields.Fields.Item("U_NumCompteExp").Value = aFileLine(21)
                                        oUDT.UserFields.Fields.Item("U_NumColisRetour").Value = aFileLine(22)
                                        oUDT.UserFields.Fields.Item("U_JourLiv").Value = aFileLine(23)
                                        oUDT.UserFields.Fields.Item("U_ItemCodeCP").Value = aFileLine(24)
                                        oUDT.UserFields.Fields.Item("U_ItemCodeGeo").Value = aFileLine(25)
                                        ' A failed insert throws, and the Catch below rolls back
                                        ' every update made so far for this file.
                                        If oUDT.Add <> 0 Then Throw New ExceptionSysteme("Erreur lors de l'ajout dans la table 'IXVINOR_EDI_CPINFOEXP' : " & ocomp.GetLastErrorDescription)

                                        modFileFormatTools.ReleaseComObject(oUDT)
                                    End If
                                    fileLine = FileStr.ReadLine
                                    If Not fileLine Is Nothing Then aFileLine = fileLine.Split(";"c)
                                End While
                                ' Commit happens only after the last line has been handled.
                                ocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                            Catch ex As Exception
                                ' Rolls back, then raises the message again as ExceptionSysteme.
                                ' The 27-field format error therefore leaves this method as
                                ' ExceptionSysteme, not ExceptionPrestataire.
                                ocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                Throw New ExceptionSysteme(ex.Message)
                            End Try
                        ' A tracking CSV yields exactly one row: only its first line is read, and
                        ' it is inserted with no transaction.
                        Case "CSV"
                            Me.OpenFile()
                            Dim line As String
                            Dim aLine As String()
                            Dim fileStr As New StringReader(Me.FileString)
                            line = fileStr.ReadLine
                            aLine = line.Split(";"c)
                            ' The first line has to split into exactly 13 fields, otherwise
                            ' nothing is written.
                            If aLine.Length <> 13 Then Throw New ExceptionPrestataire("Le fichier de fin de journée Chronopost n'a pas le bon format.")

                            Dim oUDT As SAPbobsCOM.UserTable = ocomp.UserTables.Item("IXVINOR_EDI_CPSUIVI")

                            ' Same Code rule as the detail table: the new row's Code is the number
                            ' of rows already present.
                            strRequest = "SELECT COUNT(Code) AS 'CountCode' FROM [@IXVINOR_EDI_CPSUIVI]"
                            oRs.DoQuery(strRequest)
                            If oRs.EoF Then
                                oUDT.Code = "0"
                                oUDT.Name = "0"
                            Else
                                oUDT.Code = oRs.Fields.Item("CountCode").Value.ToString
                                oUDT.Name = oUDT.Code
                            End If

                            oUDT.UserFields.Fields.Item("U_NumCpt").Value = aLine(0)
                            oUDT.UserFields.Fields.Item("U_SouCpt").Value = aLine(1)
                            ' For column 2, the first two characters go to the week field. The
                            ' last six are read as YYMMDD, the reverse of the end-of-day file's
                            ' DDMMYY: characters 1 and 2 plus 2000 give the year, characters 3 and
                            ' 4 the month, and characters 5 and 6 the day.
                            oUDT.UserFields.Fields.Item("U_DatDep_Sem").Value = Left(aLine(2), 2)
                            Dim sTempo As String = Right(aLine(2), 6)
                            Dim sdateTemp As New System.DateTime(CInt(Left(sTempo, 2)) + 2000, CInt(Right(Left(sTempo, 4), 2)), CInt(Right(sTempo, 2)))
                            oUDT.UserFields.Fields.Item("U_DatDep_Date").Value = sdateTemp
                            oUDT.UserFields.Fields.Item("U_RefExp").Value = aLine(3)
                            oUDT.UserFields.Fields.Item("U_RefDes").Value = aLine(4)
                            oUDT.UserFields.Fields.Item("U_NumLtChr").Value = aLine(5)
                            oUDT.UserFields.Fields.Item("U_IdColCli").Value = aLine(6)
                            ' Status and reason codes are stored as received; these fields are
                            ' linked to the event code table.
                            oUDT.UserFields.Fields.Item("U_Statut").Value = aLine(7)
                            oUDT.UserFields.Fields.Item("U_Raison").Value = aLine(8)
                            ' Column 9 is split the same way as column 2: a two-character week,
                            ' then a YYMMDD date.
                            oUDT.UserFields.Fields.Item("U_DatEvt_Sem").Value = Left(aLine(9), 2)
                            sTempo = Right(aLine(9), 6)
                            sdateTemp = New System.DateTime(CInt(Left(sTempo, 2)) + 2000, CInt(Right(Left(sTempo, 4), 2)), CInt(Right(sTempo, 2)))
                            oUDT.UserFields.Fields.Item("U_DatEvt_Date").Value = sdateTemp
                            ' Four digits become hours and minutes, for example "1435" gives
                            ' "14:35".
                            oUDT.UserFields.Fields.Item("U_HeuEvt").Value = Left(aLine(10), 2) + ":" + Right(aLine(10), 2)
                            oUDT.UserFields.Fields.Item("U_CodePosEvt").Value = aLine(11)
                            oUDT.UserFields.Fields.Item("U_NomRec").Value = aLine(12)

                            If oUDT.Add <> 0 Then Throw New ExceptionSysteme("Erreur lors de l'ajout dans la table 'IXVINOR_EDI_CPSUIVI' : " & ocomp.GetLastErrorDescription)
                            modFileFormatTools.ReleaseComObject(oUDT)
                    End Select
                ' Only reached when GetDocType returns something other than "LC". The recordset is
                ' released before the early return.
                Case Else
                    modFileFormatTools.ReleaseComObject(oRs)
                    Return clsFileFormatType.en_ResultType.Ignore
            End Select
            ' Done is also returned when the extension is neither DAT nor CSV, because the inner
            ' Select then matches nothing and writes nothing.
            Result = clsFileFormatType.en_ResultType.Done
            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            Me.LastErrorString = ex.Message
            Throw ex
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Base document type code, the same "LC" that GetDocType gives.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return "LC"
    End Function

    ''' <summary>
    ''' Left empty because master data is disabled for this format in the constructor.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    ''' <summary>
    ''' Empty for the same reason: this format imports no master data.
    ''' </summary>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub
End Class
