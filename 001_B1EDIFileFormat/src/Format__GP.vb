' Implements the "@GP" semicolon-separated EDI format on top of clsFileFormatType. It covers both
' export and import of business documents. CheckInstall adds the user table and user fields the
' format reads and writes, and CheckSQLInstall creates the database functions that produce
' outgoing lines. GenereDoc runs one of those functions for a given document, writes each returned
' row to a text file in DirectoryName and records the file name in Item(0); Extract then makes a
' copy of that file. On import, GetDocType reads FileString to recognise an order, and
' CreateDocument parses its segments in a fixed order into the Documents object it receives and
' adds it to the company.
Imports B1_EDI_FileFormat.clsFileFormatType
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM

Public Class Format__GP
    Inherits clsFileFormatType
    ''' <summary>
    ''' Holds the result of oDoc.Add in CreateDocument; any value other than 0 is treated as failure
    ''' and the company's last error description is thrown.
    ''' </summary>
    Dim retCode As Int32 = 0

    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Being HANA-compatible matters in CheckSQLInstall, where IsB1HVersion selects the HANA or
    ''' MSSQL script for each function.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()

        '==================================================================================================================
        ' Initialisation des propriétés de la classe
        '==================================================================================================================
        FormatID = "ATGP"                                                               ' Identification interne du format
        FormatName = "@GP"                                                              ' Titre
        isExportable = True                                                             ' Générateur Présent
        isImportable = True                                                             ' Interpreteur Présent
        isConcatenable = False
        ' Matches GenereMasterData and ImportMasterData, which are both empty for this format.
        isMasterDataEnabled = False

    End Sub

    ''' <summary>
    ''' Vérification de l'existence des données spécifiques au format, nécessaire à son fonctionnement
    ''' </summary>
    ''' <remarks>La société doit être correctement connectée</remarks>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)

        ' The base checks run first. Each format-specific check below only creates what is
        ' missing, so on an already-installed company repeated calls at most add the STDKS option
        ' value.
        MyBase.CheckInstall(oCompany)

        'Vérification des Tables
        If UDTExists("IXVINOR_EDI_PARAMAGP") = False Then
            Dim oTable As SAPbobsCOM.UserTablesMD
            oTable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            ' The table name is given without the "@" prefix, which Business One adds to user
            ' tables. That is why the queries and GetByKey below use "@IXVINOR_EDI_PARAMAGP", and
            ' why fields are read with the "U_" prefix.
            oTable.TableName = "IXVINOR_EDI_PARAMAGP"
            oTable.TableDescription = "B1-EDI : Paramètre @GP"
            oTable.TableType = BoUTBTableType.bott_NoObject
            ' Add returns 0 on success; on failure the metadata COM object is released before
            ' throwing so it is not kept alive after the error.
            If oTable.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oTable)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oTable)
        End If

        '@IXVINOR_EDI_PARAMAGP
        If UDFExists("IXVINOR_EDI_PARAMAGP", "CardCodeClient") = False Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PARAMAGP"
            ' CreateDocument compares this value with field 6 of the "@GP" header line and with
            ' the code on a PAR;SU line, rejecting the file when they differ.
            oUDF.Name = "CardCodeClient"
            oUDF.Description = "Code Fournisseur chez client"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 20
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        If UDFExists("IXVINOR_EDI_PARAMAGP", "OptionFormat") = False Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_EDI_PARAMAGP"
            oUDF.Name = "OptionFormat"
            oUDF.Description = "Option du format @GP"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 20
            ' These three values are the only ones the field accepts: STD, CALVAREX and STDKS.
            oUDF.ValidValues.Value = "STD"
            oUDF.ValidValues.Description = "Format Standard"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "CALVAREX"
            oUDF.ValidValues.Description = "Format CALVAREX"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "STDKS"
            oUDF.ValidValues.Description = "Standard et Spec. BELRILOR"
            oUDF.ValidValues.Add()
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        Else
            Dim oRS As SAPbobsCOM.Recordset
            oRS = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' GetByKey on user fields needs the numeric field id, so it is first read from CUFD
            ' using the prefixed table name and the field alias.
            Dim strSQLQuery As String = "SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = '@IXVINOR_EDI_PARAMAGP' AND ""AliasID"" = 'OptionFormat'"
            oRS.DoQuery(strSQLQuery)
            Dim pFieldID As Integer = CType(oRS.Fields.Item("FieldID").Value, Integer)
            modFileFormatTools.ReleaseComObject(oRS)

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If oUDF.GetByKey("@IXVINOR_EDI_PARAMAGP", pFieldID) = True Then
                Dim bln_UpdateField As Boolean = False

                ' On an existing field the collection already holds its values, so a new entry is
                ' appended first and then filled. The creation branch above does the opposite: it
                ' fills the current entry and then adds.
                If ValidValueExists(oUDF.TableName, oUDF.Name, "STDKS") = False Then
                    oUDF.ValidValues.Add()
                    oUDF.ValidValues.Value = "STDKS"
                    oUDF.ValidValues.Description = "Standard et Spec. BELRILOR"
                    bln_UpdateField = True
                End If

                ' Update is called only when a value was actually appended, so an up-to-date field
                ' is left untouched.
                If bln_UpdateField = True Then
                    If oUDF.Update <> 0 Then
                        Throw New System.Exception("Impossible de modifier le champ 'Option du format @GP' pour la table 'IXVINOR_EDI_PARAMAGP' : " & oCompany.GetLastErrorDescription)
                    End If
                End If
            Else
                ' GetByKey failing means the id read from CUFD did not match a field on the table,
                ' which is reported with the company's last error text.
                Throw New System.Exception("Impossible de modifier le champ 'Option du format @GP' pour la table 'IXVINOR_EDI_PARAMAGP' : " & oCompany.GetLastErrorDescription)
            End If

            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        '@IXVINOR_EDI_EAN pour le code EAN client
        If UDFExists("OCRD", "IXVINOR_EDI_EAN") = False Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OCRD"
            oUDF.Name = "IXVINOR_EDI_EAN"
            oUDF.Description = "Code EAN partenaire"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 20
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        'N°, date et n° de document @GP de la commande
        For Each sName As String In New String() {"NoAGP", "DateAGP", "DocAGP"}
            If UDFExists("ORDR", "IXVINOR_" & sName) = False Then
                Dim oUDF As SAPbobsCOM.UserFieldsMD
                oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = "ORDR"
                oUDF.Name = "IXVINOR_" & sName
                oUDF.Description = "B1-EDI : " & sName
                oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDF.Size = 50
                If oUDF.Add <> 0 Then
                    modFileFormatTools.ReleaseComObject(oUDF)
                    Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
                End If
                modFileFormatTools.ReleaseComObject(oUDF)
            End If
        Next

        '@IXVINOR_EDI_SSCCPal
        If UDFExists("DLN7", "IXVINOR_EDI_SSCCPal") = False Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "DLN7"
            oUDF.Name = "IXVINOR_EDI_SSCCPal"
            oUDF.Description = "B1-EDI : SSCC Palette"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 50
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        '@IXVINOR_EDI_SSCCCol
        If UDFExists("DLN7", "IXVINOR_EDI_SSCCCol") = False Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "DLN7"
            oUDF.Name = "IXVINOR_EDI_SSCCCol"
            oUDF.Description = "B1-EDI : SSCC Colis"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 50
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

    End Sub

    ''' <summary>
    ''' Each function is created only when FunctionExists reports it absent, so rerunning the
    ''' install does not recreate functions that are already in the database.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        If FunctionExists(cn, SBOcomp.CompanyDB, "IXVINOR_ATGP_fnGenereFact", SBOcomp.DbServerType) = False Then
            If IsB1HVersion = True Then
                cn.Execute(My.Resources.resFormat_GP_HANA.CreateFunction_Invoice)
            Else
                cn.Execute(My.Resources.resFormat_GP_MSSQL.CreateFunction_Invoice)
            End If
        End If

        If FunctionExists(cn, SBOcomp.CompanyDB, "IXVINOR_ATGP_fnGenereAvisExp", SBOcomp.DbServerType) = False Then
            Dim funcScript As String = ""
            If IsB1HVersion = True Then
                funcScript = My.Resources.resFormat_GP_HANA.CreateFunction_AvisExp
            Else
                funcScript = My.Resources.resFormat_GP_MSSQL.CreateFunction_AvisExp
            End If
            ' Remplacement du texte "@BaseEDI" par le nom de la Base EDI si besoin
            cn.Execute(funcScript.Replace("@[BaseEDI]", """" & buildImportDBName(SBOcomp) & """"))
        End If

        ' The order-response function depends on the EDI import database. It is installed only on
        ' non-HANA servers where that database exists, after CheckSQLInstallDocsSAPEDIInitial has
        ' run.
        If IsB1HVersion = False Then                                                      ' Limitation SQL base HANA
            If DataBaseExists(cn, buildImportDBName(SBOcomp), SBOcomp.DbServerType) = True Then         ' On a bien crée la base EDI
                CheckSQLInstallDocsSAPEDIInitial(cn)
                If FunctionExists(cn, SBOcomp.CompanyDB, "IXVINOR_ATGP_fnGenereORDRSP", SBOcomp.DbServerType) = False Then
                    Dim funcScript As String = ""
                    If IsB1HVersion = True Then
                        funcScript = My.Resources.resFormat_GP_HANA.CreateFunction_ORDRSP
                    Else
                        funcScript = My.Resources.resFormat_GP_MSSQL.CreateFunction_ORDRSP
                    End If
                    ' Remplacement du texte "@BaseEDI" par le nom de la Base EDI si besoin
                    cn.Execute(funcScript.Replace("@[BaseEDI]", """" & buildImportDBName(SBOcomp) & """"))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Génère le document et le prépare à être exporté
    ''' </summary>
    ''' <param name="DocType">Type de document à générer</param>
    ''' <param name="DocEntry">Clé (entrée) du document à générer dans la table SAP</param>
    ''' <remarks>Pour tester l'erreur avant l'export</remarks>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        Dim FileStreamWriter As IO.StreamWriter
        Dim FileStreamReader As IO.StreamReader = Nothing
        FileStreamWriter = Nothing
        ' The output name is the short type plus the entry, so TypeCourt "FC" with DocEntry "125"
        ' gives "FC125.txt".
        Dim strFileName As String = DocType.TypeCourt & DocEntry.ToString & ".txt"

        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            Dim strSQLQuery As String = ""
            ' Invoices and credit notes share one function called with the entry and object type.
            ' Delivery notices use another, sorted by Ordre and then by Document descending.
            ' Orders use the order-response function with the entry only.
            Select Case DocType.TypeCourt                                                                   ' Selon que c'est une facture ou un AvisExp
                Case "FC", "AC"
                    ' DocEntry is concatenated into the SQL without quotes, so it must hold a
                    ' plain number.
                    strSQLQuery = "SELECT * FROM ""IXVINOR_ATGP_fnGenereFact""(" & DocEntry & ", " & DocType.ObjType & ") ORDER BY ""Ordre"""
                Case "LC"
                    ' Document is cast to text so it can act as a secondary sort key when several
                    ' rows share the same Ordre.
                    strSQLQuery = "SELECT * FROM ""IXVINOR_ATGP_fnGenereAvisExp""(" & DocEntry & ", " & DocType.ObjType & ") ORDER BY ""Ordre"", CAST(""Document"" AS NVARCHAR (4000)) DESC"
                Case "CC"
                    strSQLQuery = "SELECT * FROM ""IXVINOR_ATGP_fnGenereORDRSP""(" & DocEntry & ") ORDER BY ""Ordre"""
                Case Else
                    Throw New System.Exception("Le document du type '" & DocType.TypeLong & "' n'est pas géré !")
            End Select

            oRs.DoQuery(strSQLQuery)
            ' An empty result is rejected before the file is created, so no empty output file is
            ' left behind.
            If oRs.EoF = True Then Throw New ExceptionSysteme("Aucune lignes générées")

            ' The file is overwritten rather than appended to and is written in ISO-8859-15.
            FileStreamWriter = New IO.StreamWriter(DirectoryName & "\" & strFileName, False, System.Text.Encoding.GetEncoding("iso-8859-15"))
            Do Until oRs.EoF
                ' Si le statut ne vaut pas "OK" c'est un msg d'erreur
                If oRs.Fields.Item("Statut").Value.ToString = "OK" Then
                    ' An OK row with an empty Document stops the export. The partial file is
                    ' closed and deleted, and the error names the row's Ordre value.
                    If oRs.Fields.Item("Document").Value.ToString = "" Then
                        FileStreamWriter.Close()
                        FileStreamWriter = Nothing
                        IO.File.Delete(DirectoryName & "\" & strFileName)
                        Throw New ExceptionSysteme("La Ligne n°" & oRs.Fields.Item("Ordre").Value.ToString & " a renvoyé une valeur non valide")
                    End If

                    FileStreamWriter.WriteLine(oRs.Fields.Item("Document").Value.ToString)      ' Sinon c'est une ligne de document
                Else
                    FileStreamWriter.Close()
                    FileStreamWriter = Nothing
                    IO.File.Delete(DirectoryName & "\" & strFileName)                           ' Dans ce cas, on supprime le fichier
                    ' The status "ARF" is turned into a message about several source documents;
                    ' any other status text is itself used as the error message.
                    If oRs.Fields.Item("Statut").Value.ToString = "ARF" Then
                        Throw New ExceptionSysteme("Le document contient plusieurs documents sources.")
                    Else
                        Throw New ExceptionSysteme(oRs.Fields.Item("Statut").Value.ToString)    ' Et on remonte une erreur
                    End If
                End If
                ' Passage à la ligne suivante
                oRs.MoveNext()
            Loop
            FileStreamWriter.Close()                                                            ' Fermetures des flux
            ' Item(0) is set only after the whole file has been written. Extract builds its paths
            ' from Item(0).
            Item(0) = strFileName

            modFileFormatTools.ReleaseComObject(oRs)

        Catch ex As System.Exception
            ' Errors are not rethrown here. The caller learns of failure through LastErrorString
            ' and the cleared File.
            modFileFormatTools.ReleaseComObject(oRs)
            File.Clear()
            LastErrorString = ex.Message
            ' The error branches above already close the writer and set it to Nothing, so this
            ' only closes a writer still open when some other exception occurred.
            If FileStreamWriter IsNot Nothing Then                                      ' Si le fichier a était ouvert
                FileStreamWriter.Close()                                                ' on le ferme
                FileStreamWriter = Nothing
            End If
        End Try
    End Sub

    Public Overrides Function DocCount() As Integer
        ' GenereDoc produces exactly one file per call, stored in Item(0).
        Return 1
    End Function

    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        ' The copy's path is DirDest, then Item(0) without its extension, then "-SAV.csv". With
        ' DirDest "C:\out\" and Item(0) "FC125.txt" it is "C:\out\FC125-SAV.csv", so DirDest must
        ' end with a separator.
        Dim newPath As String = DirDest & Item(0).Substring(0, Item(0).LastIndexOf(".")) & "-SAV.csv"
        ' Pour le TEST, sauvegarde de l'original dans le répertoire de sauvegarde
        If IO.File.Exists(newPath) = True Then
            IO.File.Delete(newPath)
        End If

        ' Without an encoding the bytes are copied as they are. With one, the file is read in that
        ' encoding and rewritten as UTF-16.
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Item(0), newPath)                    ' Copie du fichier dans le répertoire de sauvegarde
        Else
            Dim tempContent As String = FileRead(DirDest & Item(0), False, True, pEncoding, False)
            FileWrite(newPath, tempContent, False, False, System.Text.Encoding.Unicode)                      ' ON reforce le fichier dans une encodage compatible SAP
        End If
    End Sub

    Public Overrides Function GetBaseNum(ByRef ocomp As Company) As String
        GetBaseNum = Nothing
    End Function

    Public Overrides Function GetDocType(i As Integer, ByRef oComp As Company) As String
        OpenFile()
        ' FileString is split as a whole, so index 2 is the third field of the header line. A
        ' header "@GP;x;ORDERS;..." gives "ORDERS"; content with fewer than three fields raises an
        ' index error. The argument i is not used.
        GetDocType = FileString.Split(";"c)(2)
        ' Only ORDERS is recognised. Every other value returns "", which CreateDocument answers
        ' with Ignore.
        Select Case GetDocType
            Case "ORDERS"
                GetDocType = "CC"
            Case Else
                GetDocType = ""
        End Select
    End Function

    Public Overrides Function GetExtNum() As String
        GetExtNum = ""
    End Function

    Public Overrides Function GetLinesCount() As Integer
        GetLinesCount = 0
    End Function

    ''' <summary>
    ''' Each Do While below consumes lines while their tag matches and leaves T_Line on the first
    ''' line of the next group, so the loop order fixes the segment order. A segment arriving after
    ''' a later group has started is matched by no remaining loop. Reading then stops and the
    ''' document is added from what was read. StringReader.ReadLine returns Nothing at the end of
    ''' input, so a file ending inside a group fails on Split.
    ''' </summary>
    Public Overrides Function CreateDocument(ocomp As Company, ByRef oDoc As Documents, pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        Dim SQLstr As String = ""                                               'Chaine de requete SQL
        Dim oRset As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim T_Line() As String
            Dim ligne As String
            Dim sr As IO.StringReader
            Dim Scentieme As Boolean = False
            ' GetDocType reopens the file and reads the type from the header before any parsing
            ' starts.
            Select Case GetDocType(0, ocomp)                                                 ' Tester si le type de document est de type Facture
                Case "CC"                                                                   ' DI pour document de transfert et marchandise
                    sr = New IO.StringReader(FileString)
                    ligne = sr.ReadLine()
                    T_Line = ligne.Split(";"c)                   ' Lire la ligne 1 donnée générales
                    If T_Line(0) = "@GP" Then
                        ' Vérification du code partenaire
                        SQLstr = "SELECT ""U_CardCodeClient"" FROM ""@IXVINOR_EDI_PARAMAGP"""
                        oRset.DoQuery(SQLstr)
                        If oRset.EoF = True Then
                            Throw New ExceptionSBO("Vous n'avez pas entré de paramètre @GP dans la table @IXVINOR_PARAMAGP.")
                        Else
                            If oRset.Fields.Item("U_CardCodeClient").Value.ToString <> T_Line(6) Then
                                Throw New ExceptionSBO("Le code fournisseur de votre client n'est pas le même que celle dans votre table @IXVINOR_PARAMAGP.")
                            End If
                        End If
                        oDoc.UserFields.Fields.Item("U_IXVINOR_NoAGP").Value = T_Line(8)
                        ' The slashes are removed from header field 9, so a value shaped
                        ' dd/mm/yyyy is stored as ddmmyyyy.
                        oDoc.UserFields.Fields.Item("U_IXVINOR_DateAGP").Value = T_Line(9).Replace("/", "")
                    Else
                        Throw New ExceptionSysteme("L'entête du fichier n'est pas au format @GP attendu.")
                    End If

                    ligne = sr.ReadLine()
                    T_Line = ligne.Split(";"c)                   ' Lire la ligne 2 : ENT
                    If T_Line(0) = "ENT" Then
                        ' Only an ENT line whose field 1 is empty or "220" fills the order header.
                        ' Other codes leave these fields unset, but parsing goes on.
                        If T_Line(1) = "" Or T_Line(1) = "220" Then
                            oDoc.UserFields.Fields.Item("U_IXVINOR_DocAGP").Value = T_Line(2)
                            ' The reference uses today's date with unpadded day and month, so day
                            ' 5 of month 3 gives "DU 5/3/" followed by the year.
                            oDoc.NumAtCard = "COMMANDE N°" & T_Line(2) & " DU " & DateAndTime.Now.Day.ToString & "/" & DateAndTime.Now.Month.ToString & "/" & DateAndTime.Now.Year.ToString
                            ' Fields 3 and 6 are read as day/month/year and converted to Integer
                            ' implicitly. A part that is missing or not numeric raises an error,
                            ' which is rethrown.
                            Dim Annee As Integer = T_Line(3).Split("/"c)(2)
                            Dim Mois As Integer = T_Line(3).Split("/"c)(1)
                            Dim Jour As Integer = T_Line(3).Split("/"c)(0)
                            oDoc.DocDate = New Date(Annee, Mois, Jour)
                            Annee = T_Line(6).Split("/"c)(2)
                            Mois = T_Line(6).Split("/"c)(1)
                            Jour = T_Line(6).Split("/"c)(0)
                            oDoc.DocDueDate = New Date(Annee, Mois, Jour)
                            ' A field 10 of "1" marks a CALVAREX document.
                            If T_Line(10) = "1" Then                            ' On Detecte si c'est un document CALVAREX
                                Scentieme = True
                            Else
                                Scentieme = False
                            End If
                        End If
                    Else
                        Throw New ExceptionSysteme("Le segment ENT attendu en ligne 2 est absent du fichier.")
                    End If

                    ligne = sr.ReadLine()
                    T_Line = ligne.Split(";"c)                  ' Lire la ligne 3 : DTM ou REF
                    ' DTM and REF segments are read past without being used.
                    Do While T_Line(0) = "DTM" Or T_Line(0) = "REF"
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    Loop

                    Dim note As String
                    ' Each COM line adds its qualifier's label, the text in field 2 and a line
                    ' break to Comments. An unknown qualifier gives an empty label, but the text
                    ' is still appended after " : ".
                    Do While T_Line(0) = "COM"
                        note = ""
                        Select Case T_Line(1)
                            Case "PUR"
                                note = "informations d'achat"
                            Case "DEL"
                                note = "informations de livraison"
                            Case "DOC"
                                note = "informations documentaire"
                            Case "COM"
                                note = "commentaires"
                            Case "ZZZ"
                                note = "accord mutuel"
                            Case "GEN"
                                note = "texte général"
                        End Select
                        oDoc.Comments = oDoc.Comments & note & " : " & T_Line(2) & vbCrLf
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    Loop

                    Do While T_Line(0) = "ETI"
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    Loop

                    ' BY sets the customer from the first partner whose EAN matches; SU checks the
                    ' supplier code against the parameter table; DP is accepted without action.
                    ' Any other qualifier rejects the file. Single quotes are doubled to keep the
                    ' value a valid SQL literal.
                    Do While T_Line(0) = "PAR"
                        Select Case T_Line(1)
                            Case "BY"
                                SQLstr = "SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & T_Line(2).Replace("'", "''") & "'"
                                oRset.DoQuery(SQLstr)
                                If oRset.EoF = True Then
                                    Throw New ExceptionSBO("Il n'y a pas de partenaire avec le code EAN = " & T_Line(2) & ".")
                                End If
                                oDoc.CardCode = oRset.Fields.Item("CardCode").Value.ToString
                            Case "SU"
                                SQLstr = "SELECT ""U_CardCodeClient"" FROM ""@IXVINOR_EDI_PARAMAGP"""
                                oRset.DoQuery(SQLstr)
                                If oRset.EoF = True Then
                                    Throw New ExceptionSBO("Vous n'avez pas entré de paramètre @GP dans la table @IXVINOR_PARAMAGP.")
                                Else
                                    If oRset.Fields.Item("U_CardCodeClient").Value.ToString <> T_Line(2) Then
                                        Throw New ExceptionSBO("Le code fournisseur de votre client n'est pas le même que celle dans votre table @IXVINOR_PARAMAGP.")
                                    End If
                                End If
                            Case "DP"

                            Case Else
                                Throw New ExceptionSBO("Le type de partenaire '" & T_Line(1) & "' n'est pas géré par l'EDI.")

                        End Select
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    Loop

                    ' These transport and location segments are consumed without being stored.
                    Do While T_Line(0) = "CTA" Or T_Line(0) = "TDT" Or T_Line(0) = "TOD" Or T_Line(0) = "LOC" Or T_Line(0) = "EXP"
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    Loop

                    Dim Ln As SAPbobsCOM.Document_Lines
                    ' Ln is the order's line collection. Its current line is filled in place and
                    ' committed either by the next Ln.Add or, for the last line, by oDoc.Add.
                    Ln = oDoc.Lines()

                    Do While T_Line(0) = "LIG" Or T_Line(0) = "RFF" Or T_Line(0) = "FTX" Or T_Line(0) = "PIA" Or T_Line(0) = "PAC" Or T_Line(0) = "IDC" Or T_Line(0) = "COL" Or T_Line(0) = "LID"
                        If T_Line(0) = "LIG" Then
                            ' The first LIG fills the initial empty line. Each later LIG first
                            ' adds a new line, because the previous one already has an ItemCode.
                            If Ln.ItemCode <> "" Then           ' Si ce n'est pas la premiere ligne
                                Ln.Add()                        ' On sauvegarde la ligne précédente
                            End If
                            ' The item is found by barcode from field 2, and the first match is
                            ' used.
                            SQLstr = "SELECT ""ItemCode"", ""SalPackUn"" FROM OITM WHERE ""CodeBars"" = '" & T_Line(2).Replace("'", "''") & "'"
                            oRset.DoQuery(SQLstr)
                            If oRset.EoF = True Then
                                Throw New ExceptionSBO("Il n'y a pas d'article avec le code bare '" & T_Line(2) & "'.")
                            End If
                            Ln.ItemCode = oRset.Fields.Item("ItemCode").Value.ToString
                            Ln.Factor2 = oRset.Fields.Item("SalPackUn").Value
                            ' Field 6 is a quantity in units, converted to packs with the item's
                            ' sales pack size. For example, 24 units with SalPackUn 6 gives
                            ' Factor1 4.
                            Ln.Factor1 = xVal(T_Line(6)) / Ln.Factor2
                        End If
                        ligne = sr.ReadLine()
                        ' RFF, FTX, PIA, PAC, IDC, COL and LID lines are only consumed; only LIG
                        ' lines create document lines.
                        T_Line = ligne.Split(";"c)
                    Loop



                    Do While T_Line(0) = "PID" Or T_Line(0) = "MOA"        ' Lire la fin du document
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    Loop

                    ' END is optional. When present, it is consumed so that the "@ND" check below
                    ' sees the next line.
                    If T_Line(0) = "END" Then
                        ligne = sr.ReadLine()
                        T_Line = ligne.Split(";"c)
                    End If

                    ' The reader is closed only on "@ND", but the document is added whether or not
                    ' that line is present.
                    If T_Line(0) = "@ND" Then
                        sr.Close()                              ' Fin du document
                    End If

                    retCode = oDoc.Add()
                    If retCode <> 0 Then
                        Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)
                    Else
                        ' After a successful Add, the new key reloads the document into oDoc, so
                        ' the caller's reference points to the created order.
                        If oDoc.GetByKey(ocomp.GetNewObjectKey) = False Then
                            Throw New ExceptionSysteme("Impossible d'accéder au document créé")
                        End If
                    End If

                Case Else
                    modFileFormatTools.ReleaseComObject(oRset)
                    ' Files that are not orders are skipped without touching oDoc.
                    Return en_ResultType.Ignore                     ' Autres types de documents non gérés
            End Select

            modFileFormatTools.ReleaseComObject(oRset)
            Return en_ResultType.Done

        Catch ex As System.Exception
            ' Unlike GenereDoc, import errors are both recorded in LastErrorString and rethrown to
            ' the caller.
            modFileFormatTools.ReleaseComObject(oRset)
            LastErrorString = ex.Message
            Throw ex
        End Try


    End Function

    Protected Overrides Sub OpenFile()
        ' GetDocType relies on this call to fill FileString before splitting it.
        MyBase.OpenFile()
    End Sub

    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        ' Line-level access is not provided for this format because CreateDocument builds all
        ' lines in one pass; -1, 0 and Nothing are fixed answers.
        Return -1
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Sub GenereMasterData(ByRef oComp As Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

End Class
