' Converts between SAP Business One sales documents and fixed-width EDI text. For export,
' GenereDoc sends a delivery ("LC") to GenereDESADV and an order ("CC") to GenereORDRSP; each
' reads its data through ADO queries, pads every field with StrToXCar or DblToStr and returns
' upper-cased text, which GenereDoc writes in ISO-8859-15 and records as entry 0. For import,
' CreateDocument walks a file keyed on each line's first five characters, and CreateDocumentNew
' walks records whose level sits at column 43. Both fill a clsDocBaseEDI_Carton with partner,
' addresses and priced lines, then save it. CheckInstall and CheckSQLInstall prepare the Qte_Init
' field and the BASEEDICarton objects.
Imports System.Collections.Generic
Imports System.IO
Imports B1_EDI_FileFormat.modFileFormatTools
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

Public Class Format_Agena3000
    Inherits clsFileFormatType

    ''' <summary>
    ''' Pairs an integer with a list of distinct strings. Add builds the list again if a caller has
    ''' set it to Nothing, so it can never fail on a missing list.
    ''' </summary>
    Protected Class LotSSCC
        ''' <summary>
        ''' Set once by the constructor; the class itself never changes it afterwards.
        ''' </summary>
        Public Numero As Integer
        ''' <summary>
        ''' Keeps strings in the order they were first added. The field is public, so a caller can
        ''' replace it or set it to Nothing, and Add copes with both.
        ''' </summary>
        Public Liste As List(Of String)

        Public Sub New(ByVal pNumero As Integer)

            Me.Numero = pNumero
            Me.Liste = New List(Of String)
        End Sub

        ''' <summary>
        ''' Contains does a linear scan with ordinal, case-sensitive string equality, so "ab" and
        ''' "AB" are both kept while a second "ab" is dropped. The cost of each Add grows with the
        ''' list.
        ''' </summary>
        Public Sub Add(ByVal texte As String)
            If Me.Liste Is Nothing Then Me.Liste = New List(Of String)
            If Not Me.Liste.Contains(texte) Then
                Me.Liste.Add(texte)
            End If
        End Sub

    End Class


#Region "Propriétés"
    ''' <summary>
    ''' Copied from DocType.bParam1 in GenereDoc just before GenereDESADV runs for an "LC" document.
    ''' Because it is an instance field, it keeps the last value set until the next delivery export.
    ''' </summary>
    Public DESADVTX2BOM_Ignore_Ingredient As Boolean = False

    ''' <summary>
    ''' Returns True unconditionally, so this format reports itself compatible whatever IsB1HVersion
    ''' says; GenereORDRSP still checks IsB1HVersion to choose the SQL function prefix.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Sets the identity and capability flags the base class reads. FormatID and FormatName are the
    ''' same string. The format can be exported and imported but not concatenated, and it handles no
    ''' master data, which matches the empty GenereMasterData and ImportMasterData.
    ''' </summary>
    Sub New()

        MyBase.New()
        'Set the file type code
        Me.FormatID = "Agena3000"

        'Set the file type short label 
        Me.FormatName = "Agena3000"

        'If not exportable set value to false
        Me.isExportable = True

        'If not Importable set value to false
        Me.isImportable = True

        'Ce format peut-il être concaténé?
        Me.isConcatenable = False

        'Gestion de données de références (articles, partenaires)
        Me.isMasterDataEnabled = False
    End Sub
#End Region

