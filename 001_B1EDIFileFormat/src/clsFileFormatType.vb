' Serves as the base for the EDI file formats: subclasses parse their own files and build
' documents, while the shared code here installs the user table, user fields, indexes and SQL
' helper objects, lists documents by export status, writes export results back onto document
' headers, and copies an open source document into a new target document. The loaded files are
' kept as an integer-keyed list of names in File under the directory Dir, and FileString caches
' file text that every list or directory change resets. Every prefixed field name comes from
' PrefixExport, which reads the settings under FormatID, so FormatID must be set before
' CheckInstall, CheckSQLInstall, getselect or the commit methods run. CheckInstall sets the
' SBOTools company that CheckSQLInstall then reads. An import runs through TransformeDoc, which
' fits source quantities to the file and then calls CopieDoc.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Text

Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass.SBOTools.DI
Imports IXVINOR_ExcelLibrary.IXVINOR_ExcelLibrary
Imports IXVINOR_ZIP
Imports System.IO

''' <summary>
''' Subclasses set the flags and identifiers of the Mustoverride region and implement the parsing
''' members; the shared methods below call GetLinesCount, GetBasedLineNum and GetQuantity, and read
''' FormatID, NumeroExecution, isConcatenable and DocServiceExportable.
''' </summary>
Public MustInherit Class clsFileFormatType
    ''' <summary>
    ''' Fixed start of every export field name; the configured prefix is appended directly after it
    ''' with no separator, then the field's own suffix.
    ''' </summary>
    Public Const PrefixFix As String = "IXVINOR_B1E"
    Public ShowButtonTreatment As Boolean = False
    Public LastErrorString As String


#Region "Shared Methods"
    ''' <summary>
    ''' Appended to a database name by buildImportDBName to name the separate EDI import database;
    ''' CheckSQLInstallDocsSAPEDIInitial creates its function only when that database exists.
    ''' </summary>
    Public Const suffixDB As String = "_B1EDIImport"


#End Region


#Region "Enums"
    ''' <summary>
    ''' Chooses the export status that getselect filters on: A_exporter lists status N (and also E
    ''' when errors may be exported again), En_Erreur lists E, and Succes lists O.
    ''' </summary>
    Public Enum en_TypeListDoc
        A_exporter
        Succes
        En_Erreur
    End Enum

    ''' <summary>
    ''' Result of CreateDocument, TransformeDoc and UpdateDoc; Done is 0, which is also the value of
    ''' a variable of this type that has not been set.
    ''' </summary>
    Public Enum en_ResultType
        Done = 0
        Ignore = 1
        Retry = 2
    End Enum
#End Region


#Region "Mustoverride"
    ''' <summary>
    ''' Capability flags and identity of the format, set by each subclass. FormatID also keys the
    ''' settings path that PrefixExport reads, and NumeroExecution is the export number that
    ''' CommitExport writes on documents exported without error.
    ''' </summary>
    Public isExportable As Boolean
    Public isImportable As Boolean
    Public isMasterDataEnabled As Boolean
    ''' <summary>
    ''' When False, getselect adds the test DocType='I', so only item documents are listed; when
    ''' True the test is left out and service documents are listed as well.
    ''' </summary>
    Public DocServiceExportable As Boolean = False
    ''' <summary>
    ''' Decides how ConcatFiles packs the directory: False zips the whole directory, True merges the
    ''' non-PDF files into one .edi file.
    ''' </summary>
    Public isConcatenable As Boolean
    Public FormatID As String
    Public FormatName As String
    Public NumeroExecution As Integer
    Public NumeroDocument As Integer
    Public formType As New Collection

    Public MustOverride ReadOnly Property withImportTaxes() As Boolean

    Public MustOverride ReadOnly Property IsB1HCompatible() As Boolean

    Public MustOverride Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

    Public MustOverride Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)

    Public MustOverride Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String

    Public MustOverride Function GetExtNum() As String

    Public MustOverride Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String

    Public MustOverride Function DocCount() As Integer

    ''' <summary>
    ''' TransformeDoc calls GetLinesCount, then, for each file line index from 0, GetBasedLineNum
    ''' and GetQuantity, so these three must use the same line numbering; GetBasedLineNum gives the
    ''' source document line that the file line refers to.
    ''' </summary>
    Public MustOverride Function GetLinesCount() As Integer

    Public MustOverride Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer

    Public MustOverride Function GetItemCode(ByVal FileLineNumber As Integer) As String

    Public MustOverride Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double

    Public MustOverride Function GetQuantity(ByVal FileLineNumber As Integer) As Double

    Public MustOverride Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    Public MustOverride Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

#End Region

    ''' <summary>
    ''' Shared by all format instances: it selects the SQL Server or the HANA statements in
    ''' CheckSQLInstall and the matching resource scripts.
    ''' </summary>
    Private Shared _IsB1HVersion As Boolean = False

    Public Shared Property IsB1HVersion() As Boolean
        Get
            Return _IsB1HVersion
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change clears clsFormatTypeDefinition.FileTypeList; assigning the
            ' current value again leaves the list as it is.
            If value <> _IsB1HVersion Then
                clsFormatTypeDefinition.FileTypeList = Nothing
                _IsB1HVersion = value
            End If
        End Set
    End Property

#Region "Overrideable"

    ''' <summary>
    ''' The base answers True for every format that does not override this property.
    ''' </summary>
    Public Overridable ReadOnly Property ExportedDocAreDIDocuments() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Properties"
    ''' <summary>
    ''' Each LA_ZU_ property builds a user field name from the fixed prefix, the configured prefix
    ''' and a suffix, and SQL text puts U_ in front to name the column. This field holds Y or N and
    ''' tells whether the document is to be exported.
    ''' </summary>
    Public ReadOnly Property LA_ZU_AEXPORTER() As String
        Get
            Return PrefixFix & PrefixExport & "_TOEXP"
        End Get
    End Property

    ''' <summary>
    ''' Export date, written as the current day by a successful CommitExport and emptied by
    ''' RollbackExport and by the stored procedure wherever the status is not O.
    ''' </summary>
    Public ReadOnly Property LA_ZU_DATEEXPORT() As String
        Get
            Return PrefixFix & PrefixExport & "_DAEXP"
        End Get
    End Property

    ''' <summary>
    ''' Free-text state of the last export, up to 250 characters, the same length that the left(...,
    ''' 250) cut in CommitExport and RollbackExport keeps.
    ''' </summary>
    Public ReadOnly Property LA_ZU_ETATEXPORT() As String
        Get
            Return PrefixFix & PrefixExport & "_STEXP"
        End Get
    End Property

    ''' <summary>
    ''' Print status field: Z undefined (the default), O success, N error.
    ''' </summary>
    Public ReadOnly Property LA_ZU_STATUSIMPRESSION() As String
        Get
            Return PrefixFix & PrefixExport & "_STPRT"
        End Get
    End Property

    ''' <summary>
    ''' Source file field; CheckInstall creates it only when the CheckImport setting is on.
    ''' </summary>
    Public ReadOnly Property LA_ZU_IMPORT_FROM_FILE() As String
        Get
            Return PrefixFix & PrefixExport & "_IFILE"
        End Get
    End Property


    ''' <summary>
    ''' The TYPE and ENTRY stamp fields carry no configured prefix, so all formats share them. The
    ''' stored procedure copies ObjType and DocEntry into them, and getselect lists only rows whose
    ''' stamps still equal the document's own values, so a row with a stale stamp stays out of the
    ''' lists until the procedure restamps it.
    ''' </summary>
    Public ReadOnly Property LA_ZU_SYSTEM_TYPE() As String
        Get
            Return "IXVINOR_B1E_TYPE"
        End Get
    End Property

    Public ReadOnly Property LA_ZU_SYSTEM_ENTRY() As String
        Get
            Return "IXVINOR_B1E_ENTRY"
        End Get
    End Property

    ''' <summary>
    ''' Export number, set to NumeroExecution by CommitExport when there is no error, and nulled by
    ''' an error commit or a rollback.
    ''' </summary>
    Public ReadOnly Property LA_ZU_IDEXPORT() As String
        Get
            Return PrefixFix & PrefixExport & "_IDEXP"
        End Get
    End Property

    ''' <summary>
    ''' Export status: N not executed (the default), E error, O success. getselect filters on it,
    ''' and CommitExport and RollbackExport set it.
    ''' </summary>
    Public ReadOnly Property LA_ZU_EXPORTER() As String
        Get
            Return PrefixFix & PrefixExport & "_ISEXP"
        End Get
    End Property

    ''' <summary>
    ''' The prefix is read from the settings on every access, using FormatID. FormatID must
    ''' therefore be set before any field name is built, and changing the setting changes every name
    ''' below. For example, prefix "EX" gives "IXVINOR_B1EEX_TOEXP", and an empty prefix gives
    ''' "IXVINOR_B1E_TOEXP".
    ''' </summary>
    Public ReadOnly Property PrefixExport() As String
        Get
            Return GlobalGetSetting(AppName, "ParamsFormat\" & FormatID, "PrefixZU", "", Nothing)
        End Get
    End Property
#End Region



#Region "Common Functions"
    ''' <summary>
    ''' Builds the query that lists the DocEntry values of the header table "O" &amp; TableName for
    ''' the chosen status; a UDT definition returns Nothing. Example with TableName INV, no
    ''' configured prefix, DocServiceExportable False, errors allowed and an empty complement:
    ''' Select "DocEntry" from "OINV" where "DocType"='I' and the to-export column ='Y' and the
    ''' status column in ('N','E'), followed by the two stamp tests. oComp plays no part in the
    ''' text.
    ''' </summary>
    Public Overridable Function getselect(ByVal DocDef As clsDocTypeDefinition, ByVal Export_AllowExportErrDocs As Boolean, ByVal complement As String _
                                , Optional ByRef oComp As SAPbobsCOM.Company = Nothing _
                                , Optional ByVal pListType As en_TypeListDoc = en_TypeListDoc.A_exporter) As String
        Select Case DocDef.TypeCourt
            Case "UDT"
                Return Nothing
            Case "FAP"
                ' With no complement, the FAP filter starts directly with " and", so the tail
                ' after the stamp tests reads and "isIns"='Y'. Otherwise the caller's condition is
                ' bracketed first, so an OR inside it cannot widen the rest of the WHERE clause.
                If complement = "" Then
                    complement &= " and ""isIns""='Y'"
                Else
                    complement = " and (" & complement & ") and ""isIns""='Y'"
                End If
                ' The three branches differ only in the status test; a pListType outside the enum
                ' matches no Case, and the function then returns Nothing.
                Select Case pListType
                    Case en_TypeListDoc.A_exporter
                        Return "Select ""DocEntry"" from """ & "O" & DocDef.TableName & """ where " & _
                                                        IIf(DocServiceExportable, "", """DocType""='I' and") & " """ & "U_" & LA_ZU_AEXPORTER & """='Y' and " & _
                                                        """U_" & LA_ZU_EXPORTER & """ in (" & IIf(Export_AllowExportErrDocs, "'N','E'", "'N'") & ") and " & _
                                                        "Cast(""DocEntry"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_ENTRY & """  and " & _
                                                        "Cast(""ObjType"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_TYPE & """ " & _
                                                        complement
                    Case en_TypeListDoc.En_Erreur
                        Return "Select ""DocEntry"" from """ & "O" & DocDef.TableName & """ where " & _
                                                        IIf(DocServiceExportable, "", """DocType""='I' and") & " """ & "U_" & LA_ZU_AEXPORTER & """='Y' and " & _
                                                        """U_" & LA_ZU_EXPORTER & """ ='E' and " & _
                                                        "Cast(""DocEntry"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_ENTRY & """  and " & _
                                                        "Cast(""ObjType"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_TYPE & """ " & _
                                                        complement
                    Case en_TypeListDoc.Succes
                        Return "Select ""DocEntry"" from """ & "O" & DocDef.TableName & """ where " & _
                                                        IIf(DocServiceExportable, "", """DocType""='I' and") & " """ & "U_" & LA_ZU_AEXPORTER & """='Y' and " & _
                                                        """U_" & LA_ZU_EXPORTER & """ ='O' and " & _
                                                        "Cast(""DocEntry"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_ENTRY & """  and " & _
                                                        "Cast(""ObjType"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_TYPE & """ " & _
                                                        complement
                End Select
            Case Else
                ' Bracketing the caller's condition keeps an OR inside it from widening the whole
                ' WHERE clause.
                If complement <> "" Then
                    complement = " and (" & complement & ") "
                End If
                Select Case pListType
                    Case en_TypeListDoc.A_exporter
                        Return "Select ""DocEntry"" from """ & "O" & DocDef.TableName & """ where " & _
                                                        IIf(DocServiceExportable, "", """DocType""='I' and") & " """ & "U_" & LA_ZU_AEXPORTER & """='Y' and " & _
                                                        """U_" & LA_ZU_EXPORTER & """ in (" & IIf(Export_AllowExportErrDocs, "'N','E'", "'N'") & ") and " & _
                                                        "Cast(""DocEntry"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_ENTRY & """  and " & _
                                                        "Cast(""ObjType"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_TYPE & """ " & _
                                                        complement
                    Case en_TypeListDoc.En_Erreur
                        Return "Select ""DocEntry"" from """ & "O" & DocDef.TableName & """ where " & _
                                                        IIf(DocServiceExportable, "", """DocType""='I' and") & " """ & "U_" & LA_ZU_AEXPORTER & """='Y' and " & _
                                                        """U_" & LA_ZU_EXPORTER & """ ='E' and " & _
                                                        "Cast(""DocEntry"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_ENTRY & """  and " & _
                                                        "Cast(""ObjType"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_TYPE & """ " & _
                                                        complement
                    Case en_TypeListDoc.Succes
                        Return "Select ""DocEntry"" from """ & "O" & DocDef.TableName & """ where " & _
                                                        IIf(DocServiceExportable, "", """DocType""='I' and") & " """ & "U_" & LA_ZU_AEXPORTER & """='Y' and " & _
                                                        """U_" & LA_ZU_EXPORTER & """ ='O' and " & _
                                                        "Cast(""DocEntry"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_ENTRY & """  and " & _
                                                        "Cast(""ObjType"" as nvarchar(20))=""U_" & LA_ZU_SYSTEM_TYPE & """ " & _
                                                        complement
                End Select

        End Select
    End Function

    ''' <summary>
    ''' The older form still called by some formats: runs the query on SBOTools' company and
    ''' returns the first column of its first row.
    ''' </summary>
    Public Shared Function getselect(ByVal pSQL As String) As String
        Return SBOTools.GetSelect(pSQL)
    End Function

    ''' <summary>
    ''' Creates the structures the formats need: the parameters user table with six fields, then the
    ''' export fields on ORDR and their two indexes. Each object is added only when it is missing,
    ''' so a later run adds only what is new. Any failed Add releases the COM object and throws with
    ''' the company's last error text. Field names come from PrefixExport, so a format with another
    ''' prefix gets its own set of export fields.
    ''' </summary>
    Public Overridable Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        ' CheckSQLInstall reads SBOcomp from SBOTools, so this assignment must happen before that
        ' method runs.
        SBOtools.SBOcomp = oCompany
        SBOtools.InitLogTable()
        SBOtools.LoadSettings("")

        If Not UDTExists("IXVINOR_EDI_PARAMS") Then
            Dim oUdt As SAPbobsCOM.UserTablesMD
            oUdt = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUdt.TableName = "IXVINOR_EDI_PARAMS"
            oUdt.TableDescription = "B1-EDI : Paramétres"
            ' A no-object table holds plain rows that are not tied to a registered user object.
            oUdt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUdt.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdt) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUdt)
        End If

        Dim oFld As SAPbobsCOM.UserFieldsMD
        If Not UDFExists("IXVINOR_EDI_PARAMS", "Name") Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "IXVINOR_EDI_PARAMS"
            oFld.Name = "Name"
            oFld.Description = "Nom de la fonction"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 100
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("IXVINOR_EDI_PARAMS", "Type") Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "IXVINOR_EDI_PARAMS"
            oFld.Name = "Type"
            oFld.Description = "Type de fonction"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 1
            ' The valid-values collection starts with one entry: the first value is set in place,
            ' Add() opens the next slot, and the last value is saved by the field's own Add.
            oFld.ValidValues.Value = "E"
            oFld.ValidValues.Description = "Export"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "I"
            oFld.ValidValues.Description = "Import"
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("IXVINOR_EDI_PARAMS", "ObjType") Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "IXVINOR_EDI_PARAMS"
            oFld.Name = "ObjType"
            oFld.Description = "Type d'objet SAP traité"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 3
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("IXVINOR_EDI_PARAMS", "FileType") Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "IXVINOR_EDI_PARAMS"
            oFld.Name = "FileType"
            oFld.Description = "Type de fichier traité"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 20
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("IXVINOR_EDI_PARAMS", "SQLComp") Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "IXVINOR_EDI_PARAMS"
            oFld.Name = "SQLComp"
            oFld.Description = "Complément de sélection"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("IXVINOR_EDI_PARAMS", "ErrDir") Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "IXVINOR_EDI_PARAMS"
            oFld.Name = "ErrDir"
            oFld.Description = "Répertoire des erreurs"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        ' User fields defined on ORDR are the header fields shared by the marketing documents,
        ' which is how the queries and the stored procedure find the same columns on OINV and
        ' ORIN.
        If Not UDFExists("ORDR", LA_ZU_SYSTEM_TYPE) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_SYSTEM_TYPE
            oFld.Description = "B1-EDI : Type d'objet"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 20
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If
        If Not UDFExists("ORDR", LA_ZU_SYSTEM_ENTRY) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_SYSTEM_ENTRY
            oFld.Description = "B1-EDI : clé objet"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 20
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If


        ' Mandatory with default N, so a new document holds N until it is flagged Y.
        If Not UDFExists("ORDR", LA_ZU_AEXPORTER) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_AEXPORTER
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": A exporter"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 1
            oFld.DefaultValue = "N"
            oFld.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oFld.ValidValues.Value = "N"
            oFld.ValidValues.Description = "Non"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "Y"
            oFld.ValidValues.Description = "Oui"
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)

        End If
        ' Indexes the to-export field that every getselect query tests; a non-zero return from
        ' CreateIndex stops the install with the company's error text.
        If Not IndexExists("ORDR", "IB1E_TOE") Then
            If CreateIndex("ORDR", "IB1E_TOE", LA_ZU_AEXPORTER, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer l'index 'IB1E_TOE' pour la table 'ORDR' : " & oCompany.GetLastErrorDescription)
            End If
        End If

        If Not UDFExists("ORDR", LA_ZU_EXPORTER) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_EXPORTER
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": Statut Export"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 1
            oFld.DefaultValue = "N"
            oFld.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oFld.ValidValues.Value = "N"
            oFld.ValidValues.Description = "Non exécuté"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "E"
            oFld.ValidValues.Description = "En Erreur"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "O"
            oFld.ValidValues.Description = "Succès"
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        ' Same for the status field, which getselect also tests on every query.
        If Not IndexExists("ORDR", "IB1E_ISE") Then
            If CreateIndex("ORDR", "IB1E_ISE", LA_ZU_EXPORTER, False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer l'index 'IB1E_ISE' pour la table 'ORDR' : " & oCompany.GetLastErrorDescription)
            End If
        End If

        ' Numeric field, ten digits wide, that holds NumeroExecution after a successful export.
        If Not UDFExists("ORDR", LA_ZU_IDEXPORT) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_IDEXPORT
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": N° Export"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oFld.EditSize = 10
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("ORDR", LA_ZU_DATEEXPORT) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_DATEEXPORT
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": Date Export"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("ORDR", LA_ZU_ETATEXPORT) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_ETATEXPORT
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": Etat de l'export"
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 250
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("ORDR", LA_ZU_STATUSIMPRESSION) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_STATUSIMPRESSION
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": Statut impr."
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 1
            oFld.ValidValues.Value = "Z"
            oFld.ValidValues.Description = "Non Définis"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "O"
            oFld.ValidValues.Description = "Succés"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "N"
            oFld.ValidValues.Description = "En Erreur"
            oFld.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oFld.DefaultValue = "Z"
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        If Not UDFExists("ORDR", LA_ZU_STATUSIMPRESSION) Then
            oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = "ORDR"
            oFld.Name = LA_ZU_STATUSIMPRESSION
            oFld.Description = "B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": Statut impr."
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oFld.Size = 1
            oFld.ValidValues.Value = "Z"
            oFld.ValidValues.Description = "Non Définis"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "O"
            oFld.ValidValues.Description = "Succés"
            oFld.ValidValues.Add()
            oFld.ValidValues.Value = "N"
            oFld.ValidValues.Description = "En Erreur"
            oFld.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oFld.DefaultValue = "Z"
            If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oFld)
        End If

        ' Added only when the CheckImport setting is True; Left keeps the description within 30
        ' characters whatever the length of the prefix.
        If GlobalGetSetting(AppName, "ConfigCon", "CheckImport", False, Nothing) Then
            If Not UDFExists("ORDR", LA_ZU_IMPORT_FROM_FILE) Then
                oFld = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oFld.TableName = "ORDR"
                oFld.Name = LA_ZU_IMPORT_FROM_FILE
                oFld.Description = Left("B1-EDI " & IIf(PrefixExport <> "", PrefixExport & " ", "") & ": Fichier Source", 30)
                oFld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oFld.Size = 254
                If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
                modFileFormatTools.ReleaseComObject(oFld)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs an existence check (a query that returns a row when the SQL object is there) and closes
    ''' its recordset: True when nothing was found.
    ''' </summary>
    Protected Shared Function IsMissing(ByRef cn As ADODB.Connection, ByVal sql As String) As Boolean
        Dim rs As ADODB.Recordset = cn.Execute(sql)
        Dim missing As Boolean = rs.EOF
        rs.Close()
        Return missing
    End Function

    ''' <summary>
    ''' Installs the SQL helpers in the company database. On SQL Server the address functions are
    ''' dropped and created again on every call, so their bodies always match this text. The stored
    ''' procedure is created only when it is absent, on SQL Server and on HANA, so an existing one
    ''' keeps its old body after this text changes. The GetIsCommCode function is loaded from the
    ''' embedded resource for the current database type, also only when it is missing.
    ''' </summary>
    Public Overridable Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        Dim rs As ADODB.Recordset

        If Not IsB1HVersion Then
            ' Country code of an address: trims the country line found by IXVINOR_fnGetCountry,
            ' looks it up in OCRY by Code, then by Name, both case-insensitively, and returns null
            ' when neither matches. Example: a line "fr" matches Code FR; a line "France" finds no
            ' code and returns the Code of the row named France.
            cn.Execute("  IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'""IXVINOR_EDI_fnGetPays""') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION ""IXVINOR_EDI_fnGetPays"";")
            cn.Execute("CREATE Function [dbo].[IXVINOR_EDI_fnGetPays] (@Adresse as nvarchar(4000)) " & vbCrLf &
                                        "returns nvarchar(4000) " & vbCrLf &
                                        "as  " & vbCrLf &
                                        "Begin " & vbCrLf &
                                        "Declare @Country as nvarchar(30); " & vbCrLf &
                                        "Declare @CountryCode as nvarchar(3); " & vbCrLf &
                                        "Set @CountryCode=null;" & vbCrLf &
                                        "Select @Country=rtrim(ltrim(dbo.IXVINOR_fnGetCountry(@Adresse))); " & vbCrLf &
                                        "Select @CountryCode=Code from OCRY where Upper(Code)=Upper(@Country); " & vbCrLf &
                                        "if @CountryCode='' or @CountryCode is null   " & vbTab & "Select @CountryCode=Code from OCRY where Upper(Name)=Upper(@Country); " & vbCrLf &
                                        "if @CountryCode='' or @CountryCode is null   " & vbCrLf &
                                        vbTab & "Select @CountryCode=null " & vbCrLf &
                                        "return @CountryCode; " & vbCrLf &
                                        "end")
            ' The block is simply the second line of the address.
            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetBlock]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[IXVINOR_fnGetBlock];")
            cn.Execute("create function [dbo].[IXVINOR_fnGetBlock](@address nvarchar(4000)) returns nvarchar(4000) " & vbCrLf &
                                        "begin " & vbCrLf &
                                        "/****************************************************************************************************************** " & vbCrLf &
                                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                                        " ******************************************************************************************************************/ " & vbCrLf &
                                        "return dbo.IXVINOR_fnGetLine(@address,2) " & vbCrLf &
                                        "end; ")

            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetCity]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[IXVINOR_fnGetCity];")
            cn.Execute("CREATE function [dbo].[IXVINOR_fnGetCity](@address nvarchar(4000)) returns nvarchar(4000) " & vbCrLf &
                                        "begin " & vbCrLf &
                                        "/****************************************************************************************************************** " & vbCrLf &
                                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                                        " ******************************************************************************************************************/ " & vbCrLf &
                                        vbTab & "declare @res nvarchar(4000) " & vbCrLf &
                                        vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,2)) " & vbCrLf &
                                         " " & vbCrLf &
                                        vbTab & "if  not(substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9') " & vbCrLf &
                                        vbTab & vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,3)) " & vbCrLf &
                                        " " & vbCrLf &
                                        vbTab & "if  not(substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9') " & vbCrLf &
                                        vbTab & vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,4)) " & vbCrLf &
                                        "  " & vbCrLf &
                                        vbTab & "if  substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9' " & vbCrLf &
                                        vbTab & vbTab & "select @res=ltrim(substring(@res,6,len(@res)-4)) " & vbCrLf &
                                         " " & vbCrLf &
                                        vbTab & "return @res " & vbCrLf &
                                        "end;")

            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetCountry]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[IXVINOR_fnGetCountry];")
            cn.Execute("CREATE function [dbo].[IXVINOR_fnGetCountry](@address nvarchar(4000)) returns nvarchar(4000) " & vbCrLf &
                                        "        begin " & vbCrLf &
                                        "/****************************************************************************************************************** " & vbCrLf &
                                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                                        " ******************************************************************************************************************/" & vbCrLf &
                                        "declare @res nvarchar(4000) " & vbCrLf &
                                        vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,3)) " & vbCrLf &
                                        vbTab & "if  substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9' " & vbCrLf &
                                        vbTab & vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,4)) " & vbCrLf &
                                         " " & vbCrLf &
                                        vbTab & "if  substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9' " & vbCrLf &
                                        vbTab & vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,5)) " & vbCrLf &
                                        vbTab & "return @res " & vbCrLf &
                                        "end; ")

            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetCounty]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[IXVINOR_fnGetCounty];")
            cn.Execute("create function [dbo].[IXVINOR_fnGetCounty](@address nvarchar(4000)) returns nvarchar(4000) " & vbCrLf &
                                        " begin " & vbCrLf &
                                        "/****************************************************************************************************************** " & vbCrLf &
                                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                                        " ******************************************************************************************************************/ " & vbCrLf &
                                        vbTab & "declare @res nvarchar(4000) " & vbCrLf &
                                        vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,3)) " & vbCrLf &
                                        vbTab & "if substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9' " & vbCrLf &
                                        vbTab & vbTab & "select @res='' " & vbCrLf &
                                        vbTab & "return @res " & vbCrLf &
                                        "end;")

            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetLine]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[IXVINOR_fnGetLine];")
            ' Returns line @Num, counted from 1, of an address split on carriage return, char(13),
            ' only. @pos is moved past @Num-1 separators, then the text runs to the next separator
            ' or to the end. Trace for "A"+CR+"B"+CR+"C" with @Num=2: the first CR is at 2, so
            ' @pos=3; the next CR is at 4, so @len=1 and the result is "B". For @Num=3, @pos moves
            ' on to 5, no CR follows, @len=5-5+1=1 and the result is "C".
            cn.Execute("create function [dbo].[IXVINOR_fnGetLine](@pStr nvarchar(4000), @Num int) " & vbCrLf &
                        "        returns nvarchar(4000) " & vbCrLf &
                        "        begin " & vbCrLf &
                        "/****************************************************************************************************************** " & vbCrLf &
                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                        " ******************************************************************************************************************/ " & vbCrLf &
                        vbTab & "declare @i int  " & vbCrLf &
                        vbTab & "declare @pos int " & vbCrLf &
                        vbTab & "declare @next int " & vbCrLf &
                        vbTab & "declare @len int " & vbCrLf &
                         " " & vbCrLf &
                        vbTab & "select @i=1, @pos=0 " & vbCrLf &
                         " " & vbCrLf &
                        vbTab & "while @i<@Num " & vbCrLf &
                        "        begin " & vbCrLf &
                        vbTab & vbTab & "  select @pos=charindex(char(13),@pStr,@pos)+1 " & vbCrLf &
                        vbTab & vbTab & "  select @i=@i+1 " & vbCrLf &
                        "        End " & vbCrLf &
                        vbTab & "select @next=charindex(char(13),@pStr,@pos) " & vbCrLf &
                        vbTab & "if @next>0 " & vbCrLf &
                        vbTab & vbTab & "select @len=@next-@pos " & vbCrLf &
                        vbTab & "else " & vbCrLf &
                        vbTab & vbTab & "select @len=len(@pStr)-@pos+1 " & vbCrLf &
                         " " & vbCrLf &
                        vbTab & "return substring(@pStr,@pos,@len) " & vbCrLf &
                         " " & vbCrLf &
                        "end;")

            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetStreet]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')) DROP FUNCTION [dbo].[IXVINOR_fnGetStreet];")
            ' The street is the first line of the address.
            cn.Execute("create function [dbo].[IXVINOR_fnGetStreet](@address nvarchar(4000)) returns nvarchar(4000) " & vbCrLf &
                        "begin " & vbCrLf &
                        "/****************************************************************************************************************** " & vbCrLf &
                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                        " ******************************************************************************************************************/ " & vbCrLf &
                        vbTab & "return dbo.IXVINOR_fnGetLine(@address,1) " & vbCrLf &
                        "end; ")

            cn.Execute("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_fnGetZipCode]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT'))DROP FUNCTION [dbo].[IXVINOR_fnGetZipCode];")
            cn.Execute("CREATE function [dbo].[IXVINOR_fnGetZipCode](@address nvarchar(4000)) returns nvarchar(4000) " & vbCrLf &
                        "begin " & vbCrLf &
                        "/****************************************************************************************************************** " & vbCrLf &
                        " * Si vous modifiez cette fonction, n'oubliez pas de la modifier également dans le Wiki, en indiquant la raison dans le résumé de modification " & vbCrLf &
                        " ******************************************************************************************************************/ " & vbCrLf &
                        vbTab & "declare @res nvarchar(4000) " & vbCrLf &
                        vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,2)) " & vbCrLf &
                        vbTab & "if  not(substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9') " & vbCrLf &
                        vbTab & vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,3)) " & vbCrLf &
                         " " & vbCrLf &
                        vbTab & "if  not(substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9') " & vbCrLf &
                        vbTab & vbTab & "select @res=ltrim(dbo.IXVINOR_fnGetLine(@address,4)) " & vbCrLf &
                         " " & vbCrLf &
                        vbTab & "if  substring(@res,1,1)>='0' and substring(@res,1,1)<='9'  " & vbCrLf &
                        vbTab & "and substring(@res,2,1)>='0' and substring(@res,2,1)<='9' " & vbCrLf &
                        vbTab & "and substring(@res,3,1)>='0' and substring(@res,3,1)<='9' " & vbCrLf &
                        vbTab & "and substring(@res,4,1)>='0' and substring(@res,4,1)<='9' " & vbCrLf &
                        vbTab & vbTab & "select @res=rtrim(substring(@res,1,5)) " & vbCrLf &
                        vbTab & "else " & vbCrLf &
                        vbTab & vbTab & "select @res='' " & vbCrLf &
                         " " & vbCrLf &
                        vbTab & "return @res " & vbCrLf &
                        "end;")

            ' The procedure name gets an underscore and the prefix when one is configured, so each
            ' prefix has its own procedure; prefix EX gives a name ending in spCheckZU_EX.
            rs = cn.Execute("SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & "]') AND type in (N'P', N'PC')")
            If rs.EOF Then
                ' The body acts only for object types 13, 14 and 17 on add or update. It reads the
                ' to-export default from CUFD, then, on ORDR, OINV and ORIN, restamps every row
                ' whose ENTRY or TYPE stamp differs from its DocEntry and ObjType, setting
                ' to-export to that default and the status to N. It clears date, state and export
                ' number on rows not to export or not exported, and for the current type's table
                ' clears date and number wherever the status is not O. The updates cover every
                ' matching row, not only the document passed in.
                cn.Execute("CREATE proc [dbo].[IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & "] " & vbCrLf &
                                                "@object_type nvarchar(20), " & vbTab & vbTab & vbTab & vbTab & "-- SBO Object Type " & vbCrLf &
                                                "@transaction_type nchar(1)," & vbTab & vbTab & vbTab & "-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose " & vbCrLf &
                                                "@list_of_cols_val_tab_del nvarchar(255) " & vbCrLf &
                                                "AS " & vbCrLf &
                                                "begin " & vbCrLf &
                                                "IF ((@object_type in ('13','14', '17')) AND ((@transaction_type='A') OR (@transaction_type='U'))) --On ne met pas les factures et avoir (13,14) parceque OSRI n'est lié qu'aux BL/retour et non aux factures --finallement si, on les met, parceque pour une facture qui ne vient pas d'un BL c'est le cas. Par contre on ne fait l'update que si la zone était précédemment vide. " & vbCrLf &
                                                "       BEGIN " & vbCrLf &
                                                vbTab & vbTab & "DECLARE @docentry INT " & vbCrLf &
                                                vbTab & vbTab & "DECLARE @doctype INT " & vbCrLf &
                                                vbTab & vbTab & "DECLARE @Default char(1) " & vbCrLf &
                                                vbTab & vbTab & "SELECT @doctype=CAST(@object_type AS INT) " & vbCrLf &
                                                vbTab & vbTab & "SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf &
                                                vbTab & vbTab & "Select @Default=Dflt from CUFD where TableID='OINV' and AliasID='" & LA_ZU_AEXPORTER & "'; " & vbCrLf &
                                                vbTab & vbTab & "--Remise à zero des valeurs si clé systeme différent de clé de controle " & vbCrLf &
                                                vbTab & vbTab & "UPDATE ORDR SET U_" & LA_ZU_AEXPORTER & "=@Default, U_" & LA_ZU_EXPORTER & "='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(DocEntry as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & " = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_ENTRY & ",'') or cast(ObjType as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_TYPE & ",'')) " & vbCrLf &
                                                vbTab & vbTab & "UPDATE OINV SET U_" & LA_ZU_AEXPORTER & "=@Default, U_" & LA_ZU_EXPORTER & "='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(DocEntry as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & " = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_ENTRY & ",'') or cast(ObjType as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_TYPE & ",'')) " & vbCrLf &
                                                vbTab & vbTab & "UPDATE ORIN SET U_" & LA_ZU_AEXPORTER & "=@Default, U_" & LA_ZU_EXPORTER & "='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(DocEntry as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & " = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_ENTRY & ",'') or cast(ObjType as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_TYPE & ",'')) " & vbCrLf &
                                                vbTab & vbTab & "--Remise à zéro des valeur si on ne souhaite pas exporté le document " & vbCrLf &
                                                vbTab & vbTab & "UPDATE ORDR SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE (U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & "='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & " is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & " is Not null) " & vbCrLf &
                                                vbTab & vbTab & "UPDATE OINV SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE (U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & "='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & " is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & " is Not null) " & vbCrLf &
                                                vbTab & vbTab & "UPDATE ORIN SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE (U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & "='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & " is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & " is Not null) " & vbCrLf &
                                                vbTab & vbTab & "--Cohérence DB Date et ID Export vide si Export <> Succés " & vbCrLf &
                                                vbTab & vbTab & "IF (@DocType=17) UPDATE ORDR SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & " is not null or U_" & LA_ZU_IDEXPORT & " is not null ) " & vbCrLf &
                                                vbTab & vbTab & "IF (@DocType=13) UPDATE OINV SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & " is not null or U_" & LA_ZU_IDEXPORT & " is not null ) " & vbCrLf &
                                                vbTab & vbTab & "IF (@DocType=14) UPDATE ORIN SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & " is not null or U_" & LA_ZU_IDEXPORT & " is not null ) " & vbCrLf &
                                                "       End " & vbCrLf &
                                                "End ")
            End If
        Else
            ' HANA branch: looks the procedure up in the objects view of the current schema; the
            ' SQLScript body follows the SQL Server one, with Coalesce in place of isnull and
            ' :name to read variables.
            rs = cn.Execute("SELECT * FROM objects WHERE SCHEMA_NAME = CURRENT_SCHEMA and OBJECT_NAME='IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & "' and OBJECT_TYPE='PROCEDURE'")
            If rs.EOF Then
                cn.Execute("CREATE procedure ""IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & """ ( " & vbCrLf &
                                                            "object_type nvarchar(20), " & vbTab & vbTab & vbTab & vbTab & "-- SBO Object Type  " & vbCrLf &
                                                            "transaction_type nchar(1)," & vbTab & vbTab & vbTab & "-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose  " & vbCrLf &
                                                            "list_of_cols_val_tab_del nvarchar(255) ) " & vbCrLf &
                                                            "LANGUAGE SQLSCRIPT  " & vbCrLf &
                                                            "SQL SECURITY INVOKER AS   " & vbCrLf &
                                                            "docentry  Integer ; " & vbCrLf &
                                                            "doctype  Integer; " & vbCrLf &
                                                            "Default  char(1) ; " & vbCrLf &
                                                            " " & vbCrLf &
                                                            "begin  " & vbCrLf &
                                                            vbTab & "IF ((object_type ='13' OR object_type ='14' OR object_type ='17')) AND ((transaction_type='A') OR (transaction_type='U')) THEN --On ne met pas les factures et avoir (13,14) parceque OSRI n'est lié qu'aux BL/retour et non aux factures --finallement si, on les met, parceque pour une facture qui ne vient pas d'un BL c'est le cas. Par contre on ne fait l'update que si la zone était précédemment vide.  " & vbCrLf &
                                                            vbTab & vbTab & "SELECT CAST(:object_type AS INT), CAST(:list_of_cols_val_tab_del AS INT) into doctype,docentry from DUMMY; " & vbCrLf &
                                                            vbTab & " " & vbCrLf &
                                                            vbTab & vbTab & "Select ""Dflt"" into Default from CUFD where ""TableID""='OINV' and ""AliasID""='" & LA_ZU_AEXPORTER & "';  " & vbCrLf &
                                                            vbTab & vbTab & " " & vbCrLf &
                                                            vbTab & vbTab & "--Remise à zero des valeurs si clé systeme différent de clé de controle  " & vbCrLf &
                                                            vbTab & vbTab & "UPDATE ORDR SET  U_" & LA_ZU_AEXPORTER & "=:Default, U_" & LA_ZU_EXPORTER & " ='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(""DocEntry"" as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & "= cast(""ObjType"" as nvarchar(20)) WHERE (Coalesce(U_" & LA_ZU_SYSTEM_ENTRY & ",'')<>cast(""DocEntry"" as nvarchar(20)) or coalesce(U_" & LA_ZU_SYSTEM_TYPE & ",'')<>cast(""ObjType"" as nvarchar(20))) ; " & vbCrLf &
                                                            vbTab & vbTab & "UPDATE OINV SET  U_" & LA_ZU_AEXPORTER & "=:Default, U_" & LA_ZU_EXPORTER & " ='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(""DocEntry"" as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & "= cast(""ObjType"" as nvarchar(20)) WHERE (Coalesce(U_" & LA_ZU_SYSTEM_ENTRY & ",'')<>cast(""DocEntry"" as nvarchar(20)) or coalesce(U_" & LA_ZU_SYSTEM_TYPE & ",'')<>cast(""ObjType"" as nvarchar(20))) ; " & vbCrLf &
                                                            vbTab & vbTab & "UPDATE ORIN SET  U_" & LA_ZU_AEXPORTER & "=:Default, U_" & LA_ZU_EXPORTER & " ='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(""DocEntry"" as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & "= cast(""ObjType"" as nvarchar(20)) WHERE (Coalesce(U_" & LA_ZU_SYSTEM_ENTRY & ",'')<>cast(""DocEntry"" as nvarchar(20)) or coalesce(U_" & LA_ZU_SYSTEM_TYPE & ",'')<>cast(""ObjType"" as nvarchar(20))) ; " & vbCrLf &
                                                            vbTab & vbTab & " " & vbCrLf &
                                                            vbTab & vbTab & "--Remise à zéro des valeur si on ne souhaite pas exporté le document  " & vbCrLf &
                                                            vbTab & vbTab & "UPDATE ORDR SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & " =null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE ( U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & " ='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & "  is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & "  is Not null) ; " & vbCrLf &
                                                            vbTab & vbTab & "UPDATE OINV SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & " =null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE ( U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & " ='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & "  is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & "  is Not null) ; " & vbCrLf &
                                                            vbTab & vbTab & "UPDATE ORIN SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & " =null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE ( U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & " ='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & "  is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & "  is Not null) ; " & vbCrLf &
                                                            vbTab & vbTab & " " & vbCrLf &
                                                            vbTab & vbTab & "--Cohérence DB Date et ID Export vide si Export <> Succés  " & vbCrLf &
                                                            vbTab & vbTab & "IF (:DocType=17) THEN  " & vbCrLf &
                                                            vbTab & vbTab & vbTab & "UPDATE ORDR SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & "  is not null or U_" & LA_ZU_IDEXPORT & " is not null ) ; " & vbCrLf &
                                                            vbTab & vbTab & "END IF; " & vbCrLf &
                                                            vbTab & vbTab & "IF (:DocType=13) THEN  " & vbCrLf &
                                                            vbTab & vbTab & vbTab & "UPDATE OINV SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & "  is not null or U_" & LA_ZU_IDEXPORT & " is not null ) ; " & vbCrLf &
                                                            vbTab & vbTab & "END IF; " & vbCrLf &
                                                            vbTab & vbTab & "IF (:DocType=14) THEN  " & vbCrLf &
                                                            vbTab & vbTab & vbTab & "UPDATE ORIN SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & "  is not null or U_" & LA_ZU_IDEXPORT & " is not null ) ; " & vbCrLf &
                                                            vbTab & vbTab & "END IF; " & vbCrLf &
                                                            vbTab & "End IF; " & vbCrLf &
                                                            "End ")
            End If
        End If

        ' Needs SBOcomp from SBOTools to point at the company, as CheckInstall sets it;
        ' IsB1HVersion selects the script.
        If Not FunctionExists(cn, SBOcomp.CompanyDB, "OPT1_fnGetIsCommCode", _
                                                SBOcomp.DbServerType) Then
            If IsB1HVersion Then
                cn.Execute(My.Resources.CreateFunction_GetIsCommCode_HANA)
            Else
                cn.Execute(My.Resources.CreateFunction_GetIsCommCode_MSSQL)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates SYMETIX_EDI_fnDocsSAPEDIInitial (the lines of a sales order beside those of its EDI
    ''' order as first imported, read by the order responses of TX2, OASIS, WELTARIX, Agena3000) in
    ''' the company database, when it is missing and the EDI import database exists.
    ''' </summary>
    Protected Sub CheckSQLInstallDocsSAPEDIInitial(ByRef cn As ADODB.Connection)
        ' The resource text has its @[BaseEDI] placeholder replaced by the import database name in
        ' double quotes before it runs, so the function reads that database directly.
        If DataBaseExists(cn, buildImportDBName(SBOcomp), SBOcomp.DbServerType) AndAlso Not FunctionExists(cn, SBOcomp.CompanyDB, "SYMETIX_EDI_fnDocsSAPEDIInitial", SBOcomp.DbServerType) Then
            cn.Execute(If(IsB1HVersion, My.Resources.resFormat_GP_HANA.CreateFunction_DocEDIInitial, My.Resources.resFormat_GP_MSSQL.CreateFunction_DocEDIInitial).Replace("@[BaseEDI]", """" & buildImportDBName(SBOcomp) & """"))
        End If
    End Sub

    ''' <summary>
    ''' Both overloads give a database name followed by suffixDB: database ABC gives
    ''' ABC_B1EDIImport. This one reads the ADO connection's current database and the other one the
    ''' company's CompanyDB, so they give the same name only when the connection points at the
    ''' company database.
    ''' </summary>
    Public Shared Function buildImportDBName(ByRef ADOcn As ADODB.Connection) As String
        Return ADOcn.DefaultDatabase & suffixDB
    End Function

    Public Shared Function buildImportDBName(ByRef oComp As SAPbobsCOM.Company) As String
        Return oComp.CompanyDB & suffixDB
    End Function
#End Region

#Region "Collections Utility"
    'Variables de stockage interne
    Protected File As New Hashtable
    ''' <summary>
    ''' Directory of the files named in File; it is set through DirectoryName, and each path below
    ''' is built as Dir &amp; "\" &amp; a name from the list.
    ''' </summary>
    Protected Dir As String
    Public updateCloturedDocs As Boolean = False
    ''' <summary>
    ''' Text of the current file as read by OpenFile or OpenFileUTF8; it is set to Nothing whenever
    ''' the list or the directory changes, so text from an earlier file is not kept.
    ''' </summary>
    Protected FileString As String

    'Procedure permettant de changer ou de lire une ligne 
    Default Public Overridable Property Item(ByVal i As Integer) As String
        Get
            ' An index missing from the list returns Nothing, since a Hashtable returns Nothing
            ' for an absent key.
            Return File(i)
        End Get
        Set(ByVal value As String)
            ' Adds or replaces, so Item(File.Count) = name appends a name when the keys run from 0
            ' without gaps.
            If File.ContainsKey(i) Then
                File.Item(i) = value
            Else
                File.Add(i, value)
            End If
            FileString = Nothing
        End Set
    End Property

    'Procedure readonly de lecture du tableau entier
    Public Overridable ReadOnly Property FileName() As String()
        Get
            ' Assumes the keys are 0 to Count-1: with keys 0 and 2, Count is 2 and the result
            ' holds the name at 0 and Nothing at 1.
            Dim res(File.Count - 1) As String
            For i As Integer = 0 To File.Count - 1
                res(i) = CType(File(i), String)
            Next
            Return res
        End Get
    End Property

    'Propriétés readonly permettant de connaitre le nombre de lignes
    Public Overridable ReadOnly Property FileCount() As Integer
        Get
            Return File.Count
        End Get
    End Property

    'Propriétés readonly permettant de connaitre le rep d'origine des fichiers
    Public Overridable Property DirectoryName() As String
        Get
            Return Dir
        End Get
        Set(ByVal Value As String)
            ' Moving to another directory, or setting Nothing or an empty string, empties the
            ' list; setting the same non-empty directory keeps the names.
            If Dir <> Value OrElse Value Is Nothing OrElse Value = "" Then File.Clear()
            Dir = Value
            FileString = Nothing
        End Set
    End Property

#End Region

#Region "Concatenation"
    ''' <summary>
    ''' Crée un fichier ZIP du répertoire passé en paramètre
    ''' </summary>
    Public Sub CreateZip(ByVal repSrc As String, ByVal FileDest As String)
        ' Selects the Shell32 engine before each zip, since the engine is a shared setting of the
        ' zip library.
        IXVINOR_ZIP.IXVINOR_ZIP.MoteurZIP = IXVINOR_ZIP.IXVINOR_ZIP.en_MoteurZIP.InteropShell32
        IXVINOR_ZIP.IXVINOR_ZIP.Zip(repSrc, FileDest)
    End Sub


    ''' <summary>
    ''' Reduces the directory's files to one deliverable named after the current time in the form
    ''' yyyyMMddHHmmss, and resets the list so that this name is at index 0.
    ''' </summary>
    Public Overridable Sub ConcatFiles()
        Dim nFile As String
        If Not isConcatenable Then
            ' Not concatenable: the zip is built in Tmp.zip, a fresh copy of CompactSample.zip
            ' from the application folder that overwrites the previous one, filled with the whole
            ' of Dir, then copied into Dir under the timestamped name. The source files stay in
            ' Dir.
            nFile = VB.Format(Now, "yyyyMMddHHmmss") & ".zip"
            IO.File.Copy(My.Application.Info.DirectoryPath & "\CompactSample.zip", My.Application.Info.DirectoryPath & "\Tmp.zip", True)
            CreateZip(Dir, My.Application.Info.DirectoryPath & "\Tmp.zip")
            IO.File.Copy(My.Application.Info.DirectoryPath & "\Tmp.zip", Dir & "\" & nFile, True)
            File.Clear()
            Item(0) = nFile
        Else
            Dim writer As StreamWriter
            Dim subreader As System.IO.StreamReader
            nFile = VB.Format(Now, "yyyyMMddHHmmss") & ".edi"
            ' Code page 28591 (ISO-8859-1) is used for both reading and writing, so each byte of
            ' the source files is written back unchanged.
            writer = New IO.StreamWriter(Dir & "\" & nFile, False, System.Text.Encoding.GetEncoding(28591))
            File.Clear()
            Item(0) = nFile
            Try
                ' The output file already exists in Dir at this point, so it is skipped by name.
                ' The other files are appended in the order GetFiles returns them, and PDFs are
                ' not merged but added to the list after the .edi at the next index.
                For Each subFile In System.IO.Directory.GetFiles(Dir)
                    If Not subFile.Replace("/", "\").EndsWith(nFile) Then
                        If Not subFile.ToLower.EndsWith(".pdf") Then
                            subreader = New StreamReader(subFile, System.Text.Encoding.GetEncoding(28591))
                            Try
                                writer.Write(subreader.ReadToEnd())
                            Finally
                                subreader.Close()
                            End Try
                        Else
                            ' Only the file name after the last slash is stored: C:\out\a.pdf
                            ' becomes a.pdf at index 1, the next PDF goes to index 2.
                            Item(File.Count) = subFile.Substring(subFile.Replace("/", "\").LastIndexOf("\") + 1)
                        End If
                    End If
                Next
            Finally
                writer.Close()
            End Try
        End If

    End Sub
#End Region

#Region "Export"

    ''' <summary>
    ''' Names the PDF of a document as TypeCourt, an underscore and DocNum: a DocNum of 1234 with
    ''' TypeCourt FAC gives FAC_1234.pdf. Quotes in DocEntry are doubled before it goes into the
    ''' query, and a DocEntry that finds no row throws.
    ''' </summary>
    Public Overridable Function getRptExportName(ByRef ocomp As SAPbobsCOM.Company, ByVal DocEntry As String, ByVal DocDef As clsDocTypeDefinition) As String
        Dim rs As SAPbobsCOM.Recordset
        Dim Type As String
        Dim DocNum As String
        rs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Type = DocDef.TableName
        Dim TypeBD As String = DocDef.TypeLong
        rs.DoQuery("Select ""DocNum"" from ""O" & Type & """ where ""DocEntry""='" & Replace(DocEntry, "'", "''") & "'")
        If Not rs.EoF Then
            DocNum = rs.Fields.Item(0).Value.ToString
            Return DocDef.TypeCourt & "_" & DocNum & ".pdf"
        End If
        Throw New ExceptionSysteme("Impossible de trouver le document")
    End Function

    ''' <summary>
    ''' Writes the outcome of one document's export onto its header. An empty errorString means
    ''' success: status O, state 'Export effectué', export number NumeroExecution and the current
    ''' date as yyyyMMdd. Otherwise the status becomes E, the state the cleaned message cut to 250
    ''' characters, the export number null, and the date is left as it was. CLng throws when
    ''' DocEntry is not numeric. The file list is cleared afterwards, so a later call sees an empty
    ''' list.
    ''' </summary>
    Public Overridable Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        Dim Qry As String
        Dim rs As SAPbobsCOM.Recordset
        Qry = "update ""O" & DocType.TableName & """ set ""U_" & LA_ZU_EXPORTER & """=" & IIf(errorString = "", "'O'", "'E'") & _
                    ", ""U_" & LA_ZU_ETATEXPORT & """ =  " & IIf(errorString = "", "'Export effectué'", "left('" & StrClean(errorString, False) & "', 250)") & _
                    ", ""U_" & LA_ZU_IDEXPORT & """ =  " & IIf(errorString = "", NumeroExecution.ToString, "null") & _
                      IIf(errorString = "", ", ""U_" & LA_ZU_DATEEXPORT & """='" & Format(Now(), "yyyyMMdd") & "' ", "") & _
                            " where ""DocEntry"" =" & CLng(DocEntry).ToString
        rs = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(Qry)
        File.Clear()
    End Sub

    ''' <summary>
    ''' Undoes an export mark: with no message the status goes back to N, so getselect lists the
    ''' document again as to export; with a message it becomes E. Date and export number are emptied
    ''' in both cases.
    ''' </summary>
    Public Overridable Sub RollbackExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        Dim Qry As String
        Dim rs As SAPbobsCOM.Recordset
        Qry = "update ""O" & DocType.TableName & """ set ""U_" & LA_ZU_EXPORTER & """=" & IIf(errorString = "", "'N'", "'E'") & _
                           ", ""U_" & LA_ZU_ETATEXPORT & """ =  " & IIf(errorString = "", "'Export annulé'", "left('" & StrClean(errorString, False) & "', 250)") & _
                           ", ""U_" & LA_ZU_DATEEXPORT & """=null " & _
                           ", ""U_" & LA_ZU_IDEXPORT & """=null " & _
                            " where ""DocEntry"" =" & CLng(DocEntry).ToString
        rs = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(Qry)
        File.Clear()
    End Sub

    ''' <summary>
    ''' DocsOk keys are the DocEntry values and their values are ignored; DocsErr maps each DocEntry
    ''' to its message. Each key must be a String, since the loop variable is typed As String. Each
    ''' CommitExport call clears File, so the list is empty afterwards.
    ''' </summary>
    Public Sub CommitExports(ByRef oComp As SAPbobsCOM.Company,
                             ByVal DocType As clsDocTypeDefinition,
                             ByVal DocsOk As Hashtable,
                             Optional ByVal DocsErr As Hashtable = Nothing)

        For Each key As String In DocsOk.Keys
            CommitExport(oComp, DocType, key)
        Next

        If Not DocsErr Is Nothing Then
            For Each key As String In DocsErr.Keys
                CommitExport(oComp, DocType, key, CStr(DocsErr.Item(key)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same pairing as CommitExports: documents in DocsOk go back to N, and those in DocsErr become
    ''' E with their message.
    ''' </summary>
    Public Sub RollbackExports(ByRef oComp As SAPbobsCOM.Company,
                               ByVal DocType As clsDocTypeDefinition,
                               ByVal DocsOk As Hashtable,
                               Optional ByVal DocsErr As Hashtable = Nothing)

        For Each key As String In DocsOk.Keys
            RollbackExport(oComp, DocType, key)
        Next

        If Not DocsErr Is Nothing Then
            For Each key As String In DocsErr.Keys
                RollbackExport(oComp, DocType, key, CStr(DocsErr.Item(key)))
            Next
        End If
    End Sub
#End Region

#Region "Events Functions"
    ''' <summary>
    ''' Default event hooks do nothing and return 0, True or False, so a format overrides only those
    ''' it needs.
    ''' </summary>
    Public Overridable Function DoAfterActions(ByRef sbocomp As SAPbobsCOM.Company, ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByVal DocKey As String) As Integer
        Return 0
    End Function

    Public Overridable Function Controls(ByRef sbocomp As SAPbobsCOM.Company, ByVal Objtype As SAPbobsCOM.BoObjectTypes, _
                                            ByVal DocKey As String, Optional ByVal complementSQL As String = Nothing) As Boolean
        'False : Data fields Modified
        'True : Nothing Modified
        Return True
    End Function

    Public Overridable Function ControlSaisies(ByVal formUID As String, ByRef sboapp As SAPbouiCOM.Application, ByRef sboComp As SAPbobsCOM.Company) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object; the base answers False.
    ''' </summary>
    Public Overridable Function ShowEDITools(ByVal docdef As clsDocTypeDefinition, ByVal DocNum As String, ByRef SboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company)
        Return False
    End Function

    Public Overridable Sub InitMenus(ByRef sboapp As SAPbouiCOM.Application)
        Return
    End Sub

    Public Overridable Function menuEvents(ByVal pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Return False
    End Function

    Public Overridable Function ItemEvents(ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Return False
    End Function
#End Region

#Region "Emails"
    ''' <summary>
    ''' Default subject is the format name followed by a fixed text; it returns Object because no
    ''' type is declared.
    ''' </summary>
    Public Overridable Function GetMailSubject(ByRef oComp As SAPbobsCOM.Company)
        Return FormatName & " : Envoi du fichier EDI"
    End Function
    Public Overridable Function GetMailMessage(ByRef ExpNum As Integer, ByRef oComp As SAPbobsCOM.Company, ByVal docCourt As String)
        Return "Cet export porte le numéro " & ExpNum.ToString & "."
    End Function
#End Region

#Region "Documents Creates"
    ''' <summary>
    ''' Formats that create new documents override this; the base always throws.
    ''' </summary>
    Public Overridable Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company _
                                            , ByRef oDoc As SAPbobsCOM.Documents _
                                            , ByVal pSubtractTaxes As Boolean _
                                            , Optional ByRef ADOcn As ADODB.Connection = Nothing _
                                            , Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        Throw New ExceptionSysteme("La génération de nouveaux documents n'est pas géré par ce format de fichier")
    End Function

    ''' <summary>
    ''' Fits the open source document to the file, then builds the target from it. For each file
    ''' line it finds the source line whose LineNum (or BaseLine when BaseDocOnSource) equals
    ''' GetBasedLineNum, and sets that line's Quantity to the file quantity. Source lines that no
    ''' file line names keep their quantity. CopieDoc then builds oDocDest, the target is added, and
    ''' it is reloaded by its new key.
    ''' </summary>
    Public Overridable Function TransformeDoc(ByVal ocomp As SAPbobsCOM.Company _
                                            , ByRef oDocSource As Object _
                                            , ByRef oDocDest As Object _
                                            , ByVal ListOfTxtItems As String _
                                            , Optional ByVal BaseDocOnSource As Boolean = True _
                                            , Optional ByRef ADOcn As ADODB.Connection = Nothing _
                                            ) As en_ResultType
        Dim Res As en_ResultType
        Dim Line As Integer

        'Pour chaque ligne du fichier (d'origine)
        For Line = 0 To GetLinesCount() - 1
            'ligne d'origine
            Dim ActLine As Integer = GetBasedLineNum(Line)

            'Pour chaque ligne du document (d'origine)
            For i As Integer = 0 To oDocSource.Lines.Count - 1
                Dim LineSource As Integer
                oDocSource.Lines.SetCurrentLine(i)
                LineSource = oDocSource.Lines.LineNum
                ' With BaseDocOnSource the file is matched against the line each source line was
                ' copied from, not against the source's own line numbers.
                If BaseDocOnSource Then LineSource = oDocSource.Lines.BaseLine
                'Si c'est une des lignes a traiter
                If LineSource = ActLine Then
                    'Module de contrôle d'erreur de livraison
                    If oDocSource.Lines.RemainingOpenQuantity >= GetQuantity(Line) Then
                        'Modifier ici la quantité de place
                        oDocSource.Lines.Quantity = GetQuantity(Line)
                        Exit For
                    Else
                        ' Example: open quantity 10 with file quantity 4 sets the line to 4 and
                        ' ends the scan; file quantity 12 throws with both values. Only the first
                        ' matching source line is changed.
                        Throw New ExceptionSBO("La quantité du fichier dépasse la quantité en cours (Ligne " & oDocSource.Lines.LineNum.ToString & " : " & oDocSource.Lines.ItemCode & " ; En cours : " & oDocSource.Lines.RemainingOpenQuantity.ToString & " ; Fichier : " & GetQuantity(Line).ToString & ")")
                    End If
                End If
            Next
        Next

        ' Passes no special-line flags and an empty text list, so only ordinary lines and expenses
        ' are copied; with that empty list, lines without an item code count as text lines (see
        ' CopieDoc).
        CopieDoc(oDocSource, oDocDest, False, False, False, "")

        'Controle des erreurs
        If oDocDest.Add <> 0 Then
            Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)
        End If

        ' Reloading gives the caller the saved document, with the values assigned when it was
        ' added.
        If Not oDocDest.GetByKey(ocomp.GetNewObjectKey) Then Throw New ExceptionSysteme("Impossible d'accéder au document créé")
        Return Res
    End Function

    Public Overridable Function UpdateDoc(ByVal ocomp As SAPbobsCOM.Company _
                                            , ByRef oDocSource As Object _
                                            , Optional ByRef ADOcn As ADODB.Connection = Nothing _
                                            ) As en_ResultType
        Throw New ExceptionSysteme("La mise à jour de documents n'est pas géré par ce format de fichier")
    End Function


#End Region

#Region "Fonctions génériques de traitement des documents"
    ''' <summary>
    ''' Builds oDocDest line by line from an open source document, each copied line based on its
    ''' source line. Lines whose item code is in pListStdTextLines (separated by ;, compared in
    ''' upper case) are text lines, and a run of them is copied only while the last ordinary line
    ''' was copied. dict maps a source line index to its target index for the special lines. Throws
    ''' when no line is copied.
    ''' </summary>
    Public Sub CopieDoc(ByRef oDocSource As SAPbobsCOM.Documents _
                            , ByRef oDocDest As SAPbobsCOM.Documents _
                            , Optional ByVal pDoCopyAltTextLines As Boolean = False _
                            , Optional ByVal pDoCopyAltSubTotalLines As Boolean = False _
                            , Optional ByVal pDoCopyStdTextLines As Boolean = False _
                            , Optional ByVal pListStdTextLines As String = "")

        Dim TreeOk As Boolean
        Dim defQty As Boolean
        Dim TreeQty As Boolean
        Dim LineNum As Integer

        oDocDest.CardCode = oDocSource.CardCode

        Dim StdText As New Collection
        ' Splitting an empty list yields one empty string, so StdText then holds "" and lines with
        ' an empty item code count as text lines. A code listed twice makes Collection.Add throw,
        ' because keys must be unique.
        For i As Integer = 0 To pListStdTextLines.Split(";").Length - 1
            StdText.Add(pListStdTextLines.Split(";")(i).Trim.ToUpper, pListStdTextLines.Split(";")(i).Trim.ToUpper)
        Next

        Dim CptLine As Integer = 0
        Dim dict As New Hashtable

        LineNum = 0
        TreeOk = True
        TreeQty = True
        defQty = True
        While LineNum <= oDocSource.Lines.Count - 1
            'Traitement stantard des lignes

            If TreeOk Then
                ' Copies the run of text lines at the current position. A new document already has
                ' one empty line, so Lines.Add is called only from the second copied line on
                ' (CptLine <> 0).
                While LineNum <= oDocSource.Lines.Count - 1
                    oDocSource.Lines.SetCurrentLine(LineNum)
                    If Not StdText.Contains(oDocSource.Lines.ItemCode.ToUpper) Then Exit While
                    oDocSource.Lines.SetCurrentLine(LineNum)
                    If CptLine <> 0 Then oDocDest.Lines.Add()
                    dict.Add(LineNum.ToString, CptLine.ToString)
                    CptLine = CptLine + 1
                    ' An open text line is based on its source line with the remaining open
                    ' quantity; a closed one becomes a free line with the same item, description
                    ' and quantity 1, not linked to the source.
                    If oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                        oDocDest.Lines.BaseType = oDocSource.DocObjectCode
                        oDocDest.Lines.BaseLine = oDocSource.Lines.LineNum
                        oDocDest.Lines.BaseEntry = oDocSource.DocEntry
                        oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode
                        oDocDest.Lines.Quantity = IIf(TreeQty, oDocSource.Lines.RemainingOpenQuantity, 0)
                    Else
                        oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode
                        oDocDest.Lines.ItemDescription = oDocSource.Lines.ItemDescription
                        oDocDest.Lines.Quantity = 1
                    End If
                    UserFieldsCopy(oDocSource.Lines, oDocDest.Lines, True)
                    LineNum = LineNum + 1
                End While
            End If

            If LineNum <= oDocSource.Lines.Count - 1 Then
                oDocSource.Lines.SetCurrentLine(LineNum)
                If Not StdText.Contains(oDocSource.Lines.ItemCode.ToUpper) Then
                    ' An ordinary line is copied only when it is open with a non-zero quantity;
                    ' Quantity here is the value TransformeDoc may just have set from the file.
                    If oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close And oDocSource.Lines.Quantity <> 0 Then
                        TreeOk = True

                        'Traitement d'une ligne
                        oDocSource.Lines.SetCurrentLine(LineNum)
                        If CptLine <> 0 Then oDocDest.Lines.Add()
                        dict.Add(LineNum.ToString, CptLine.ToString)
                        CptLine = CptLine + 1
                        oDocDest.Lines.BaseType = oDocSource.DocObjectCode
                        oDocDest.Lines.BaseLine = oDocSource.Lines.LineNum
                        oDocDest.Lines.BaseEntry = oDocSource.DocEntry
                        oDocDest.Lines.ItemCode = oDocSource.Lines.ItemCode
                        ' A remaining open quantity above the quantity taken means a partial copy
                        ' and clears defQty: remaining 10 with quantity 4 clears it, remaining 4
                        ' with quantity 4 keeps it.
                        If oDocSource.Lines.RemainingOpenQuantity <= oDocSource.Lines.Quantity Then
                            TreeQty = True
                        Else
                            defQty = False
                        End If
                        oDocDest.Lines.Quantity = oDocSource.Lines.Quantity
                        UserFieldsCopy(oDocSource.Lines, oDocDest.Lines, True)

                        'gestion des frais supplémentaires
                        Dim ExpCount As Integer = 0
                        ' Line expenses with a non-zero code are attached to the new target line
                        ' through its LineNum, with the same group as base and as group code;
                        ' Expenses.Add is called only from the second one on.
                        For i = 0 To oDocSource.Lines.Expenses.Count - 1
                            oDocSource.Lines.Expenses.SetCurrentLine(i)
                            If oDocSource.Lines.Expenses.ExpenseCode <> 0 Then
                                If ExpCount <> 0 Then oDocDest.Lines.Expenses.Add()
                                oDocDest.Lines.Expenses.LineNumber = oDocDest.Lines.LineNum
                                oDocDest.Lines.Expenses.BaseGroup = oDocSource.Lines.Expenses.GroupCode
                                oDocDest.Lines.Expenses.GroupCode = oDocSource.Lines.Expenses.GroupCode
                                ExpCount = ExpCount + 1
                            End If
                        Next
                    Else
                        ' A skipped line turns TreeOk off, so the text lines right after it are
                        ' skipped too, until the next copied ordinary line turns it back on. An
                        ' open line skipped for zero quantity also clears defQty.
                        TreeOk = False
                        If oDocSource.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then defQty = False
                    End If
                End If
                LineNum = LineNum + 1
            End If
        End While

        ' When a line was only partly copied or was left out, the based text lines at the top of
        ' the target get quantity 0, and the walk stops at the first ordinary line. Example: a
        ' source with TXT, A (open 5 of 5) and B (open, quantity 0) gives a target of TXT and A,
        ' with TXT at 0.
        If Not defQty Then
            'Suppression des articles en avoir dans le devis
            LineNum = 0
            While LineNum <= oDocDest.Lines.Count - 1
                oDocDest.Lines.SetCurrentLine(LineNum)
                If Not StdText.Contains(oDocDest.Lines.ItemCode.ToUpper) Then Exit While
                If oDocDest.Lines.BaseType > 0 Then oDocDest.Lines.Quantity = 0
                LineNum = LineNum + 1
            End While
        End If

        Dim add As Boolean = False
        'Gestion des lignes techniques
        If pDoCopyAltTextLines OrElse pDoCopyAltSubTotalLines Then
            Dim strLines As SAPbobsCOM.Document_SpecialLines = oDocSource.SpecialLines
            If Not (strLines.Count = 1 And _
                    strLines.AfterLineNumber = 0 And _
                    strLines.LineText = "" And _
                    strLines.LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text) Then
                For LineNum = 0 To strLines.Count - 1
                    strLines.SetCurrentLine(LineNum)
                    ' A special line tied to a source line that was not copied is dropped; one at
                    ' -1 (document start) is always kept if its type is requested.
                    If strLines.AfterLineNumber <> -1 Then
                        If Not dict.ContainsKey(strLines.AfterLineNumber.ToString) Then Continue For
                    End If
                    If (pDoCopyAltTextLines AndAlso strLines.LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text) OrElse
                     (pDoCopyAltSubTotalLines And strLines.LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Subtotal) Then
                        If add Then oDocDest.SpecialLines.Add()
                        add = True
                        If strLines.AfterLineNumber = -1 Then
                            oDocDest.SpecialLines.AfterLineNumber = -1
                        Else
                            oDocDest.SpecialLines.AfterLineNumber = CInt(dict(strLines.AfterLineNumber.ToString))
                        End If
                        oDocDest.SpecialLines.LineType = strLines.LineType
                        oDocDest.SpecialLines.LineText = strLines.LineText
                    End If
                Next
            End If
            strLines = Nothing
        End If

        'gestion des informations complémentaires
        UserFieldsCopy(oDocSource, oDocDest, True)

        ' Checked after the header fields are copied, so a target with no lines stops here before
        ' anyone calls Add.
        If CptLine = 0 Then
            Throw New ExceptionSysteme("Le document ne contient pas de ligne")
        End If

        Dim ExpCnt As Integer = 0
        For i = 0 To oDocSource.Expenses.Count - 1
            oDocSource.Expenses.SetCurrentLine(i)
            ' Document-level expenses: only open ones with a non-zero code are carried over, each
            ' based on the source document's expense line.
            If oDocSource.Expenses.Status = SAPbobsCOM.BoStatus.bost_Open AndAlso _
                        oDocSource.Expenses.ExpenseCode <> 0 Then
                If ExpCnt <> 0 Then oDocDest.Expenses.Add()
                ExpCnt = ExpCnt + 1
                oDocDest.Expenses.BaseDocEntry = oDocSource.DocEntry
                oDocDest.Expenses.BaseDocLine = oDocSource.Expenses.LineNum
                oDocDest.Expenses.BaseDocType = oDocSource.DocObjectCode
            End If
        Next
    End Sub
    ''' <summary>
    ''' Tells whether the sales-tree group containing line Line has a component with a non-zero
    ''' quantity. A line that is neither a component nor a tree parent gives False. From a component
    ''' it walks back to the parent, then scans the components after the parent and returns True at
    ''' the first non-zero quantity. Example: parent at 2, components at 3 (quantity 0) and 4
    ''' (quantity 2) give True at 4. With all components at zero the loop ends and the function
    ''' returns its default, False. The call moves the current line of oDocSource.
    ''' </summary>
    Public Function VerifTree(ByRef oDocSource As SAPbobsCOM.Documents, ByVal Line As Integer) As Boolean
        Dim LineNum As Integer

        LineNum = Line
        oDocSource.Lines.SetCurrentLine(LineNum)
        If oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient And _
            oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iSalesTree Then
            Return False
        Else
            While oDocSource.Lines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iSalesTree
                LineNum = LineNum - 1
                oDocSource.Lines.SetCurrentLine(LineNum)
            End While
            LineNum = LineNum + 1
            oDocSource.Lines.SetCurrentLine(LineNum)
            While LineNum <= oDocSource.Lines.Count - 1 And oDocSource.Lines.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient
                oDocSource.Lines.SetCurrentLine(LineNum)
                If oDocSource.Lines.Quantity <> 0 Then Return True
                LineNum += 1
                If LineNum <= oDocSource.Lines.Count - 1 Then oDocSource.Lines.SetCurrentLine(LineNum)
            End While
        End If

    End Function
#End Region

    Public Overridable Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("La mise à jour de documents n'est pas géré par ce format de fichier")
    End Function

    ''' <summary>
    ''' Reads the first file of the list (index 0) from Dir into FileString.
    ''' </summary>
    Protected Overridable Sub OpenFile()
        FileString = FileRead(Dir & "\" & Me(0), False, True, Nothing, True)
    End Sub

    ''' <summary>
    ''' Same read as OpenFile, but decodes the file as UTF-8.
    ''' </summary>
    Protected Overridable Sub OpenFileUTF8()
        Dim utf8 As New System.Text.UTF8Encoding
        FileString = FileRead(Dir & "\" & Me(0), False, True, utf8, True)
    End Sub

    ''' <summary>
    ''' Rows of the sheet read by XLS_Read: a row index from 0 mapped to a dictionary of column name
    ''' (upper case, trimmed) to cell value.
    ''' </summary>
    Protected XLS_fileLines As New Dictionary(Of Integer, Dictionary(Of String, Object))



    ''' <summary>
    ''' Loads the sheet named at index 1 of the workbook's sheet list, from the file at list index
    ''' pId, replacing any earlier rows. A column " Qty " is stored as "QTY", so lookups must use
    ''' upper-case trimmed names; two columns that give the same key make Dictionary.Add throw.
    ''' </summary>
    Protected Overridable Sub XLS_Read(ByVal pId As Integer)
        XLS_fileLines.Clear()


        'EXCEL

        Dim tbl As System.Data.DataTable
        Dim cls As New Dictionary(Of String, Object)
        Dim tName As String = GetWorkSheetList(Dir & "\" & Me(pId))(1)
        Dim ds As System.Data.DataSet = ReadWorkBook(Dir & "\" & Me(pId), True, True)
        tbl = ds.Tables(tName)

        Dim dict As New Hashtable()
        For i As Integer = 0 To tbl.Columns.Count - 1
            dict.Add(i, tbl.Columns(i).ColumnName)
        Next

        For i As Integer = 0 To tbl.Rows.Count - 1
            cls = New Dictionary(Of String, Object)
            For c As Integer = 0 To tbl.Columns.Count - 1
                ' The column name is looked up by position, so each cell is matched to a name in
                ' column order.
                cls.Add(CStr(dict(c)).ToUpper.Trim, tbl.Rows(i)(c))
            Next
            XLS_fileLines.Add(i, cls)
        Next


    End Sub

End Class
