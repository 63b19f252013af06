' Defines the EUROEDI file format for SAP Business One. The constructor sets the format's identity
' and capability flags. CheckInstall creates the user fields and user tables the format relies on,
' and CheckSQLInstall runs the SQL setup. Both methods finish by running the BASEEDI format's own
' install after this format's. GenereDoc picks a message generator from the document type's short
' code, writes the text as ISO-8859-15 into DirectoryName and stores the file name in Item(0). If
' anything fails, the exception is not passed on: File is cleared and the message and stack trace
' go to LastErrorString.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text

Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass.SBOTools.CFE
Imports IXVINOR_SBOClass.SBOTools.CFE.XML
Imports IXVINOR_SBOClass.SBOTools.DI
Imports IXVINOR_SBOClass.SBOTools.UI

Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.Waiter

Partial Public Class Format_EUROEDI
    Inherits clsFileFormatType

#Region "Attributes"
    ''' <summary>
    ''' Read during DESADV generation. GenereDoc overwrites it from DocType.bParam1 just before each
    ''' "LC" document, so between calls it keeps the value from the last delivery generated.
    ''' </summary>
    Public DESADVTX2BOM_Ignore_Ingredient As Boolean
#End Region

#Region "Properties"
    ''' <summary>
    ''' Always True for this format, whatever the document or company.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The format is declared exportable and importable, but not concatenable and not enabled for
    ''' master data.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        DESADVTX2BOM_Ignore_Ingredient = False

        Me.FormatID = "EUROEDI"
        Me.FormatName = "EUROEDI"
        Me.isExportable = True
        Me.isImportable = True
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False
    End Sub
#End Region

#Region "Methods"

#Region "CheckInstall"
    ''' <summary>
    ''' Runs the base class install first, then adds each missing field or table in turn. Each block
    ''' first checks whether the object exists, so running this again on an installed database adds
    ''' nothing. A failed Add releases the COM object and throws with the company's last error text,
    ''' which stops the remaining steps.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)

        Dim BaseEDI As Format_BaseEDI
        Dim UserField As SAPbobsCOM.UserFieldsMD

        ' A Y/N field on the business partner table (OCRD), one character, mandatory, defaulting
        ' to "N". Existing partners therefore read as "N" until changed.
        If SBOTools.UDFExists("OCRD", "IXVINOR_EDI_IgnDsc") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "OCRD"
            UserField.Name = "IXVINOR_EDI_IgnDsc"
            UserField.Description = "B1-EDI : Ignorer desc. art."
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 1

            UserField.ValidValues.Value = "Y"
            UserField.ValidValues.Description = "Oui"
            ' Add() closes the "Y" entry so that "N" can be filled in as the next one.
            UserField.ValidValues.Add()

            UserField.ValidValues.Value = "N"
            UserField.ValidValues.Description = "Non"

            UserField.DefaultValue = "N"
            UserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES

            ' The DI API's Add returns 0 on success. The error text is read into ErrMsg before the
            ' COM object is released.
            If UserField.Add() <> 0 Then
                Dim ErrMsg As String = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(ErrMsg)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        ' The parameter table must exist before the field blocks below add columns to it. If it is
        ' created after them, those Adds fail.
        If SBOTools.UDTExists("IXVINOR_EDI_PARAMEURO") = False Then
            Dim UDT As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            UDT.TableName = "IXVINOR_EDI_PARAMEURO"
            UDT.TableDescription = "B1-EDI : Paramètre EUROEDI"
            ' bott_NoObject makes a plain user table that is not tied to a user-defined object.
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            If UDT.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UDT)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UDT)
        End If

        ' A 20-character text field: the code of this company as the customer knows it.
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "CardCodeClient") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "CardCodeClient"
            UserField.Description = "Code Fournisseur chez client"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        ' Offers two values, STD and SEMENTAL. No default is set, so the field can be left empty.
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "OptionFormat") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "OptionFormat"
            UserField.Description = "Option du format EUROEDI"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20

            UserField.ValidValues.Value = "STD"
            UserField.ValidValues.Description = "Format Standard"
            UserField.ValidValues.Add()

            UserField.ValidValues.Value = "SEMENTAL"
            UserField.ValidValues.Description = "Format SEMENTAL"
            UserField.ValidValues.Add()

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Statut") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Statut"
            UserField.Description = "Statut juridique"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 70

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Capital") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Capital"
            UserField.Description = "Capital social"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 70

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        ' This field and ExonerationTVA, Paiement, Penalite and Bio are memo fields, so they are
        ' given no Size and hold free text of any length.
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Indemnite") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Indemnite"
            UserField.Description = "Indeminté forfaitaire"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "ExonerationTVA") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "ExonerationTVA"
            UserField.Description = "Texte exonération TVA"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Paiement") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Paiement"
            UserField.Description = "Condition de paiement"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Penalite") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Penalite"
            UserField.Description = "Texte de pénalités de retard"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        ' Stored as a float with the percentage subtype. EditSize limits the entry box to 10
        ' characters.
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Tx_Penalite") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Tx_Penalite"
            UserField.Description = "Taux de pénalités de retard"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            UserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
            UserField.Size = 70
            UserField.EditSize = 10

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If
        If SBOTools.UDFExists("IXVINOR_EDI_PARAMEURO", "Bio") = False Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            UserField.TableName = "IXVINOR_EDI_PARAMEURO"
            UserField.Name = "Bio"
            UserField.Description = "Texte des articles bio"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            If UserField.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(UserField)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(UserField)
        End If

        ' The species that invoice lines name by code (U_ESPECE): the lines' LPCALMP record carries its name.
        If SBOTools.UDTExists("IXVINOR_ESPECES") = False Then
            ' Created the same way as the parameter table, as a plain table with no object.
            Dim UDT As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDT.TableName = "IXVINOR_ESPECES"
            UDT.TableDescription = "B1-EDI : Espèces"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Both statements after Then belong to the one-line If, so the release and the throw
            ' happen only when Add fails.
            If UDT.Add() <> 0 Then modFileFormatTools.ReleaseComObject(UDT) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(UDT)
        End If

        'Appel du CheckInstall du parent BASEEDI
        BaseEDI = New Format_BaseEDI
        ' A new BASEEDI instance is made only to run its install. It goes last, after every
        ' EUROEDI field and table exists.
        BaseEDI.CheckInstall(oCompany)

    End Sub
    ''' <summary>
    ''' Unlike CheckInstall, this uses the BASEEDI instance already registered in FileTypes rather
    ''' than creating a new one.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        Dim BaseEDI As Format_BaseEDI = Nothing

        MyBase.CheckSQLInstall(cn)

        ' Any exception from the lookup or from the cast to Format_BaseEDI becomes one message
        ' saying that BASEEDI is not among the licence options, and setup stops before the BASEEDI
        ' step.
        Try : BaseEDI = CType(clsFormatTypeDefinition.FileTypes.Item("BASEEDI"), Format_BaseEDI)
        Catch ex As System.Exception
            Throw New System.Exception("L'interpréteur de formats BASEEDI n'est pas la liste des options de la licence")
        End Try

        BaseEDI.CheckSQLInstall(cn)

    End Sub
    ''' <summary>
    ''' Always True: this format says it handles taxes on import.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "GenereDoc"
    ''' <summary>
    ''' Never throws to the caller. On failure no file name is stored and LastErrorString holds the
    ''' reason, so callers must check it.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        ' Short code plus document key, for example "FC" and "1234" give "FC1234.txt".
        Dim FullFileName As String = DocType.TypeCourt & DocEntry.ToString & ".txt"

        Using boBIM As New BusinessObjectManager(oComp)
            Dim oRecSet As SAPbobsCOM.Recordset = boBIM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)

            Try
                Dim Contenu As String
                Contenu = ""

                ' "LC" produces DESADV, "CC" produces ORDRSP, and "FC" and "AC" both produce
                ' INVOIC. For INVOIC the short code is passed on, so one generator serves both
                ' codes.
                Select Case DocType.TypeCourt
                    Case "LC"
                        ' Must be set before GenereDESADV runs, because that generator reads the
                        ' field instead of taking a parameter.
                        Me.DESADVTX2BOM_Ignore_Ingredient = DocType.bParam1
                        Contenu = GenereDESADV(DocEntry)
                    Case "CC" : Contenu = GenereORDRSP(DocEntry)
                    Case "FC", "AC" : Contenu = GenereINVOIC(DocEntry, DocType.TypeCourt)
                    ' Any other type code goes to the Catch below, so no file is written.
                    Case Else : Throw New System.Exception("Le document du type '" & DocType.TypeLong & "' n'est pas géré !")
                End Select


                ' The path is built as DirectoryName plus a backslash plus the name. ISO-8859-15
                ' encodes the accented French characters in one byte each and includes the euro
                ' sign.
                IXVINOR_ClassLib.Objets.FileWrite(DirectoryName & "\" & FullFileName, Contenu, False, False, System.Text.Encoding.GetEncoding("iso_8859-15"))

                ' Reached only after the write succeeds, so Item(0) never names a file that was
                ' not written.
                Me.Item(0) = FullFileName

            Catch ex As System.Exception
                ' Clearing File here means a failed run leaves no entry from this call behind. The
                ' stack trace is kept in LastErrorString along with the message.
                File.Clear()
                Me.LastErrorString = ex.Message & vbNewLine & ex.StackTrace

            End Try
        End Using

    End Sub
#End Region

#End Region

End Class