#Region "Code pour la gestion des flux de vente"

    ''' <summary>
    ''' Runs the base installation first. It then adds a float quantity user field Qte_Init on QUT1
    ''' when it is missing, and finally lets a fresh Format_BaseEDI_Carton install its own objects.
    ''' The UDFExists test makes a second run add nothing.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)

        'Appel de la routine de base 
        MyBase.CheckInstall(oCompany)
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("QUT1", "Qte_Init") Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD = Nothing
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "QUT1"
            oUDF.Name = "Qte_Init"
            oUDF.Description = "Quantité initiale"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            ' Add returns 0 on success. Any other value is turned into an exception carrying the
            ' DI API's last error text, read straight away before another DI call can replace it.
            Dim iErr As Integer = oUDF.Add
            ' The metadata object is released before the throw, so the failure path does not leave
            ' the COM object alive.
            If iErr <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        ' This uses a newly built instance, whereas CheckSQLInstall takes the instance registered
        ' in clsFormatTypeDefinition.FileTypes.
        Dim oDef As Format_BaseEDI_Carton = New Format_BaseEDI_Carton
        oDef.CheckInstall(oCompany)

    End Sub

    ''' <summary>
    ''' Order matters: base SQL objects first, then the BASEEDICarton ones, then
    ''' CheckSQLInstallDocsSAPEDIInitial. Any failure in the registry lookup becomes a single
    ''' message saying the BASEEDICarton interpreter is not among the licence options.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)

        'Appel de la routine de base 
        MyBase.CheckSQLInstall(cn)

        Dim baseEDICarton As Format_BaseEDI_Carton = Nothing
        Try
            ' The lookup is by the key "BASEEDICarton". CreateDocument and CreateDocumentNew read
            ' the same key, so the name must stay in step across all three.
            baseEDICarton = clsFormatTypeDefinition.FileTypes("BASEEDICarton")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats BASEEDICarton n'est pas la liste des options de la licence")
        End Try
        baseEDICarton.CheckSQLInstall(cn)
        ' GenereORDRSP later queries the function SYMETIX_EDI_fnDocsSAPEDIInitial. This call comes
        ' after the carton SQL installation.
        CheckSQLInstallDocsSAPEDIInitial(cn)

    End Sub

    ''' <summary>
    ''' Always True, so in CreateDocument and CreateDocumentNew the expression (withImportTaxes
    ''' AndAlso pSubtractTaxes) equals pSubtractTaxes.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds the output name from the type short code and DocEntry, for example "LC" and "1234"
    ''' give "LC1234.txt". Errors are not rethrown: the file list is cleared and LastErrorString
    ''' holds the message and stack trace, so callers must check those after the call. The business
    ''' object manager is disposed in Finally on every path.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

        Dim XMLFileName As String = DocType.TypeCourt & DocEntry.ToString & ".txt"
        Dim oCompanyService As SBOTools.DI.BusinessObjectManager = New SBOTools.DI.BusinessObjectManager(oComp)
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset = oCompanyService.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sResult As String
            Try
                sResult = ""
                Select Case DocType.TypeCourt
                    Case "LC"
                        ' The flag is set before GenereDESADV runs so that the current document
                        ' type's bParam1 applies; it is not reset afterwards.
                        Me.DESADVTX2BOM_Ignore_Ingredient = DocType.bParam1
                        sResult = GenereDESADV(DocEntry)
                    Case "CC"
                        sResult = GenereORDRSP(DocEntry)
                    Case Else
                        ' Only "LC" and "CC" are handled. Any other short type ends up in the
                        ' Catch below, not in an exception the caller sees.
                        Throw New Exception("Le document du type '" & DocType.TypeLong & "' n'est pas géré !")
                End Select
                ' The text is written under DirectoryName with a backslash joiner and ISO-8859-15
                ' encoding. Because both generators upper-case their output, accented letters are
                ' written in upper case.
                IXVINOR_ClassLib.Objets.FileWrite(Me.DirectoryName & "\" & XMLFileName, sResult, False, False, System.Text.Encoding.GetEncoding("iso_8859-15"))
                ' The default indexer entry 0 is the slot Extract reads later to find the file
                ' just written.
                Me(0) = XMLFileName

            Catch ex As Exception
                ' Clearing the list means a failed generation leaves no file name behind for later
                ' steps to pick up.
                Me.File.Clear()
                '*****************************************************
                '* Si le traitement n'as pas réussi on le signal
                '*****************************************************
                Me.LastErrorString = ex.Message & vbCrLf & ex.StackTrace
            End Try
        Finally
            If oCompanyService IsNot Nothing Then
                oCompanyService.Dispose()
            End If
        End Try
    End Sub

#Region "Generation de la Commande Confirmée (ORDRSP)"
    '*******************************************************************************
    '* Génération de l'ORDRSP, soit Commande Confirmée à partir d'une commande SBO
    '*******************************************************************************
    Public Function GenereORDRSP(ByVal pDocEntry As String) As String

        ' CLng rejects any non-numeric DocEntry with an exception and normalises it, so " 0012"
        ' becomes "12". Only that integer text is concatenated into the queries below.
        pDocEntry = CLng(pDocEntry).ToString()

        Dim ret As New System.Text.StringBuilder("")
        ' One ADO connection from SBOTools serves every query in this method.
        Dim adoCN As ADODB.Connection = SBOTools.GetADOcnx
        Dim strSelect As String

        'Récupère les informations utilisable par la suite
        strSelect = "SELECT ""FreeZoneNo"", ""CompnyName"", ""GlblLocNum"" FROM OADM, ADM1 "
        ' OADM and ADM1 are listed with no join condition, so the result is their cross product
        ' and only the first row is read.
        Dim dt As DataTable = ADOTools.QueryToDataTable(adoCN, strSelect, "OADM")
        If dt.Rows.Count = 0 Then Throw New System.Exception("Aucune information dans les tables OADM et ADM1")

        'Acteur fournisseur
        Dim strRefEtab As String = ""
        Dim strEmtCode As String = ""
        Dim FrOwnerNo As String = ""

        ' FreeZoneNo feeds the UNB01 sender reference and the supplier RFF02 API. GlblLocNum is
        ' the sender id in the three header records.
        strRefEtab = dt.Rows(0)("FreeZoneNo").ToString()
        strEmtCode = dt.Rows(0)("CompnyName").ToString()
        FrOwnerNo = dt.Rows(0)("GlblLocNum").ToString()

        ' The freight expense code comes from the EDI parameter table. Any failure, including a
        ' missing table or no non-empty value, falls back to "2".
        Dim FrtCode As String = ""
        Try
            ' Only rows with a non-empty U_FretPortSAP qualify, and the first such row wins.
            dt = ADOTools.QueryToDataTable(adoCN, "SELECT ""U_FretPortSAP"" FROM ""@IXVINOR_EDI_PARAMBASE"" where COALESCE(""U_FretPortSAP"", '')<>''", "")
            If dt.Rows.Count = 0 Then Throw New System.Exception("Aucune information dans la table de paramétrage de la base EDI")
            FrtCode = dt.Rows(0)("U_FretPortSAP").ToString()
        Catch Ex As Exception
            FrtCode = "2"
        End Try

        ' The order header is joined to its business partner for the partner EAN. Exactly one row
        ' is required, or the method throws.
        strSelect = "SELECT l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""CntctCode"", l.""CardName"", l.""DocCur"", l.""DiscPrcnt"", l.""DocDate"","
        strSelect &= "l.""DocDueDate"", l.""U_SYMETIX_EDI_EmtCode"", cli.""U_IXVINOR_EDI_EAN"" FROM ORDR l "
        strSelect &= "INNER JOIN OCRD cli ON cli.""CardCode""=l.""CardCode"" "
        strSelect &= "WHERE l.""DocEntry"" = " & pDocEntry

        'Attention dans un module standard il existe déjà une fonction GetCmd
        Dim dtCmd As DataTable = ADOTools.QueryToDataTable(adoCN, strSelect, "ORDR")

        'On verifie qu'on a bien une seule ligne dans la table de commande
        If dtCmd.Rows.Count <> 1 Then Throw New System.Exception(AppName & " ne peut pas récupérer la commande SAP avec le DocEntry = " & pDocEntry)

        ' These locals hold the order header. The DiscPrcnt, DocDate and DocDueDate conversions
        ' below throw on DBNull, so the order must have all three set.
        Dim CardCode As String = ""
        Dim NumAtCard As String = ""
        Dim DocNum As String = ""
        Dim CntctCode As String = ""
        Dim CardName As String = ""
        Dim DocCurr As String = ""
        Dim DiscPrcnt As Double = 0
        Dim DocDate As DateTime
        Dim DocDueDate As DateTime
        Dim EmtCode As String = ""
        Dim CliGLN As String = ""

        'Entête de SBO
        CardCode = dtCmd.Rows(0)("CardCode").ToString()
        NumAtCard = dtCmd.Rows(0)("NumAtCard").ToString()
        DocNum = dtCmd.Rows(0)("DocNum").ToString()
        CntctCode = dtCmd.Rows(0)("CntctCode").ToString()
        CardName = dtCmd.Rows(0)("CardName").ToString()
        DocCurr = dtCmd.Rows(0)("DocCur").ToString()
        DiscPrcnt = CType(dtCmd.Rows(0)("DiscPrcnt"), Double)
        DocDate = CType(dtCmd.Rows(0)("DocDate"), DateTime)
        DocDueDate = CType(dtCmd.Rows(0)("DocDueDate"), DateTime)
        EmtCode = dtCmd.Rows(0)("U_SYMETIX_EDI_EmtCode").ToString()
        CliGLN = dtCmd.Rows(0)("U_IXVINOR_EDI_EAN").ToString()
        ' The emitter code is the recipient id in every header record and in UNB01, so an order
        ' without it cannot be answered.
        If EmtCode = "" Then Throw New System.Exception("La commande SAP n'a pas de code emeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")

        'Récupère le liste des adresses de la commande
        Dim dtRDR12 As DataTable = ADOTools.QueryToDataTable(adoCN, "SELECT * FROM RDR12 WHERE ""DocEntry"" = " & pDocEntry, "RDR12")
        'On verifie qu'on a bien une seule ligne d'adresses
        If dtRDR12.Rows.Count <> 1 Then Throw New System.Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)

        ' Ship-to (S suffix) and bill-to (B suffix) address parts come from the single RDR12 row,
        ' which must exist exactly once.
        Dim StreetS As String = ""
        Dim CityS As String = ""
        Dim BlockS As String = ""
        Dim ZipCodeS As String = ""
        Dim CountryS As String = ""
        Dim StreetB As String = ""
        Dim CityB As String = ""
        Dim BlockB As String = ""
        Dim ZipCodeB As String = ""
        Dim CountryB As String = ""

        'Adresses de SBO
        StreetS = dtRDR12.Rows(0)("StreetS").ToString()
        BlockS = dtRDR12.Rows(0)("BlockS").ToString()
        CityS = dtRDR12.Rows(0)("CityS").ToString()
        ZipCodeS = dtRDR12.Rows(0)("ZipCodeS").ToString()
        CountryS = dtRDR12.Rows(0)("CountryS").ToString()
        StreetB = dtRDR12.Rows(0)("StreetB").ToString()
        BlockB = dtRDR12.Rows(0)("BlockB").ToString()
        CityB = dtRDR12.Rows(0)("CityB").ToString()
        ZipCodeB = dtRDR12.Rows(0)("ZipCodeB").ToString()
        CountryB = dtRDR12.Rows(0)("CountryB").ToString()

        'Récupère les informations nécessaires pour le port
        Dim dtRDR3 As DataTable = ADOTools.QueryToDataTable(adoCN, "SELECT ""ExpnsCode"", ""LineTotal"" FROM RDR3 WHERE ""DocEntry"" = " & pDocEntry, "RDR3")
        ' Freight stays 0 unless an order expense line carries the freight code, and 0 suppresses
        ' the ALC01 C block further down.
        Dim PortAmount As Double = 0
        Dim rowsPort As DataRow()
        ' DataTable.Select builds the filter "[ExpnsCode] = 2" with the code unquoted, so it
        ' compares numerically and the code must be numeric text. Only the first matching
        ' expense's LineTotal is used.
        rowsPort = dtRDR3.Select("[ExpnsCode] = " & FrtCode)
        If rowsPort.Length > 0 Then
            PortAmount = CType(rowsPort(0)("LineTotal"), Double)
        End If

        'Acteur client
        Dim dtOCRD As DataTable = ADOTools.QueryToDataTable(adoCN, "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(CardCode, False) & "'", "OCRD")
        ' The LEFT JOIN on FatherCard keeps partners with no parent. For them FatherCardName is
        ' empty, and the invoice-to NAD01 IV block is left out.
        If dtOCRD.Rows.Count <> 1 Then Throw New System.Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)

        Dim CltCode As String = ""
        Dim CardFatherName As String = ""
        Dim FatherAddID As String = ""
        CltCode = dtOCRD.Rows(0)("AddID").ToString()
        CardFatherName = dtOCRD.Rows(0)("FatherCardName").ToString()
        FatherAddID = dtOCRD.Rows(0)("FatherAddID").ToString()

        'Personne à joindre 
        Dim dtOCPR As DataTable = ADOTools.QueryToDataTable(adoCN, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(CardCode, False) & "' AND ""CntctCode"" = " & If(CntctCode = "", "NULL", CntctCode), "OCPR")
        ' The order's contact person, when it has one, must match exactly one OCPR row.
        If dtOCPR.Rows.Count <> 1 AndAlso CntctCode <> "" Then Throw New System.Exception(AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)

        ' When the order has no contact, the query compares with "= NULL", which matches no row,
        ' so the name stays empty and nothing is thrown.
        Dim CntctName As String = ""
        If dtOCPR.Rows.Count = 1 Then CntctName = dtOCPR.Rows(0)("Name").ToString()

        'Récupère les lignes de la commandes
        Dim rdrColl As DataTable
        ' Order lines come from the table-valued function, sorted by VisOrderFinal. Its first row
        ' also supplies the client order and due dates used in DTM02 and DTM20.
        strSelect = "SELECT * FROM ""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") ORDER BY ""VisOrderFinal"""
        rdrColl = ADOTools.QueryToDataTable(adoCN, strSelect, "RDR1")
        If rdrColl.Rows.Count = 0 Then Throw New System.Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)

        Dim DocClientDate As DateTime
        Dim DocClientDueDate As DateTime

        'Premiere ligne
        Dim row1 As DataRow = rdrColl.Rows(0)
        ' Both casts throw if the first row has a DBNull date.
        DocClientDate = CType(row1("DocClientDate"), DateTime)
        DocClientDueDate = CType(row1("DocClientDueDate"), DateTime)


        'Recupère les statistiques
        Dim rdrStat As DataTable
        ' NbModif counts lines that were added or changed against the initial EDI order. A row
        ' with no VisOrder or no LineNumEDI counts 1; otherwise it counts 1 when LineNumEDIInit is
        ' null and 0 when it is set. For example, one row missing LineNumEDI plus one with
        ' LineNumEDIInit null gives 2. COALESCE turns an empty set into 0.
        strSelect = "SELECT COALESCE(SUM(CASE WHEN lCmd.""VisOrder"" IS NULL OR lCmd.""LineNumEDI"" IS NULL THEN 1 ELSE CASE WHEN lCmd.""LineNumEDIInit"" IS NULL THEN 1 ELSE 0 END END), 0) AS ""NbModif"" FROM "
        ' The same function is called without a schema prefix in B1H mode and with the dbo prefix
        ' otherwise.
        If clsFileFormatType.IsB1HVersion Then
            strSelect &= """SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") lCmd"
        Else
            strSelect &= "dbo.""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") lCmd"
        End If
        rdrStat = ADOTools.QueryToDataTable(adoCN, strSelect, "RDR1Stat")
        If rdrStat.Rows.Count <> 1 Then Throw New System.Exception(AppName & " ne peut pas récupérer des statisitques de la commande SAP avec le DocEntry = " & pDocEntry)

        Dim DocTypeNum As Integer = -1
        Dim rowStat As DataRow = rdrStat.Rows(0)
        ' A count above zero switches the message code from "29" to "4" below.
        DocTypeNum = CType(rowStat("NbModif"), Integer)

        AddLog("Format TX2 GenereORDRSP : UNB01", en_LogType.IntermediaryTrace)

        ' Each header record starts with a 43-character prefix: 2 + 15 + 15 + 2 + 2 + 2 + 5. The
        ' level tag H01, H02 or D01 therefore starts at column 43, which is where
        ' CreateDocumentNew reads it. The blank fields that follow are fixed widths, so changing
        ' any one width moves every column after it.
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier syntax 
        ret.Append(StrToXCar(FrOwnerNo, 15, " "))         ' Interchange sender id (GLN)
        ret.Append(StrToXCar(EmtCode, 15, " "))           ' Interchange recipient id
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier sender 
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier recipient 
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 5, " "))
        ret.Append("H01")                                 ' Niveau H01
        ret.Append(StrToXCar("", 14, " "))
        ret.Append(StrToXCar("", 14, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 14, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 5, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 4, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 4, " "))
        ret.Append(StrToXCar("", 14, " "))
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 4, " "))
        ret.Append(StrToXCar("", 14, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 20, " "))
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 14, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.AppendLine(StrToXCar("", 9, " "))

        ' H02 repeats the 43-character prefix. Only the prefix carries data; the body is all blank
        ' fixed-width fields.
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier syntax 
        ret.Append(StrToXCar(FrOwnerNo, 15, " "))         ' Interchange sender id (GLN)
        ret.Append(StrToXCar(EmtCode, 15, " "))           ' Interchange recipient id
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier sender 
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier recipient 
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 5, " "))
        ret.Append("H02")                                 ' Niveau H02
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 15, " "))
        ret.Append(StrToXCar("", 15, " "))
        ret.AppendLine(StrToXCar("", 20, " "))

        ' D01 has the same prefix and a body of blanks; the real line data is written later in
        ' LIN01 segments.
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier syntax 
        ret.Append(StrToXCar(FrOwnerNo, 15, " "))         ' Interchange sender id (GLN)
        ret.Append(StrToXCar(EmtCode, 15, " "))           ' Interchange recipient id
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier sender 
        ret.Append(StrToXCar("", 2, " "))                 ' Qualifier recipient 
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 5, " "))
        ret.Append("D01")                                 ' Niveau D01
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 4, " "))
        ret.Append(StrToXCar("", 20, " "))
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 10, " "))
        ret.Append(StrToXCar("", 10, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 20, " "))
        ret.Append(StrToXCar("", 30, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 6, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 8, " "))
        ret.Append(StrToXCar("", 10, " "))
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 20, " "))
        ret.Append(StrToXCar("", 20, " "))
        ret.Append(StrToXCar("", 20, " "))
        ret.AppendLine(StrToXCar("", 9, " "))

        ' For example, FreeZoneNo "123" gives "0002123GI", padded to 35. CreateDocument reads
        ' these same 35 characters at column 5 of UNB01 as the emitter code.
        Dim IntRef As String = "0002" & strRefEtab & "GI"       ' Interchange sender reference
        ret.Append("UNB01")                                             ' Segment tag
        ret.Append(StrToXCar(IntRef, 35, " "))                          ' Interchange sender reference
        ret.Append("    ")
        ret.Append("              ")
        Dim EAN As String = EmtCode
        ret.Append(StrToXCar(EAN, 35, " "))                             ' Interchange recipient reference
        ret.Append("    ")
        ret.Append("              ")
        ret.AppendLine(" ")


        AddLog("Format TX2 GenereORDRSP : BGM01", en_LogType.IntermediaryTrace)
        '***********************************************************************
        '* Entête
        ret.Append("BGM01")                                                                     ' Segment tag
        ' BGM01 layout: tag 5, document code 3, document number 35 at column 8 (where
        ' CreateDocument reads it), then a 3-character message code.
        ret.Append("231")                                                                       ' Document code qualifier
        ret.Append(StrToXCar(NumAtCard, 35, " "))                                               ' Document number

        Dim CodeTracabilite As String = "29" ' =>Enlèvement normal 
        ' Code 4 is sent as soon as NbModif is 1 or more. With 0 the message stays at 29, and
        ' every LIN01 then gets state 5.
        If DocTypeNum > 0 Then
            CodeTracabilite = "4"  ' => Confirmée avec modif quantité ou date 
        End If
        ' For example, NbModif 2 gives "4" padded to "4  ". With 0 the code is "29 ".
        ret.AppendLine(StrToXCar(CodeTracabilite, 3, " "))                                      ' Message code

        AddLog("Format TX2 GenereORDRSP : DTM01", en_LogType.IntermediaryTrace)
        ret.Append("DTM01")                                                                                     ' Segment tag
        ret.Append("137")                                                                                       ' Date or time or period function code qualfier
        ' DTM01 137 is the generation date (today), not the order date. It is padded to 12 and
        ' followed by format 102.
        ret.Append(StrToXCar(Now.ToString("yyyyMMdd"), 12, " "))                                             ' Date or time or period text
        ret.AppendLine("102")                                                                                   ' Date or time or period format qualifier

        ' The customer order reference is written only when NumAtCard is filled, so an importer
        ' must treat RFF01 as optional.
        If NumAtCard <> "" Then
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (client)", en_LogType.IntermediaryTrace)
            ret.Append("RFF01")                                                                                 ' Segment tag
            ret.Append("ON ")                                                                                   ' Reference qualifier 
            ret.AppendLine(StrToXCar(NumAtCard, 35, " "))                                                       ' Reference number
        End If

        AddLog("Format TX2 GenereORDRSP : DTM02", en_LogType.IntermediaryTrace)
        ret.Append("DTM02")                                                                                     ' Segment tag
        ret.Append("171")                                                                                       ' Date or time or period function code qualfier
        ' The client order date comes from the function's first line, not from the order header
        ' DocDate.
        ret.Append(StrToXCar(DocClientDate.ToString("yyyyMMdd"), 12, " "))                                      ' Date or time or period text
        ret.AppendLine("102")                                                                                   ' Date or time or period format qualifier

        If DocNum <> "" Then
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (fournisseur)", en_LogType.IntermediaryTrace)
            ret.Append("RFF01")                                                                                 ' Segment tag
            ret.Append("VN ")                                                                                   ' Reference qualifier 
            ret.AppendLine(StrToXCar(DocNum, 35, " "))                                                          ' Reference number
        End If


        AddLog("Format TX2 GenereORDRSP : NAD01 SU", en_LogType.IntermediaryTrace)
        ' NAD01 layout: tag 5, qualifier 3, code 35, list qualifier 3, name 70, street 70, city
        ' 35, blank 9, zip 9, country 3. These widths put the code at 8, the street at 116, the
        ' city at 186, the zip at 230 and the country at 239, the offsets CreateDocument reads.
        ret.Append("NAD01")                                 ' Segment tag
        ret.Append("SU ")                                   ' Party qualifier 
        ret.Append(StrToXCar("", 35, " "))
        ret.Append("   ")                                   ' Code list qualifier 
        ret.Append(StrToXCar("", 70, " "))
        ret.Append(StrToXCar("", 70, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.AppendLine(StrToXCar("", 3, " "))

        AddLog("Format TX2 GenereORDRSP : NAD01 SU RFF02", en_LogType.IntermediaryTrace)
        ' The supplier site id is the company FreeZoneNo, the same value that is embedded in the
        ' UNB01 reference.
        ret.Append("RFF02")                                  ' Segment tag
        ret.Append("API")                                    ' Qualifier Identify Site 
        ret.AppendLine(StrToXCar(strRefEtab, 35, " "))       ' Site Identify ID

        AddLog("Format TX2 GenereORDRSP : NAD01 BY", en_LogType.IntermediaryTrace)
        ret.Append("NAD01")                                 ' Segment tag
        ret.Append("BY ")                                   ' Party qualifier 
        ret.Append(StrToXCar("", 35, " "))
        ret.Append("   ")                                   ' Code list qualifier 
        ret.Append(StrToXCar("", 70, " "))
        ret.Append(StrToXCar("", 70, " "))
        ret.Append(StrToXCar("", 35, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar("", 9, " "))
        ret.AppendLine(StrToXCar("", 3, " "))

        AddLog("Format TX2 GenereORDRSP : NAD01 BY RFF02", en_LogType.IntermediaryTrace)
        ret.Append("RFF02")                                  ' Segment tag
        ret.Append("API")                                    ' Qualifier Identify Site 
        ret.AppendLine(StrToXCar(CltCode, 35, " "))          ' Site Identify ID

        AddLog("Format TX2 GenereORDRSP : NAD01 BY CTA01", en_LogType.IntermediaryTrace)
        ' CTA01: tag, "IC ", 17 blanks, then the contact name in 35. An order without a contact
        ' produces a blank name rather than leaving the segment out.
        ret.Append("CTA01")                                  ' Segment tag
        ret.Append("IC ")                                    ' Information contact
        ret.Append(StrToXCar("", 17, " "))
        ret.AppendLine(StrToXCar(CntctName, 35, " "))        ' Contact name

        AddLog("Format TX2 GenereORDRSP : NAD01 DP", en_LogType.IntermediaryTrace)
        ret.Append("NAD01")                                 ' Segment tag
        ret.Append("DP ")                                   ' Ship-to party 
        ret.Append(StrToXCar("", 35, " "))
        ret.Append("   ")                                   ' Code list qualifier 
        ' The ship-to party carries the order's CardName and the RDR12 ship-to address; RFF02 then
        ' repeats the partner AddID as the site id.
        ret.Append(StrToXCar(CardName, 70, " "))            ' Client name from BP master data
        ret.Append(StrToXCar(StreetS, 70, " "))             ' Adress street
        ret.Append(StrToXCar(CityS, 35, " "))               ' Adress city
        ret.Append(StrToXCar("", 9, " "))
        ret.Append(StrToXCar(ZipCodeS, 9, " "))             ' Adress ZipCode 
        ret.AppendLine(StrToXCar(CountryS, 3, " "))         ' Adress Country 

        AddLog("Format TX2 GenereORDRSP : NAD01 DP RFF02", en_LogType.IntermediaryTrace)
        ret.Append("RFF02")                                  ' Segment tag
        ret.Append("API")                                    ' Qualifier Identify Site 
        ret.AppendLine(StrToXCar(CltCode, 35, " "))          ' Site Identify ID

        ' Written only for partners with a parent; name and site id come from the parent and the
        ' address from the RDR12 bill-to fields.
        If CardFatherName <> "" Then
            AddLog("Format TX2 GenereORDRSP : NAD01 IV", en_LogType.IntermediaryTrace)
            ret.Append("NAD01")                                 ' Segment tag
            ret.Append("IV ")                                   ' Invoice-to party 
            ret.Append(StrToXCar("", 35, " "))
            ret.Append("   ")                                   ' Code list qualifier 
            ret.Append(StrToXCar(CardFatherName, 70, " "))      ' Client name from BP master data
            ret.Append(StrToXCar(StreetB, 70, " "))             ' Adress street
            ret.Append(StrToXCar(CityB, 35, " "))               ' Adress city
            ret.Append(StrToXCar("", 9, " "))
            ret.Append(StrToXCar(ZipCodeB, 9, " "))             ' Adress ZipCode 
            ret.AppendLine(StrToXCar(CountryB, 3, " "))         ' Adress Country 

            AddLog("Format TX2 GenereORDRSP : NAD01 IV RFF02", en_LogType.IntermediaryTrace)
            ret.Append("RFF02")                                  ' Segment tag
            ret.Append("API")                                    ' Qualifier Identify Site 
            ret.AppendLine(StrToXCar(FatherAddID, 35, " "))     ' Site Identify ID
        End If

        AddLog("Format TX2 GenereORDRSP : CUX01", en_LogType.IntermediaryTrace)
        ret.Append("CUX01")                                                     ' Segment tag
        ret.Append("2  ")                                                       ' Currency qualifier (2 means Reference currency / Devise de reference )
        ret.Append(StrToXCar(DocCurr, 3, " "))                                  ' Currency (information from DocCur field of the SBO ORDR header table)
        ret.Append("9  ")                                                       ' Equivalent code qualifier
        ret.Append("3  ")                                                       ' Currency qualifier
        ret.Append(StrToXCar(DocCurr, 3, " "))                                  ' Currency (information from DocCur field of the SBO ORDR header table)
        ret.Append("4  ")                                                       ' Equivalent code qualifier
        ' DblToStr(1, 3, 12) builds the pattern "00000000.000" and yields "00000001.000".
        ret.AppendLine(DblToStr(1, 3, 12))                                      ' Currency value
        AddLog("Format TX2 GenereORDRSP : Fin CUX01", en_LogType.IntermediaryTrace)

        'Frais de port
        If PortAmount > 0 Then
            AddLog("Format TX2 GenereORDRSP : ALC01 C", en_LogType.IntermediaryTrace)
            ' ALC01 C marks a transport charge with sequence 1. Its amount follows in MOA03 with 2
            ' decimals in 18 characters, for example 15.5 gives "000000000000015.50".
            ret.Append("ALC01") ' Segment tag
            ret.Append("C  ")   ' Charge/discount code qualifier 
            ret.Append("61E")   ' Service, promotion, allowance, or charge code
            ret.Append("1  ")
            ret.Append("FC ")   ' Charge type settlement code (Transportation charge)
            ret.Append("9  ")   ' Code list qualifier 
            ret.AppendLine(StrToXCar("", 35, " ")) ' Free text 
            ret.Append("MOA03")                     ' Segment tag
            ret.Append("23 ")                       ' Amount type qualifier
            ret.AppendLine(DblToStr(PortAmount, 2, 18))
        End If

        'Remise générale
        If DiscPrcnt > 0 Then
            AddLog("Format TX2 GenereORDRSP : ALC01 A", en_LogType.IntermediaryTrace)
            ret.Append("ALC01")
            ret.Append("A  ")
            ret.Append("61E")
            ' The discount takes sequence 2 when a freight charge was written before it, and 1
            ' otherwise.
            ret.Append(IIf(PortAmount > 0, "2  ", "1  "))
            ret.Append("DI ")
            ret.Append("   ")
            ret.AppendLine(StrToXCar("", 35, " "))
            ' PCD03 percentage with 3 decimals in 10 characters, for example 5 gives "000005.000".
            ret.Append("PCD03")
            ret.Append("1  ")
            ret.AppendLine(DblToStr(DiscPrcnt, 3, 10))
        End If

        Dim NumLine As String = ""
        Dim OrignumLine As String = ""
        Dim NewNumLine As String = ""
        Dim CodeEAN As String = ""
        Dim ItemCode As String = ""
        Dim Dscription As String = ""
        Dim QteInit As Double = -1
        Dim NewQte As Double = -1
        Dim NewPrice As Double = -1
        Dim LineDiscPrcnt As Double = -1
        Dim row As DataRow
        ' Each function row produces, in this order: LIN01, PIA01, IMD02 with its description,
        ' QTY03, DTM13, PRI01, LOC05, QTY05, DTM20, and optionally ALC02 plus PCD06.
        For Each row In rdrColl.Rows
            AddLog("Format TX2 GenereORDRSP : Before LIN01", en_LogType.IntermediaryTrace)
            ' VisOrder is zero-based, so 0 becomes "1" and is written "000001". A null VisOrder
            ' leaves NumLine empty, which makes the line state "3" below unless the message code
            ' is "29".
            If row("VisOrder").ToString() <> "" Then
                NumLine = (CType(IXVINOR_ClassLib.Objets.GetStr(row("VisOrder"), False), Integer) + 1).ToString
            Else
                NumLine = row("VisOrder").ToString()
            End If
            OrignumLine = row("LineNumEDI").ToString()
            NewNumLine = row("LineNumEDIInit").ToString()
            ' Right keeps the last 13 characters, so a 14-character barcode loses its first
            ' character, while a shorter code is kept whole.
            CodeEAN = Microsoft.VisualBasic.Right(row("CodeBars").ToString, 13)
            ItemCode = row("ItemCode").ToString()
            Dscription = row("Dscription").ToString()
            QteInit = CType(row("InitialQuantity"), Double)
            NewQte = CType(row("Quantity"), Double)
            NewPrice = CType(row("Price"), Double)
            LineDiscPrcnt = CType(row("DiscPrcnt"), Double)

            AddLog("Format TX2 GenereORDRSP : LIN01", en_LogType.IntermediaryTrace)
            ret.Append("LIN01")                                         ' Segment tag
            ret.Append(StrToXCar(NumLine, 6, "0", False))                    ' Ligne Number 
            Dim LinEtatLig As String = ""
            ' The states mirror the NbModif count: "3" for a line with no VisOrder or no
            ' LineNumEDI, "1" when only LineNumEDIInit is missing, and "5" otherwise. Under code
            ' "29" no line was counted, so every line is "5".
            If CodeTracabilite = "29" Then
                LinEtatLig = "5"
            Else
                If NumLine = "" OrElse OrignumLine = "" Then
                    LinEtatLig = "3"
                Else
                    If NewNumLine = "" Then
                        LinEtatLig = "1"
                    Else
                        LinEtatLig = "5"
                    End If
                End If
            End If
            ' LIN01 layout: tag 5, line number 6, state 3, EAN 35 at column 14, qualifier "EN ".
            ret.Append(StrToXCar(LinEtatLig, 3, " "))                   ' Etat ligne
            ret.Append(StrToXCar(CodeEAN, 35, " "))                     ' Code Article EAN
            ret.AppendLine("EN ")                                       ' Code Article 


            AddLog("Format TX2 GenereORDRSP : PIA01", en_LogType.IntermediaryTrace)
            ' PIA01 carries the item code in 35 characters with qualifier "SA " at column 43, the
            ' qualifier CreateDocument uses to pick out supplier item codes.
            ret.Append("PIA01")
            ret.Append("5  ")
            ret.Append(StrToXCar(ItemCode, 35, " "))
            ret.AppendLine("SA ")

            ' "IMD02F  " is followed on the same output line by "DSC", 17 blanks and "91 ", so the
            ' description starts at column 31. CreateDocument checks "F" at 5 and "DSC" at 8 and
            ' reads the description at 31.
            ret.Append("IMD02")
            ret.Append("F  ")

            AddLog("Format TX2 GenereORDRSP : DSC", en_LogType.IntermediaryTrace)
            ret.Append("DSC")
            ret.Append(StrToXCar("", 17, " "))
            ret.Append("91 ")
            ret.AppendLine(StrToXCar(Dscription, 70, " "))

            AddLog("Format TX2 GenereORDRSP : QTY03", en_LogType.IntermediaryTrace)
            ret.Append("QTY03")
            ret.Append("21 ")
            ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. The result is
            ' right-aligned with zeros in 15 characters, for example 12 gives "000000000000012".
            ret.Append(StrToXCar(CInt(QteInit).ToString, 15, "0", False))
            ret.AppendLine("PCE")

            AddLog("Format TX2 GenereORDRSP : DTM13", en_LogType.IntermediaryTrace)
            ret.Append("DTM13")
            ret.Append("63 ")
            ret.Append(StrToXCar(DocDueDate.ToString("yyyyMMdd"), 12, " "))
            ret.AppendLine("102")

            AddLog("Format TX2 GenereORDRSP : PRI01", en_LogType.IntermediaryTrace)
            ' PRI01 AAB writes the line price with 3 decimals in 15 characters, then two blank
            ' qualifiers and a price basis of "1" zero-padded to 9.
            ret.Append("PRI01")
            ret.Append("AAB")
            ret.Append(DblToStr(NewPrice, 3, 15))
            ret.Append("   ")
            ret.Append("   ")
            ret.AppendLine(StrToXCar("1", 9, "0", False))

            AddLog("Format TX2 GenereORDRSP : LOC05", en_LogType.IntermediaryTrace)
            ' LOC05 qualifier 7 with an empty 25-character location, written for every line.
            ret.Append("LOC05")
            ret.Append("7  ")
            ret.AppendLine(StrToXCar("", 25, " "))

            AddLog("Format TX2 GenereORDRSP : QTY05", en_LogType.IntermediaryTrace)
            ret.Append("QTY05")
            ret.Append("11 ")
            ' QTY05 11 carries the current line quantity, while QTY03 21 above carries the initial
            ' quantity, so a changed quantity shows as two different values.
            ret.Append(StrToXCar(CInt(NewQte).ToString, 15, "0", False))
            ret.AppendLine("PCE")

            AddLog("Format TX2 GenereORDRSP : DTM20", en_LogType.IntermediaryTrace)
            ret.Append("DTM20")
            ret.Append("2  ")
            ' DTM20 uses the client due date from the first function row, so every line carries
            ' the same date.
            ret.Append(StrToXCar(DocClientDueDate.ToString("yyyyMMdd"), 12, " "))
            ret.AppendLine("102")


            ' This block is gated by the line's own DiscPrcnt, which is also the value written.
            If LineDiscPrcnt > 0 Then
                AddLog("Format TX2 GenereORDRSP : ORDRDiscPrcnt > 0", en_LogType.IntermediaryTrace)
                ' The sequence number here is always "1  ", whatever header-level ALC01 segments
                ' were written.
                ret.Append("ALC02")
                ret.Append("A  ")
                ret.Append("61E")
                ret.Append("1  ")
                ret.Append("DI ")
                ret.Append("   ")
                ret.AppendLine(StrToXCar("", 35, " "))
                ret.Append("PCD06")
                ret.Append("1  ")
                ret.AppendLine(DblToStr(LineDiscPrcnt, 3, 10))
            End If


        Next

        ' The whole message is upper-cased with the current culture, names and addresses included,
        ' so mixed case is never sent.
        Return ret.ToString.ToUpper

    End Function
#End Region

#Region "Function GenereDESADV"
    '*******************************************************************************
    '* Génération DESADV i.e. avis d'expédition à partir d'un bon de livraison SBO
    '*******************************************************************************
    Public Function GenereDESADV(ByVal pDocEntry As String) As String

        ' As in GenereORDRSP, CLng rejects non-numeric input and normalises the value before it is
        ' concatenated into SQL.
        pDocEntry = CLng(pDocEntry).ToString()

        Dim row As DataRow
        Dim ret As New System.Text.StringBuilder("")
        Dim adoCN As ADODB.Connection = SBOTools.GetADOcnx
        Dim strSelect As String
        Dim DateFabLot As Date

        'Récupère les informations utilisable par la suite
        strSelect = "SELECT ""FreeZoneNo"", ""GlblLocNum"" FROM OADM, ADM1 "
        ' Only FreeZoneNo and GlblLocNum are read here; GlblLocNum becomes the sender id in every
        ' record prefix.
        Dim dtADM1 As DataTable = ADOTools.QueryToDataTable(adoCN, strSelect, "OADM")
        If dtADM1.Rows.Count = 0 Then Throw New System.Exception("Aucune information dans les tables OADM et ADM1")

        Dim rowADM1 As DataRow

        'Acteur fournisseur
        Dim strRefEtab As String = ""
        Dim EmetteurSIRET As String = ""
        rowADM1 = dtADM1.Rows(0)
        strRefEtab = rowADM1("FreeZoneNo").ToString
        EmetteurSIRET = rowADM1("GlblLocNum").ToString
        rowADM1 = Nothing

        ' One header row joins the delivery with its lines, weight units, base order (by DocNum
        ' against BaseRef), partner, and ship-to and bill-to CRD1 rows. Hours become 4 characters
        ' by prefixing one "0" and keeping the right four: 930 gives "0930", 1415 gives "1415",
        ' but 45 gives "045".
        strSelect = "SELECT DISTINCT l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""DocDueDate"", l.""U_DATE_LIVR_CONFIRME"", "
        strSelect &= "l.""U_SYMETIX_EDI_EmtCode"", c.""DocDate"", cli.""U_IXVINOR_EDI_EAN"", adrS.""GlblLocNum"" AS ""LivrGLN"", "
        strSelect &= "adrB.""GlblLocNum"" AS ""FacGLN"", RIGHT('0'+ CAST(l.""U_HEURE_LIVR_DEM_DU"" AS VARCHAR(4)),4) AS ""HeureMin"", "
        strSelect &= "RIGHT('0'+ CAST(l.""U_HEURE_LIVR_DEM_AU"" AS VARCHAR(4)),4) AS ""HeureMax"", RIGHT('0'+ CAST(l.""U_HEURE_DEPART"" AS VARCHAR(4)),4) AS ""HeureDep"", "
        ' Weight sums each line's Weight1 × WightInMG / 1000. A line with Weight1 2 and WightInMG
        ' 1000000 contributes 2000. A line with no unit adds 0 through COALESCE.
        strSelect &= "SUM(COALESCE(ll.""Weight1"" * (Pds.""WightInMG"" / 1000),0)) AS ""Weight"" "
        strSelect &= "FROM ODLN l "
        strSelect &= "INNER JOIN DLN1 ll ON ll.""DocEntry""=l.""DocEntry"" "
        strSelect &= "LEFT JOIN OWGT Pds ON Pds.""UnitCode"" = ll.""Wght1Unit"" "
        ' Everything except Weight is grouped, so lines based on orders with different DocDate
        ' values give several rows. Any missing join (no base order, no matching ship-to or
        ' bill-to address) gives zero rows.
        strSelect &= "INNER JOIN ORDR c ON c.""DocNum""=ll.""BaseRef"" "
        strSelect &= "INNER JOIN OCRD cli ON cli.""CardCode""=l.""CardCode"" "
        strSelect &= "INNER JOIN CRD1 adrS ON cli.""CardCode""=adrS.""CardCode"" AND adrS.""Address""=l.""ShipToCode"" AND adrS.""AdresType""='S' "
        strSelect &= "INNER JOIN CRD1 adrB ON cli.""CardCode""=adrB.""CardCode"" AND adrB.""Address""=l.""PayToCode"" AND adrB.""AdresType""='B' "
        strSelect &= "WHERE l.""DocEntry"" = " & pDocEntry & " "
        strSelect &= "GROUP BY l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""DocDueDate"", l.""U_DATE_LIVR_CONFIRME"", "
        strSelect &= "l.""U_SYMETIX_EDI_EmtCode"", c.""DocDate"", cli.""U_IXVINOR_EDI_EAN"", adrS.""GlblLocNum"", "
        strSelect &= "adrB.""GlblLocNum"", RIGHT('0'+ CAST(l.""U_HEURE_LIVR_DEM_DU"" AS VARCHAR(4)),4), "
        strSelect &= "RIGHT('0'+ CAST(l.""U_HEURE_LIVR_DEM_AU"" AS VARCHAR(4)),4), RIGHT('0'+ CAST(l.""U_HEURE_DEPART"" AS VARCHAR(4)),4)"

        ' Either case fails the one-row check below.
        Dim dtODLN As DataTable = ADOTools.QueryToDataTable(adoCN, strSelect, "ODLN")

        'On verifie qu'on a bien qu'un seul BL
        If dtODLN.Rows.Count <> 1 Then Throw New System.Exception(AppName & " ne peut pas récupérer le BL SAP avec le DocEntry = " & pDocEntry)

        'Recupération du nombre de commandes
        strSelect = "SELECT DISTINCT lbl.""BaseAtCard"" FROM DLN1 lbl "
        ' The distinct BaseAtCard values of order-based lines count the source orders; NumAtCard
        ' is only used when there is exactly one.
        strSelect &= "INNER JOIN RDR1 lc ON lbl.""BaseEntry""= lc.""DocEntry"" AND lbl.""BaseLine""=lc.""LineNum"" AND lbl.""BaseType""=lc.""ObjType"" "
        strSelect &= "WHERE lbl.""DocEntry"" = " & pDocEntry
        Dim dtNbCdes As DataTable = ADOTools.QueryToDataTable(adoCN, strSelect, "NbCommandesODLN")

        Dim Fournisseur As String = ""
        Dim strNumAtCard As String = ""
        Dim strDocNum As String = ""
        Dim delvDate As Date
        Dim DateMAJ_SAP As String = ""
        Dim strEmtCode As String = ""
        Dim DocDate As Date
        Dim LivrGLN As String = ""
        Dim FacGLN As String = ""
        Dim CliGLN As String = ""
        Dim LIVR_HEUREMIN As String = ""
        Dim LIVR_HEUREMAX As String = ""
        Dim LIVR_HEUREDEP As String = ""
        Dim Weight As String = ""
        Dim PortAmount As String
        Dim PortAmountTxt As String

        'Quantité de transport du BL
        PortAmount = SBOTools.GetSelect("SELECT SUM(Quantity) FROM DLN1 WHERE ItemCode = 'TRANSPORT' AND DocEntry = " & pDocEntry).ToString()
        ' The transport quantity is the summed quantity of lines whose item is 'TRANSPORT',
        ' written left-aligned in 7 characters in the H01 record.
        PortAmountTxt = PortAmount.ToString()

        rowADM1 = dtODLN.Rows(0)
        Fournisseur = rowADM1("CardCode").ToString
        ' With zero or several source orders the customer reference stays empty, so both H02
        ' order-number fields are blank.
        If dtNbCdes.Rows.Count = 1 Then
            strNumAtCard = rowADM1("NumAtCard").ToString
        End If
        strDocNum = rowADM1("DocNum").ToString
        ' CDate on DocDueDate and DocDate throws on DBNull; both dates must be set.
        delvDate = CDate(rowADM1("DocDueDate"))
        ' The confirmed delivery date is taken as the field's string form and written in the
        ' 8-character delivery and loading date fields without yyyyMMdd formatting.
        DateMAJ_SAP = rowADM1("U_DATE_LIVR_CONFIRME").ToString()
        strEmtCode = rowADM1("U_SYMETIX_EDI_EmtCode").ToString
        DocDate = CDate(rowADM1("DocDate"))
        If strEmtCode = "" Then Throw New System.Exception("Le BL SAP n'a pas de code émeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
        LivrGLN = rowADM1("LivrGLN").ToString
        FacGLN = rowADM1("FacGLN").ToString
        CliGLN = rowADM1("U_IXVINOR_EDI_EAN").ToString
        LIVR_HEUREMIN = rowADM1("HeureMin").ToString
        LIVR_HEUREMAX = rowADM1("HeureMax").ToString
        LIVR_HEUREDEP = rowADM1("HeureDep").ToString
        Weight = rowADM1("Weight").ToString
        rowADM1 = Nothing

        'Récupère les lignes du BL
        Dim dtDln As DataTable
        ' One row per batch allocation of a delivery line: IBT1_LINK rows of object type 15 with
        ' Direction other than 2, joined to OBTN for the manufacturing date. SSCC is the last four
        ' characters of the batch number.
        strSelect = "SELECT T1.""VisOrder"", T1.""ItemCode"", T1.""CodeBars"", T1.""Dscription"", T1.""Quantity"", COALESCE(T1.""U_Qte_Init"",0) AS ""QteInit"", "
        strSelect &= "T2.""Quantity"" AS ""QteLot"", T2.""BatchNum"" AS ""NumLot"", RIGHT(T2.""BatchNum"",4) AS ""SSCC"", T3.""MnfDate"" AS ""DateFabLot"" "
        strSelect &= "FROM DLN1 T1 "
        strSelect &= "LEFT JOIN IBT1_LINK T2 ON T2.""BaseEntry""=T1.""DocEntry"" AND T2.""BaseLinNum""=T1.""LineNum"" AND T2.""BaseType""='15' AND T2.""Direction"" <>2 "
        strSelect &= "LEFT JOIN OBTN T3 ON T2.""BatchNum"" = T3.""DistNumber"" AND T2.""ItemCode"" = T3.""ItemCode"" AND T3.""ItemCode""=T1.""ItemCode"" "
        ' Lines without a batch number are filtered out, so non-batch items never appear, and a
        ' delivery with no batch lines throws below.
        strSelect &= "WHERE COALESCE(T2.""BatchNum"",'')<>'' AND T1.""DocEntry""= " & pDocEntry & " "
        strSelect &= "ORDER BY T1.""VisOrder"""
        dtDln = ADOTools.QueryToDataTable(adoCN, strSelect, "DLN1")
        If dtDln.Rows.Count = 0 Then Throw New System.Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)

        'Entete
        Dim strDEBUT_ENTETE_Message As String = "01"

        ' These four qualifiers, together with the "01" start marker, EmetteurSIRET and the
        ' emitter code, form the same 43-character prefix on every record, putting the level at
        ' column 43.
        Dim qualER As String = "AL"
        Dim codESID As String = "03"
        Dim qualTypId As String = "GE"
        Dim qualId As String = "AE"

        ret.Append(StrToXCar(strDEBUT_ENTETE_Message, 2, " "))
        ret.Append(StrToXCar(EmetteurSIRET, 15, " "))               ' Identification de l'émetteur
        ret.Append(StrToXCar(strEmtCode, 15, " "))                  ' Identification du destinataire
        ret.Append(StrToXCar(qualER, 2, " "))                       ' Qualifiant ER
        ret.Append(StrToXCar(codESID, 2, " "))                      ' Code ESID
        ret.Append(StrToXCar(qualTypId, 2, " "))                    ' Qualifiant type d'Identification
        ret.Append(StrToXCar(qualId, 5, " "))                       ' Qualifiant Id
        ret.Append("H01")                                           ' Niveau           - H01
        ' Default truncation keeps the left part, so a 9-digit DocNum in the 8-character field
        ' becomes "12345678" from "123456789".
        ret.Append(StrToXCar(strEmtCode, 13, " "))                  ' Code du destinataire
        ret.Append(StrToXCar(EmetteurSIRET, 13, " "))               ' GLN fournisseur
        ret.Append(StrToXCar(strDocNum, 8, " "))                    ' N° de Bon de livraison fournisseur
        ret.Append(StrToXCar(LivrGLN, 13, " "))                     ' GLN du lieu de livraison
        ret.Append(StrToXCar("", 13, " "))
        ret.Append(StrToXCar("", 13, " "))
        ret.Append(StrToXCar("", 8, " "))
        ' The same confirmed date string goes into both the planned delivery date and the planned
        ' loading date.
        ret.Append(StrToXCar(DateMAJ_SAP, 8, " "))                  ' Date de livraison prévue
        ret.Append(StrToXCar(LIVR_HEUREMIN, 4, " "))                ' Heure minimum de livraison
        ret.Append(StrToXCar(LIVR_HEUREMAX, 4, " "))                ' Heure maximum de livraison
        ret.Append(StrToXCar(DateMAJ_SAP, 8, " "))                  ' Date de chargement prévue
        ret.Append(StrToXCar("0", 4, " "))                          ' Heure min de chargement
        ret.Append(StrToXCar("0", 4, " "))                          ' Heure max de chargement

        'Date d'envoi = date système
        ret.Append(StrToXCar(Now.ToString("yyyyMMdd"), 8, " "))     ' Date d'envoi
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("0", 9, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 7, " "))
        ' Right-aligned with zeros and cut from the left, so "2000" gives "000002000" and a
        ' decimal "12.5" gives "0000012.5".
        ret.Append(StrToXCar(Weight, 9, "0", False))                ' Poids total
        ret.Append(StrToXCar(PortAmount, 7, " "))                   ' Quantité de transport
        ret.Append(StrToXCar("0", 9, " "))
        ret.Append(StrToXCar("0", 7, " "))
        ret.Append(StrToXCar("0", 7, " "))
        ret.Append(StrToXCar("0", 7, " "))
        ret.Append(StrToXCar("0", 7, " "))
        ret.Append(StrToXCar("0", 7, " "))
        ' The delivery due date is formatted yyyyMMdd, unlike the confirmed date above.
        ret.Append(StrToXCar(delvDate.ToString("yyyyMMdd"), 8, " "))            ' Date d'échéance du BL
        ret.Append(StrToXCar("0", 8, " "))
        ret.Append(StrToXCar(strDocNum, 35, " "))                   ' N° de Bon de livraison fournisseur
        ret.Append(StrToXCar("", 3, " "))
        ret.Append(StrToXCar("", 13, " "))
        ret.Append(StrToXCar("", 17, " "))
        ret.Append(StrToXCar("0", 3, " "))
        ret.Append(StrToXCar("0", 3, " "))
        ret.Append(StrToXCar("0", 3, " "))
        ret.Append(StrToXCar("1", 2, " "))
        ret.Append(StrToXCar("", 2, " "))
        ret.Append(StrToXCar("00", 3, " "))
        ret.Append(StrToXCar(LIVR_HEUREDEP, 4, " "))                ' Heure de départ
        ret.Append(StrToXCar("", 30, " "))
        ret.Append(StrToXCar("", 13, " "))
        ' The long blank fields keep every record at a fixed length; the H02 and D04 records use
        ' different filler widths for the same purpose.
        ret.Append(StrToXCar("", 198, " "))
        ret.Append(StrToXCar("", 100, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 10, " "))
        ret.Append(StrToXCar("", 6, " "))
        ret.AppendLine(StrToXCar("", 6, " "))                       ' Dernière zone


        ' H02 carries code "023", the emitter code, the customer order number twice (8 and 35
        ' characters) and the base order's DocDate.
        ret.Append(StrToXCar(strDEBUT_ENTETE_Message, 2, " "))
        ret.Append(StrToXCar(EmetteurSIRET, 15, " "))               ' Identification de l'émetteur
        ret.Append(StrToXCar(strEmtCode, 15, " "))                  ' Identification du destinataire
        ret.Append(StrToXCar(qualER, 2, " "))                       ' Qualifiant ER
        ret.Append(StrToXCar(codESID, 2, " "))                      ' Code ESID
        ret.Append(StrToXCar(qualTypId, 2, " "))                    ' Qualifiant type d'Identification
        ret.Append(StrToXCar(qualId, 5, " "))                       ' Qualifiant Id
        ret.Append("H02")                                           ' Niveau           - H02 
        ret.Append(StrToXCar("023", 3, " "))
        ret.Append(StrToXCar(strEmtCode, 13, " "))                  ' Code du destinataire
        ret.Append(StrToXCar(strNumAtCard, 8, " "))                 ' N° de commande client
        ret.Append(StrToXCar(DocDate.ToString("yyyyMMdd"), 8, " "))                  ' Date de la commande
        ret.Append(StrToXCar(strNumAtCard, 35, " "))                ' N° de commande client
        ret.Append(StrToXCar("", 445, " "))
        ret.Append(StrToXCar("", 100, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 1, " "))
        ret.Append(StrToXCar("", 10, " "))
        ret.Append(StrToXCar("", 6, " "))
        ret.AppendLine(StrToXCar("", 6, " "))                       ' Dernière zone

        'Une série de segments par lot
        For Each row In dtDln.Rows
            ' OBTN is LEFT JOINed, so a batch with no manufacturing date yields DBNull here and
            ' the cast throws. Every exported batch needs that date.
            DateFabLot = CType(row("DateFabLot"), Date)
            '**************************************************************************
            '* Segment du lot
            '**************************************************************************
            ret.Append(StrToXCar(strDEBUT_ENTETE_Message, 2, " "))
            ret.Append(StrToXCar(EmetteurSIRET, 15, " "))               ' Identification de l'émetteur
            ret.Append(StrToXCar(strEmtCode, 15, " "))                  ' Identification du destinataire
            ret.Append(StrToXCar(qualER, 2, " "))                       ' Qualifiant ER
            ret.Append(StrToXCar(codESID, 2, " "))                      ' Code ESID
            ret.Append(StrToXCar(qualTypId, 2, " "))                    ' Qualifiant type d'Identification
            ret.Append(StrToXCar(qualId, 5, " "))                       ' Qualifiant Id
            ret.Append("D04")                                           ' Niveau D04 = Lots 
            ' Each batch row produces three D04 records with codes "00" (lot and SSCC), "10" (item
            ' and lot quantity) and "13" (production date), followed by one D01 record.
            ret.Append(StrToXCar("00", 4, " "))                         ' Code table TSL
            ret.Append(StrToXCar(row("NumLot").ToString, 30, " "))      ' Numéro de lot à SBO
            ret.Append(StrToXCar("0", 8, " "))
            ret.Append(StrToXCar("0", 15, " "))
            ret.Append(StrToXCar("0", 4, " "))
            ret.Append(StrToXCar("", 4, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("", 3, " "))
            ret.Append(StrToXCar("", 14, " "))
            ' Only four characters carry data, padded to the 35-character SSCC field.
            ret.Append(StrToXCar(row("SSCC").ToString, 35, " "))        ' SSCC (4 derniers caractères du lot)
            ret.Append(StrToXCar("", 30, " "))
            ret.Append(StrToXCar("", 30, " "))
            ret.Append(StrToXCar("", 426, " "))
            ret.Append(StrToXCar("", 100, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 10, " "))
            ret.Append(StrToXCar("", 6, " "))
            ret.AppendLine(StrToXCar("", 6, " "))                       ' Dernière zone               

            '**************************************************************************
            '* Segment article et quantité du lot
            '**************************************************************************
            ret.Append(StrToXCar(strDEBUT_ENTETE_Message, 2, " "))
            ret.Append(StrToXCar(EmetteurSIRET, 15, " "))               ' Identification de l'émetteur
            ret.Append(StrToXCar(strEmtCode, 15, " "))                  ' Identification du destinataire
            ret.Append(StrToXCar(qualER, 2, " "))                       ' Qualifiant ER
            ret.Append(StrToXCar(codESID, 2, " "))                      ' Code ESID
            ret.Append(StrToXCar(qualTypId, 2, " "))                    ' Qualifiant type d'Identification
            ret.Append(StrToXCar(qualId, 5, " "))                       ' Qualifiant Id
            ret.Append("D04")                                           ' Niveau D04 = Lots 
            ret.Append(StrToXCar("10", 4, " "))                         ' Code table TSL
            ret.Append(StrToXCar(row("ItemCode").ToString, 30, " "))    ' Code article
            ' The batch quantity is written as raw ToString text in both the 8- and 15-character
            ' fields, so a decimal quantity keeps its separator.
            ret.Append(StrToXCar(row("QteLot").ToString, 8, " "))       ' Quantité du lot
            ret.Append(StrToXCar(row("QteLot").ToString, 15, " "))      ' Quantité du lot
            ret.Append(StrToXCar("1", 4, " "))
            ret.Append(StrToXCar("", 4, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("", 3, " "))
            ret.Append(StrToXCar("", 14, " "))
            ret.Append(StrToXCar("", 35, " "))
            ret.Append(StrToXCar("", 30, " "))
            ret.Append(StrToXCar("", 30, " "))
            ret.Append(StrToXCar("", 426, " "))
            ret.Append(StrToXCar("", 100, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 10, " "))
            ret.Append(StrToXCar("", 6, " "))
            ret.AppendLine(StrToXCar("", 6, " "))                       ' Dernière zone               

            '**************************************************************************
            '* Segment date de fabrication du lot
            '**************************************************************************
            ret.Append(StrToXCar(strDEBUT_ENTETE_Message, 2, " "))
            ret.Append(StrToXCar(EmetteurSIRET, 15, " "))               ' Identification de l'émetteur
            ret.Append(StrToXCar(strEmtCode, 15, " "))                  ' Identification du destinataire
            ret.Append(StrToXCar(qualER, 2, " "))                       ' Qualifiant ER
            ret.Append(StrToXCar(codESID, 2, " "))                      ' Code ESID
            ret.Append(StrToXCar(qualTypId, 2, " "))                    ' Qualifiant type d'Identification
            ret.Append(StrToXCar(qualId, 5, " "))                       ' Qualifiant Id
            ret.Append("D04")                                           ' Niveau D04 = Lots 
            ret.Append(StrToXCar("13", 4, " "))                         ' Code table TSL
            ' The production date goes into the 30-character field that holds the lot number in
            ' the "00" record.
            ret.Append(StrToXCar(DateFabLot.ToString("yyyyMMdd"), 30, " "))  ' Date de production
            ret.Append(StrToXCar("0", 8, " "))
            ret.Append(StrToXCar("0", 15, " "))
            ret.Append(StrToXCar("0", 4, " "))
            ret.Append(StrToXCar("", 4, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("", 3, " "))
            ret.Append(StrToXCar("", 14, " "))
            ret.Append(StrToXCar("", 35, " "))
            ret.Append(StrToXCar("", 30, " "))
            ret.Append(StrToXCar("", 30, " "))
            ret.Append(StrToXCar("", 426, " "))
            ret.Append(StrToXCar("", 100, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 10, " "))
            ret.Append(StrToXCar("", 6, " "))
            ret.AppendLine(StrToXCar("", 6, " "))                       ' Dernière zone               

            '**********************************************************************************************
            '* On génére le noeud D01 qui contient l'article et les quantités
            '**********************************************************************************************
            ret.Append(StrToXCar(strDEBUT_ENTETE_Message, 2, " "))
            ret.Append(StrToXCar(EmetteurSIRET, 15, " "))               ' Identification de l'émetteur
            ret.Append(StrToXCar(strEmtCode, 15, " "))                  ' Identification du destinataire
            ret.Append(StrToXCar(qualER, 2, " "))                       ' Qualifiant ER
            ret.Append(StrToXCar(codESID, 2, " "))                      ' Code ESID
            ret.Append(StrToXCar(qualTypId, 2, " "))                    ' Qualifiant type d'Identification
            ret.Append(StrToXCar(qualId, 5, " "))                       ' Qualifiant Id
            ' D01 layout after the prefix: qualifier 3 at 46, 4 at 49, EAN 13 at 53, 2 + 2,
            ' quantity 9 at 70. CreateDocumentNew reads its D01 records at these offsets: 53 for
            ' the EAN and 70 for the quantity.
            ret.Append("D01")                                           ' Niveau           - D01
            ret.Append(StrToXCar("0", 3, " "))                          ' Qualifiant
            ret.Append(StrToXCar("1", 4, " "))
            ret.Append(StrToXCar(row("CodeBars").ToString, 13, " "))    ' Code EAN 13
            ret.Append(StrToXCar("", 2, " "))
            ret.Append(StrToXCar("00", 2, " "))
            ' This is the delivery line's total quantity, repeated on every batch row of that
            ' line; the per-batch share is the QteLot written in the D04 "10" record.
            ret.Append(StrToXCar(row("Quantity").ToString, 9, " "))    ' Qté
            ret.Append(StrToXCar("", 8, " "))
            ret.Append(StrToXCar("", 1, " "))
            ' VisOrder is written zero-based here, unlike GenereORDRSP, which adds 1. A line split
            ' over two batches produces two D01 records with the same number.
            ret.Append(StrToXCar(row("VisOrder").ToString, 8, " "))     ' Numéro ligne
            ret.Append(StrToXCar("", 2, " "))
            ret.Append(StrToXCar("0", 8, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("01", 2, " "))
            ' The initial quantity is the line's U_Qte_Init, or 0 through COALESCE when it is
            ' empty.
            ret.Append(StrToXCar(row("QteInit").ToString, 9, " "))      ' Quantité initiale
            ret.Append(StrToXCar("0", 9, " "))
            ret.Append(StrToXCar("0", 9, " "))
            ' The description is cut to 20 characters here, against 70 in the ORDRSP IMD02
            ' segment.
            ret.Append(StrToXCar(row("Dscription").ToString, 20, " "))  ' Description
            ret.Append(StrToXCar("", 13, " "))
            ret.Append(StrToXCar("0", 8, " "))
            ret.Append(StrToXCar(row("NumLot").ToString, 30, " "))      ' Numéro de lot
            ret.Append(StrToXCar("", 15, " "))
            ret.Append(StrToXCar("", 15, " "))
            ret.Append(StrToXCar("", 13, " "))
            ret.Append(StrToXCar("", 15, " "))
            ret.Append(StrToXCar("", 334, " "))
            ret.Append(StrToXCar("", 100, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 1, " "))
            ret.Append(StrToXCar("", 10, " "))
            ret.Append(StrToXCar("", 6, " "))
            ret.AppendLine(StrToXCar("", 6, " "))                       '    Dernière zone
        Next

        ' Upper-cased with the current culture, like the ORDRSP output.
        Return ret.ToString.ToUpper

    End Function
#End Region

    '*******************************************************************************
    '* Routine changeant une chaine de caractère en une d'une longueur fixe complétée 
    '* par le caractère de remplissage.
    '* Si le bloc est trop petit alors la chaine est tronquée
    '*******************************************************************************
    Public Function StrToXCar(ByVal pStr As String, ByVal pNbCar As Integer,
                           Optional ByVal pCarForPattern As String = " ",
                           Optional ByVal pLeftTruncate As Boolean = True) As String

        ' The fill pattern is pNbCar copies of pCarForPattern. With an empty fill string the
        ' result is not padded and can be shorter than pNbCar; pNbCar 0 gives an empty string.
        Dim cpt As Integer
        Dim strPattern As String = ""
        For cpt = 1 To pNbCar
            strPattern &= pCarForPattern
        Next

        ' Left mode pads on the right and cuts the tail: ("AB", 5) gives "AB   ", and ("ABCDEFG",
        ' 5) gives "ABCDE".
        If pLeftTruncate Then
            Return Microsoft.VisualBasic.Left(pStr & strPattern, pNbCar)
        Else
            ' Right mode pads on the left and cuts the head: ("42", 6, "0") gives "000042", and
            ' ("1234567", 6, "0") gives "234567".
            Return Microsoft.VisualBasic.Right(strPattern & pStr, pNbCar)
        End If


    End Function


    '*******************************************************************************
    '* Fonction de conversion permettant de prendre en charge le problème
    '* des nombres à virgule qui diffèrent suivant que l'on est aux USA ou
    '* en France (le séparateur décimal est un point aux USA)
    '*******************************************************************************
    Public Function DblToStr(ByVal pDbl As Double, ByVal pNbDec As Integer, ByVal pNbCar As Integer) As String

        ' The pattern has pNbCar - 1 - pNbDec integer zeros, a point and pNbDec decimal zeros, so
        ' (12.3, 2, 8) uses "00000.00" and gives "00012.30". Values that need more integer digits
        ' are not cut, so (123456, 2, 8) gives "123456.00", nine characters.
        Dim cpt As Integer
        Dim strPattern As String = ""
        For cpt = 1 To pNbCar - 1 - pNbDec
            strPattern &= "0"
        Next

        strPattern &= "."

        For cpt = 1 To pNbDec
            strPattern &= "0"
        Next

        ' Format uses the current culture's decimal separator, so a comma from a French culture is
        ' turned back into a point.
        Return Format(pDbl, strPattern).Replace(",", ".")

    End Function


    '*******************************************************************************
    '* Création d'un segment LIN (Ligne de commande).
    '* Attention le compteur de ligne (pLineNum) est incrémenté par cette sous-routine
    '* ainsi la prochaine ligne sera égale au numéro de ligne passé en paramètre + 1
    '*******************************************************************************
    Public Sub DESADVCreateLIN(ByRef pRet As System.Text.StringBuilder, ByVal pDr As DataRow, ByRef pLineNum As Integer)


        '*********************************************************************
        '* On lit les valeurs issues du SELECT MSSQL
        '*********************************************************************
        Dim EAN As String = Microsoft.VisualBasic.Right(pDr("CodeBars").ToString, 13)
        ' The row must provide CodeBars, ItemCode, Quantity, BaseAtCard and DocDate; a missing
        ' column or a DBNull quantity or date throws.
        Dim ItemCode As String = pDr("ItemCode").ToString()
        ' CInt rounds half to even before the quantity is zero-padded to 15 characters.
        Dim Quantity As String = CInt(pDr("Quantity")).ToString()

        Dim BaseAtCard As String = pDr("BaseAtCard").ToString()

        Dim DocDate As Date = CType(pDr("DocDate"), Date)

        pRet.Append("LIN01")
        ' The caller's counter is the line number, for example 3 gives "000003", and it is
        ' advanced at the end.
        pRet.Append(StrToXCar(pLineNum.ToString(), 6, "0", False))                      ' Ligne de commande
        ' Without an EAN, 35 blanks and a blank qualifier keep the LIN01 line the same length as
        ' with one.
        If EAN <> "" Then
            pRet.Append(StrToXCar(EAN, 35, " "))                                        ' Code EAN  (GTIN) requis dans le cadre des commandes à des centrales
            pRet.AppendLine("EN ")

        Else
            pRet.Append(StrToXCar("", 35, " "))                                         ' Code EAN vide 
            pRet.AppendLine("   ")

        End If
        pRet.Append("PIA01")
        pRet.Append("5  ")
        pRet.Append(StrToXCar(ItemCode, 35, " "))
        pRet.AppendLine("SA ")
        pRet.Append("QTY02")
        pRet.Append("12 ")
        pRet.Append(StrToXCar(Quantity, 15, "0", False))
        pRet.AppendLine("PCE")
        pRet.Append("RFF04")
        pRet.Append("ON ")
        pRet.AppendLine(StrToXCar(BaseAtCard, 35, " "))
        pRet.Append("DTM07")
        pRet.Append("171")
        pRet.Append(StrToXCar(DocDate.ToString("yyyyMMdd"), 12, " "))
        pRet.AppendLine("102")

        ' ByRef increment: after a call with 3 the caller's variable holds 4, ready for the next
        ' line.
        pLineNum += 1

    End Sub

#End Region

    ''' <summary>
    ''' Reports exactly one document per file, which fits an import path that builds and saves a
    ''' single order.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' The copy is named after entry 0 with its extension replaced, for example "LC1234.txt" gives
    ''' "LC1234-SAV.rcv". DirDest is concatenated without a separator, so it must end with one. A
    ''' name without a dot makes Substring throw.
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As Text.Encoding = Nothing)

        Dim FichDest As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.rcv"
        ' File.Copy does not overwrite, so an earlier copy is deleted first.
        If System.IO.File.Exists(FichDest) Then
            System.IO.File.Delete(FichDest)
        End If

        If pEncoding Is Nothing Then
            System.IO.File.Copy(DirDest & Me(0), FichDest)
        Else
            ' With an encoding, the file is read in that encoding and rewritten as UTF-16 instead
            ' of being copied byte for byte.
            IXVINOR_ClassLib.Objets.FileWrite(FichDest, IXVINOR_ClassLib.Objets.FileRead(DirDest & Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If

    End Sub

    ''' <summary>
    ''' These line accessors return fixed values (-1, Nothing, 0 or empty) instead of reading the
    ''' file; line data is only parsed inside CreateDocument and CreateDocumentNew.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return -1
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0.00
    End Function

    ''' <summary>
    ''' The value is always "CC", so both import methods always take their order branch whatever the
    ''' file contains.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "CC"
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0.0
    End Function

    ''' <summary>
    ''' Reads the file in this order: UNB01, BGM01, DTM01 records, skipped RFF01 and DTM02, then the
    ''' NAD01 group, the optional CUX01, TOD01, LOC04 and ALC01 headers, and finally LIN01 groups.
    ''' Prices and discounts come from Format_BaseEDI_Carton, not from the file. Errors are wrapped
    ''' twice in ExceptionSysteme, and LastErrorString keeps the inner wrapped message.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean,
                                    Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        Dim dateCmd As DateTime
        AddLog(AppName & "->" & Me.FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn.ConnectionString = " & ADOcn.ConnectionString & ")", en_LogType.FullTrace)

        Dim Statret As clsFileFormatType.en_ResultType
        Dim strSelect As String = ""
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Dim baseEDICartonDoc As New clsDocBaseEDI_Carton(ocomp)
                Dim EcotaxeManagement As IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement = IXVINOR_SBOClass.clsEcotaxe.GetEcotaxeManagementInCompany(ocomp)

                Dim bDocAdded As Boolean = False
                'Note: Il faudra s'affranchir de cette ligne pour pouvoir avoir les autres documents
                Select Case GetDocType(0, ocomp)
                    Case "CC"

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Fichier = Commande", en_LogType.DeepTrace)

                        ' The document is queued as Waiting, not yet acknowledged, typed "CC", and
                        ' deducts taxes only when the caller asks.
                        baseEDICartonDoc.StatusB1EDI = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting
                        baseEDICartonDoc.AccuseB1EDI = False
                        baseEDICartonDoc.DocTypeB1EDI = "CC"
                        baseEDICartonDoc.SubtractTaxes = (withImportTaxes AndAlso pSubtractTaxes)


                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération du contenu du fichier", en_LogType.DeepTrace)
                        ' OpenFile is called before FileString is read into the StringReader.
                        OpenFile()

                        Dim sr As StringReader = New StringReader(Me.FileString)

                        Dim strLin As String
                        ' At end of text ReadLine returns Nothing and Left returns "" for it, so
                        ' every tag comparison fails and each loop ends cleanly.
                        strLin = sr.ReadLine
                        Dim Strclient_edi As String = ""
                        Dim strclient_exp As String = ""
                        Dim strReference_client As String = ""
                        Dim Strlign As String
                        Dim Strclient As String = ""

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie UNB", en_LogType.DeepTrace)
                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        ' The first line must be UNB01. The emitter code is kept as the untrimmed
                        ' 35 characters at column 5.
                        If Strlign <> "UNB01" Then Throw New ExceptionSysteme("Il n'y a pas d'enregistrement UNB.")
                        baseEDICartonDoc.TestCode = False
                        baseEDICartonDoc.EmetteurCode = strLin.Substring(5, 35) 'Attention cette donnée est utilisée pour identifier le déclarant

                        Dim StrShotDoc As String = ""
                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie BGM", en_LogType.DeepTrace)
                        strLin = sr.ReadLine
                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        ' The customer document number is the trimmed 35 characters at column 8;
                        ' it becomes DocClientNum and, with a fixed prefix, the interchange code.
                        If Strlign = "BGM01" Then
                            Strlign = strLin.Substring(5, 3) 'Le type de document
                            Strlign = strLin.Substring(8, 35)
                            StrShotDoc = Microsoft.VisualBasic.Trim(Strlign)
                            baseEDICartonDoc.InterchangeCode = "CmdTALLEZA-" & StrShotDoc
                            baseEDICartonDoc.DocClientNum = StrShotDoc
                            Strlign = strLin.Substring(43, 3)
                            Strlign = strLin.Substring(46, 3)
                        Else
                            Throw New ExceptionSysteme("Il n'y a pas d'enregistrement BGM.")
                        End If

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie DTM", en_LogType.DeepTrace)
                        strLin = sr.ReadLine
                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        ' Qualifier "2" sets the client due date and "137" the interchange date,
                        ' both from 8 yyyyMMdd characters at column 8. Other qualifiers are read
                        ' past.
                        Do While Strlign = "DTM01"
                            Strlign = Microsoft.VisualBasic.Trim(strLin.Substring(5, 3))
                            Select Case Strlign
                                Case "2"   'Date d'échéance (=> Date de livraison souhaitée)
                                    baseEDICartonDoc.DocClientDueDate = SBOTools.DStr2Date(strLin.Substring(8, 8))
                                Case "137"
                                    baseEDICartonDoc.InterchangeDate = SBOTools.DStr2Date(strLin.Substring(8, 8))
                            End Select
                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        Loop

                        'La référence client : RFF01
                        Do While Strlign = "RFF01"
                            ' Customer references and DTM02 dates are consumed without being
                            ' stored.
                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        Loop

                        Do While Strlign = "DTM02"
                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        Loop

                        Dim StrQualifPartenaire As String = ""
                        Dim bGenerationCommande As Boolean = True
                        Dim bGetDelFromNADBN As Boolean = False
                        Dim StrPaysLivraison As String = ""

                        ' The loop runs while the tag is NAD01, RFF02, CTA01 or COM01.
                        ' bGenerationCommande is reset to True on each pass and means "read the
                        ' next line at the end of this pass"; a branch that has already read ahead
                        ' sets it to False.
                        Do While Strlign = "NAD01" Or Strlign = "RFF02" Or Strlign = "CTA01" Or Strlign = "COM01"

                            bGenerationCommande = True

                            Select Case Strlign
                                Case "NAD01"
                                    StrQualifPartenaire = strLin.Substring(5, 3)
                                    Select Case Microsoft.VisualBasic.Trim(StrQualifPartenaire)
                                        Case "BY"
                                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie " & Strlign & "-" & StrQualifPartenaire, en_LogType.DeepTrace)
                                            ' The code sits at 8 (35 characters) and is trimmed
                                            ' and cut to 13 before the lookup on
                                            ' U_IXVINOR_EDI_EAN. When several partners share it,
                                            ' the first row returned is used.
                                            Dim EANDocCardClientCode As String = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(strLin.Substring(8, 35)), 13)
                                            ' The BY code decides the partner: DocCardCode and the
                                            ' address queries in later branches use Strclient_edi,
                                            ' so BY has to come before DP in the file.
                                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération du partenaire avec le code EAN : " & EANDocCardClientCode & " de la partie NAD01", en_LogType.DeepTrace)
                                            oRecordSet.DoQuery("SELECT ""CardCode"", ""CardName"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & IXVINOR_ClassLib.Objets.StrClean(EANDocCardClientCode, False) & "'")
                                            ' When no partner has the EAN, the next line must be
                                            ' RFF02. Its code at column 8 is matched with its
                                            ' spaces turned into "%" against AddID with spaces
                                            ' removed, so "123 456" becomes LIKE '123%456' and
                                            ' matches "123456".
                                            If oRecordSet.EoF Then
                                                Dim RFF02 As String = sr.ReadLine
                                                Strlign = Microsoft.VisualBasic.Left(RFF02, 5)
                                                If Strlign = "RFF02" Then
                                                    bGenerationCommande = True
                                                    EANDocCardClientCode = Microsoft.VisualBasic.Trim(RFF02.Substring(8, 35))
                                                    AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération du partenaire avec le code EAN : " & EANDocCardClientCode & " de la partie RFF02", en_LogType.DeepTrace)
                                                    oRecordSet.DoQuery("SELECT ""CardCode"", ""CardName"" FROM OCRD WHERE REPLACE(""AddID"", ' ', '') LIKE '" & IXVINOR_ClassLib.Objets.StrClean(EANDocCardClientCode, False).Replace(" ", "%") & "'")
                                                    If oRecordSet.EoF() Then Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code Siret = " & EANDocCardClientCode & ".")
                                                    Strclient_edi = oRecordSet.Fields.Item("CardCode").Value.ToString
                                                    strclient_exp = oRecordSet.Fields.Item("CardName").Value.ToString
                                                Else
                                                    Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & EANDocCardClientCode & ".")
                                                End If
                                            Else
                                                Strclient_edi = oRecordSet.Fields.Item("CardCode").Value.ToString
                                                strclient_exp = oRecordSet.Fields.Item("CardName").Value.ToString
                                            End If
                                            baseEDICartonDoc.EANDocCardCode = EANDocCardClientCode
                                            baseEDICartonDoc.DocCardCode = Strclient_edi
                                            baseEDICartonDoc.DocCardName = strclient_exp

                                            ' A non-blank street at column 116 means the file
                                            ' supplies the bill-to address, with the country
                                            ' defaulting to "FR". Otherwise the partner's default
                                            ' bill-to address (BillToDef) is read from CRD1.
                                            If Microsoft.VisualBasic.Trim(strLin.Substring(116, 35)) <> "" Then
                                                baseEDICartonDoc.AddressB = Microsoft.VisualBasic.Trim(strLin.Substring(116, 35)) ' RUE
                                                baseEDICartonDoc.Address2B = Microsoft.VisualBasic.Trim(strLin.Substring(151, 35)) ' ZONE
                                                baseEDICartonDoc.ZipCodeB = Microsoft.VisualBasic.Trim(strLin.Substring(230, 9))  ' CODE POSTAL
                                                baseEDICartonDoc.CityB = Microsoft.VisualBasic.Trim(strLin.Substring(186, 35))  ' VILLE
                                                baseEDICartonDoc.CountryB = Microsoft.VisualBasic.Trim(strLin.Substring(239, 3))  ' PAYS
                                                If baseEDICartonDoc.CountryB = "" Then baseEDICartonDoc.CountryB = "FR" 'Valeur par défaut
                                            Else
                                                oRecordSet.DoQuery("SELECT addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'B' AND addr.""Address"" = par.""BillToDef"" AND par.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "'")
                                                baseEDICartonDoc.AddressB = oRecordSet.Fields.Item("Street").Value.ToString  ' RUE
                                                baseEDICartonDoc.Address2B = oRecordSet.Fields.Item("Block").Value.ToString  ' ZONE
                                                baseEDICartonDoc.ZipCodeB = oRecordSet.Fields.Item("ZipCode").Value.ToString  ' CODE POSTAL
                                                baseEDICartonDoc.CityB = oRecordSet.Fields.Item("City").Value.ToString   ' VILLE
                                                baseEDICartonDoc.CountryB = oRecordSet.Fields.Item("Country").Value.ToString   ' PAYS
                                            End If

                                        ' Setting bGetDelFromNADBN stops the default ship-to
                                        ' lookup after the loop from overwriting the address taken
                                        ' here.
                                        Case "DP"
                                            bGetDelFromNADBN = True
                                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie " & Strlign & "-" & StrQualifPartenaire, en_LogType.DeepTrace)
                                            'Cas du DP si nouvelle adresse
                                            Dim StrDocCardClientCode As String = Microsoft.VisualBasic.Trim(strLin.Substring(8, 35))
                                            ' An empty code at column 8 is taken from a following
                                            ' RFF02 instead; the stored client code is then cut to
                                            ' 20 characters.
                                            If StrDocCardClientCode = "" Then
                                                Dim RFF02 As String = sr.ReadLine
                                                Strlign = Microsoft.VisualBasic.Left(RFF02, 5)
                                                If Strlign = "RFF02" Then
                                                    bGenerationCommande = True
                                                    StrDocCardClientCode = Microsoft.VisualBasic.Trim(RFF02.Substring(8, 35))
                                                End If
                                            End If
                                            baseEDICartonDoc.DocCardClientCode = Microsoft.VisualBasic.Left(StrDocCardClientCode, 20)
                                            ' The ship-to name is the partner name found in the BY
                                            ' branch, which is empty if BY has not been read yet.
                                            baseEDICartonDoc.DocCardClientName = strclient_exp

                                            If Microsoft.VisualBasic.Trim(strLin.Substring(116, 35)) <> "" Then
                                                baseEDICartonDoc.AddressS = Microsoft.VisualBasic.Trim(strLin.Substring(116, 35)) ' RUE
                                                baseEDICartonDoc.Address2S = Microsoft.VisualBasic.Trim(strLin.Substring(151, 35)) ' ZONE
                                                baseEDICartonDoc.ZipCodeS = Microsoft.VisualBasic.Trim(strLin.Substring(230, 9))  ' CODE POSTAL
                                                baseEDICartonDoc.CityS = Microsoft.VisualBasic.Trim(strLin.Substring(186, 35))  ' VILLE
                                                StrPaysLivraison = Microsoft.VisualBasic.Trim(strLin.Substring(239, 3))
                                                If StrPaysLivraison = "" Then StrPaysLivraison = "FR" 'Valeur par défaut
                                                baseEDICartonDoc.CountryS = StrPaysLivraison
                                            Else
                                                ' Without a street in the file, the address comes
                                                ' from the partner's default ship-to (ShipToDef) in
                                                ' CRD1.
                                                oRecordSet.DoQuery("SELECT addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'S' AND addr.""Address"" = par.""ShipToDef"" AND par.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "'")
                                                baseEDICartonDoc.AddressS = oRecordSet.Fields.Item("Street").Value.ToString  ' RUE
                                                baseEDICartonDoc.Address2S = oRecordSet.Fields.Item("Block").Value.ToString  ' ZONE
                                                baseEDICartonDoc.ZipCodeS = oRecordSet.Fields.Item("ZipCode").Value.ToString  ' CODE POSTAL
                                                baseEDICartonDoc.CityS = oRecordSet.Fields.Item("City").Value.ToString   ' VILLE
                                                StrPaysLivraison = oRecordSet.Fields.Item("Country").Value.ToString   ' PAYS
                                                baseEDICartonDoc.CountryS = StrPaysLivraison
                                            End If
                                        ' These parties are read past. For NAD01 SU followed by
                                        ' RFF02 and then NAD01 BY, the branch reads RFF02 and then
                                        ' BY and sets the flag False, so the next pass handles BY
                                        ' without reading further.
                                        Case "SU", "OY", "UC", "FG", "IC", "UD", "SF", "IV", "CN"
                                            '"SU"=>Fournisseur 
                                            '"OY"=>Another Invoice Sender 
                                            '"UC"=>Ultimate Consignee 
                                            '"FG"=>Forwarder 
                                            '"IC"=>Information Contact (personnes à joindre pour la commande)
                                            '"SF"=>Ship From
                                            '"IV"=>Facturé
                                            '"CN"=>Consignee
                                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie " & Strlign & "-" & StrQualifPartenaire & " : Pas d'écriture", en_LogType.IntermediaryTrace)

                                            'Les lignes RFF02 et CTA01 sont lues dans le NAD
                                            strLin = sr.ReadLine
                                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                            ' When the line after the follow-up RFF02 or CTA01 is
                                            ' a CTA01, the flag returns to True so that this
                                            ' contact line is consumed as well.
                                            If Strlign = "RFF02" Or Strlign = "CTA01" Then
                                                strLin = sr.ReadLine
                                                Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                                bGenerationCommande = False
                                                If Strlign = "CTA01" Then bGenerationCommande = True
                                            End If
                                        Case Else
                                            ' Any other party qualifier stops the import, so a new
                                            ' partner type needs its own case here.
                                            Throw New ExceptionSysteme("Le type de partenaire '" & StrQualifPartenaire & "' n'est pas géré par B1-EDI.")
                                    End Select
                                Case "RFF02"
                                    Throw New ExceptionSBO("La partie RFF02 doit être lu à partir de la partie NAD01 !")
                                Case Else
                                    AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie " & Strlign & " : Pas d'écriture", en_LogType.LightTrace)
                            End Select

                            ' Reads the next line only when the branch has not already read ahead.
                            If bGenerationCommande Then
                                strLin = sr.ReadLine
                                Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                            End If

                        Loop

                        ' Without a DP segment, the ship-to name and address come from the
                        ' partner's default ship-to.
                        If Not bGetDelFromNADBN Then
                            'On prend l'adresse standard 
                            oRecordSet.DoQuery("SELECT par.""CardName"", addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'S' AND addr.""Address"" = par.""ShipToDef"" AND par.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "'")
                            baseEDICartonDoc.DocCardClientName = oRecordSet.Fields.Item("CardName").Value.ToString
                            baseEDICartonDoc.AddressS = oRecordSet.Fields.Item("Street").Value.ToString  ' RUE
                            baseEDICartonDoc.Address2S = oRecordSet.Fields.Item("Block").Value.ToString  ' ZONE
                            baseEDICartonDoc.ZipCodeS = oRecordSet.Fields.Item("ZipCode").Value.ToString  ' CODE POSTAL
                            baseEDICartonDoc.CityS = oRecordSet.Fields.Item("City").Value.ToString   ' VILLE
                            StrPaysLivraison = oRecordSet.Fields.Item("Country").Value.ToString   ' PAYS
                            baseEDICartonDoc.CountryS = StrPaysLivraison

                        End If

                        ' CUX01 and TOD01 are single optional lines and LOC04 may repeat; all are
                        ' read past without being stored.
                        If Strlign = "CUX01" Then
                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        End If

                        'Gestion de l'incoterm
                        If Strlign = "TOD01" Then
                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                        End If

                        Do While Strlign = "LOC04"

                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)

                        Loop

                        'Gestion du port en %
                        If Strlign = "ALC01" Then
                            ' An ALC01 may be followed by PCD03 and then MOA03. They are consumed
                            ' in that order and no header charge is carried into the document.
                            strLin = sr.ReadLine
                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                            If Strlign = "PCD03" Then
                                strLin = sr.ReadLine
                                Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                If Strlign = "MOA03" Then
                                    'Le port est systématique donc je ne lis pas de valeur dans ce cas 
                                    strLin = sr.ReadLine
                                    Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                End If
                            End If

                        End If

                        ' NumLig1 numbers the document lines from 1 in file order; the line number
                        ' written in LIN01 is only kept for error messages.
                        Dim NumLig1 As Integer = 1

                        ' bAddDisountReson is False only when the partner has U_IXVINOR_EDI_IgnDsc
                        ' = 'Y', the case where the lookup yields 1. Below, it only decides
                        ' whether IMD02 descriptions are copied to the lines.
                        Dim bAddDisountReson As Boolean = ("1" <> SBOTools.GetSelect("SELECT 1 FROM OCRD WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "' AND ""U_IXVINOR_EDI_IgnDsc"" = 'Y'"))

                        Dim Weight As Double = 0.0
                        ' The registered BASEEDICarton instance supplies GetWeight for each line.
                        Dim formatCarton As Format_BaseEDI_Carton = clsFormatTypeDefinition.FileTypes("BASEEDICarton")
                        Dim strSubstituteEAN13_Commande As String = ""
                        Dim strCodeEAN13_Commande As String = ""
                        ' These values are declared outside the loop, so a LIN01 group without a
                        ' PIA01 SA or IN segment keeps the codes read for an earlier line.
                        Dim ItemCode As String = ""
                        Dim NewQte As Double = -1.0
                        Dim newPrice As Double = -1.0
                        Dim DiscPrcnt As Double = -1.0
                        Dim Commentaire As String = ""
                        Dim NumLine As Integer = 1
                        ' Every pass consumes one LIN01 group. A tag outside the segments handled
                        ' below ends the loop, and the document is saved with the lines read so
                        ' far.
                        Do While Strlign = "LIN01"
                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie " & Strlign & "(" & NumLig1.ToString & ")", en_LogType.DeepTrace)

                            If Strlign = "LIN01" Then

                                ' The line is added to the document before it is parsed; a parse
                                ' error is rethrown and aborts the whole import.
                                Dim oLine As clsDocBaseEDI_Carton.clsDocBaseEDI_Lines_Carton = baseEDICartonDoc.AddLine


                                'Lecture du numéro de ligne
                                Commentaire = strLin.Substring(5, 6)
                                ' Commentaire holds the 6-character line number from column 5 so
                                ' that the error message can name the file line.
                                Try

                                    oLine.LineNum = NumLig1
                                    ' The EAN at column 11 is cut to 20 characters and trimmed,
                                    ' which matches the LIN01 layout of tag 5 followed by line
                                    ' number 6.
                                    strSubstituteEAN13_Commande = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Left(strLin.Substring(11, 35), 20))
                                    oLine.ItemEAN = strSubstituteEAN13_Commande

                                    strLin = sr.ReadLine
                                    Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    ' The qualifier sits at column 43, after the 35-character code
                                    ' at 8. SA sets the item code, IN the client's item code, OEN
                                    ' and MF are read past, and anything else throws.
                                    Do While Strlign = "PIA01"
                                        Dim strCodeQualif As String = Microsoft.VisualBasic.Trim(strLin.Substring(43, 3))
                                        If strCodeQualif = "SA" Then
                                            'SA Code Article FOURNISSEUR 
                                            ItemCode = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Left(strLin.Substring(8, 35), 20))
                                            oLine.ItemCode = ItemCode
                                        ElseIf strCodeQualif = "IN" Then 'Code Article CLIENT 
                                            strCodeEAN13_Commande = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Left(strLin.Substring(8, 35), 20))
                                            oLine.ItemClientCode = strCodeEAN13_Commande
                                        ElseIf strCodeQualif = "OEN" Then 'GLN Article 
                                        ElseIf strCodeQualif = "MF" Then
                                        Else
                                            Throw New ExceptionPrestataire("La partie '" & Microsoft.VisualBasic.Trim(strLin.Substring(43, 3)) & "' de la partie '" & Strlign & "' n'est pas géré!")
                                        End If
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    Loop


                                    ' The description is taken from column 31, 70 characters
                                    ' untrimmed, only for F/DSC records and only when the partner
                                    ' is not flagged to ignore descriptions.
                                    Do While Strlign = "IMD02"
                                        If Microsoft.VisualBasic.Trim(strLin.Substring(5, 3)) = "F" And Microsoft.VisualBasic.Trim(strLin.Substring(8, 3)) = "DSC" Then
                                            If bAddDisountReson Then
                                                oLine.ItemDescription = strLin.Substring(31, 70) 'Désignation article
                                            End If
                                        End If
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    Loop

                                    ' Only qualifier 21 sets the quantity. The 15 characters at
                                    ' column 8 are converted with CType to Integer, so
                                    ' "000000000000012" gives 12 and a blank field throws.
                                    Do While Strlign = "QTY03"
                                        If Microsoft.VisualBasic.Trim(strLin.Substring(5, 3)) = "21" Then
                                            NewQte = CType(strLin.Substring(8, 15), Integer)
                                            oLine.Quantity = NewQte
                                        End If
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    Loop

                                    Do While Strlign = "DTM13"
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    Loop

                                    ' This item key only feeds the ecotax lookups below. It
                                    ' matches the item code or barcode in OITM, or the partner's
                                    ' substitute code in OSCN.
                                    Dim strSelectItemCode As String = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(ItemCode, False) & "' OR ""CodeBars"" = '" & IXVINOR_ClassLib.Objets.StrClean(strSubstituteEAN13_Commande, False) & "' UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "' AND ""Substitute"" = '" & IXVINOR_ClassLib.Objets.StrClean(strCodeEAN13_Commande, False) & "'")

                                    ' The price comes from the BASEEDICarton pricing, not from the
                                    ' file's PRI01 segment, which is only read past below.
                                    newPrice = Format_BaseEDI_Carton.GetPrice(ocomp, Strclient_edi, dateCmd, strSubstituteEAN13_Commande, strCodeEAN13_Commande, ItemCode, NewQte, -1)
                                    ' Ecotax deductions lower the unit price before LineTotal is
                                    ' computed. In PerProduct mode only ship-to country FR is
                                    ' affected: a price of 10.00 with DEEE 0.50 and SORECOP 0.20
                                    ' gives 10.00 - (0.50 + 0.20) = 9.30.
                                    If pSubtractTaxes Then
                                        Select Case EcotaxeManagement
                                            Case clsEcotaxe.en_EcotaxeManagement.PerProduct
                                                'Gestion de la DEEE 
                                                If baseEDICartonDoc.CountryS = "FR" Then
                                                    newPrice -= (SBOTools.ParamsStdO1.GetDEEEPriceForItm(strSelectItemCode) + SBOTools.ParamsStdO1.GetSORECOPPriceForItm(strSelectItemCode))
                                                End If

                                            ' Dynamic mode tries the fee slots 1 to 3; each slot
                                            ' whose fret code is positive subtracts its amount for
                                            ' the line quantity and the document's countries.
                                            Case clsEcotaxe.en_EcotaxeManagement.Dynamic
                                                Dim iFre As Integer
                                                For iFre = 0 To 2
                                                    Dim FraCod As Integer = clsEcotaxe.GetFretCode(strSelectItemCode, iFre + 1, baseEDICartonDoc.CountryS, baseEDICartonDoc.CountryB, clsEcotaxe.CardCodeIsExclude(Strclient_edi), baseEDICartonDoc.DocTypeB1EDI)
                                                    If FraCod > 0 Then
                                                        newPrice -= clsEcotaxe.GetAmount(strSelectItemCode, iFre + 1, baseEDICartonDoc.DocClientDate, baseEDICartonDoc.CountryS, baseEDICartonDoc.CountryB, clsEcotaxe.CardCodeIsExclude(Strclient_edi), oLine.Quantity, baseEDICartonDoc.DocTypeB1EDI)
                                                    End If
                                                Next

                                        End Select
                                    End If

                                    ' The discount comes from the same pricing helper with the
                                    ' same arguments as the price.
                                    DiscPrcnt = Format_BaseEDI_Carton.GetDiscount(ocomp, Strclient_edi, dateCmd, strSubstituteEAN13_Commande, strCodeEAN13_Commande, ItemCode, NewQte, -1)

                                    oLine.UnitPrice = newPrice
                                    oLine.PriceBase = 1
                                    oLine.DiscPrcnt = DiscPrcnt
                                    ' For example, price 9.30, discount 10 and quantity 4 give
                                    ' (9.30 - 0.93) × 4 = 33.48. Expected_UnitPrice and
                                    ' Expected_DiscPrcnt keep the same values.
                                    oLine.LineTotal = (newPrice - (newPrice * DiscPrcnt / 100)) * NewQte
                                    oLine.Expected_UnitPrice = newPrice
                                    oLine.Expected_DiscPrcnt = DiscPrcnt

                                    ' The trailing segments are consumed only in this order:
                                    ' PRI01, RFF06, DTM16 repeated, PAC02, LOC05 followed by QTY05
                                    ' and DTM20, then ALC02 followed by QTY06, PCD06 and MOA08. A
                                    ' segment out of that order ends this line's group.
                                    If Strlign = "PRI01" Then
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    End If

                                    If Strlign = "RFF06" Then
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    End If

                                    Do While Strlign = "DTM16"
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    Loop


                                    If Strlign = "PAC02" Then
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                    End If


                                    ' QTY05 and DTM20 are only consumed after a LOC05.
                                    If Strlign = "LOC05" Then

                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)

                                        If Strlign = "QTY05" Then
                                            strLin = sr.ReadLine
                                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)

                                            Do While Strlign = "DTM20"
                                                strLin = sr.ReadLine
                                                Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                            Loop
                                        End If
                                    End If


                                    ' PCD06 is only consumed after QTY06, and MOA08 only after
                                    ' PCD06.
                                    If Strlign = "ALC02" Then
                                        strLin = sr.ReadLine
                                        Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                        If Strlign = "QTY06" Then
                                            strLin = sr.ReadLine
                                            Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                            If Strlign = "PCD06" Then
                                                strLin = sr.ReadLine
                                                Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                                If Strlign = "MOA08" Then
                                                    strLin = sr.ReadLine
                                                    Strlign = Microsoft.VisualBasic.Left(strLin, 5)
                                                End If
                                            End If

                                        End If
                                    End If

                                    AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération de la cause de remise '" & strSubstituteEAN13_Commande & "'/'" & strCodeEAN13_Commande & "'/'" & ItemCode & "'", en_LogType.DeepTrace)
                                    AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération du poids de l'article '" & strSubstituteEAN13_Commande & "'/'" & strCodeEAN13_Commande & "'/'" & ItemCode & "'", en_LogType.DeepTrace)
                                    ' Weight accumulates each line's GetWeight result in this
                                    ' method's local total.
                                    Weight += formatCarton.GetWeight(ocomp, Strclient_edi, strSubstituteEAN13_Commande, strCodeEAN13_Commande, ItemCode, NewQte)
                                    AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Contrôle de gratuité de l'article '" & strSubstituteEAN13_Commande & "'/'" & strCodeEAN13_Commande & "'/'" & ItemCode & "'", en_LogType.DeepTrace)

                                Catch ex As Exception
                                    ' The message carries the line number from LIN01, the raw text
                                    ' of the current line and the original error.
                                    Throw New Exception("ERREUR sur la ligne du fichier " & Commentaire & " : " & vbCrLf & strLin & vbCrLf & ex.Message)
                                End Try
                            End If
                            NumLig1 += 1
                        Loop

                        ' The client date is set to the import time just before saving, and Save's
                        ' result becomes the method's return value.
                        baseEDICartonDoc.DocClientDate = Now
                        Statret = baseEDICartonDoc.Save(ocomp, False, False, False, False, False, True)

                    Case Else

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Fichier = Autre document => Ignore", en_LogType.DeepTrace)

                        Statret = en_ResultType.Ignore

                End Select


            Catch ex As Exception
                ' The inner Catch adds the stack trace in brackets; the outer Catch then records
                ' the message and wraps it again.
                Throw New ExceptionSysteme(ex.Message & vbCrLf & " (" & ex.StackTrace & ")")
            End Try

        Catch ex As Exception
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        Return Statret
    End Function

    ''' <summary>
    ''' Reads records whose level tag sits at column 43 after the 43-character prefix that
    ''' GenereDESADV writes: an H01 header, optional C01 comment records, an optional H02 quote
    ''' reference and then D01 lines. Line prices come from the file or, when H02 names a quote,
    ''' from the quote's lines.
    ''' </summary>
    Public Function CreateDocumentNew(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean,
                                    Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        ' NumDevis holds the quote DocNum found through H02 and is used by every price and
        ' discount lookup for the lines.
        Dim NumDevis As Integer
        AddLog(AppName & "->" & Me.FormatName & " : Start CreateDocument(ocomp is " & IIf(ocomp.Connected, "", "not") & " connected, oDoc is " & IIf(oDoc Is Nothing, "", "not") & " nothing, ADOcn.ConnectionString = " & ADOcn.ConnectionString & ")", en_LogType.FullTrace)

        Dim Statret As clsFileFormatType.en_ResultType
        Dim strSelect As String = ""
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                Dim baseEDICartonDoc As New clsDocBaseEDI_Carton(ocomp)
                Dim EcotaxeManagement As IXVINOR_SBOClass.clsEcotaxe.en_EcotaxeManagement = IXVINOR_SBOClass.clsEcotaxe.GetEcotaxeManagementInCompany(ocomp)

                Dim bDocAdded As Boolean = False
                Select Case GetDocType(0, ocomp)
                    Case "CC"

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Fichier = Commande", en_LogType.DeepTrace)

                        baseEDICartonDoc.StatusB1EDI = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting
                        baseEDICartonDoc.AccuseB1EDI = False
                        baseEDICartonDoc.DocTypeB1EDI = "CC"
                        baseEDICartonDoc.SubtractTaxes = (withImportTaxes AndAlso pSubtractTaxes)

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération du contenu du fichier", en_LogType.DeepTrace)
                        OpenFile()

                        Dim sr As StringReader = New StringReader(Me.FileString)

                        Dim strLin As String
                        strLin = sr.ReadLine
                        Dim Strclient_edi As String = ""
                        Dim strclient_exp As String = ""
                        Dim strReference_client As String = ""
                        Dim Strclient As String = ""

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans la partie H01", en_LogType.DeepTrace)
                        Dim Strlign As String = ""
                        ' An empty first line throws at once. A non-empty line must carry "H01" at
                        ' column 43.
                        If Not String.IsNullOrEmpty(strLin) Then
                            Strlign = strLin.Substring(43, 3)
                            If Strlign <> "H01" Then Throw New ExceptionSysteme("Il n'y a pas d'enregistrement H01 => pas d'entête de commande!")
                            baseEDICartonDoc.TestCode = False
                            ' The emitter code is the 15-character sender field at column 2 of the
                            ' prefix.
                            baseEDICartonDoc.EmetteurCode = strLin.Substring(2, 15)

                            ' The partner is found by the 13 characters at column 59 compared with
                            ' U_IXVINOR_EDI_EAN; no match throws.
                            Dim EANDocCardClientCode As String = strLin.Substring(59, 13)
                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Récupération du partenaire avec le code EAN : " & EANDocCardClientCode & " de la partie H01", en_LogType.DeepTrace)
                            oRecordSet.DoQuery("SELECT ""CardCode"", ""CardName"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & IXVINOR_ClassLib.Objets.StrClean(EANDocCardClientCode, False) & "'")
                            If oRecordSet.EoF Then Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & EANDocCardClientCode & ".")
                            Strclient_edi = oRecordSet.Fields.Item("CardCode").Value.ToString
                            strclient_exp = oRecordSet.Fields.Item("CardName").Value.ToString
                            baseEDICartonDoc.EANDocCardCode = EANDocCardClientCode
                            ' The partner EAN is also stored in U_SYMETIX_EDI_EmtCode.
                            ' GenereORDRSP and GenereDESADV throw when that field is empty,
                            ' because they use it as the recipient code.
                            baseEDICartonDoc.UserFields("U_SYMETIX_EDI_EmtCode") = EANDocCardClientCode
                            baseEDICartonDoc.DocCardCode = Strclient_edi
                            baseEDICartonDoc.DocCardName = strclient_exp
                            ' The customer order number is the untrimmed 35 characters at column
                            ' 376.
                            baseEDICartonDoc.DocClientNum = strLin.Substring(376, 35)

                            'Adresse de livraison (GLN)
                            Dim GLNLivraison As String = strLin.Substring(80, 13)
                            ' The ship-to address is the partner's S-type CRD1 row whose
                            ' GlblLocNum equals the 13 characters at column 80; its Address code
                            ' is stored as well.
                            strSelect = "SELECT addr.""Address"", addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM CRD1 addr "
                            strSelect &= "WHERE addr.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "' AND addr.""AdresType"" = 'S' AND addr.""GlblLocNum"" = '" & IXVINOR_ClassLib.Objets.StrClean(GLNLivraison, False) & "'"
                            oRecordSet.DoQuery(strSelect)
                            baseEDICartonDoc.CodeAddressS = oRecordSet.Fields.Item("Address").Value.ToString
                            baseEDICartonDoc.AddressS = oRecordSet.Fields.Item("Street").Value.ToString  ' RUE
                            baseEDICartonDoc.Address2S = oRecordSet.Fields.Item("Block").Value.ToString  ' ZONE
                            baseEDICartonDoc.ZipCodeS = oRecordSet.Fields.Item("ZipCode").Value.ToString  ' CODE POSTAL
                            baseEDICartonDoc.CityS = oRecordSet.Fields.Item("City").Value.ToString   ' VILLE
                            baseEDICartonDoc.CountryS = oRecordSet.Fields.Item("Country").Value.ToString   ' PAYS

                            ' The dates at columns 106 and 114 are 8 characters each. The second
                            ' sets both the client due date and the requested delivery date user
                            ' field.
                            baseEDICartonDoc.InterchangeDate = SBOTools.DStr2Date(strLin.Substring(106, 8))
                            baseEDICartonDoc.DocClientDueDate = SBOTools.DStr2Date(strLin.Substring(114, 8))
                            baseEDICartonDoc.UserFields("U_DATE_LIVR_DEMANDEE") = SBOTools.DStr2Date(strLin.Substring(114, 8))

                            'Adresse de facturation (GLN)
                            Dim GLNFacturation As String = strLin.Substring(363, 13)
                            ' The bill-to address is matched the same way, with the B type and the
                            ' GLN at column 363.
                            strSelect = "SELECT addr.""Address"", addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM CRD1 addr "
                            strSelect &= "WHERE addr.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "' AND addr.""AdresType"" = 'B' AND addr.""GlblLocNum"" = '" & IXVINOR_ClassLib.Objets.StrClean(GLNFacturation, False) & "'"
                            oRecordSet.DoQuery(strSelect)
                            baseEDICartonDoc.CodeAddressB = oRecordSet.Fields.Item("Address").Value.ToString
                            baseEDICartonDoc.AddressB = oRecordSet.Fields.Item("Street").Value.ToString  ' RUE
                            baseEDICartonDoc.Address2B = oRecordSet.Fields.Item("Block").Value.ToString  ' ZONE
                            baseEDICartonDoc.ZipCodeB = oRecordSet.Fields.Item("ZipCode").Value.ToString  ' CODE POSTAL
                            baseEDICartonDoc.CityB = oRecordSet.Fields.Item("City").Value.ToString   ' VILLE
                            baseEDICartonDoc.CountryB = oRecordSet.Fields.Item("Country").Value.ToString   ' PAYS
                        Else
                            Throw New ExceptionSysteme("Le fichier est vide!")
                        End If

                        'Commentaires (segments C01)
                        strLin = sr.ReadLine
                        ' Each C01 contributes its 253 characters from column 46, trimmed and
                        ' joined with one space, and the result is cut to 254. "ABC" and "DEF"
                        ' give "ABC DEF". Every C01 line must be at least 299 characters long for
                        ' that Substring.
                        If Not String.IsNullOrEmpty(strLin) Then
                            Strlign = strLin.Substring(43, 3)
                            Dim NumSegment As Integer = 1
                            Dim CommentaireEntete As String = ""
                            Do While Strlign = "C01"
                                AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans le segment n°" & NumSegment.ToString & " C01", en_LogType.DeepTrace)
                                CommentaireEntete &= Microsoft.VisualBasic.Trim(strLin.Substring(46, 253)) & " "
                                baseEDICartonDoc.Commentaire = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(CommentaireEntete), 254)
                                strLin = sr.ReadLine
                                If Not String.IsNullOrEmpty(strLin) Then
                                    Strlign = strLin.Substring(43, 3)
                                Else
                                    Strlign = ""
                                End If
                                NumSegment += 1
                            Loop
                        End If

                        'Référence du devis (segment H02)
                        Dim NumAtCardDevis As String = ""
                        If Strlign = "H02" Then
                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage dans le segment H02", en_LogType.DeepTrace)
                            ' The quote reference is the trimmed 35 characters at column 78,
                            ' resolved to a quote DocNum through OQUT.NumAtCard.
                            NumAtCardDevis = Microsoft.VisualBasic.Trim(strLin.Substring(78, 35))
                            If NumAtCardDevis <> "" Then
                                NumDevis = CInt(SBOTools.GetSelect("SELECT ""DocNum"" FROM OQUT WHERE ""NumAtCard"" = '" & IXVINOR_ClassLib.Objets.StrClean(NumAtCardDevis, False) & "'"))
                            End If
                            strLin = sr.ReadLine
                            If Not String.IsNullOrEmpty(strLin) Then
                                Strlign = strLin.Substring(43, 3)
                            Else
                                Strlign = ""
                            End If
                        End If

                        ' At least one D01 record is required after the optional C01 and H02
                        ' records.
                        If Strlign <> "D01" Then Throw New ExceptionSysteme("Il n'y a pas d'enregistrement D01 => pas de ligne de commande!")

                        Dim NumLig1 As Integer = 1
                        Dim Weight As Double = 0.0
                        Dim formatCarton As Format_BaseEDI_Carton = clsFormatTypeDefinition.FileTypes("BASEEDICarton")
                        Dim strSubstituteEAN13_Commande As String = ""
                        Dim strCodeEAN13_Commande As String = ""
                        Dim ItemCode As String = ""
                        Dim NewQte As Double = -1.0
                        Dim newPrice As Double = -1.0
                        Dim DiscPrcnt As Double = -1.0
                        Dim Commentaire As String = ""
                        ' Each D01 record makes one line. The loop ends at end of file or at the
                        ' first record whose level is not D01.
                        Do While Strlign = "D01"
                            AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Passage n°" & NumLig1.ToString & " dans les segments D01", en_LogType.DeepTrace)

                            Dim oLine As clsDocBaseEDI_Carton.clsDocBaseEDI_Lines_Carton = baseEDICartonDoc.AddLine
                            oLine.LineNum = NumLig1
                            ' The EAN is the 13 characters at column 53 and the quantity the 9
                            ' characters at 70, the offsets GenereDESADV uses in its D01 record.
                            strSubstituteEAN13_Commande = Microsoft.VisualBasic.Trim(strLin.Substring(53, 13))
                            oLine.ItemEAN = strSubstituteEAN13_Commande
                            ' CInt turns "12       " into 12; the same value is stored as the
                            ' line's initial quantity in U_Qte_Init.
                            NewQte = CInt(strLin.Substring(70, 9))
                            oLine.Quantity = NewQte
                            oLine.UserFields("U_Qte_Init") = NewQte

                            ItemCode = ""
                            ' ItemCode is emptied just before this query, so the OITM match is
                            ' made on the barcode; strCodeEAN13_Commande is never filled in this
                            ' method, so the OSCN branch compares with an empty substitute.
                            ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(ItemCode, False) & "' OR ""CodeBars"" = '" & IXVINOR_ClassLib.Objets.StrClean(strSubstituteEAN13_Commande, False) & "' UNION ALL SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Strclient_edi, False) & "' AND ""Substitute"" = '" & IXVINOR_ClassLib.Objets.StrClean(strCodeEAN13_Commande, False) & "'")
                            oLine.ItemCode = ItemCode

                            ' Without a quote, the price is the 8 characters at column 79
                            ' converted by CDbl with the current culture; with a quote, the price
                            ' is read from the quote's lines.
                            If NumAtCardDevis = "" Then
                                newPrice = CDbl(strLin.Substring(79, 8))
                            Else
                                newPrice = CDbl(SBOTools.GetSelect("SELECT t1.""Price"" FROM OQUT t0 INNER JOIN QUT1 t1 on t1.""DocEntry"" = t0.""DocEntry"" WHERE t0.""DocNum"" = " & NumDevis.ToString))
                            End If

                            If pSubtractTaxes Then
                                Select Case EcotaxeManagement
                                    Case clsEcotaxe.en_EcotaxeManagement.PerProduct
                                        'Gestion de la DEEE 
                                        If baseEDICartonDoc.CountryS = "FR" Then
                                            newPrice -= (SBOTools.ParamsStdO1.GetDEEEPriceForItm(ItemCode) + SBOTools.ParamsStdO1.GetSORECOPPriceForItm(ItemCode))
                                        End If

                                    Case clsEcotaxe.en_EcotaxeManagement.Dynamic
                                        Dim iFre As Integer
                                        For iFre = 0 To 2
                                            Dim FraCod As Integer = clsEcotaxe.GetFretCode(ItemCode, iFre + 1, baseEDICartonDoc.CountryS, baseEDICartonDoc.CountryB, clsEcotaxe.CardCodeIsExclude(Strclient_edi), baseEDICartonDoc.DocTypeB1EDI)
                                            If FraCod > 0 Then
                                                newPrice -= clsEcotaxe.GetAmount(ItemCode, iFre + 1, baseEDICartonDoc.DocClientDate, baseEDICartonDoc.CountryS, baseEDICartonDoc.CountryB, clsEcotaxe.CardCodeIsExclude(Strclient_edi), oLine.Quantity, baseEDICartonDoc.DocTypeB1EDI)
                                            End If
                                        Next

                                End Select
                            End If

                            ' Without a quote reference the discount is fixed at 1, so a price of
                            ' 20 and quantity 3 give (20 - 0.2) × 3 = 59.4.
                            If NumAtCardDevis = "" Then
                                DiscPrcnt = 1.0
                            Else
                                DiscPrcnt = CDbl(SBOTools.GetSelect("SELECT t1.""DiscPrcnt"" FROM OQUT t0 INNER JOIN QUT1 t1 on t1.""DocEntry"" = t0.""DocEntry"" WHERE t0.""DocNum"" = " & NumDevis.ToString))
                            End If

                            oLine.UnitPrice = newPrice
                            oLine.PriceBase = 1
                            oLine.DiscPrcnt = DiscPrcnt
                            oLine.LineTotal = (newPrice - (newPrice * DiscPrcnt / 100)) * NewQte
                            oLine.Expected_UnitPrice = newPrice
                            oLine.Expected_DiscPrcnt = DiscPrcnt
                            ' The quote DocNum is written on each line only when H02 named a
                            ' quote.
                            If NumAtCardDevis <> "" Then
                                oLine.UserFields("U_NO_DEVIS") = NumDevis
                            End If

                            ' The next record's level is read from column 43; an empty line or end
                            ' of file gives "" and stops the loop.
                            strLin = sr.ReadLine
                            If Not String.IsNullOrEmpty(strLin) Then
                                Strlign = strLin.Substring(43, 3)
                            Else
                                Strlign = ""
                            End If
                            NumLig1 += 1
                        Loop

                        ' As in CreateDocument, the client date is the import time and the Save
                        ' result is returned.
                        baseEDICartonDoc.DocClientDate = Now
                        Statret = baseEDICartonDoc.Save(ocomp, False, False, False, False, False, True)

                    Case Else

                        AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : Fichier = Autre document => Ignore", en_LogType.DeepTrace)

                        Statret = en_ResultType.Ignore

                End Select


            Catch ex As Exception
                ' Same double wrapping as CreateDocument; LastErrorString ends up with the inner
                ' wrapped message.
                Throw New ExceptionSysteme(ex.Message & vbCrLf & " (" & ex.StackTrace & ")")
            End Try

        Catch ex As Exception
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        Return Statret
    End Function

    ''' <summary>
    ''' Empty, consistent with isMasterDataEnabled set to False in the constructor.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        'No master data
    End Sub

    ''' <summary>
    ''' Empty for the same reason; no master data is read from this format.
    ''' </summary>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        'No master data
    End Sub

End Class
