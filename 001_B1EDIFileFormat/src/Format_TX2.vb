' Defines the TX2 EDI file format: it installs the SAP Business One user fields and user table it
' relies on, plus the BASEEDI base format's objects, and writes outgoing documents as text files.
' CheckInstall works through DI API metadata objects and CheckSQLInstall through an ADODB
' connection; both run the base class step first and the BASEEDI step after their own. GenereDoc
' picks a generator from the document type's short code, writes its text in ISO-8859-15 to the
' format directory and stores the file name at index 0. On failure it calls File.Clear and keeps
' the error text in LastErrorString.
Imports IXVINOR_SBOClass
Partial Public Class Format_TX2
    Inherits clsFileFormatType

    ''' <summary>
    ''' Set by GenereDoc from DocType.bParam1 only for "LC" documents, just before GenereDESADV
    ''' runs. Other document types leave the last value in place, so it carries over between calls
    ''' on the same instance.
    ''' </summary>
    Public DESADVTX2BOM_Ignore_Ingredient As Boolean = False

#Region "Proprietes"
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The base constructor runs first, so the flags set below override whatever defaults it
    ''' assigns.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        FormatID = "TX2"
        FormatName = "TX2"
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    ''' <summary>
    ''' Runs the base install, then loads the Format_TX2.o1umd definition from the application
    ''' directory, then creates each missing field or table. Every block is guarded by an existence
    ''' check, so repeated calls add nothing. A failed Add releases the COM object and throws
    ''' ExceptionSysteme with the company's last error, which skips every later step.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_TX2.o1umd")

        ' Business partner flag, restricted to Y or N with default N and marked mandatory.
        If Not SBOTools.UDFExists("OCRD", "MG2S_EDI_IgnDsc") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "OCRD"
            oUField.Name = "MG2S_EDI_IgnDsc"
            oUField.Description = "B1-EDI : Ignorer desc. art."
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUField.Size = 1
            ' ValidValues.Add opens a new line for the next pair, so the last pair is written into
            ' the line opened before it.
            oUField.ValidValues.Value = "Y"
            oUField.ValidValues.Description = "Oui"
            oUField.ValidValues.Add()
            oUField.ValidValues.Value = "N"
            oUField.ValidValues.Description = "Non"
            oUField.DefaultValue = "N"
            oUField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        ' The table must exist before the fields below, which all target it. bott_NoObject makes
        ' it a plain table with no registered object.
        If Not SBOTools.UDTExists("MG2S_EDI_PARAMTX2") Then
            Dim oUTable As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUTable.TableName = "MG2S_EDI_PARAMTX2"
            oUTable.TableDescription = "B1-EDI : Paramètre TX2"
            oUTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUTable.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUTable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUTable)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "CardCodeClient") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "CardCodeClient"
            oUField.Description = "Code Fournisseur chez client"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUField.Size = 20
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "OptionFormat") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "OptionFormat"
            oUField.Description = "Option du format TX2"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUField.Size = 20
            ' The format option is stored as one of the codes STD, TPC or STDKS in a 20-character
            ' alpha field.
            oUField.ValidValues.Value = "STD"
            oUField.ValidValues.Description = "Format Standard"
            oUField.ValidValues.Add()
            oUField.ValidValues.Value = "TPC"
            oUField.ValidValues.Description = "Format TPC"
            oUField.ValidValues.Add()
            oUField.ValidValues.Value = "STDKS"
            oUField.ValidValues.Description = "Standard et Spec. BELRILOR"
            oUField.ValidValues.Add()
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "Statut") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "Statut"
            oUField.Description = "Statut juridique"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUField.Size = 70
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "Capital") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "Capital"
            oUField.Description = "Capital social"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUField.Size = 70
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        ' Memo fields take no Size, unlike the alpha fields above.
        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "Indemnite") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "Indemnite"
            oUField.Description = "Indeminté forfaitaire"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "ExonerationTVA") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "ExonerationTVA"
            oUField.Description = "Texte exonération TVA"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "Paiement") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "Paiement"
            oUField.Description = "Condition de paiement"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "Penalite") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "Penalite"
            oUField.Description = "Texte de pénalités de retard"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        If Not SBOTools.UDFExists("MG2S_EDI_PARAMTX2", "NomLegal") Then
            Dim oUField As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUField.TableName = "MG2S_EDI_PARAMTX2"
            oUField.Name = "NomLegal"
            oUField.Description = "Dénomination légale"
            oUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUField.Size = 50
            If oUField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUField)
        End If

        ' BASEEDI objects are installed last, through a fresh instance that is dropped straight
        ' afterwards.
        Dim oBaseEDI As Format_BaseEDI = New Format_BaseEDI
        oBaseEDI.CheckInstall(oCompany)
        oBaseEDI = Nothing
    End Sub
    ''' <summary>
    ''' Unlike CheckInstall, this uses the BASEEDI instance registered in
    ''' clsFormatTypeDefinition.FileTypes rather than a new one. A failed lookup is replaced by a
    ''' message saying BASEEDI is not among the licence options, and the original exception is
    ''' discarded. CheckSQLInstallDocsSAPEDIInitial runs only after BASEEDI's SQL install succeeds.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        Dim oBaseEDI As Format_BaseEDI = Nothing
        Try
            oBaseEDI = clsFormatTypeDefinition.FileTypes.Item("BASEEDI")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats BASEEDI n'est pas la liste des options de la licence")
        End Try
        oBaseEDI.CheckSQLInstall(cn)
        oBaseEDI = Nothing
        CheckSQLInstallDocsSAPEDIInitial(cn)
    End Sub
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        ' For example, TypeCourt "FC" with DocEntry "125" gives "FC125.txt", so a second run for
        ' the same document reuses the same name.
        Dim pFileName As String = DocType.TypeCourt & DocEntry.ToString & ".txt"

        'Ouverture de la connexion
        Dim BOM As New SBOTools.DI.BusinessObjectManager(oComp)
        Try
            Dim oRS As SAPbobsCOM.Recordset = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'Paramétrage requete
            Dim pStr As String = ""
            ' Generator and file-write errors are caught below and never reach the caller.
            Try
                ' "FC" and "AC" share GenereINVOIC, which receives the code to tell them apart.
                ' Any other code throws, and the catch below turns that into LastErrorString.
                Select Case DocType.TypeCourt
                    Case "LC"
                        DESADVTX2BOM_Ignore_Ingredient = DocType.bParam1
                        pStr = GenereDESADV(DocEntry)
                    Case "CC"
                        pStr = GenereORDRSP(DocEntry)
                    Case "FC", "AC"
                        pStr = GenereINVOIC(DocEntry, DocType.TypeCourt)
                    Case Else
                        Throw New Exception("Le document du type '" & DocType.TypeLong & "' n'est pas géré !")
                End Select

                ' Runs only after generation returned, so a failing generator writes no file.
                IXVINOR_ClassLib.Objets.FileWrite(Me.DirectoryName & "\" & pFileName, pStr, False, False, System.Text.Encoding.GetEncoding("iso_8859-15"))

                ' Reached only after the write succeeded, so the stored name always refers to a
                ' written file.
                Me(0) = pFileName
            Catch ex As System.Exception
                File.Clear()
                LastErrorString = ex.Message & vbNewLine & ex.StackTrace
            End Try
        Finally
            ' Disposes the manager in every case. An exception from GetBusinessObject, which lies
            ' outside the inner Try, still propagates after this runs.
            If BOM IsNot Nothing Then BOM.Dispose()
        End Try
    End Sub
End Class
