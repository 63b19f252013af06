' Builds the SQL INSERT statement that writes the current EDI document header into the
' Import_Entete table of the EDI import database, and gathers the settings used when creating
' documents from the SAP company database. ToInsertStrReq fills a column-name string and a
' matching values string side by side, leaving out optional fields that are unset, and then joins
' the two. GetParams fills a dictionary, keyed by setting name, from the OADM table, the
' @IXVINOR_EDI_PARAMBASE user table and the DEEE and SORECOP freight lookups. GetParams throws
' when the parameter table has no rows. Both methods log their progress through AddLog, using
' _EntryB1EDI to identify the document.
Imports IXVINOR_ClassLib.Formulaires
Imports IXVINOR_ClassLib
Imports System.Data.Odbc
Imports _SBOTools = IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass

Partial Public Class clsDocBaseEDI
    'Modifications :
    '  _EntryB1EDI : now is an integer (previously a string)
    '
#Region "Variables privates"

#End Region

#Region "Entêtes"
#Region "Entêtes de la base EDI"
    ''' <summary>
    ''' Permet d'obtenir la requète d'insertion dans la base EDI de l'entête du document courant
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ToInsertStrReq(ByVal DbName As String, Optional pForHANA As Boolean = False) As String
        ' sqlStr collects the column list and sqlValues collects the values in the same order, so
        ' every branch below must append to both or to neither. Appending to only one would shift
        ' every later value into the wrong column.
        Dim sqlStr As String = ""
        Dim sqlValues As String = ""
        ' Quotes inside DbName are doubled so the name stays one quoted identifier. The ".." form
        ' is SQL Server's database..table syntax with the schema left out, and it is rewritten for
        ' HANA at the end. For example, DbName EDI gives "EDI".."Import_Entete".
        sqlStr &= "INSERT INTO """ & DbName.Replace("""", """""") & """..""Import_Entete"" ( "
        sqlValues &= "VALUES ( "

        'Champs spécifique B1EDI
        If DocTypeB1EDI IsNot Nothing Then sqlStr &= " ""DocTypeB1EDI""," : sqlValues &= " '" & StrClean(DocTypeB1EDI, False) & "', "
        ' StatusB1EDI is always written, using its ToString text, because it has no unset check.
        sqlStr &= " ""StatusB1EDI""," : sqlValues &= " '" & StatusB1EDI.ToString & "', "
        If LogsB1EDI IsNot Nothing Then sqlStr &= " ""LogsB1EDI""," : sqlValues &= " '" & StrClean(LogsB1EDI, False) & "', "
        'Champs entête
        If InterchangeCode IsNot Nothing Then sqlStr &= " ""InterchangeCode""," : sqlValues &= "'" & StrClean(InterchangeCode, False) & "', "
        ' InterchangeDate is always written, even when it holds the default date.
        sqlStr &= " ""InterchangeDate""," : sqlValues &= " '" & Date2SQL(InterchangeDate, False, False) & "', "
        If EmetteurCode IsNot Nothing Then sqlStr &= " ""EmetteurCode""," : sqlValues &= " '" & StrClean(EmetteurCode, False) & "', "
        If DocClientNum IsNot Nothing Then sqlStr &= " ""DocClientNum""," : sqlValues &= " '" & StrClean(DocClientNum, False) & "', "
        ' Comparing with Nothing tests for the type's default value, so an unset date leaves the
        ' column out instead of sending a default date.
        If DocClientDate <> Nothing Then sqlStr &= " ""DocClientDate""," : sqlValues &= " '" & Date2SQL(DocClientDate, False, False) & "', "
        If DocClientDueDate <> Nothing Then sqlStr &= " ""DocClientDueDate""," : sqlValues &= " '" & Date2SQL(DocClientDueDate, False, False) & "', "
        ' -1 means there is no SAP document entry. Any other value is written as a quoted literal.
        If DocEntrySAP <> -1 Then sqlStr &= " ""DocEntrySAP""," : sqlValues &= " '" & DocEntrySAP.ToString & "', "
        sqlStr &= " ""TestCode"","
        ' HANA gets an unquoted boolean literal, where True.ToString.ToUpper gives TRUE. Other
        ' servers get a quoted '1' or '0'. The same split is used for SubtractTaxes and
        ' AccuseB1EDI.
        If pForHANA Then
            sqlValues &= TestCode.ToString.ToUpper & ","
        Else
            sqlValues &= " '" & IIf(TestCode, 1, 0).ToString & "', "
        End If
        ' LEFT is applied by the database, so a comment code longer than 10 characters, or a
        ' comment longer than 254, is cut rather than sent whole.
        If CommentaireCode IsNot Nothing Then sqlStr &= " ""CommentaireCode""," : sqlValues &= " LEFT('" & StrClean(CommentaireCode, False) & "', 10), "
        If Commentaire IsNot Nothing Then sqlStr &= " ""Commentaire""," : sqlValues &= " LEFT('" & StrClean(Commentaire, False) & "', 254), "
        'Champs clients

        If EANDocCardCode IsNot Nothing Then sqlStr &= " ""EANDocCardCode""," : sqlValues &= " '" & StrClean(EANDocCardCode, False) & "', "
        If DocCardCode IsNot Nothing Then sqlStr &= " ""DocCardCode""," : sqlValues &= " '" & StrClean(DocCardCode, False) & "', "
        If DocCardName IsNot Nothing Then sqlStr &= " ""DocCardName""," : sqlValues &= " '" & StrClean(DocCardName, False) & "', "
        If DocCardClientCode IsNot Nothing Then sqlStr &= " ""DocCardClientCode""," : sqlValues &= " '" & StrClean(DocCardClientCode, False) & "', "
        If DocCardClientName IsNot Nothing Then sqlStr &= " ""DocCardClientName""," : sqlValues &= " '" & StrClean(DocCardClientName, False) & "', "
        'Champs adresses
        If EANCodeAddressB IsNot Nothing Then sqlStr &= " ""EANCodeAddressB""," : sqlValues &= " '" & StrClean(EANCodeAddressB, False) & "', "
        If CodeAddressB IsNot Nothing Then sqlStr &= " ""CodeAddressB""," : sqlValues &= " '" & StrClean(CodeAddressB, False) & "', "
        If AddressB IsNot Nothing Then sqlStr &= " ""AddressB""," : sqlValues &= " '" & StrClean(AddressB, False) & "', "
        If Address2B IsNot Nothing Then sqlStr &= " ""Address2B""," : sqlValues &= " '" & StrClean(Address2B, False) & "', "
        If ZipCodeB IsNot Nothing Then sqlStr &= " ""ZipCodeB""," : sqlValues &= " '" & StrClean(ZipCodeB, False) & "', "
        If CityB IsNot Nothing Then sqlStr &= " ""CityB""," : sqlValues &= " '" & StrClean(CityB, False) & "', "
        If CountryB IsNot Nothing Then sqlStr &= " ""CountryB""," : sqlValues &= " '" & StrClean(CountryB, False) & "', "
        If EANCodeAddressS IsNot Nothing Then sqlStr &= " ""EANCodeAddressS""," : sqlValues &= " '" & StrClean(EANCodeAddressS, False) & "', "
        If CodeAddressS IsNot Nothing Then sqlStr &= " ""CodeAddressS""," : sqlValues &= " '" & StrClean(CodeAddressS, False) & "', "
        If AddressS IsNot Nothing Then sqlStr &= " ""AddressS""," : sqlValues &= " '" & StrClean(AddressS, False) & "', "
        If Address2S IsNot Nothing Then sqlStr &= " ""Address2S""," : sqlValues &= " '" & StrClean(Address2S, False) & "', "
        If ZipCodeS IsNot Nothing Then sqlStr &= " ""ZipCodeS""," : sqlValues &= "  '" & StrClean(ZipCodeS, False) & "', "
        If CityS IsNot Nothing Then sqlStr &= " ""CityS""," : sqlValues &= " '" & StrClean(CityS, False) & "', "
        If CountryS IsNot Nothing Then sqlStr &= " ""CountryS""," : sqlValues &= " '" & StrClean(CountryS, False) & "', "
        'Champs complement
        If CntctName IsNot Nothing Then sqlStr &= " ""CntctName""," : sqlValues &= " '" & StrClean(CntctName, False) & "', "
        If TrnspName IsNot Nothing Then sqlStr &= " ""TrnspName""," : sqlValues &= " '" & StrClean(TrnspName, False) & "', "
        'Champs montant
        sqlStr &= " ""DocTotalHT""," : sqlValues &= " '" & ValClean(DocTotalHT, False, True) & "', "
        If PickRmrk IsNot Nothing Then sqlStr &= " ""PickRmrk""," : sqlValues &= " '" & StrClean(PickRmrk, False) & "', "
        ' The column is always listed, and the literal follows the same HANA and other-server rule
        ' as TestCode.
        sqlStr &= " ""SubtractTaxes""," : If pForHANA Then sqlValues &= SubtractTaxes.ToString.ToUpper & ", " Else sqlValues &= " '" & IIf(SubtractTaxes, 1, 0).ToString & "', "
        ' -99 marks an unset OwnerCode, SlpCode or Series, and that column is then left out.
        If OwnerCode <> -99 Then sqlStr &= " ""OwnerCode""," : sqlValues &= " '" & ValClean(OwnerCode, False, True) & "', "
        If SlpCode <> -99 Then sqlStr &= " ""SlpCode""," : sqlValues &= " '" & ValClean(SlpCode, False, True) & "', "
        ' DiscPrcnt and ShippingCosts are always written, and unlike DocTotalHT they go in without
        ' quotes.
        sqlStr &= " ""DiscPrcnt"", " : sqlValues &= ValClean(DiscPrcnt, False, True) & ", "
        If Series <> -99 Then sqlStr &= " ""Series""," : sqlValues &= " " & ValClean(Series, False, True) & ", "
        sqlStr &= " ""ShippingCosts"","
        sqlValues &= " " & ValClean(ShippingCosts, False, True) & ", "

        'Champs utilisateurs
        Dim Enum_UserFields As Dictionary(Of String, Object).KeyCollection.Enumerator
        Dim ColName As String
        ' Finally disposes the key enumerator even if building a value throws partway through the
        ' user fields.
        Try
            ' Each key of UserFields is used directly as a column name, and the runtime type of
            ' its value picks how the literal is formatted.
            Enum_UserFields = UserFields.Keys.GetEnumerator
            While Enum_UserFields.MoveNext
                ColName = Enum_UserFields.Current
                ' A Date column is always listed. A default date becomes NULL; any other date goes
                ' through Date2SQL.
                If TypeOf (UserFields(ColName)) Is Date Then
                    sqlStr &= """" & ColName.Replace("""", """""") & ""","
                    If UserFields(ColName) <> Nothing Then
                        sqlValues &= " '" & Date2SQL(UserFields(ColName), False, False) & "', "
                    Else
                        sqlValues &= " NULL, "
                    End If
                ElseIf TypeOf (UserFields(ColName)) Is Double OrElse TypeOf (UserFields(ColName)) Is Decimal OrElse TypeOf (UserFields(ColName)) Is Single Then
                    If UserFields(ColName) Is Nothing Then Continue While
                    ' Double, Decimal and Single values are cleaned by ValClean and written as
                    ' quoted literals.
                    sqlStr &= """" & ColName.Replace("""", """""") & ""","
                    sqlValues &= " '" & ValClean(UserFields(ColName), False, True) & "', "
                Else
                    ' A Nothing value matches neither TypeOf test and lands here, so it is left
                    ' out of both the column list and the values.
                    If UserFields(ColName) IsNot Nothing Then sqlStr &= """" & ColName.Replace("""", """""") & ""","
                    If UserFields(ColName) IsNot Nothing Then sqlValues &= " '" & StrClean(UserFields(ColName).ToString, False) & "', "
                End If
            End While
        Finally
            ' The enumerator is a structure declared outside the Try, so disposing it here has no
            ' object reference to check first.
            Enum_UserFields.Dispose()
        End Try
        ' AccuseB1EDI closes the column list with no trailing comma. Every earlier entry ends with
        ' a comma, so this column must stay last.
        sqlStr &= " ""AccuseB1EDI"")"
        If pForHANA Then
            sqlValues &= AccuseB1EDI.ToString.ToUpper
        Else
            sqlValues &= " '" & IIf(AccuseB1EDI, 1, 0).ToString & "'"
        End If

        ' Closes the values list. It pairs with the "VALUES ( " opener, just as the ")" after
        ' AccuseB1EDI pairs with the column list.
        sqlValues &= " )"

        'Replacement of .. with . due to integration with HANA
        If pForHANA Then
            ' Turns "EDI".."Import_Entete" into "EDI"."Import_Entete". The rewrite runs over the
            ' whole column string, not just the table name.
            sqlStr = sqlStr.Replace("..", ".")
        End If

        ' The result looks like INSERT INTO "EDI".."Import_Entete" (  "StatusB1EDI", …
        ' "AccuseB1EDI") VALUES (  '…', … '1' ).
        Return sqlStr & " " & sqlValues
    End Function

#End Region

    Public Function GetParams(ByRef pComp As SAPbobsCOM.Company) As Dictionary(Of String, Object)
        Dim _InfosCreateWProc As String = "Base EDI"
        Dim sqlstr As String
        Dim Dt As DataTable
        Dim Retour As New Dictionary(Of String, Object)
        AddLog("Récupération de la connexion ADO de la DI API", 5)
        ' One ADO connection from SBOTools serves every query and column check in this method.
        Dim oCnxADO As ADODB.Connection = _SBOTools.GetADOcnx
        '----------------------------------------------------------
        'Value to get in the database : 
        '  - DB name
        'Get name of database
        '----------------------------------------------------------
        AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument : Récupération du nom du fichier de la BaseEDI", 5)
        Retour.Add("ImportDB_Name", clsFileFormatType.buildImportDBName(pComp))
        ' 2 is the default for both decimal counts, kept only when OADM returns no rows.
        Retour.Add("PriceDec", 2)
        Retour.Add("PercentDec", 2)

        sqlstr = "SELECT * FROM OADM"
        Dt = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, sqlstr, "")
        If Dt.Rows.Count <> 0 Then
            Dim dRow As DataRow = Dt.Rows(0)
            ' The first OADM row overwrites the defaults with its raw column values, without
            ' converting them.
            Retour("PriceDec") = dRow("PriceDec")
            Retour("PercentDec") = dRow("PercentDec")
        End If
        '----------------------------------------------------------
        'Values to get in the database : 
        '  - If the articles is managed in packages
        '  - Get the default warehouse
        '----------------------------------------------------------
        AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du paramétrage BaseEDI", 5)
        ' Only the first row of the parameter table is read, and any further rows are ignored.
        sqlstr = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Requête = " & sqlstr, 6)
        Dt = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, sqlstr, "")
        If Dt.Rows.Count <> 0 Then
            Dim dRow As DataRow = Dt.Rows(0)
            '---------------------------------------------------------------------------------------------------------------------------
            'Automatisation des numéros de lots
            '---------------------------------------------------------------------------------------------------------------------------
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du paramétrage pour l'automatisation des lots", 5)
            ' A flag is True only when the column text is exactly "Y". Any other text, empty text,
            ' or DBNull (whose ToString is empty) gives False. IIf stores the result as a boxed
            ' Boolean.
            Retour.Add("bAutoLots", IIf(dRow.Item("U_AutoLots").ToString = "Y", True, False))
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            Retour.Add("bAutoLotsPMX", IIf(dRow.Item("U_AutoLotsPMX").ToString = "Y", True, False))
            '---------------------------------------------------------------------------------------------------------------------------
            'Affectation du magasin
            '---------------------------------------------------------------------------------------------------------------------------
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du paramétrage du magasin par défault", 5)
            ' Warehouse and PMX location codes are stored as text, and DBNull becomes an empty
            ' string.
            Retour.Add("magasin", dRow.Item("U_Magasin").ToString)
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Récupération du paramétrage de l'emplacement PMX", 5)
            Retour.Add("emplPMX", dRow.Item("U_EmplPMX").ToString)
            Retour.Add("GereContact", dRow.Item("U_GereCntct").ToString = "Y")
            Retour.Add("GereTransporteur", dRow.Item("U_GereTrnsp").ToString = "Y")
            Retour.Add("GereSubstitute", dRow.Item("U_GereSubstitute").ToString = "Y")
            Retour.Add("MethodeAdrLivr", dRow.Item("U_MetAdrS").ToString)
            Retour.Add("MethodeAdrFact", dRow.Item("U_MetAdrB").ToString)
            Retour.Add("UseFileCardName", dRow.Item("U_UseFileCardName").ToString = "Y")
            Retour.Add("UtilPrixStd", dRow.Item("U_UseStdPriceDet").ToString = "Y")
            ' OptPrixSAP is stored as the raw column object, so it may be DBNull rather than a
            ' string.
            Retour.Add("OptPrixSAP", dRow.Item("U_OptPrixSAP"))
            Retour.Add("ApplyFretFor0", dRow.Item("U_ApplyFretFor0").ToString = "Y")
            Retour.Add("FretSAPForShippingCosts", dRow.Item("U_FretPortSAP").ToString)
        Else
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            ' The message speaks of lot numbering, but it is raised whenever the whole parameter
            ' table is empty, and the caller gets no dictionary.
            Throw New Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

        ' Test is always False in the returned settings.
        Retour.Add("Test", False)

        '-------------------------------------------------------------------------------------------------------------------------------------------------------
        'Check if SORECOP and DEEE Items for freight exists
        '-------------------------------------------------------------------------------------------------------------------------------------------------------
        AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Vérification des paramétrages DEEE/SORECOP sur la base SAP", 5)
        AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Vérification que le fret DEEE est créé sur la base SAP", 6)
        ' -1 stays the value if GetFretCode throws, because the Catch swallows the error. -2 means
        ' a freight code was found but OITM lacks the U_OPT1_DEEE column. If ColumnExists itself
        ' throws, the code already found is kept.
        Retour.Add("DEEECodeFret", -1)
        Try
            Retour("DEEECodeFret") = _SBOTools.ParamsStdO1.GetFretCode(_SBOTools.ParamsStdO1.en_ParamStdO1Type.DEEE)
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Vérification que les ZUs DEEE Articles soit créées sur la base SAP", 6)
            ' The column check always passes the SQLServer server type, against the company
            ' database named by pComp.CompanyDB.
            If Not IXVINOR_ClassLib.ADOTools.ColumnExists(oCnxADO, pComp.CompanyDB, "OITM", "U_OPT1_DEEE", IXVINOR_ClassLib.ADOTools.en_DataServerTypes.SQLServer) Then
                Retour("DEEECodeFret") = -2
            End If
        Catch ex As Exception
        End Try

        AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Vérification des paramétrages que le fret SORECOP est créé sur la base SAP", 6)
        ' SORECOP uses the same -1, -2 and code scheme as DEEE, checking the U_OPT1_SORECOP column
        ' instead.
        Retour.Add("SORECOPCodeFret", -1)
        Try
            Retour("SORECOPCodeFret") = _SBOTools.ParamsStdO1.GetFretCode(_SBOTools.ParamsStdO1.en_ParamStdO1Type.SORECOP)
            AddLog(AppName & "->" & _InfosCreateWProc & " : CreateDocument n°" & _EntryB1EDI.ToString & " : Vérification que les ZUs SORECOP Articles soit créées sur la base SAP", 6)
            If Not IXVINOR_ClassLib.ADOTools.ColumnExists(oCnxADO, pComp.CompanyDB, "OITM", "U_OPT1_SORECOP", IXVINOR_ClassLib.ADOTools.en_DataServerTypes.SQLServer) Then
                Retour("SORECOPCodeFret") = -2
            End If
        Catch ex As Exception
        End Try

        ' Errors in the freight checks are swallowed above, so only a failed query or an empty
        ' parameter table stops the dictionary from being returned.
        Return Retour
    End Function
#End Region

End Class
