' Builds one SQL INSERT for the "Import_Entete" header table from the carton document's
' properties, and gathers a dictionary of company and EDI settings used while creating a document.
' ToInsertStrReq grows a column list and a VALUES list side by side in the same order, then joins
' them. Optional properties are left out when null or at a sentinel value. The pForHANA flag
' changes how booleans are written and how the database is joined to the table name. GetParams
' reads the first OADM row and the first "@IXVINOR_EDI_PARAMBASE" row through the ADO connection
' from SBOTools, throws if the EDI table is empty, and then probes the DEEE and SORECOP freight
' setup.
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class clsDocBaseEDI_Carton

#Region "Propriétés"
#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Every branch appends to both strSQL and strSubSQL, so the nth column always lines up with
    ''' the nth value. Each entry ends with a comma except AccuseB1EDI, which is always written last
    ''' and closes both lists. Because of that, no trailing comma ever has to be trimmed.
    ''' </summary>
    Private Function ToInsertStrReq(ByVal DbName As String, Optional ByVal pForHANA As Boolean = False) As String

        Dim strSQL As String = ""
        Dim strSubSQL As String = ""

        ' The "DB".."Import_Entete" form is SQL Server's default-schema syntax. For HANA it is
        ' turned into a single dot at the end of the method.
        strSQL &= "INSERT INTO """ & DbName & """.." & """" & "Import_Entete" & """" & " ( "
        strSubSQL &= "VALUES ( "

        'LECTURE ANO 1394 "DocTypeB1EDI"
        If Me.DocTypeB1EDI IsNot Nothing Then
            strSQL &= " ""DocTypeB1EDI"","
            ' Text values are passed through Objets.StrClean and then wrapped in single quotes. A
            ' null property drops both the column and its value.
            strSubSQL &= " '" & Objets.StrClean(Me.DocTypeB1EDI, False) & "', "
        End If

        'LECTURE ANO 1394 "StatusB1EDI"
        strSQL &= " ""StatusB1EDI"","
        ' StatusB1EDI is always written, as its ToString text in quotes, with no null check.
        strSubSQL &= " '" & Me.StatusB1EDI.ToString & "', "

        'LECTURE ANO 1394 "LogsB1EDI"
        If Me.LogsB1EDI IsNot Nothing Then
            strSQL &= " ""LogsB1EDI"","
            strSubSQL &= " '" & Objets.StrClean(Me.LogsB1EDI, False) & "', "
        End If

        'LECTURE ANO 1394 "InterchangeCode"
        If Me.InterchangeCode IsNot Nothing Then
            strSQL &= " ""InterchangeCode"","
            strSubSQL &= "'" & Objets.StrClean(Me.InterchangeCode, False) & "', "
        End If

        'LECTURE ANO 1394 "InterchangeDate"
        strSQL &= " ""InterchangeDate"","
        ' InterchangeDate is always written, unlike DocClientDate below, which is skipped when
        ' unset.
        strSubSQL &= " '" & Objets.Date2SQL(InterchangeDate, False, False) & "', "

        'LECTURE ANO 1394 "EmetteurCode"
        If Me.EmetteurCode IsNot Nothing Then
            strSQL &= " ""EmetteurCode"","
            strSubSQL &= " '" & Objets.StrClean(Me.EmetteurCode, False) & "', "
        End If

        'LECTURE ANO 1394 "DocClientNum"
        If Me.DocClientNum IsNot Nothing Then
            strSQL &= " ""DocClientNum"","
            strSubSQL &= " '" & Objets.StrClean(Me.DocClientNum, False) & "', "
        End If

        'LECTURE ANO 1394 "DocClientDate"
        If Me.DocClientDate <> Nothing Then
            strSQL &= " ""DocClientDate"","
            strSubSQL &= " '" & Objets.Date2SQL(Me.DocClientDate, False, False) & "', "
        End If

        'LECTURE ANO 1394 "DocClientDueDate"
        If Me.DocClientDueDate <> Nothing Then
            strSQL &= " ""DocClientDueDate"","
            strSubSQL &= " '" & Objets.Date2SQL(Me.DocClientDueDate, False, False) & "', "
        End If

        'LECTURE ANO 1394 "DocEntrySAP"
        If Me.DocEntrySAP <> -1 Then
            strSQL &= " ""DocEntrySAP"","
            strSubSQL &= " '" & Me.DocEntrySAP.ToString & "', "
        End If

        'LECTURE ANO 1394 "TestCode"
        strSQL &= " ""TestCode"","
        ' On HANA, Boolean.ToString().ToUpper gives an unquoted TRUE or FALSE. Otherwise the value
        ' becomes a quoted '1' or '0'. For example, TestCode = True yields "TRUE," for HANA and "
        ' '1', " for SQL Server.
        If pForHANA Then
            strSubSQL &= Me.TestCode.ToString.ToUpper & ","
        Else
            strSubSQL &= " '" & IIf(Me.TestCode, 1, 0).ToString & "', "
        End If

        'LECTURE ANO 340 "CommentaireCode"
        If Me.CommentaireCode IsNot Nothing Then
            strSQL &= " ""CommentaireCode"","
            ' The database truncates the value with LEFT. A 12-character comment code is stored as
            ' its first 10 characters.
            strSubSQL &= " LEFT('" & Objets.StrClean(Me.CommentaireCode, False) & "', 10), "
        End If

        'LECTURE ANO 1394 "Commentaire"
        If Me.Commentaire IsNot Nothing Then
            strSQL &= " ""Commentaire"","
            ' Same server-side truncation, here to 254 characters.
            strSubSQL &= " LEFT('" & Objets.StrClean(Me.Commentaire, False) & "', 254), "
        End If

        'LECTURE ANO 1394 "EANDocCardCode"
        If Me.EANDocCardCode IsNot Nothing Then
            strSQL &= " ""EANDocCardCode"","
            strSubSQL &= " '" & Objets.StrClean(Me.EANDocCardCode, False) & "', "
        End If

        'LECTURE ANO 1394 "DocCardCode"
        If Me.DocCardCode IsNot Nothing Then
            strSQL &= " ""DocCardCode"","
            strSubSQL &= " '" & Objets.StrClean(Me.DocCardCode, False) & "', "
        End If

        'LECTURE ANO 1394 "DocCardName"
        If Me.DocCardName IsNot Nothing Then
            strSQL &= " ""DocCardName"","
            strSubSQL &= " '" & Objets.StrClean(Me.DocCardName, False) & "', "
        End If

        'LECTURE ANO 1394 "DocCardClientCode"
        If Me.DocCardClientCode IsNot Nothing Then
            strSQL &= " ""DocCardClientCode"","
            strSubSQL &= " '" & Objets.StrClean(Me.DocCardClientCode, False) & "', "
        End If

        'LECTURE ANO 1394 "DocCardClientName"
        If Me.DocCardClientName IsNot Nothing Then
            strSQL &= " ""DocCardClientName"","
            strSubSQL &= " '" & Objets.StrClean(Me.DocCardClientName, False) & "', "
        End If

        'LECTURE ANO 1394 "EANCodeAddressB"
        If Me.EANCodeAddressB IsNot Nothing Then
            strSQL &= " ""EANCodeAddressB"","
            strSubSQL &= " '" & Objets.StrClean(Me.EANCodeAddressB, False) & "', "
        End If

        'LECTURE ANO 1394 "CodeAddressB"
        If Me.CodeAddressB IsNot Nothing Then
            strSQL &= " ""CodeAddressB"","
            strSubSQL &= " '" & Objets.StrClean(Me.CodeAddressB, False) & "', "
        End If

        'LECTURE ANO 1394 "AddressB"
        If Me.AddressB IsNot Nothing Then
            strSQL &= " ""AddressB"","
            strSubSQL &= " '" & Objets.StrClean(Me.AddressB, False) & "', "
        End If

        'LECTURE ANO 1394 "Address2B"
        If Me.Address2B IsNot Nothing Then
            strSQL &= " ""Address2B"","
            strSubSQL &= " '" & Objets.StrClean(Me.Address2B, False) & "', "
        End If

        'LECTURE ANO 1394 "ZipCodeB"
        If Me.ZipCodeB IsNot Nothing Then
            strSQL &= " ""ZipCodeB"","
            strSubSQL &= " '" & Objets.StrClean(Me.ZipCodeB, False) & "', "
        End If

        'LECTURE ANO 1394 "CityB"
        If Me.CityB IsNot Nothing Then
            strSQL &= " ""CityB"","
            strSubSQL &= " '" & Objets.StrClean(Me.CityB, False) & "', "
        End If

        'LECTURE ANO 1394 "CountryB"
        If Me.CountryB IsNot Nothing Then
            strSQL &= " ""CountryB"","
            strSubSQL &= " '" & Objets.StrClean(Me.CountryB, False) & "', "
        End If

        'LECTURE ANO 1394 "EANCodeAddressS"
        If Me.EANCodeAddressS IsNot Nothing Then
            strSQL &= " ""EANCodeAddressS"","
            strSubSQL &= " '" & Objets.StrClean(Me.EANCodeAddressS, False) & "', "
        End If

        'LECTURE ANO 1394 "CodeAddressS"
        If Me.CodeAddressS IsNot Nothing Then
            strSQL &= " ""CodeAddressS"","
            strSubSQL &= " '" & Objets.StrClean(Me.CodeAddressS, False) & "', "
        End If

        'LECTURE ANO 1394 "AddressS"
        If Me.AddressS IsNot Nothing Then
            strSQL &= " ""AddressS"","
            strSubSQL &= " '" & Objets.StrClean(Me.AddressS, False) & "', "
        End If

        'LECTURE ANO 1394 "Address2S"
        If Me.Address2S IsNot Nothing Then
            strSQL &= " ""Address2S"","
            strSubSQL &= " '" & Objets.StrClean(Me.Address2S, False) & "', "
        End If

        'LECTURE ANO 1394 "ZipCodeS"
        If Me.ZipCodeS IsNot Nothing Then
            strSQL &= " ""ZipCodeS"","
            strSubSQL &= "  '" & Objets.StrClean(Me.ZipCodeS, False) & "', "
        End If

        'LECTURE ANO 1394 "CityS"
        If Me.CityS IsNot Nothing Then
            strSQL &= " ""CityS"","
            strSubSQL &= " '" & Objets.StrClean(Me.CityS, False) & "', "
        End If

        'LECTURE ANO 1394 "CountryS"
        If Me.CountryS IsNot Nothing Then
            strSQL &= " ""CountryS"","
            strSubSQL &= " '" & Objets.StrClean(Me.CountryS, False) & "', "
        End If

        ' CntctName, TrnspName and PickRmrk follow the same null-skip rule as the fields above.
        If Me.CntctName IsNot Nothing Then
            strSQL &= " ""CntctName"","
            strSubSQL &= " '" & Objets.StrClean(Me.CntctName, False) & "', "
        End If

        If Me.TrnspName IsNot Nothing Then
            strSQL &= " ""TrnspName"","
            strSubSQL &= " '" & Objets.StrClean(Me.TrnspName, False) & "', "
        End If

        strSQL &= " ""DocTotalHT"","
        ' DocTotalHT is always written, formatted by Objets.ValClean and quoted.
        strSubSQL &= " '" & Objets.ValClean(Me.DocTotalHT, False, True) & "', "

        If Me.PickRmrk IsNot Nothing Then
            strSQL &= " ""PickRmrk"","
            strSubSQL &= " '" & Objets.StrClean(Me.PickRmrk, False) & "', "
        End If

        strSQL &= " ""SubtractTaxes"","
        If pForHANA Then
            strSubSQL &= Me.SubtractTaxes.ToString.ToUpper & ", "
        Else
            strSubSQL &= " '" & IIf(Me.SubtractTaxes, 1, 0).ToString & "', "
        End If

        ' -99 is the "not set" sentinel for OwnerCode, SlpCode and Series. At that value the
        ' column is omitted.
        If Me.OwnerCode <> -99 Then
            strSQL &= " ""OwnerCode"","
            strSubSQL &= " '" & Objets.ValClean(Me.OwnerCode, False, True) & "', "
        End If

        If Me.SlpCode <> -99 Then
            strSQL &= " ""SlpCode"","
            strSubSQL &= " '" & Objets.ValClean(Me.SlpCode, False, True) & "', "
        End If

        strSQL &= " ""DiscPrcnt"", "
        ' DiscPrcnt and ShippingCosts are always written, and their values go in unquoted.
        strSubSQL &= Objets.ValClean(Me.DiscPrcnt, False, True) & ", "

        If Me.Series <> -99 Then
            strSQL &= " ""Series"","
            strSubSQL &= " " & Objets.ValClean(Me.Series, False, True) & ", "
        End If

        strSQL &= " ""ShippingCosts"","
        strSubSQL &= " " & Objets.ValClean(Me.ShippingCosts, False, True) & ", "


        ' Each user-field key is used directly as a quoted column name. The column order follows
        ' the dictionary's enumeration order, and the value order keeps pace with it.
        For Each key As String In Me.UserFields.Keys

            ' A Date user field always adds its column. When the date is the default value, it
            ' writes SQL NULL instead.
            If TypeOf (Me.UserFields(key)) Is Date Then
                strSQL &= """" & key & ""","

                If Me.UserFields(key) <> Nothing Then
                    strSubSQL &= " '" & Objets.Date2SQL(Me.UserFields(key), False, False) & "', "
                Else
                    strSubSQL &= " NULL, "
                End If
            ElseIf TypeOf (Me.UserFields(key)) Is Double OrElse
                    TypeOf (Me.UserFields(key)) Is Decimal OrElse
                    TypeOf (Me.UserFields(key)) Is Single Then

                If Me.UserFields(key) IsNot Nothing Then
                    strSQL &= """" & key & ""","
                    strSubSQL &= " '" & Objets.ValClean(Me.UserFields(key), False, True) & "', "
                End If
            Else
                If Me.UserFields(key) IsNot Nothing Then
                    strSQL &= """" & key & ""","
                    strSubSQL &= " '" & Objets.StrClean(Me.UserFields(key).ToString, False) & "', "
                End If
            End If
        Next

        'LECTURE ANO 1023 "AccuseB1EDI"
        strSQL &= " ""AccuseB1EDI"")"
        ' This is the last column, so it closes the column parenthesis and adds no comma after its
        ' value.
        If pForHANA Then
            strSubSQL &= Me.AccuseB1EDI.ToString.ToUpper
        Else
            strSubSQL &= " '" & IIf(Me.AccuseB1EDI, 1, 0).ToString & "'"
        End If
        strSubSQL &= " )"

        If pForHANA Then
            ' HANA needs "DB"."Import_Entete", so the double dot is collapsed. Only the column
            ' part (strSQL) is rewritten; the values are not touched.
            strSQL = strSQL.Replace("..", ".")
        End If

        ' The result has the form INSERT INTO ... ( columns ) VALUES ( values ).
        Return strSQL & " " & strSubSQL

    End Function

    ''' <summary>
    ''' pComp is only used to build the import database name and to read CompanyDB for the column
    ''' checks. Keys are added with Add, so each key appears once per call.
    ''' </summary>
    Public Function GetParams(ByRef pComp As SAPbobsCOM.Company) As Dictionary(Of String, Object)
        ' This is only a label used in log messages.
        Dim DefaultLanguage As String = "Base EDI"

        Dim oParams As New Dictionary(Of String, Object)
        Dim oADOConn As ADODB.Connection
        Dim strSQL As String

        AddLog("Récupération de la connexion ADO de la DI API", 5)
        ' This single ADO connection serves every query and column check in the method.
        oADOConn = SBOTools.GetADOcnx

        AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument : Récupération du nom du fichier de la BaseEDI", 5)
        oParams.Add("ImportDB_Name", clsFileFormatType.buildImportDBName(pComp))

        ' Both keys get 2 before the query, so they exist even when OADM returns no rows. A row,
        ' when present, overwrites them with its raw column values.
        oParams.Add("PriceDec", 2)
        oParams.Add("PercentDec", 2)
        strSQL = "SELECT * FROM OADM"
        Dim dtADOADM As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOConn, strSQL, "")
        If dtADOADM.Rows.Count <> 0 Then
            Dim drParam As DataRow = dtADOADM.Rows(0)

            oParams("PriceDec") = drParam.Item("PriceDec")
            oParams("PercentDec") = drParam.Item("PercentDec")
        End If

        AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Récupération du paramétrage BaseEDI", 5)
        strSQL = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Requête = " & strSQL, 6)

        Dim dtADOParamsBaseEDI As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOConn, strSQL, "")
        ' Only the first row of the parameter table is read. An empty table logs an error and
        ' throws, so the caller receives no dictionary. The message mentions lot numbering, but it
        ' covers every setting below.
        If dtADOParamsBaseEDI.Rows.Count <> 0 Then
            Dim drParam As DataRow = dtADOParamsBaseEDI.Rows(0)

            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Récupération du paramétrage pour l'automatisation des lots", 5)
            ' A flag is True only for the exact text "Y". Any other value, including empty, gives
            ' False. IIf returns the Boolean boxed as Object.
            oParams.Add("bAutoLots", IIf(drParam.Item("U_AutoLots").ToString = "Y", True, False))
            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            oParams.Add("bAutoLotsPMX", IIf(drParam.Item("U_AutoLotsPMX").ToString = "Y", True, False))
            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Récupération du paramétrage du magasin par défault", 5)
            oParams.Add("magasin", drParam.Item("U_Magasin").ToString)
            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Récupération du paramétrage de l'emplacement PMX", 5)
            oParams.Add("emplPMX", drParam.Item("U_EmplPMX").ToString)

            oParams.Add("GereContact", (drParam.Item("U_GereCntct").ToString = "Y"))
            oParams.Add("GereTransporteur", (drParam.Item("U_GereTrnsp").ToString = "Y"))
            oParams.Add("GereSubstitute", (drParam.Item("U_GereSubstitute").ToString = "Y"))

            oParams.Add("MethodeAdrLivr", drParam.Item("U_MetAdrS").ToString)
            oParams.Add("MethodeAdrFact", drParam.Item("U_MetAdrB").ToString)
            oParams.Add("UseFileCardName", drParam.Item("U_UseFileCardName").ToString = "Y")
            oParams.Add("UtilPrixStd", drParam.Item("U_UseStdPriceDet").ToString = "Y")

            ' OptPrixSAP is stored as the raw DataRow value with no conversion, unlike the
            ' neighbouring entries.
            oParams.Add("OptPrixSAP", drParam.Item("U_OptPrixSAP"))
            oParams.Add("ApplyFretFor0", (drParam.Item("U_ApplyFretFor0").ToString = "Y"))
            oParams.Add("FretSAPForShippingCosts", drParam.Item("U_FretPortSAP").ToString)
        Else
            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            Throw New Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

        ' "Test" is always False when built here.
        oParams.Add("Test", False)


        '---------------------------------------

        AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Vérification des paramétrages DEEE/SORECOP sur la base SAP", 5)

        AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Vérification que le fret DEEE est créé sur la base SAP", 6)
        ' The -1 value stays if GetFretCode throws, because the exception is swallowed. The value
        ' becomes -2 when the freight code resolves but OITM has no U_OPT1_DEEE column. The column
        ' check is always run against the MSSQL server type.
        oParams.Add("DEEECodeFret", -1)
        Try
            oParams("DEEECodeFret") = SBOTools.ParamsStdO1.GetFretCode(SBOTools.ParamsStdO1.en_ParamStdO1Type.DEEE)
            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Vérification que les ZUs DEEE Articles soit créées sur la base SAP", 6)
            If Not ADOTools.ColumnExists(oADOConn, pComp.CompanyDB, "OITM", "U_OPT1_DEEE", ADOTools.en_DataServerTypes.MSSQL) Then
                oParams("DEEECodeFret") = -2
            End If
        Catch ex As Exception

        End Try


        AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Vérification des paramétrages que le fret SORECOP est créé sur la base SAP", 6)
        ' The SORECOP check uses the same -1 and -2 scheme, tested against the U_OPT1_SORECOP
        ' column on OITM.
        oParams.Add("SORECOPCodeFret", -1)
        Try
            oParams("SORECOPCodeFret") = SBOTools.ParamsStdO1.GetFretCode(SBOTools.ParamsStdO1.en_ParamStdO1Type.SORECOP)
            AddLog(AppName & "->" & DefaultLanguage & " : CreateDocument n°" & (_EntryB1EDI).ToString & " : Vérification que les ZUs SORECOP Articles soit créées sur la base SAP", 6)
            If Not ADOTools.ColumnExists(oADOConn, pComp.CompanyDB, "OITM", "U_OPT1_SORECOP", ADOTools.en_DataServerTypes.MSSQL) Then
                oParams("SORECOPCodeFret") = -2
            End If
        Catch ex As Exception

        End Try


        ' Callers get PriceDec, PercentDec, the EDI flags and settings, Test, and the two freight
        ' codes, with -1 or -2 meaning unavailable.
        Return oParams
    End Function

#End Region
End Class
