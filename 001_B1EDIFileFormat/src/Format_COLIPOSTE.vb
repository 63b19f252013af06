Option Strict Off
Option Explicit On
Imports System.IO
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets

''' <summary>
''' Export and import format for a parcel carrier. Export turns each sales delivery into
''' semicolon-separated package lines and groups them under a header line called a bordereau,
''' numbered per day. Import reads the carrier's tracking event lines into a user table. An export
''' batch runs in this order: set DirectoryName, call GenereDoc once per delivery, which writes
''' "&lt;DocEntry&gt;.txt", call CommitExport per delivery, then call ConcatFiles to merge
''' everything. CheckInstall and CheckSQLInstall must have run first, because the export query reads
''' the user fields, SQL functions and procedure that they create.
''' </summary>
Public Class Format_COLIPOSTE
    Inherits clsFileFormatType
    ''' <summary>
    ''' Bordereau number for the current batch. The DirectoryName setter loads it from the
    ''' NUMBORCOLI setting. GenereDoc writes it into the header line, CommitExport stamps it on each
    ''' exported document, and ConcatFiles saves the value plus one as the next number.
    ''' </summary>
    Private NextNumBordereau As Integer = 0
    ''' <summary>
    ''' Header line of the batch, starting with "BBB001;". An empty string means it has not been
    ''' built yet: the first GenereDoc of a batch builds it and ConcatFiles writes it once at the
    ''' top of the merged file. The DirectoryName setter empties it again.
    ''' </summary>
    Private BorderauStr As String = ""
    ''' <summary>
    ''' Client identifier taken from the export query's CodeClient column when the header is built.
    ''' ConcatFiles uses it as the first part of the output file name, so it stays empty if no
    ''' header was built in this instance.
    ''' </summary>
    Private CodeClient As String = ""

    ''' <summary>
    ''' Constant False, whatever the company or document.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Capability flags read by the base class. isConcatenable goes with the ConcatFiles override
    ''' below, and isMasterDataEnabled False matches the empty master-data methods at the end of the
    ''' class.
    ''' </summary>
    Public Sub New()
        FormatID = "COLIPOSTE"
        FormatName = "ColiPoste"
        isExportable = True
        isImportable = True
        isConcatenable = True
        isMasterDataEnabled = False
        updateCloturedDocs = True
    End Sub
    ''' <summary>
    ''' Constant False: the import path (UpdateDoc) writes tracking events only and handles no tax
    ''' data.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Setting the directory also starts a new export batch: the day's counter is loaded and the
    ''' header is cleared.
    ''' </summary>
    Public Overrides Property DirectoryName As String
        Get
            Return MyBase.DirectoryName
        End Get
        Set(ByVal Value As String)
            MyBase.DirectoryName = Value
            ' The counter is kept per day. The settings hold the date of the last batch as
            ' dd/MM/yyyy text. When today's text differs, today is saved and the counter is reset
            ' to 1, so bordereau numbers restart at 1 every day. Example: the stored date is the
            ' previous day with NUMBORCOLI at 7, so after this block the stored date is today and
            ' the counter is 1.
            If GlobalGetSetting(AppName, "Exports", "DATEBORCOLI", "", Nothing) <> Format(Now, "dd/MM/yyyy") Then
                GlobalSaveSetting(AppName, "Exports", "DATEBORCOLI", Format(Now, "dd/MM/yyyy"), Nothing)
                GlobalSaveSetting(AppName, "Exports", "NUMBORCOLI", 1, Nothing)
            End If
            ' The counter is only read here. Only ConcatFiles saves NextNumBordereau + 1, so
            ' setting DirectoryName several times before ConcatFiles reuses the same number.
            NextNumBordereau = GlobalGetSetting(AppName, "Exports", "NUMBORCOLI", 1, Nothing)
            ' Clearing the header makes the next GenereDoc rebuild it with the number just loaded,
            ' instead of keeping a previous batch's number.
            BorderauStr = ""
        End Set
    End Property

    ''' <summary>
    ''' Creates the user tables and fields used by the export query and the tracking import, each
    ''' one only when it is missing. When an Add fails, the COM metadata object is released before
    ''' ExceptionSysteme is thrown with the company's last error, so install stops at the first
    ''' failing object. A later call skips whatever already exists and continues from there.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        Dim oUserTable As SAPbobsCOM.UserTablesMD
        Dim oUserField As SAPbobsCOM.UserFieldsMD

        ' Pickup point table. It must exist before the ORDR field IXVINOR_EDI_CPPoint further
        ' down, because that field is linked to this table.
        If Not SBOTools.UDTExists("IXVINOR_EDI_SCPOINT") Then
            oUserTable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_EDI_SCPOINT"
            oUserTable.TableDescription = "Point de retrait La Poste"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserTable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If
        ' Columns of the pickup point table. The export function reads ZipCode as the delivery zip
        ' for non-home product codes, and reads LotAch, DistrSort and TriVersion for the routing
        ' block.
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "Name") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "Name"
            oUserField.Description = "Nom du point de retrait"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "Building") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "Building"
            oUserField.Description = "Immeuble/etage/Batiment"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "Street") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "Street"
            oUserField.Description = "Rue"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "Adresse3") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "Adresse3"
            oUserField.Description = "Lieu dit / Service Distrib"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' ZipCode is only 10 characters. GenereDoc passes the chosen zip through BuildStr with a
        ' limit of 9, so a longer value fails the export of that delivery.
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "ZipCode") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "ZipCode"
            oUserField.Description = "Code postal"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "City") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "City"
            oUserField.Description = "Ville"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' LotAch, DistrSort and TriVersion only feed the routing info field of a package line.
        ' GenereDoc adds that block only when LotAch is not empty. A non-empty DistrSort also
        ' makes the export function replace the pickup point zip with a fixed zip inside PCH.
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "LotAch") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "LotAch"
            oUserField.Description = "Lot acheminement"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "DistrSort") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "DistrSort"
            oUserField.Description = "Distribution Sort"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCPOINT", "TriVersion") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCPOINT"
            oUserField.Name = "TriVersion"
            oUserField.Description = "Version plan de tri"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Bordereau number stamped by CommitExport. Document-level fields are created on ORDR but
        ' read from ODLN, because SAP Business One shares marketing-document user fields across
        ' the document tables.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPSCBord") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPSCBord"
            oUserField.Description = "Numéro de bordereau"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserField.EditSize = 5
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Customer type, PRO or PAR. In the export, PRO puts the card name, cut to 35 characters,
        ' into the company name field and leaves Adr1 empty. Any other value leaves the company
        ' name empty and puts the delivery building into Adr1.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPTyPart") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPTyPart"
            oUserField.Description = "Type client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 3
            oUserField.ValidValues.Value = "PRO"
            oUserField.ValidValues.Description = "Professionel"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "PAR"
            oUserField.ValidValues.Description = "Particulier"
            ' Mandatory with PRO as the default, so documents that never set the field still fall
            ' into the PRO branch of the export query.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "PRO"

            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Civility, first name and last name. GenereDoc rejects the delivery if any of the three
        ' is empty. It joins them with backticks into one field of at most 35 characters, so the
        ' three lengths plus 2 separators must stay within 35. Example: 3 + 10 + 20 + 2 = 35
        ' passes, while one more character fails.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPCtcDesC") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPCtcDesC"
            oUserField.Description = "Civ. du client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 3
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPCtcDesN") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPCtcDesN"
            oUserField.Description = "Nom du client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 35
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPCtcDesP") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPCtcDesP"
            oUserField.Description = "Prénom du client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 35
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' The phone is written twice on each package line: as an optional phone and as a mandatory
        ' mobile. An empty phone therefore fails the export even though this field itself is
        ' optional.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPTelDes") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPTelDes"
            oUserField.Description = "Téléphone du client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 20
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' The email is mandatory in the export, because BuildStr is called with allowNull False
        ' and a limit of 80. This field holds at most 35 characters.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPMelDes") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPMelDes"
            oUserField.Description = "Email du client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 35
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Door code, building code and intercom are exported as optional fields. Their BuildStr
        ' limits of 8, 8 and 30 match these sizes.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPPorte") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPPorte"
            oUserField.Description = "Code porte client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 8
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPPorte2") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPPorte2"
            oUserField.Description = "Code batiment client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 8
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPInter") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPInter"
            oUserField.Description = "Id. Interphone client final"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 30
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Holds a Code of the pickup point table. The export function left-joins on it, so an
        ' unknown or empty code gives null pickup columns instead of dropping the package row.
        If Not SBOTools.UDFExists("ORDR", "IXVINOR_EDI_CPPoint") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_EDI_CPPoint"
            oUserField.Description = "Point de retrait coliposte"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 30
            oUserField.LinkedTable = "IXVINOR_EDI_SCPOINT"
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' Carrier product code for each shipping type. The export query keeps only deliveries
        ' whose shipping type has a non-empty code. The codes 6A, 6Q, 6C, 6K and 6T take the
        ' delivery address zip and an optional pickup point. Every other code takes the pickup
        ' point zip, and the pickup point becomes mandatory.
        If Not SBOTools.UDFExists("OSHP", "IXVINOR_SCPCode") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OSHP"
            oUserField.Name = "IXVINOR_SCPCode"
            oUserField.Description = "Code produit coliposte"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 2
            oUserField.ValidValues.Value = "6A"
            oUserField.ValidValues.Description = "Domicile sans signature"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6Q"
            oUserField.ValidValues.Description = "Domicile sans signature"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6C"
            oUserField.ValidValues.Description = "Domicile avec signature"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6K"
            oUserField.ValidValues.Description = "Domicile sur rdv"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6T"
            oUserField.ValidValues.Description = "Domicile sur rdv"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6H"
            oUserField.ValidValues.Description = "Bureau de poste choisi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6R"
            oUserField.ValidValues.Description = "Bureau de poste choisi"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6J"
            oUserField.ValidValues.Description = "Cityssimo"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6S"
            oUserField.ValidValues.Description = "Cityssimo"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6M"
            oUserField.ValidValues.Description = "Mon commerçant"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6W"
            oUserField.ValidValues.Description = "Mon commerçant"
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Prefix, next number and limit drive the procedure IXVINOR_CP_spCalcNUMCOLIS. The parcel
        ' number is the prefix followed by the counter padded with zeros, and it is assigned only
        ' while the next number is at most the limit.
        If Not SBOTools.UDFExists("OSHP", "IXVINOR_SCPrefixe") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OSHP"
            oUserField.Name = "IXVINOR_SCPrefixe"
            oUserField.Description = "Prefixe coliposte"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("OSHP", "IXVINOR_SCNextNo") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OSHP"
            oUserField.Name = "IXVINOR_SCNextNo"
            oUserField.Description = "Prochain numéro coliposte"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserField.EditSize = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("OSHP", "IXVINOR_SCLimit") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OSHP"
            oUserField.Name = "IXVINOR_SCLimit"
            oUserField.Description = "Dernier numéro coliposte"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserField.EditSize = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' Per-package parcel number. The numbering procedure fills the DLN7 copy with exactly 10
        ' characters. The export treats an empty value as "not yet numbered".
        If Not SBOTools.UDFExists("RDR7", "IXVINOR_EDI_CPNumCol") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "RDR7"
            oUserField.Name = "IXVINOR_EDI_CPNumCol"
            oUserField.Description = "Numéro de colis supp."
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 13
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' Tracking events table filled by UpdateDoc. Each inserted row gets the same sequential
        ' number as its Code and its Name.
        If Not SBOTools.UDTExists("IXVINOR_EDI_SCSUIVI") Then
            oUserTable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTable.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserTable.TableDescription = "Suivi évenement La Poste"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserTable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If
        ' Produit and Colis match fields 1 and 2 of a tracking line. GetBaseNum joins them back to
        ' a delivery through the shipping type's product code and the package's parcel number.
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "Produit") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "Produit"
            oUserField.Description = "Produit"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 2
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "Colis") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "Colis"
            oUserField.Description = "Colis"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' CodeEvt holds fields 4 and 5 of a tracking line joined without a separator, so the two
        ' together must fit in 6 characters.
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "CodeEvt") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "CodeEvt"
            oUserField.Description = "Code Evenement"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 6
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "DateEvt") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "DateEvt"
            oUserField.Description = "Date Evenement"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Time subtype. UpdateDoc fills it with the text that follows the first 8 characters of
        ' field 6 of a tracking line.
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "HeureEvt") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "HeureEvt"
            oUserField.Description = "Heure Evenement"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "Infos") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "Infos"
            oUserField.Description = "Infos"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 70
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_SCSUIVI", "EDIExpDate") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "IXVINOR_EDI_SCSUIVI"
            oUserField.Name = "EDIExpDate"
            oUserField.Description = "Suivi BL : Date Envoi"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
    End Sub
    ''' <summary>
    ''' Last step of a batch: merges the per-delivery files under the header, writes a control file,
    ''' and leaves only those two names in the file list.
    ''' </summary>
    Public Overrides Sub ConcatFiles()
        'Incrementation du compteur de bordereau
        GlobalSaveSetting(AppName, "Exports", "NUMBORCOLI", NextNumBordereau + 1, Nothing)

        Dim fi As System.IO.FileInfo
        ' Name pattern "<CodeClient>.<yyyyMMdd>.<HHmm>" with no extension. Example: client C1 at
        ' 14:05 gives "C1.<today>.1405". Two batches in the same minute produce the same name.
        Dim OutFile As String = CodeClient & "." & Format(Now, "yyyyMMdd") & "." & Format(Now, "HHmm")
        Dim Control = "control.file"
        ' ISO-8859-1 matches the encoding GenereDoc writes with, so accented characters pass
        ' through the merge unchanged.
        Dim OutWriter = New System.IO.StreamWriter(Dir & "\" & OutFile, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        Try
            ' Empties the file list. Only the output and control names are put back at the end, so
            ' the per-delivery .txt names are no longer listed.
            File.Clear()
            ' The header goes first and only once. Every detail line that follows belongs to this
            ' bordereau number.
            OutWriter.Write(BorderauStr + vbCrLf)
            ' Every .txt file in the directory is merged, including files left over from earlier
            ' runs. The order follows Directory.GetFiles.
            For Each currentFile As String In Directory.GetFiles(Dir)
                If currentFile.ToUpper.EndsWith(".TXT") Then
                    If String.Concat(Dir, OutFile).Replace("/", "\") = currentFile.Replace("/", "\") Then
                        Continue For
                    End If
                    ' Each per-delivery file already ends every package line with CRLF, so the
                    ' files are appended back to back without separators.
                    OutWriter.Write(FileRead(currentFile, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"), True))
                End If
            Next currentFile
        Finally
            ' Closed in Finally, so the output file is released even when a read fails. The
            ' exception then reaches the caller and no control file is written.
            OutWriter.Close()
        End Try
        ' The control file is always named control.file and is overwritten by each batch. Its only
        ' content is "<output name> <size in bytes>".
        OutWriter = New System.IO.StreamWriter(Dir & "\" & Control, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        ' The size is read after the writer is closed, so it counts all the flushed bytes of the
        ' merged file.
        fi = New System.IO.FileInfo(Dir & "\" & OutFile)
        OutWriter.Write(OutFile & " " & fi.Length.ToString)
        OutWriter.Close()
        ' The list was just cleared, so the output name and then the control name go to the next
        ' free index, one after the other.
        Me(File.Count) = OutFile
        Me(File.Count) = Control
    End Sub
    ''' <summary>
    ''' Creates the SQL Server scalar functions, the table function and the numbering procedure,
    ''' each only when sys.objects does not list it. The helpers are created before the functions
    ''' that call them.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        ' Check digit for parcel and PCH numbers. Counting from the right over the @len last
        ' characters, odd positions weigh 3 and even positions weigh 1. The result is 10 minus the
        ' sum mod 10, or 0 when the sum is a multiple of 10. Example: "1234567890" with @len 10
        ' gives 0·3+9+8·3+7+6·3+5+4·3+3+2·3+1 = 85, so the result is 5. Callers pass 10 for code
        ' plus parcel number, which keeps the two-character product code outside the summed range.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_CP_fnCheckSum_Colis_PCH]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            cn.Execute("CREATE function [dbo].[IXVINOR_CP_fnCheckSum_Colis_PCH](@val nvarchar(30), @len int) returns int " & vbCrLf &
                 "as  " & vbCrLf &
                 "--Fonction de calcul des checksum du numéro colis et prise en charge coliposte " & vbCrLf &
                 "begin  " & vbCrLf &
                 "declare @i integer = 1 " & vbCrLf &
                 "declare @pds integer = 0 " & vbCrLf &
                 "while @i <= @len  " & vbCrLf &
                 vbTab & "select @pds=@pds+CAST(Left(RIGHT(@val,@i),1) as int)*case when @i%2 = 0 then 1 else 3 end, @i=@i+1 " & vbCrLf &
                 "declare @ret integer = 0 " & vbCrLf &
                 "if @pds%10 <> 0  " & vbCrLf &
                 vbTab & "set @ret=10-@pds%10 " & vbCrLf &
                 "return @ret " & vbCrLf &
                 "end")
        End If

        ' Converts a number from 0 to 99 into one character: 0 to 94 become nchar(value+32) and 95
        ' to 99 become nchar(value+105). Examples: 7 gives nchar(39) and 97 gives nchar(202). Any
        ' value outside that range returns null, and that would null the whole built string.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_Code128_fnTableC_Resx]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            cn.Execute("CREATE function [dbo].[IXVINOR_Code128_fnTableC_Resx] (@value int) returns nchar(1) as" & vbCrLf &
                  "begin" & vbCrLf &
                  "--fontion permettant de coder les nombre de 0 à 99 dans la table C de la norme Code 128 " & vbCrLf &
                  "return (select case @value when 0 then nchar(32) when 1 then nchar(33) when 2 then nchar(34) when 3 then nchar(35) when 4 then nchar(36) when 5 then nchar(37)" & vbCrLf &
                  "when 6 then nchar(38) when 7 then nchar(39) when 8 then nchar(40) when 9 then nchar(41) when 10 then nchar(42) when 11 then nchar(43) when 12 then nchar(44)" & vbCrLf &
                  "when 13 then nchar(45) when 14 then nchar(46) when 15 then nchar(47) when 16 then nchar(48) when 17 then nchar(49) when 18 then nchar(50) when 19 then nchar(51)" & vbCrLf &
                  "when 20 then nchar(52) when 21 then nchar(53) when 22 then nchar(54) when 23 then nchar(55) when 24 then nchar(56) when 25 then nchar(57) when 26 then nchar(58)" & vbCrLf &
                  "when 27 then nchar(59) when 28 then nchar(60) when 29 then nchar(61) when 30 then nchar(62) when 31 then nchar(63) when 32 then nchar(64) when 33 then nchar(65)" & vbCrLf &
                  "when 34 then nchar(66) when 35 then nchar(67) when 36 then nchar(68) when 37 then nchar(69) when 38 then nchar(70) when 39 then nchar(71) when 40 then nchar(72)" & vbCrLf &
                  "when 41 then nchar(73) when 42 then nchar(74) when 43 then nchar(75) when 44 then nchar(76) when 45 then nchar(77) when 46 then nchar(78) when 47 then nchar(79)" & vbCrLf &
                  "when 48 then nchar(80) when 49 then nchar(81) when 50 then nchar(82) when 51 then nchar(83) when 52 then nchar(84) when 53 then nchar(85) when 54 then nchar(86)" & vbCrLf &
                  "when 55 then nchar(87) when 56 then nchar(88) when 57 then nchar(89) when 58 then nchar(90) when 59 then nchar(91) when 60 then nchar(92) when 61 then nchar(93)" & vbCrLf &
                  "when 62 then nchar(94) when 63 then nchar(95) when 64 then nchar(96) when 65 then nchar(97) when 66 then nchar(98) when 67 then nchar(99) when 68 then nchar(100)" & vbCrLf &
                  "when 69 then nchar(101) when 70 then nchar(102) when 71 then nchar(103) when 72 then nchar(104) when 73 then nchar(105) when 74 then nchar(106) when 75 then nchar(107)" & vbCrLf &
                  "when 76 then nchar(108) when 77 then nchar(109) when 78 then nchar(110) when 79 then nchar(111) when 80 then nchar(112) when 81 then nchar(113) when 82 then nchar(114)" & vbCrLf &
                  "when 83 then nchar(115) when 84 then nchar(116) when 85 then nchar(117) when 86 then nchar(118) when 87 then nchar(119) when 88 then nchar(120) when 89 then nchar(121)" & vbCrLf &
                  "when 90 then nchar(122) when 91 then nchar(123) when 92 then nchar(124) when 93 then nchar(125) when 94 then nchar(126) when 95 then nchar(200) when 96 then nchar(201)" & vbCrLf &
                  "when 97 then nchar(202) when 98 then nchar(203) when 99 then nchar(204) end ) " & vbCrLf &
                  "end")

        End If
        ' Routing key. A running value starts at 36. Each character adds its digit, or its
        ' upper-case ASCII code minus 55 for a letter (A counts 10). The value is then reduced by
        ' 36 when above 36, doubled, and reduced by 37 when above 36. The result is 37 minus the
        ' final value, with 36 becoming 0, returned as a digit or as a letter from 10 up. Example
        ' "A": 36+10=46, 46-36=10, doubled 20, 37-20=17, so the key is char(72), "H".
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_CP_fnCheckSum_Routage]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            cn.Execute("CREATE function [dbo].[IXVINOR_CP_fnCheckSum_Routage](@route as nvarchar(27)) returns char(1) " & vbCrLf &
                  "as " & vbCrLf &
                  "--fontion de calcul du checksum du code barre de routage coliposte " & vbCrLf &
                  "begin  " & vbCrLf &
                  "declare @i as integer=1 " & vbCrLf &
                  "declare @checksum as integer= 36 " & vbCrLf &
                  "declare @mod as integer= 36 " & vbCrLf &
                  "while @i<=LEN(@route) " & vbCrLf &
                  "begin " & vbCrLf &
                  vbTab & "if ISNUMERIC (right(LEFT(@route,@i),1))=1  " & vbCrLf &
                  vbTab & vbTab & "set @checksum=@checksum+cast(right(LEFT(@route,@i),1)as int) " & vbCrLf &
                  vbTab & "else " & vbCrLf &
                  vbTab & vbTab & "set @checksum=@checksum+ASCII(UPPER(right(LEFT(@route,@i),1)))-55 " & vbCrLf &
                  vbTab & "if @checksum>@mod set @checksum=@checksum-@mod  " & vbCrLf &
                  vbTab & "set @checksum=@checksum*2 " & vbCrLf &
                  vbTab & "if @checksum>@mod set @checksum=@checksum-@mod -1 " & vbCrLf &
                  vbTab & "set @i=@i+1 " & vbCrLf &
                  "end " & vbCrLf &
                  "set @checksum=@mod+1-@checksum " & vbCrLf &
                  "if @checksum=@mod set @checksum=0 " & vbCrLf &
                  "return case when @checksum>=10 then char(@checksum+55) else cast(@checksum as char(1)) end  " & vbCrLf &
                  "end")
        End If
        ' Code 128 text for the 24-character PCH. It writes nchar(209), the first 8 characters as
        ' they are, and nchar(204), then the last 16 digits as 8 pairs through the table C helper,
        ' then nchar(205) with nothing left after it. The check character is weighted: each
        ' character's value is its code minus 32 when below 127, otherwise minus 105. The first
        ' character counts once and character i counts i-1 times, and the sum mod 103 is mapped
        ' back by adding 32 below 95, otherwise 105. Example: a leading nchar(209) counts 104.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_CP_fnBuildStr128_PriseEnCharge]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            cn.Execute("CREATE FUNCTION [dbo].[IXVINOR_CP_fnBuildStr128_PriseEnCharge](@val char(24)) returns nvarchar(40)  " & vbCrLf &
                  "as   " & vbCrLf &
                  "--fontion de transcription du code barre de prise en charge coliposte pour la police code 128.ttf " & vbCrLf &
                  "begin   " & vbCrLf &
                  "Declare @ret as nvarchar(40)=''  " & vbCrLf &
                  "  " & vbCrLf &
                  "Declare @tmp as nvarchar(20)=right(@val,16)  " & vbCrLf &
                  "--start + les Deux premiers caractère en jeu B  " & vbCrLf &
                  "set @ret=@ret+nchar(209)+LEFT(@val, 8)+ NCHAR(0204) --(passage au code C)  " & vbCrLf &
                  "while len(@tmp)>1  " & vbCrLf &
                  "--les 16 digits dans la table C  " & vbCrLf &
                  "begin   " & vbCrLf &
                  vbTab & "select @ret=@ret+dbo.IXVINOR_Code128_fnTableC_Resx(LEFT(@tmp , 2)), @tmp=RIGHT(@tmp,len(@tmp)-2);   " & vbCrLf &
                  "end" & vbTab & "  " & vbCrLf &
                  "--(passage au code B) + le dernier digits en derniere position Table B   " & vbCrLf &
                  "set @ret=@ret+nchar(205)+@tmp  " & vbCrLf &
                  "  " & vbCrLf &
                  "Declare @i as integer=1  " & vbCrLf &
                  "Declare @pds as integer  " & vbCrLf &
                  "Declare @checksu as integer  " & vbCrLf &
                  "  " & vbCrLf &
                  "while @i<= Len(@ret)  " & vbCrLf &
                  "begin   " & vbCrLf &
                  "   select @pds = Ascii((LEFT(right(@ret, Len(@ret)-(@i-1)), 1)) COLLATE SQL_Latin1_General_CP1_CS_AS )   " & vbCrLf &
                  "   select @pds = case when  @pds < 127 then  @pds  - 32 else @pds- 105 end  " & vbCrLf &
                  "   If @i = 1 set @checksu = @pds  " & vbCrLf &
                  "   set @checksu = (@checksu + (@i - 1) * @pds)  " & vbCrLf &
                  "   set @i=@i+1  " & vbCrLf &
                  "end  " & vbCrLf &
                  "set @checksu = @checksu % 103  " & vbCrLf &
                  "--Calcul du code ASCII de la clé   " & vbCrLf &
                  "set @checksu = case when @checksu < 95 then @checksu + 32 else @checksu + 105 end   " & vbCrLf &
                  "--Ajout de la clé et du STOP " & vbCrLf &
                  "set @ret=@ret+nchar(@checksu)+nchar(211)  " & vbCrLf &
                  "return @ret  " & vbCrLf &
                  "end")
        End If
        ' Routing barcode text. The input is "%" plus the 27-character route, 28 characters in
        ' all. "%" is written as it is. Pairs are then taken while more than 19 characters remain,
        ' so 27 becomes 19 after 4 pairs covering the 7-digit zip and the first product code
        ' character. The next character, the second product code character that may be a letter,
        ' is written alone. The remaining 18 become 9 pairs, followed by the same weighted check
        ' character and stop.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_CP_fnBuildStr128_Routage]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            cn.Execute("CREATE FUNCTION [dbo].[IXVINOR_CP_fnBuildStr128_Routage] (@val nvarchar(40)) returns nvarchar(40)  " & vbCrLf &
                  "as   " & vbCrLf &
                  "--fontion de transcription du code barre de routage coliposte pour la police code 128.ttf " & vbCrLf &
                  "begin   " & vbCrLf &
                  "Declare @ret as nvarchar(40)=''  " & vbCrLf &
                  "  " & vbCrLf &
                  "Declare @tmp as nvarchar(40)=right(@val,len(@val)-1)  " & vbCrLf &
                  "--start   " & vbCrLf &
                  "--Table B pour le caractère numéro 1  " & vbCrLf &
                  "set @ret=@ret+nchar(209)+LEFT(@val, 1)+ NCHAR(0204)  " & vbCrLf &
                  "--Table C pour les 10 caractères suivants  " & vbCrLf &
                  "while len(@tmp)>19  " & vbCrLf &
                  "begin   " & vbCrLf &
                  vbTab & "select @ret=@ret+dbo.IXVINOR_Code128_fnTableC_Resx(LEFT(@tmp , 2)), @tmp=RIGHT(@tmp,len(@tmp)-2);   " & vbCrLf &
                  "end" & vbTab & "  " & vbCrLf &
                  "--Table B pour le caractère numéro 10  " & vbCrLf &
                  "set @ret=@ret+nchar(205)+left(@tmp,1)+ NCHAR(0204)   " & vbCrLf &
                  "--Table C pour le reste " & vbCrLf &
                  "set @tmp =right(@tmp,len(@tmp)-1)  " & vbCrLf &
                  "while len(@tmp)>0  " & vbCrLf &
                  "begin   " & vbCrLf &
                  vbTab & "select @ret=@ret+dbo.IXVINOR_Code128_fnTableC_Resx(LEFT(@tmp , 2)), @tmp=RIGHT(@tmp,len(@tmp)-2);   " & vbCrLf &
                  "end" & vbTab & "  " & vbCrLf &
                  "-->checksum  " & vbCrLf &
                  "Declare @i as integer=1  " & vbCrLf &
                  "Declare @pds as integer  " & vbCrLf &
                  "Declare @checksu as integer  " & vbCrLf &
                  "  " & vbCrLf &
                  "while @i<= Len(@ret)  " & vbCrLf &
                  "begin   " & vbCrLf &
                  "   select @pds = Ascii((LEFT(right(@ret, Len(@ret)-(@i-1)), 1)) COLLATE SQL_Latin1_General_CP1_CS_AS )   " & vbCrLf &
                  "   select @pds = case when  @pds < 127 then  @pds  - 32 else @pds- 105 end  " & vbCrLf &
                  "   If @i = 1 set @checksu = @pds  " & vbCrLf &
                  "   set @checksu = (@checksu + (@i - 1) * @pds)  " & vbCrLf &
                  "   set @i=@i+1  " & vbCrLf &
                  "end  " & vbCrLf &
                  "set @checksu = @checksu % 103  " & vbCrLf &
                  "--Calcul du code ASCII de la clé " & vbCrLf &
                  "set @checksu = case when @checksu < 95 then @checksu + 32 else @checksu + 105 end   " & vbCrLf &
                  "--Ajout de la clé et du STOP " & vbCrLf &
                  "set @ret=@ret+nchar(@checksu)+nchar(211)  " & vbCrLf &
                  "  " & vbCrLf &
                  "return @ret  " & vbCrLf &
                  "end")
        End If
        ' Parcel barcode text for 13 characters: product code, 10-character parcel number and
        ' check digit. The first 2 are written as they are. The last 11 give 5 pairs, and the
        ' final check digit is written alone after nchar(205). The weighted check character and
        ' stop follow.
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_CP_fnBuildStr128_Colis]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            cn.Execute("CREATE FUNCTION [dbo].[IXVINOR_CP_fnBuildStr128_Colis] (@val char(13)) returns nvarchar(20) " & vbCrLf &
                  "as  " & vbCrLf &
                  "--fontion de transcription du code barre de colis coliposte pour la police code 128.ttf " & vbCrLf &
                  "begin  " & vbCrLf &
                  "Declare @ret as nvarchar(20)='' " & vbCrLf &
                  "Declare @tmp as nvarchar(20)=right(@val,11) " & vbCrLf &
                  "--start + les Deux premiers caractère en jeu B " & vbCrLf &
                  "set @ret=@ret+nchar(209)+LEFT(@val, 2)+ NCHAR(0204) --(passage au code C) " & vbCrLf &
                  "while len(@tmp)>1 " & vbCrLf &
                  "--les 10 digits apres le code produits dans la table C " & vbCrLf &
                  "begin  " & vbCrLf &
                  vbTab & "select @ret=@ret+dbo.IXVINOR_Code128_fnTableC_Resx(LEFT(@tmp , 2)), @tmp=RIGHT(@tmp,len(@tmp)-2);  " & vbCrLf &
                  "end" & vbTab & " " & vbCrLf &
                  "--(passage au code B) + le dernier digits en derniere position Table B " & vbCrLf &
                  "set @ret=@ret+nchar(205)+@tmp " & vbCrLf &
                  " " & vbCrLf &
                  "Declare @i as integer=1 " & vbCrLf &
                  "Declare @pds as integer " & vbCrLf &
                  "Declare @checksu as integer " & vbCrLf &
                  " " & vbCrLf &
                  "while @i<= Len(@ret) " & vbCrLf &
                  "begin  " & vbCrLf &
                  "   select @pds = Ascii((LEFT(right(@ret, Len(@ret)-(@i-1)), 1)) COLLATE SQL_Latin1_General_CP1_CS_AS )  " & vbCrLf &
                  "   select @pds = case when  @pds < 127 then  @pds  - 32 else @pds- 105 end " & vbCrLf &
                  "   If @i = 1 set @checksu = @pds " & vbCrLf &
                  "   set @checksu = (@checksu + (@i - 1) * @pds) " & vbCrLf &
                  "   set @i=@i+1 " & vbCrLf &
                  "end " & vbCrLf &
                  "set @checksu = @checksu % 103 " & vbCrLf &
                  "--Calcul du code ASCII de la clé " & vbCrLf &
                  "set @checksu = case when @checksu < 95 then @checksu + 32 else @checksu + 105 end  " & vbCrLf &
                  "--Ajout de la clé et du STOP " & vbCrLf &
                  "set @ret=@ret+nchar(@checksu)+nchar(211) " & vbCrLf &
                  " " & vbCrLf &
                  "return @ret " & vbCrLf &
                  "end ")
        End If

        ' Table function returning one row per package of the delivery @docKey. A package is kept
        ' only when its shipping type has a product code and when the delivery has a DLN12 address
        ' row and item rows in DLN8 for that package. The outer select adds check digits, barcode
        ' strings and RefChargeur "DocNum-PackageNum".
        If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_EDI_fnCOLIPOSTE]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
            ' PCH is product code (2) + '1' + zip (5) + a fixed 6 digits + item weight/10 rounded
            ' (4) + '00' + '0' + '0' + last parcel digit, 23 characters. FULLPCH adds a check
            ' digit over the rightmost 15, giving 24. Example: an item weight of 1234 gives
            ' round(123.4) = "0123". The route is the zip padded to 7 + code + parcel + check
            ' digit + '0' + a fixed 6 digits, 27 characters. Poids is the package type weight
            ' times 1000 plus the item weight, while PCH uses only the item weight.
            cn.Execute("CREATE Function [dbo].[IXVINOR_EDI_fnCOLIPOSTE] (@docKey int) returns table " & vbCrLf &
                  "as  " & vbCrLf &
                  "return " & vbCrLf &
                  "select *,  " & vbCrLf &
                  "PCH+cast(dbo.IXVINOR_CP_fnCheckSum_Colis_PCH(PCH,15) as char(1)) as FULLPCH, " & vbCrLf &
                  "dbo.IXVINOR_CP_fnBuildStr128_PriseEnCharge(PCH+cast(dbo.IXVINOR_CP_fnCheckSum_Colis_PCH(PCH,15) as char(1))) as STR_128_CAB_PCH, " & vbCrLf &
                  "dbo.IXVINOR_CP_fnBuildStr128_Colis(CodeProduit+NoColis+cast(dbo.IXVINOR_CP_fnCheckSum_Colis_PCH(CodeProduit+NoColis,10)as CHAR(1)))as STR_128_CAB_SUIVI, " & vbCrLf &
                  "CodeProduit+NoColis+cast(dbo.IXVINOR_CP_fnCheckSum_Colis_PCH(CodeProduit+NoColis,10)as CHAR(1)) as 'FullColis',  " & vbCrLf &
                  "dbo.IXVINOR_CP_fnCheckSum_Routage(route) as routekey,  " & vbCrLf &
                  "dbo.[IXVINOR_CP_fnBuildStr128_Routage]('%'+route) as STR_128_CAB_ROUTE, " & vbCrLf &
                  "cast(v.DocNum as nvarchar(15))+'-'+cast(v.PackageNum as nvarchar(15)) 'RefChargeur' " & vbCrLf &
                  "from ( " & vbCrLf &
                  "Select T1.DocEntry, T1.DocNum  , T3.PackageNum , " & vbCrLf &
                  "--Zones Fixe pour édition de la ligne de définition du bordereau " & vbCrLf &
                  "'810258' as 'CodeClient',  " & vbCrLf &
                  "'354050' as 'SiteCharge',  " & vbCrLf &
                  "'LE RHEU RENNES PFC' as 'NomSiteCharge',  " & vbCrLf &
                  "'' as 'Commercial',  " & vbCrLf &
                  "--Fin zones fixes " & vbCrLf &
                  "T2.U_IXVINOR_SCPCode 'CodeProduit',  " & vbCrLf &
                  "T3.U_IXVINOR_EDI_CPNumCol as 'NoColis',  " & vbCrLf &
                  "T2.U_IXVINOR_SCPCode+'1'+right('00000'+isnull(CASE when T2.U_IXVINOR_SCPCode IN('6A','6Q','6C','6K','6T') then  T8.ZipCodeS else case when isnull(T7.U_DistrSort,'')='' then T7.U_ZipCode else '91500' end end,'0') ,5)+'810258'+ " & vbCrLf &
                  "RIGHT('0000'+cast(cast(round(isnull(V1.Poids, 0)/10,0) as int) as nvarchar(4)),4)+'00'+'0'+'0'+right(T3.U_IXVINOR_EDI_CPNumCol, 1) as PCH, " & vbCrLf &
                  "right('0000000'+isnull(CASE when T2.U_IXVINOR_SCPCode IN('6A','6Q','6C','6K','6T') then  T8.ZipCodeS else T7.U_ZipCode end,'0') ,7)+T2.U_IXVINOR_SCPCode +T3.U_IXVINOR_EDI_CPNumCol+cast(dbo.IXVINOR_CP_fnCheckSum_Colis_PCH(T2.U_IXVINOR_SCPCode +T3.U_IXVINOR_EDI_CPNumCol,10)as CHAR(1)) +'0'+'849250' as route,  " & vbCrLf &
                  "(T4.U_IXVINOR_B1P_Wght*1000.0) + V1.Poids Poids ,  " & vbCrLf &
                  "CASE when T2.U_IXVINOR_SCPCode IN('6A','6Q','6C','6K','6T') then  T8.ZipCodeS else T7.U_ZipCode end 'ZipCodeLiv', " & vbCrLf &
                  "T1.U_IXVINOR_EDI_CPCtcDesC 'Civ',  " & vbCrLf &
                  "T1.U_IXVINOR_EDI_CPCtcDesP 'Prenom', " & vbCrLf &
                  "T1.U_IXVINOR_EDI_CPCtcDesN 'Nom', " & vbCrLf &
                  "left(CASE when T1.U_IXVINOR_EDI_CPTyPart='PRO' then CardName else '' end, 35) 'RSoc', " & vbCrLf &
                  "CASE when T1.U_IXVINOR_EDI_CPTyPart<>'PRO' then T8.BuildingS   else '' end 'Adr1', " & vbCrLf &
                  "T8.BlockS 'Adr2', " & vbCrLf &
                  "T8.StreetS 'Adr3', " & vbCrLf &
                  "'' 'Adr4', " & vbCrLf &
                  "T8.ZipCodeS  'ZipCode', " & vbCrLf &
                  "T8.CityS   'City', " & vbCrLf &
                  "isnull(T1.U_IXVINOR_EDI_CPPorte,'') 'Porte', " & vbCrLf &
                  "isnull(T1.U_IXVINOR_EDI_CPPorte2,'') 'Porte2', " & vbCrLf &
                  "isnull(T1.U_IXVINOR_EDI_CPInter,'') 'Interphone', " & vbCrLf &
                  "T1.U_IXVINOR_B1P_LivCom  'InstrLiv', " & vbCrLf &
                  "T8.CountryS    'Country', " & vbCrLf &
                  "isnull(T1.U_IXVINOR_EDI_CPTelDes,'') 'Phone', " & vbCrLf &
                  "T1.U_IXVINOR_EDI_CPMelDes 'EMAIL', " & vbCrLf &
                  "T7.Code 'PointRetrait', " & vbCrLf &
                  "T7.U_LotAch LotAch, " & vbCrLf &
                  "T7.U_DistrSort DistrSort,  " & vbCrLf &
                  "T7.U_TriVersion TriVersion " & vbCrLf &
                  "From ODLN T1 " & vbCrLf &
                  "Inner join OSHP T2 on T2.TrnspCode=T1.TrnspCode " & vbCrLf &
                  "Inner join DLN7 T3 on T3.DocEntry=T1.DocEntry " & vbCrLf &
                  "Inner join OPKG T4 on T4.PkgType  =T3.PackageTyp " & vbCrLf &
                  "inner join (Select T4.DocEntry, T4.PackageNum, " & vbCrLf &
                  vbTab & "sum(T4.Quantity*T5.SWeight1 *T6.WightInMG)/1000 as Poids " & vbCrLf &
                  vbTab & "from DLN8 T4 " & vbCrLf &
                  vbTab & "inner join OITM T5 on T5.ItemCode=T4.ItemCode " & vbCrLf &
                  vbTab & "left join OWGT T6 on T6.UnitCode =T5.SWght1Unit " & vbCrLf &
                  vbTab & "group by  T4.DocEntry,T4.PackageNum " & vbCrLf &
                  ") V1 on V1.DocEntry=T3.DocEntry and V1.PackageNum=T3.PackageNum " & vbCrLf &
                  "inner join DLN12 T8 on T8.DocEntry =T1.DocEntry  " & vbCrLf &
                  "left join [@IXVINOR_EDI_SCPOINT] T7 on T7.Code = T1.U_IXVINOR_EDI_CPPoint  " & vbCrLf &
                  "where isnull(T2.U_IXVINOR_SCPCode ,'')<>'' and T1.DocEntry = @docKey )V")
        End If
        ' Numbers one package. Example: prefix "AB12", next 345 and limit 999 give "AB12" +
        ' RIGHT(padded, 6) = "AB12000345", and next becomes 346. When next exceeds the limit, or
        ' no shipping type with a product code matches, nothing is updated. GenereDoc detects this
        ' through the field that stays empty.
        If IsMissing(cn, "SELECT 1 FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_CP_spCalcNUMCOLIS ]') AND type in (N'P', N'PC')") Then
            cn.Execute("CREATE Procedure [dbo].[IXVINOR_CP_spCalcNUMCOLIS ] (@DocEntry int, @PackageNum int) " & vbCrLf &
                  "as " & vbCrLf &
                  "begin " & vbCrLf &
                  "Declare @Prefixe as nvarchar(10) " & vbCrLf &
                  "Declare @nextColis as int, @Limit int, @TrnspCode int " & vbCrLf &
                  "Select @Prefixe=T1.U_IXVINOR_SCPrefixe , @NextColis=T1.U_IXVINOR_SCNextNo, @Limit = T1.U_IXVINOR_SCLimit , " & vbCrLf &
                  "@TrnspCode= T1.TrnspCode " & vbCrLf &
                  "from OSHP T1 " & vbCrLf &
                  "inner join ODLN T0 on T1.TrnspCode = T0.TrnspCode where T0.DocEntry = @DocEntry and isnull(T1.U_IXVINOR_SCPCode,'') <>'' " & vbCrLf &
                  "if @nextColis <=@Limit  " & vbCrLf &
                  "begin " & vbCrLf &
                  "Update DLN7 set U_IXVINOR_EDI_CPNumCol = @Prefixe +RIGHT ('0000000000000'+cast(@NextColis as nvarchar(10)),10-len(@Prefixe)) " & vbCrLf &
                  "where DocEntry= @DocEntry and PackageNum = @PackageNum  " & vbCrLf &
                  "Update OSHP set U_IXVINOR_SCNextNo= @nextColis+1 where TrnspCode = @TrnspCode  " & vbCrLf &
                  "end end ")
        End If
    End Sub

    ''' <summary>
    ''' Reads the file named in slot 0 of the list, in the directory Dir, into FileString. Each
    ''' reading method below calls it first, so slot 0 must be set before any of them runs.
    ''' </summary>
    Protected Overrides Sub OpenFile()
        FileString = FileRead(Dir & "\" & Me(0), False, True, System.Text.Encoding.GetEncoding("iso-8859-1"), True)
    End Sub
    ''' <summary>
    ''' Counts the lines of the file in slot 0 before importing.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        OpenFile()
        ' Names ending in .DAT or .FILE return -1 without being read line by line.
        If Me(0).ToUpper.EndsWith(".DAT") OrElse
            Me(0).ToUpper.EndsWith(".FILE") Then
            Return -1
        End If
        Dim DocRead As New System.IO.StringReader(FileString)
        Dim cLigne As String = DocRead.ReadLine
        Dim Cptr As Integer = 0
        While Not (cLigne = "")
            cLigne = DocRead.ReadLine
            Cptr += 1
        End While
        Return Cptr
    End Function
    ''' <summary>
    ''' Copies the line with index docNum, counting from 0, into its own file under DirDest.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        OpenFile()
        Dim DocRead As New System.IO.StringReader(FileString)
        Dim cLigne As String = DocRead.ReadLine
        Dim spl() As String = cLigne.Split(";"c)
        Dim IndDoc As Integer = 0
        While cLigne <> ""
            If IndDoc = docNum Then
                spl = cLigne.Split(";"c)
                ' The name is field 1 followed by field 2, the same two fields UpdateDoc reads as
                ' product and parcel. Example: "x;6A;AB12000345;..." gives "6AAB12000345". A line
                ' with fewer than 3 fields throws here.
                Dim destName As String = spl(1) & spl(2)
                ' Rejecting separators, invalid characters and "."/".." keeps the written file
                ' inside DirDest.
                If Not IsPlainFileName(destName) Then
                    Throw New Exception("Nom de fichier non valide : " & destName)
                End If
                ' Written as ASCII, so non-ASCII characters in the line are replaced by "?".
                FileWrite(DirDest & destName, cLigne & vbCrLf, True, False, System.Text.Encoding.ASCII)
            End If
            cLigne = DocRead.ReadLine
            IndDoc += 1
        End While
    End Sub
    ''' <summary>
    ''' Writes one package line per package of a sales delivery into "&lt;DocEntry&gt;.txt" and sets
    ''' slot 0 to that name. The first call of a batch also builds the header and CodeClient.
    ''' Missing parcel numbers are assigned first.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Try
            Dim oRs As SAPbobsCOM.Recordset
            Dim oRs2 As SAPbobsCOM.Recordset
            oRs = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs2 = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Only object type 15 is accepted, the sales delivery type named in the message.
            If DocType.ObjType <> "15" Then
                Throw New Exception("Seul les bons de livraison de ventes peuvent être exporté par ce format")
            End If
            oRs.DoQuery("Select * from IXVINOR_EDI_fnCOLIPOSTE (" & DocEntry & ")")
            ' No row means a missing product code, a missing address row or packages without
            ' items. The file list is cleared and the method returns with an error message instead
            ' of throwing.
            If oRs.EoF Then
                LastErrorString = "Paramétrage du document non valide"
                File.Clear()
                Exit Sub
            End If
            ' Built only once per batch. Later deliveries reuse this header, so the CodeClient,
            ' site and commercial fields come from the first delivery exported.
            If BorderauStr = "" Then
                Try
                    CodeClient = oRs.Fields.Item("CodeClient").Value.ToString
                    BorderauStr = "BBB001;"
                    ' Pattern
                    ' "BBB001;<number>;<client>;<yyyyMMdd>0000;<yyyyMMdd>0000;02.00;<site>;<commercial>;",
                    ' with the same timestamp twice. The client is mandatory with at most 6
                    ' characters, and the site and commercial fields are optional.
                    BorderauStr &= NextNumBordereau.ToString & ";"
                    BuildStr(BorderauStr, "Identifiant client", oRs.Fields.Item("CodeClient").Value.ToString, 6, False)
                    BorderauStr &= Format(Now, "yyyyMMdd") & "0000;"
                    BorderauStr &= Format(Now, "yyyyMMdd") & "0000;"
                    BorderauStr &= "02.00;"
                    BuildStr(BorderauStr, "Site prise en charge", oRs.Fields.Item("SiteCharge").Value.ToString, 6, True)
                    BuildStr(BorderauStr, "Nom commercial", oRs.Fields.Item("Commercial").Value.ToString, 35, True)
                Catch ex As Exception
                    ' Reset so that the next delivery tries to build the header again, instead of
                    ' a half-built header remaining.
                    BorderauStr = ""
                    Throw ex
                End Try
            End If
            ' Numbers each package whose parcel number is still empty, one procedure call each.
            oRs.DoQuery("Select PackageNum from DLN7 where DocEntry=" & DocEntry & " and isnull(U_IXVINOR_EDI_CPNumCol,'') =''")
            While Not oRs.EoF
                oRs2.DoQuery("Exec IXVINOR_CP_spCalcNUMCOLIS  " & DocEntry & ", " & oRs.Fields.Item(0).Value.ToString)
                ' Checks that the procedure actually filled the field. An empty field after the
                ' call means the limit was reached or no matching shipping type exists, and the
                ' delivery is abandoned with the file list cleared.
                oRs2.DoQuery("Select 1 from DLN7 where isnull(U_IXVINOR_EDI_CPNumCol,'') ='' and PackageNum=" & oRs.Fields.Item(0).Value.ToString & " and DocEntry= " & DocEntry)
                If Not oRs2.EoF Then
                    LastErrorString = "Erreur à la numérotation automatique des colis"
                    File.Clear()
                    Exit Sub
                End If
                oRs.MoveNext()
            End While
            ' Run again so that the new parcel numbers, check digits and barcode columns are part
            ' of the rows.
            oRs.DoQuery("Select * from IXVINOR_EDI_fnCOLIPOSTE (" & DocEntry & ")")
            Dim strData As String = ""
            While Not oRs.EoF
                strData &= "DDD001;"
                BuildStr(strData, "Code Produit", oRs.Fields.Item("CodeProduit").Value.ToString, 2, False)
                BuildStr(strData, "NoColis", oRs.Fields.Item("NoColis").Value.ToString, 10, False)
                ' A package weighing zero is rejected. Poids includes the package type weight, so
                ' a package with a weighed type passes even with weightless items.
                If oRs.Fields.Item("Poids").Value = 0 Then
                    Throw New ExceptionSBO("Poids du colis n°" & oRs.Fields.Item("PackageNum").Value.ToString & " non valide")
                End If
                ' CInt rounds to the nearest integer with ties to even, for example 1234.5 becomes
                ' 1234. The result must fit in 7 digits.
                BuildStr(strData, "Poids", CInt(oRs.Fields.Item("Poids").Value).ToString, 7, False)
                BuildStr(strData, "Code postal livraison", oRs.Fields.Item("ZipCodeLiv").Value.ToString, 9, False)
                ' Fixed values written on every line: 0 EUR, 0 EUR, O and N.
                strData &= "0;"
                strData &= "EUR;"
                strData &= "0;"
                strData &= "EUR;"
                strData &= "O;"
                strData &= "N;"
                If oRs.Fields.Item("Civ").Value.ToString = "" OrElse
                    oRs.Fields.Item("Nom").Value.ToString = "" OrElse
                    oRs.Fields.Item("Prenom").Value.ToString = "" Then
                    Throw New ExceptionSBO("Identité du destinataire non valide")
                End If
                ' Backticks separate civility, first name and last name inside a single field,
                ' because semicolons are not allowed in a value.
                BuildStr(strData, "Indentité du destinataire", oRs.Fields.Item("Civ").Value.ToString & "`" & oRs.Fields.Item("Prenom").Value.ToString & "`" & oRs.Fields.Item("Nom").Value.ToString, 35, False)
                BuildStr(strData, "Raison Sociale", oRs.Fields.Item("RSoc").Value.ToString, 35, True)
                BuildStr(strData, "Adresse1", oRs.Fields.Item("ADR1").Value.ToString, 35, True)
                BuildStr(strData, "Adresse2", oRs.Fields.Item("ADR2").Value.ToString, 35, True)
                BuildStr(strData, "Adresse3", oRs.Fields.Item("ADR3").Value.ToString, 35, False)
                BuildStr(strData, "Adresse4", oRs.Fields.Item("ADR4").Value.ToString, 35, True)
                BuildStr(strData, "ZipCode", oRs.Fields.Item("ZipCode").Value.ToString, 9, False)
                BuildStr(strData, "City", oRs.Fields.Item("City").Value.ToString, 35, False)
                BuildStr(strData, "Référence Chargeur", oRs.Fields.Item("RefChargeur").Value.ToString, 35, True)
                BuildStr(strData, "Porte", oRs.Fields.Item("Porte").Value.ToString, 8, True)
                BuildStr(strData, "Code Porte 2", oRs.Fields.Item("Porte2").Value.ToString, 8, True)
                BuildStr(strData, "Interphone", oRs.Fields.Item("Interphone").Value.ToString, 30, True)
                BuildStr(strData, "Commentaire 1", oRs.Fields.Item("InstrLiv").Value.ToString, 75, True)
                Dim infoRoute As String = ""
                ' Example: LotAch L, DistrSort D, TriVersion T, route R and key K give
                ' "L`D`T`RK`%R", which must fit in 75 characters. Without a LotAch the field stays
                ' empty.
                If oRs.Fields.Item("LotAch").Value <> "" Then
                    infoRoute = oRs.Fields.Item("LotAch").Value + "`"
                    infoRoute += oRs.Fields.Item("DistrSort").Value + "`"
                    infoRoute += oRs.Fields.Item("TriVersion").Value + "`"
                    infoRoute += oRs.Fields.Item("route").Value + oRs.Fields.Item("routekey").Value + "`"
                    infoRoute += "%" + oRs.Fields.Item("route").Value
                End If

                BuildStr(strData, "Infos routage", infoRoute, 75, True)
                BuildStr(strData, "Pays", oRs.Fields.Item("Country").Value.ToString, 2, True)
                ' Five empty fields written between the country and the phone.
                strData &= ";"
                strData &= ";"
                strData &= ";"
                strData &= ";"
                strData &= ";"
                BuildStr(strData, "Telephone", oRs.Fields.Item("Phone").Value.ToString, 20, True)
                BuildStr(strData, "E-Mail", oRs.Fields.Item("EMAIL").Value.ToString, 80, False)
                BuildStr(strData, "Portable", oRs.Fields.Item("Phone").Value.ToString, 20, False)
                ' The pickup point may be empty only for the home codes 6A, 6Q, 6C, 6K and 6T, and
                ' is mandatory for every other code. It has at most 6 characters.
                BuildStr(strData, "Point de retrait", CStr(oRs.Fields.Item("PointRetrait").Value), 6,
                         oRs.Fields.Item("CodeProduit").Value = "6A" Or
                         oRs.Fields.Item("CodeProduit").Value = "6Q" Or
                         oRs.Fields.Item("CodeProduit").Value = "6C" Or
                         oRs.Fields.Item("CodeProduit").Value = "6K" Or
                         oRs.Fields.Item("CodeProduit").Value = "6T")

                ' Two empty fields close the line, and CRLF ends each package so that ConcatFiles
                ' can append the files as they are.
                strData &= ";"
                strData &= ";"
                strData &= vbCrLf
                oRs.MoveNext()
            End While

            ' One file per delivery, named after DocEntry, in the directory ConcatFiles later
            ' scans for .txt files.
            FileWrite(DirectoryName & "\" & DocEntry.ToString & ".txt", strData, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
            Me(0) = DocEntry.ToString & ".txt"
        Catch ex As Exception
            LastErrorString = ex.Message
            File.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' True only for a non-empty single name without path separators or invalid characters and
    ''' other than "." or "..".
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." Then Return False
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return name.IndexOf(Path.DirectorySeparatorChar) < 0 AndAlso name.IndexOf(Path.AltDirectorySeparatorChar) < 0
    End Function
    ''' <summary>
    ''' Appends Value and ";" to Str after three checks. An empty value is refused unless allowNull,
    ''' a value longer than Length is refused, and any semicolon is refused. Example: "ABC" with
    ''' Length 6 appends "ABC;", while "A;B" throws. Because every value ends with ";", each call
    ''' adds exactly one field.
    ''' </summary>
    Private Sub BuildStr(ByRef Str As String, Field As String, Value As String, Length As Integer, allowNull As Boolean)
        If Not allowNull AndAlso Value = "" Then
            Throw New Exception("La valeur vide n'est pas autorisé pour le champ " & Field)
        End If
        If Value.Length > Length Then
            Throw New Exception("La longeur du champ " & Field & " ne peut pas dépasser " & Length.ToString & " car")
        End If
        If Value.Contains(";") Then
            Throw New Exception("Le champ " & Field & " ne peut pas contenir de point virgule")
        End If
        Str &= Value & ";"
    End Sub
    ''' <summary>
    ''' Stamps the batch's bordereau number on the document, in the table named "O" followed by
    ''' DocType.TableName, before the base commit. It must run after DirectoryName and before
    ''' ConcatFiles, which moves the stored counter on.
    ''' </summary>
    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional errorString As String = "")
        Dim sqlstr As String
        sqlstr = "update O" & DocType.TableName & " set U_IXVINOR_EDI_CPSCBord=" & NextNumBordereau.ToString &
            " where DocEntry =" & DocEntry.ToString & ";"
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery(sqlstr)
        MyBase.CommitExport(oComp, DocType, DocEntry, errorString)
    End Sub

    ''' <summary>
    ''' Imports tracking events: each line becomes a row of the events table unless an identical row
    ''' is already there, so importing the same file again adds nothing.
    ''' </summary>
    Public Overrides Function UpdateDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As clsFileFormatType.en_ResultType
        Dim checkSQL As String = "SELECT Code FROM [@IXVINOR_EDI_SCSUIVI] WHERE [U_Produit] = '$[Produit]' AND [U_Colis] = '$[Colis]' AND [U_CodeEvt] = '$[CodeEvt]' AND [U_DateEvt] = '$[DateEvt]' AND [U_HeureEvt] = '$[HeureEvt]' AND [U_Infos] = '$[Infos]'"
        ' The new Code is the largest numeric Code plus 1, and the isnumeric filter ignores
        ' non-numeric codes. Example: existing codes 1 to 41 give "42". An empty table gives "1",
        ' because max is null and isnull turns it into 0.
        Dim insertSQL As String = "INSERT INTO [@IXVINOR_EDI_SCSUIVI] ([Code],[Name],[U_Produit],[U_Colis],[U_CodeEvt],[U_DateEvt],[U_HeureEvt],[U_Infos]) " &
            "Select cast(isnull(max(Cast(Code as integer)),0)+1 as nvarchar(30)), cast(isnull(max(Cast(Code as integer)),0)+1 as nvarchar(30)), '$[Produit]', '$[Colis]', '$[CodeEvt]', '$[DateEvt]', '$[HeureEvt]', '$[Infos]' from [@IXVINOR_EDI_SCSUIVI] where isnumeric(Code)=1"
        Dim linedatatemp As String
        Dim ArrData() As String
        Dim sqlquery As String
        Dim flatReader As StringReader
        OpenFile()

        Dim oRs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        flatReader = New StringReader(FileString)
        linedatatemp = flatReader.ReadLine()
        ' Reading stops at the first empty line or at the end of the text.
        Do While linedatatemp <> ""
            ArrData = linedatatemp.Split(";"c)
            For idx As Integer = 0 To ArrData.Length - 1
                ' Single quotes are doubled because the values are pasted into SQL text.
                ArrData(idx) = ArrData(idx).Replace("'", "''")
            Next
            sqlquery = checkSQL
            ' Mapping: field 1 is the product, field 2 the parcel, fields 4 and 5 together the
            ' event code, and field 6 splits into its first 8 characters for the date and the rest
            ' for the time. A line with fewer than 7 fields, or a field 6 shorter than 8
            ' characters, throws.
            sqlquery = sqlquery.Replace("$[Produit]", ArrData(1)).Replace("$[Produit]", ArrData(1)).Replace("$[Colis]", ArrData(2)).Replace("$[CodeEvt]", ArrData(4) & ArrData(5)).Replace("$[DateEvt]", ArrData(6).Substring(0, 8)).Replace("$[HeureEvt]", ArrData(6).Substring(8))
            ' Field 7 is optional and missing infos are stored as empty. The check and the insert
            ' must fill it the same way to find duplicates.
            If ArrData.Length > 7 Then
                sqlquery = sqlquery.Replace("$[Infos]", ArrData(7))
            Else
                sqlquery = sqlquery.Replace("$[Infos]", "")
            End If
            oRs.DoQuery(sqlquery)
            ' The insert runs only when the check query found no identical event.
            If oRs.EoF Then
                sqlquery = insertSQL
                sqlquery = sqlquery.Replace("$[Produit]", ArrData(1)).Replace("$[Produit]", ArrData(1)).Replace("$[Colis]", ArrData(2)).Replace("$[CodeEvt]", ArrData(4) & ArrData(5)).Replace("$[DateEvt]", ArrData(6).Substring(0, 8)).Replace("$[HeureEvt]", ArrData(6).Substring(8))
                If ArrData.Length > 7 Then
                    sqlquery = sqlquery.Replace("$[Infos]", ArrData(7))
                Else
                    sqlquery = sqlquery.Replace("$[Infos]", "")
                End If
                oRs.DoQuery(sqlquery)
            End If
            linedatatemp = flatReader.ReadLine
        Loop
        ' Returns Done whenever the loop finishes. Errors are thrown rather than reported through
        ' the result.
        UpdateDoc = clsFileFormatType.en_ResultType.Done
    End Function

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        'No Matser Data Imported nor Generated
    End Sub

    ''' <summary>
    ''' No line mapping to base documents: always 0.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Finds the delivery DocNum for a tracking file. The product code (field 1) and parcel number
    ''' (field 2) of the file's first line are matched against the shipping type and the package
    ''' numbers. Returns "" when nothing matches.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        Dim tmpRead As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        tmpRead.DoQuery("Select DocNum from ODLN T0 inner join DLN7 T1 on T1.DocEntry = T0.DocEntry inner join OSHP T2 on T2.TrnspCode=T0.TrnspCode Where T2.U_IXVINOR_SCPCode='" & StrClean(FileString.Split(";"c)(1), False) & "' and T1.U_IXVINOR_EDI_CPNumCol='" & StrClean(FileString.Split(";"c)(2), False) & "'")
        If Not tmpRead.EoF Then
            Return tmpRead.Fields.Item(0).Value.ToString
        Else
            Return ""
        End If
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

    ''' <summary>
    ''' Constant "LC", whatever the company.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return "LC"
    End Function
    ''' <summary>
    ''' Constant "LC" for every index i.
    ''' </summary>
    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "LC"
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Always 0: tracking files give no document lines to import.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        'No Matser Data Imported nor Generated
    End Sub
End Class
