' Imports a semicolon-separated EasyRest till-ticket file into SAP Business One as A/R invoices,
' each settled by an incoming payment. CreateDocument drives the run inside one transaction: it
' checks the "FMT;TC_1.0" header, loads the store settings named on the second line, cuts the rest
' into tickets, groups them by client and date, checks that every customer and item exists, loads
' batch stock, and posts one invoice and one payment per group. These steps must run in that order
' because they share state on the instance: currentBoutique, htTicketsByClient and StockArticles
' are each filled by one step and read by the later ones. CheckInstall creates the user fields and
' the store-settings table the format relies on, and Extract writes a copy of the received file.
Imports B1_EDI_FileFormat.modFileFormatTools
Imports System.Collections
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports B1_EDI_FileFormat.EasyRestTools

''' <summary>
''' Import-only file format. GetDocType accepts ".csv" files only, and most of the inherited
''' line-level getters return neutral values because the work is done in CreateDocument.
''' </summary>
Public Class Format_EasyRestTicketCaisse
    Inherits clsFileFormatType

#Region "Constants"
    ''' <summary>
    ''' Field separator for every line of the ticket file.
    ''' </summary>
    Const vbPv As Char = ";"c
    ''' <summary>
    ''' Store settings loaded from the second line of the file. They supply the counter customer,
    ''' warehouse, costing code, payment accounts and the overpayment item used through the run.
    ''' </summary>
    Dim currentBoutique As Boutique
#End Region
#Region "Variables"
    ''' <summary>
    ''' Ticket groups keyed by client code plus ticket date, with the source line added in
    ''' per-ticket mode. Each value is a TicketsParClient, and each group becomes one invoice.
    ''' </summary>
    Dim htTicketsByClient As New Hashtable
    ''' <summary>
    ''' Customer codes that were not found in OCRD during the last check. Rebuilt on each check and
    ''' read by afficheErreur.
    ''' </summary>
    Public ClientsEnDefaut As New Collection
    ''' <summary>
    ''' Item codes that were not found in OITM during the last check. Rebuilt on each check and read
    ''' by afficheErreur.
    ''' </summary>
    Public ArticlesEnDefaut As New Collection
    ''' <summary>
    ''' Batch stock per trimmed item code for the store warehouse. Batch allocation lowers or
    ''' removes entries as invoice lines consume them, so a later group in the same run sees only
    ''' what earlier groups left.
    ''' </summary>
    Public StockArticles As New Hashtable()
    ''' <summary>
    ''' True only during the nested re-run started at 674. A second add failure then throws with
    ''' the ticket's source line instead of re-importing again.
    ''' </summary>
    Private UnDocParTicket As Boolean = False
#End Region

    ''' <summary>
    ''' Sets the identity and capability flags the framework reads: importable, not exportable, not
    ''' concatenable and no master data.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        FormatID = "EasyRestTicketCaisse"
        FormatName = "EasyRest Ticket de caisse"
        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False

    End Sub

    ''' <summary>
    ''' Creates the format's user fields and table only when they are missing, so running it again
    ''' on an installed company changes nothing. Any failed creation stops the install with the DI
    ''' API error text.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        'Check si UDFs et tables internes du Format existent
        'Si n'existe pas alors le créé

        MyBase.CheckInstall(oCompany)

        ' One metadata object is reused for each field, and it is released after every Add whether
        ' the Add succeeds or fails.
        Dim UserField As SAPbobsCOM.UserFieldsMD
        Dim sErrDesc As String

        '********
        '   OCRD   'Master data partenaire
        '   Champ supplémentaire
        '********
        SBOTools.SBOcomp = oCompany
        ' OCRD fields that hold a per-customer ticket count (numeric) and an average basket
        ' (alphanumeric, 20). Both are read and written by CalculPanierMoyen.
        If Not SBOTools.UDFExists("OCRD", "IXVINOR_B1E_EASYREST_NBTICKET") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "OCRD"
            UserField.Name = "IXVINOR_B1E_EASYREST_NBTICKET"
            UserField.Description = "B1-EDI : nombre de ticket"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            If UserField.Add <> 0 Then
                ' The error text is read from the company before the COM object is released and
                ' the exception is thrown.
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("OCRD", "IXVINOR_B1E_EASYREST_PANMOY") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "OCRD"
            UserField.Name = "IXVINOR_B1E_EASYREST_PANMOY"
            UserField.Description = "B1-EDI : panier moyen"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If


        'udt des magasins
        If Not SBOTools.UDTExists("IXVINOR_EDI_MAGFSF") Then 'table EasyRest
            Dim oTbl As SAPbobsCOM.UserTablesMD
            oTbl = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oTbl.TableName = "IXVINOR_EDI_MAGFSF"
            oTbl.TableDescription = modFileFormatTools.AppName & " : Paramètres boutiques"
            ' The table type is no-object, so it is a plain parameter table with no registered UDO
            ' behind it.
            oTbl.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oTbl.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oTbl)
                Throw (New ExceptionSysteme(oCompany.GetLastErrorDescription))
            End If
            modFileFormatTools.ReleaseComObject(oTbl)
        End If

        'Champs supplémentaires dans la table 
        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "NumBoutiqueSAP") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "NumBoutiqueSAP"
            UserField.Description = "Numéro boutique dans SAP"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "NumBoutiqueER") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "NumBoutiqueER"
            UserField.Description = "Numéro boutique dans EasyRest"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "ClientComptoire") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "ClientComptoire"
            UserField.Description = "client comptoire de la boutique"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "CompteCheque") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "CompteCheque"
            UserField.Description = "compte chèque de la boutique"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "CompteTR") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "CompteTR"
            UserField.Description = "compte ticket restaurant"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "CompteCB") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "CompteCB"
            UserField.Description = "compte CB de la boutique"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "CompteEspece") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "CompteEspece"
            UserField.Description = "compte Espece de la boutique"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If
        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "ItemsTP") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "ItemsTP"
            UserField.Description = "trop percue"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

        If Not SBOTools.UDFExists("IXVINOR_EDI_MAGFSF", "MagasinCedant") Then
            UserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserField.TableName = "IXVINOR_EDI_MAGFSF"
            UserField.Name = "MagasinCedant"
            UserField.Description = "Magasin cédant"
            UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserField.Size = 20
            If UserField.Add <> 0 Then
                sErrDesc = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(UserField)
                Throw (New ExceptionSysteme(sErrDesc))
            End If
            modFileFormatTools.ReleaseComObject(UserField)
        End If

    End Sub

    ''' <summary>
    ''' Reports a single document per file, however many tickets or invoices the file produces.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
    ''' <summary>Extraction des fichiers contenus dans le chier SAP, dans
    ''' le répertoire de réception sous le nom donnée ds le fichier deo filtrage
    ''' '</summary>
    ''' <remarks></remarks>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)

        'On bidouille ici pour avoir le fichier à la bonne extension sans renommer
        Dim filePath As String

        ' Builds the copy name by replacing the extension with "-SAV.csv": "tickets.csv" becomes
        ' "tickets-SAV.csv". The name must contain a dot, otherwise Substring gets a length of -1
        ' and throws.
        filePath = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "-SAV.csv"
        ' An existing copy is deleted first because File.Copy without overwrite throws when the
        ' target exists.
        If IO.File.Exists(filePath) Then IO.File.Delete(filePath)
        If pEncoding Is Nothing Then
            ' Without an encoding the bytes are copied as they are. With one, the file is read in
            ' that encoding and written back as Unicode.
            IO.File.Copy(DirDest & Me.Item(0), filePath)
        Else
            Objets.FileWrite(filePath, Objets.FileRead(DirDest & Me.Item(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole import for the first file and returns Done, or throws an ExceptionSysteme
    ''' that carries the message and stack trace. Everything runs in one SBOTools transaction, which
    ''' is committed at the end or rolled back by the catch block.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        Dim FileStringSplit, lignes As String()
        Dim withDefaultClients As Boolean
        Dim withDefaultsArticles As Boolean
        Dim tickets As Collection

        ' The transaction opens before the Try, so the catch block can roll back every invoice and
        ' payment of the file together.
        SBOTools.StartTransaction("")


        Try

            With Me
                'Ouverture du fichier
                Select Case .GetDocType(0, Nothing)
                    Case "FC"
                        'Il faut ouvrir le fichier avant de créer l'objet
                        .OpenFile()

                        ' The text is split on CR only. With CRLF endings, each following line
                        ' starts with an LF, which the Trim calls on the first field remove.
                        lignes = Me.FileString.Split(vbCr)

                        AddLog("Recuperation de la ligne de format", 1)
                        ' The first line must be "FMT;TC_1.0". Any other first field or version is
                        ' rejected before anything is posted.
                        FileStringSplit = lignes(0).Split(vbPv)
                        AddLog("Récupération ok", 1)

                        AddLog("Vérification de la validité du format du fichier", 1)
                        If FileStringSplit(0).Trim = "FMT" Then
                            AddLog("Format ok", 1)

                            AddLog("Vérification de la version du fichier", 1)
                            Select Case FileStringSplit(1)
                                Case "TC_1.0"
                                    AddLog("Vérification Ok", 1)

                                    Dim infos() As String

                                    AddLog("Récupération de la ligne indiquant la boutique", 1)
                                    ' The second line carries the EasyRest store reference in
                                    ' field 1. That value selects the Boutique record used for the
                                    ' rest of the run.
                                    infos = lignes(1).Split(vbPv)
                                    AddLog("Récupération Ok", 1)

                                    AddLog("Récupération des infos de la boutique", 1)
                                    Me.currentBoutique = EasyRestTools.LoadDataBoutique(ocomp, infos(1))
                                    AddLog("Récupération Ok", 1)

                                    AddLog("Découpage par ticket", 1)
                                    ' Tickets are parsed from the third line onward. The first two
                                    ' lines are the format and store lines.
                                    tickets = Me.ExtractTC_1_0(lignes)
                                    AddLog("Découpage OK", 1)

                                    AddLog("Dispatch par client", 1)
                                    ' In per-ticket mode the grouping key also includes the
                                    ' ticket's source line, so each ticket gets its own invoice.
                                    Me.DispatchTC_1_0(tickets, UnDocParTicket)
                                    AddLog("Dispatch OK", 1)

                                    AddLog("Vérification de la présence des clients", 1)
                                    ' Both checks run before either result is tested, so the error
                                    ' message can list missing items and missing customers
                                    ' together.
                                    withDefaultClients = Me.VerificationPresenceClients()
                                    AddLog("Vérification clients effectuée", 1)

                                    AddLog("Vérification de la présence des articles", 1)
                                    withDefaultsArticles = Me.VerificationPresenceArticles()
                                    AddLog("Vérification articles effectuée", 1)


                                    AddLog("chargement du stock des articles", 1)
                                    ' Stock must be loaded before invoicing, because batch-managed
                                    ' lines take their batches from StockArticles.
                                    Me.ChargementStockArticles(ocomp)
                                    AddLog("chargement du stock effectuée", 1)

                                    ' Each check returns True only when every code it looked up
                                    ' exists. If either check finds a missing code, nothing is
                                    ' posted and the exception lists the missing codes.
                                    If withDefaultClients And withDefaultsArticles Then
                                        AddLog("Création des factures", 1)
                                        Me.FactureTC_1_0(ocomp, oDoc, pSubtractTaxes, ADOcn)
                                        AddLog("Création ok", 1)
                                    Else
                                        Throw New Exception(Me.afficheErreur())
                                    End If

                                    ' The per-ticket re-run (UnDocParTicket) only finds the failing
                                    ' ticket: what it made is rolled back.
                                    If UnDocParTicket Then
                                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                    Else
                                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                                    End If

                                Case Else
                                    Throw New Exception("Version de format non gérée : " & FileStringSplit(1))
                            End Select
                        Else
                            Throw New Exception("Fichier non géré par ce format")
                        End If

                End Select
            End With

        Catch ex As Exception

            'On annule la transaction
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            ' Any failure, including one already wrapped by genereUneFactureTC_1_0, is wrapped
            ' again with its stack trace after the rollback.
            Throw (New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace))
        End Try

        Return en_ResultType.Done


    End Function

    ''' <summary>
    ''' Turns file lines into Ticket objects. The line at index 2 is always read as the first ticket
    ''' header, whatever its tag. Each later "ENT" line closes the current ticket and opens a new
    ''' one, "PAY" and "LIG" lines attach to the current ticket, and lines with other tags are
    ''' ignored.
    ''' </summary>
    Private Overloads Function ExtractTC_1_0(ByRef FileStringSplit() As String) As Collection
        'Traitement des lignes
        'à chaque ligne on vérifie si c'est un entete de document ou pas si oui on créé un objet ticket
        'si c'est une ligne de conteneur ou de rubriques on l'attribut au tickets courant
        'si c'est une ligne de contenu on instancie une lgne de detail et on la met ds le ticket courant

        Dim ls_ligneSplit() As String
        ' Tickets are kept in file order. A ticket is added only when the next header arrives or
        ' when the last line of the file is reached.
        Dim tickets As New Collection
        Dim leTicket As New Ticket

        ' Indices 0 and 1 hold the format and store lines, so parsing starts at 2.
        For i As Integer = 2 To FileStringSplit.Length - 1
            'PAY;espece;2.10
            'On découpe un ligne par point virgule et on affecte une ligne du fichier 
            ls_ligneSplit = FileStringSplit(i).Split(vbPv)
            If i = 2 Then
                'Première ligne d'entete qui contient le client, la date et le numero de ticket
                leTicket.numero = ls_ligneSplit(1)
                leTicket.client = ls_ligneSplit(2)
                ' A blank client, "0" or "O" falls back to the store's counter customer.
                If leTicket.client Is Nothing Or leTicket.client.Trim = "" Or leTicket.client.Trim = "0" Or leTicket.client.Trim = "O" Then
                    'Si pas de client alors on met le client comptoir de la boutique
                    leTicket.client = Me.currentBoutique.clientComptoire
                End If
                leTicket.tdate = ls_ligneSplit(3)
                leTicket.ligs = New Collection
                leTicket.pays = New Collection
                'Ajout du num ligne
                leTicket.NumLigneSource = i

            Else
                ' The tag is trimmed so that the LF left by splitting on CR does not stop it from
                ' matching.
                Select Case ls_ligneSplit(0).Trim

                    Case "ENT"
                        'NumTIcket, client, date, total ttc, commentaire
                        'ligne de contenu, on créé un document avec ce nom de document 

                        'on envoit les données dans le Collection tickets
                        tickets.Add(leTicket)

                        'on créé un Ticket vide
                        leTicket = New Ticket

                        'on créé les Collections de lignes et de payements
                        leTicket.pays = New Collection
                        leTicket.ligs = New Collection

                        leTicket.numero = ls_ligneSplit(1) 'numero du ticket
                        leTicket.client = ls_ligneSplit(2)
                        ' On ENT lines, a blank client or "0" falls back to the counter customer.
                        If leTicket.client Is Nothing Or leTicket.client.Trim = "" Or leTicket.client.Trim = "0" Then
                            'Si pas de client alors on met le client comptoir de la boutique
                            leTicket.client = Me.currentBoutique.clientComptoire
                        End If
                        leTicket.tdate = ls_ligneSplit(3)
                        'Ajout du num ligne
                        leTicket.NumLigneSource = i

                    Case "PAY"
                        'mdp, montant
                        'ligne de conteneur de type payement, on créé un objet payement
                        'on créé un objet payement et on l'ajout a celle courante
                        Dim paiement As New Pay
                        paiement.typep = ls_ligneSplit(1)
                        ' PAY fields are 1 = payment type (CHQ, CB, ESP or TR when invoiced) and 2
                        ' = amount, which goes through Objets.xVal.
                        paiement.montant = Objets.xVal(ls_ligneSplit(2))
                        leTicket.pays.Add(paiement)

                    Case "LIG"
                        'ligne de contenu on créé une ligne de document et on l'ajout a l'objet ticket

                        Dim uneLig As New Lig

                        ' LIG fields are 1 = item code, 2 = unit price excluding tax, 3 =
                        ' quantity, 4 = VAT group, 5 = total including tax, 6 = nomenclature
                        ' number. A LIG line with fewer than seven fields throws an index error.
                        uneLig.codearticle = ls_ligneSplit(1)
                        uneLig.puHT = Objets.xVal(ls_ligneSplit(2))
                        uneLig.quantite = Objets.xVal(ls_ligneSplit(3))
                        uneLig.codeTVA = ls_ligneSplit(4)
                        uneLig.totalTTC = Objets.xVal(ls_ligneSplit(5))
                        uneLig.Nomencalature = Objets.xVal(ls_ligneSplit(6))
                        leTicket.ligs.Add(uneLig)

                End Select
                ' Fin du fichier
                If i = FileStringSplit.Length - 1 Then
                    tickets.Add(leTicket)
                End If
            End If
        Next
        Return tickets

    End Function

    ''' <summary>
    ''' Groups tickets into htTicketsByClient, one TicketsParClient per key. By default the key is
    ''' client code plus date, so all tickets of one client on one day share an invoice. With the
    ''' flag set, the source line is appended and each ticket stands alone.
    ''' </summary>
    Private Overloads Sub DispatchTC_1_0(ByRef tickets As Collection, Optional ByVal pUnDocParTicketEtPasParClient As Boolean = False)


        ' The table is cleared so that the per-ticket re-run does not inherit groups from the
        ' first pass.
        Me.htTicketsByClient.Clear()
        Dim tpc As TicketsParClient
        For Each leTicket As Ticket In tickets
            Dim sHtCle As String

            Try

                'Dispatche des tickets par client
                ' le dispatch ajoute des données aux paramètres ou créé une nouvelle pile
                If leTicket.client = "" Or leTicket.client = "0" Or leTicket.client Is Nothing Then
                    ' On affecte la boutique comptoir à ceux qui n ont pas de client
                    leTicket.client = Me.currentBoutique.clientComptoire
                End If
                sHtCle = leTicket.client & leTicket.tdate
                If pUnDocParTicketEtPasParClient Then
                    sHtCle = sHtCle & leTicket.NumLigneSource.ToString
                End If
                If Me.htTicketsByClient.ContainsKey(sHtCle) Then
                    ' Item returns Object, so this add call is late-bound onto the
                    ' TicketsParClient stored under the key.
                    Me.htTicketsByClient.Item(sHtCle).add(leTicket)
                Else
                    tpc = New TicketsParClient(leTicket.client)
                    tpc.Add(leTicket)
                    Me.htTicketsByClient.Add(sHtCle, tpc)

                End If

            Catch ex As Exception
                ' The original exception is replaced by a message naming the ticket's client and
                ' the store's counter customer.
                Throw New Exception("client en erreur : " & Objets.GetStr(leTicket.client, False) & vbCrLf & "boutique client comptoire : " & Objets.GetStr(Me.currentBoutique.clientComptoire, False))
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Writes the given strings, joined with no separator, to a file named like Extract's copy with
    ''' the number before the suffix: "tickets.csv" with 2 gives "tickets2-SAV.csv". Any existing
    ''' file of that name is deleted first, and the file is written as Unicode.
    ''' </summary>
    Private Overloads Sub creerNouveauFichierTmp(ByRef contenue As Collection, ByVal numeroFichier As Integer, ByVal DirDest As String)
        Dim filePath As String
        filePath = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & numeroFichier & "-SAV.csv"

        If IO.File.Exists(filePath) Then IO.File.Delete(filePath)

        Dim contenueStr As String
        Dim ligne As String
        contenueStr = ""
        For Each ligne In contenue
            contenueStr = contenueStr & ligne
        Next
        Objets.FileWrite(filePath, contenueStr, False, False, System.Text.Encoding.Unicode)

    End Sub


    Private Overloads Sub SendToSAPTC_1_0(ByRef lignes() As String, ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents)

    End Sub


    ''' <summary>
    ''' Posts one invoice and its payment per group. Groups come out of the Hashtable in its own
    ''' order, not in file order, and that order decides which group uses batch stock first.
    ''' </summary>
    Private Overloads Sub FactureTC_1_0(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing)

        Dim tpc As TicketsParClient

        For Each tpc In Me.htTicketsByClient.Values
            genereUneFactureTC_1_0(tpc, ocomp, oDoc, pSubtractTaxes, ADOcn)

        Next


    End Sub


    ''' <summary>
    ''' Builds one invoice from every ticket of a group, adds it, then adds one incoming payment for
    ''' that invoice built from all the tickets' payments. Any failure is rethrown as "Ticket #n",
    ''' where n comes from the cpy counter.
    ''' </summary>
    Private Overloads Sub genereUneFactureTC_1_0(ByVal tpc As TicketsParClient, ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing)
        Dim posat As Integer
        Dim nologLigTicket As Integer = 0
        Dim pvu As Double
        Dim artPrecedent As Lig
        Dim art As String
        Dim TotalMontant As Double
        Dim totalEspece As Double
        Dim cptPostitionEcriture As Integer
        Dim theDoc As XMLHelper.clsDocument
        Dim lRet As Integer
        Dim xDocEntry As String
        Dim cptPaymentCheque As Integer
        Dim cptPaymentCB As Integer
        Dim cptPaymentTR As Integer
        Dim thePay As SAPbobsCOM.Payments
        Dim theDate() As String
        Dim theTicket As Ticket
        Dim theLigne As Lig

        Dim leStockArticle As StockArticle
        Dim qteDemande As Double
        Dim clesStockDejaTraites As Collection
        Dim cdeStock As String
        Dim qteStock As Double
        Dim cle As String
        Dim theTicketsClient As Ticket
        Dim thePayment As Pay
        Dim AjoutCheque As Boolean
        Dim thePayDeTr As Pay
        Dim article As String
        Dim cpy As Integer = 0
        Dim isRefCM As Boolean = False

        Try

            'on lance la boucle qui va chercher les ticket généré par la facture
            'on renseigne les information de l'objet facture
            'on lance la boucle qui va chercher les lignes 
            'on ajoute les lignes à l'objet facture par la méthode row.add

            posat = 0


            TotalMontant = 0

            ' The wrapper starts with one empty line. The pattern of calling Lines.Add only when
            ' ItemCode is already set fills that first line before appending new ones.
            theDoc = New XMLHelper.clsDocument(SAPbobsCOM.BoObjectTypes.oInvoices)
            For Each theTicket In tpc.Tickets
                nologLigTicket = theTicket.NumLigneSource
                ' cpy also keeps counting in the payment loop below. For a group of 3 tickets, an
                ' invoice failure reports #1 to #3 and a payment failure reports #4 to #6.
                cpy += 1

                'Ajout des lignes d'arrondie client (rrodtva réduite... AMO)
                theTicket.calculLigneEcartTVA()

                'tranformation des tp en ligne avec l'article komerx
                theTicket.transformeTropPercuEnLigne(Me.currentBoutique.itemTP)

                ' Customer and date are set again for each ticket. Grouping by client and date
                ' makes the values the same for every ticket of a group.
                theDoc.SetProp("CardCode", theTicket.client, True, True)

                theDate = theTicket.tdate.Split("-")
                ' The date is read as year-month-day. Fewer than three parts, or parts that are
                ' not numbers, throw here.
                theDoc.SetProp("DocDate", New Date(theDate(0), theDate(1), theDate(2)), True, True)

                'on parcour les lignes qui sont dans l'objet facture
                For Each theLigne In theTicket.ligs
                    If theDoc.Lines.GetProp("ItemCode") <> "" Then
                        theDoc.Lines.Add()
                    End If
                    pvu = theLigne.puHT

                    art = theLigne.codearticle
                    'on remplis la ligne avec les variables crréées plus haut
                    If theLigne.Nomencalature > 0 Then
                        If artPrecedent Is Nothing OrElse theLigne.Nomencalature <> artPrecedent.Nomencalature Then
                            isRefCM = isTreeTypeItem(art)
                        End If
                    End If
                    theDoc.Lines.SetProp("ItemCode", art, True, True)
                    ' The price is rounded to cents away from zero, so 0.125 becomes 0.13 rather
                    ' than the banker's 0.12.
                    theDoc.Lines.SetProp("UnitPrice", Objets.ValClean(Math.Round(pvu, 2, MidpointRounding.AwayFromZero), False, True), True, True)
                    theDoc.Lines.SetProp("Quantity", Objets.ValClean(Objets.xVal(theLigne.quantite), False, True), True, True)

                    If theLigne.codeTVA <> "" Then
                        theDoc.Lines.SetProp("VatGroup", theLigne.codeTVA, True, True)
                    End If

                    theDoc.Lines.SetProp("WarehouseCode", Me.currentBoutique.numSAP, True, True)
                    If theLigne.ApplyCostingCode Then
                        theDoc.Lines.SetProp("CostingCode", Me.currentBoutique.numSAP, True, True)
                    End If

                    ' A zero-priced line that carries the same nomenclature number as the line
                    ' before it, under a bill-of-materials parent, is posted with tree type "I".
                    ' Every other line takes the TreeType stored on its item in OITM.
                    If isRefCM AndAlso pvu = 0 AndAlso theLigne.Nomencalature > 0 AndAlso Not artPrecedent Is Nothing AndAlso _
                        artPrecedent.Nomencalature = theLigne.Nomencalature Then
                        theDoc.Lines.SetProp("TreeType", "I", True, True)
                    Else
                        theDoc.Lines.SetProp("TreeType", Me.GetTreeTypeItem(art), True, True)
                    End If


                    ' Batch-managed items must name their batches. The requested quantity is taken
                    ' from the loaded batches until it is covered.
                    If isBatchNumberItem(theLigne.codearticle) Then
                        qteDemande = Objets.xVal(theLigne.quantite)

                        ' StockArticles is keyed by the trimmed item code, so the code is trimmed
                        ' here to find the same entry.
                        leStockArticle = Me.StockArticles.Item(theLigne.codearticle.Trim)

                        qteStock = 0
                        clesStockDejaTraites = New Collection

                        For Each cdeStock In leStockArticle.stock.Keys()
                            ' Batches with nothing left are skipped. A new batch row is appended
                            ' only once the current one holds a batch number.
                            If CDbl(leStockArticle.stock(cdeStock)) <> 0 Then
                                If theDoc.Lines.BatchNumbers.BatchNumber <> "" Then theDoc.Lines.BatchNumbers.Add()
                                qteStock = leStockArticle.stock(cdeStock)
                                ' on a la quantité qui est disponible
                                'si quantité disponible >= qteDemendée la passer
                                If qteStock >= qteDemande Then
                                    theDoc.Lines.BatchNumbers.Quantity = Objets.ValClean(qteDemande, False, True)
                                    theDoc.Lines.BatchNumbers.BatchNumber = cdeStock
                                    leStockArticle.stock.Item(cdeStock) = qteStock - qteDemande
                                    ' A batch left with less than one unit is also removed, so it
                                    ' is not offered to later lines.
                                    If leStockArticle.stock.Item(cdeStock) < 1 Then
                                        clesStockDejaTraites.Add(cdeStock)
                                    End If
                                    qteDemande = 0
                                    Exit For
                                Else
                                    theDoc.Lines.BatchNumbers.Quantity = Objets.ValClean(qteStock, False, True)
                                    theDoc.Lines.BatchNumbers.BatchNumber = cdeStock
                                    clesStockDejaTraites.Add(cdeStock)
                                    qteDemande = qteDemande - qteStock
                                End If
                            End If
                        Next
                        ' Spent batches are removed after the loop, because removing keys while
                        ' enumerating them would break the enumeration.
                        For Each cle In clesStockDejaTraites
                            leStockArticle.stock.Remove(cle)
                        Next

                        ' Any quantity still not covered after every batch stops the group with
                        ' the store and item named.
                        If qteDemande > 0 Then
                            Throw New Exception("Le stock du magasin " & Me.currentBoutique.numSAP & " a un stock d'articles " & theLigne.codearticle & " insuffisant")
                        End If
                    End If

                    artPrecedent = theLigne
                    TotalMontant = TotalMontant + theLigne.totalTTC
                    posat += 1

                Next

                'ajout des lignes d'arrondie TVA
                If theDoc.Lines.GetProp("ItemCode") <> "" Then
                    theDoc.Lines.Add()
                End If
                pvu = theTicket.EcartTVA5
                article = "C3"
                theDoc.Lines.SetProp("ItemCode", article, True, True)
                theDoc.Lines.SetProp("UnitPrice", Objets.ValClean(Math.Round(pvu, 2, MidpointRounding.AwayFromZero), False, True), True, True)
                theDoc.Lines.SetProp("Quantity", 1, True, True)
                theDoc.Lines.SetProp("WarehouseCode", Me.currentBoutique.numSAP, True, True)
                theDoc.Lines.SetProp("CostingCode", Me.currentBoutique.numSAP, True, True)
                theDoc.Lines.SetProp("TaxOnly", "Y", True, True)

                If theDoc.Lines.GetProp("ItemCode") <> "" Then
                    theDoc.Lines.Add()
                End If
                pvu = theTicket.EcartTVA10
                article = "C5"
                theDoc.Lines.SetProp("ItemCode", article, True, True)
                theDoc.Lines.SetProp("UnitPrice", Objets.ValClean(Math.Round(pvu, 2, MidpointRounding.AwayFromZero), False, True), True, True)
                theDoc.Lines.SetProp("Quantity", 1, True, True)
                theDoc.Lines.SetProp("WarehouseCode", Me.currentBoutique.numSAP, True, True)
                theDoc.Lines.SetProp("CostingCode", Me.currentBoutique.numSAP, True, True)
                theDoc.Lines.SetProp("TaxOnly", "Y", True, True)

            Next
            ' The first failed add rolls back the whole run and re-runs the file once with
            ' UnDocParTicket set, one invoice per ticket, only to find the failing ticket: the
            ' re-run is rolled back too. A failure inside it reports the source line of that
            ' ticket. This call throws in either case, so no invoice of the file is kept.
            lRet = theDoc.Add(False)
            If lRet <> 0 Then
                If UnDocParTicket Then
                    Throw (New ExceptionSysteme("Echec d'import du ticket ligne #" & nologLigTicket.ToString & " : " & ocomp.GetLastErrorDescription))
                Else
                    ' The DI error text is read before the rollback and the re-run, which make
                    ' further API calls.
                    Dim sErrAdd As String = ocomp.GetLastErrorDescription
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    UnDocParTicket = True
                    Try
                        Me.CreateDocument(ocomp, oDoc, pSubtractTaxes, ADOcn, "")
                    Finally
                        UnDocParTicket = False
                    End Try
                    Throw (New ExceptionSysteme("theDoc.Add()->" & sErrAdd))
                End If


            End If
            xDocEntry = ocomp.GetNewObjectKey
            ' The added invoice is reloaded, so its saved total, currency, dates and journal memo
            ' can seed the payment.
            theDoc.GetByKey(ocomp.GetNewObjectKey)


            'génération des paiements
            thePay = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oIncomingPayments)
            ' The customer payment copies the invoice's customer, currency, posting date and tax
            ' date.
            thePay.CardCode = theDoc.GetProp("CardCode", True)
            thePay.DocType = SAPbobsCOM.BoRcptTypes.rCustomer
            thePay.DocCurrency = theDoc.GetProp("DocCurrency", True)
            thePay.DocDate = SBOTools.DStr2Date(theDoc.GetProp("DocDate", True))
            thePay.TaxDate = SBOTools.DStr2Date(theDoc.GetProp("TaxDate", True))
            'remplissage de l'entete
            thePay.Invoices.DocEntry = ocomp.GetNewObjectKey
            thePay.Invoices.InvoiceType = SAPbobsCOM.BoRcptInvTypes.it_Invoice
            ' The full invoice total is applied at first. A cheque treated as a meal voucher
            ' lowers this amount later.
            thePay.Invoices.SumApplied = Objets.xVal(theDoc.GetProp("DocTotal", True))
            thePay.ApplyVAT = SAPbobsCOM.BoYesNoEnum.tYES
            thePay.JournalRemarks = theDoc.GetProp("JournalMemo", True)
            ' A contact person is copied only when the invoice has one with a code above zero.
            If theDoc.GetProp("ContactPersonCode", True) <> "" AndAlso theDoc.GetProp("ContactPersonCode", True) > 0 Then
                thePay.ContactPersonCode = theDoc.GetProp("ContactPersonCode", True)
            End If

            cptPaymentCheque = 0
            cptPaymentCB = 0
            totalEspece = 0
            cptPaymentTR = 0
            ' Payments from all tickets of the group are merged into one receipt. Cheques and meal
            ' vouchers share the Checks rows, cards use CreditCards rows, and cash is summed into
            ' one amount.
            For Each theTicketsClient In tpc.Tickets
                cpy += 1
                'indique si le ticket de type chèque est réellement un chèque ou un ticket resto mal vendu.
                cptPostitionEcriture = 0

                'Ajoute des chèques déjeuners
                For Each thePayment In theTicketsClient.pays
                    ' Payment types other than CHQ, CB, ESP and TR are ignored, and no receipt
                    ' line is added for them.
                    Select Case thePayment.typep.Trim()
                        Case "CHQ"
                            AjoutCheque = True

                            ' A cheque counts as a real cheque only if the same ticket has no TR
                            ' payment above zero. Example: a ticket with CHQ 10 and TR 8 adds a
                            ' check row of 8 on the meal-voucher account and lowers the applied
                            ' sum by 10.
                            For Each thePayDeTr In theTicketsClient.pays
                                If thePayDeTr.typep.Trim = "TR" And thePayDeTr.montant > 0 Then
                                    AjoutCheque = False
                                End If
                            Next
                            If AjoutCheque Then
                                cptPaymentCheque += 1
                                'si supérieure à 1 --> Nouvelle ciritue
                                If cptPaymentCheque + cptPaymentTR > 1 Then
                                    thePay.Checks.Add()
                                End If
                                thePay.Checks.CheckSum = Objets.xVal(thePayment.montant)
                                thePay.CheckAccount = Me.currentBoutique.compteCheque
                                thePay.Checks.CheckAccount = Me.currentBoutique.compteCheque
                            Else
                                thePay.Invoices.SumApplied = thePay.Invoices.SumApplied - Objets.xVal(thePayment.montant)
                            End If
                        Case "CB"
                            cptPaymentCB += 1
                            'si supérieure à 1 --> Nouvelle ciritue
                            If cptPaymentCB > 1 Then
                                thePay.CreditCards.Add()
                            End If
                            thePay.CreditCards.CreditCard = Me.currentBoutique.compteCB
                            thePay.CreditCards.VoucherNum = "1234"
                            ' The amount is added to the current card row, which starts at zero,
                            ' so each CB payment ends up on its own row.
                            thePay.CreditCards.CreditSum = thePay.CreditCards.CreditSum + Objets.xVal(thePayment.montant)
                            thePay.CreditCards.CreditCardNumber = Me.currentBoutique.compteCB
                            thePay.CreditCards.CardValidUntil = #12/30/2099#

                        Case "ESP"
                            totalEspece = totalEspece + Objets.xVal(thePayment.montant)
                        Case "TR"
                            cptPaymentTR += 1
                            'si supérieure à 1 --> Nouvelle ciritue
                            If cptPaymentCheque + cptPaymentTR > 1 Then
                                thePay.Checks.Add()
                            End If
                            thePay.Checks.CheckSum = Objets.xVal(thePayment.montant)
                            thePay.CheckAccount = Me.currentBoutique.compteTR
                            thePay.Checks.CheckAccount = Me.currentBoutique.compteTR
                            ' Meal-voucher rows carry no bank or country code.
                            thePay.Checks.BankCode = ""
                            thePay.Checks.CountryCode = ""

                    End Select
                Next
            Next

            'Partie payment

            If totalEspece > 0 Then
                ' Cash from every ticket of the group goes to the store's cash account as one sum.
                thePay.CashAccount = Me.currentBoutique.compteEspece
                thePay.CashSum = Objets.xVal(totalEspece)
            End If
            ' A receipt is added only if at least one supported means of payment was found.
            ' Otherwise the invoice is left without a payment.
            If totalEspece > 0 Or cptPaymentCB > 0 Or cptPaymentTR > 0 Or cptPaymentCheque > 0 Then
                If thePay Is Nothing Or thePay.Add <> 0 Then
                    Throw (New ExceptionSysteme("Failed to add a payment " & ocomp.GetLastErrorDescription))
                End If
            End If

        Catch ex As Exception
            ' cpy is the running count of invoice and payment passes in this group at the time of
            ' failure.
            Throw New Exception("Ticket #" & cpy.ToString & " : " & ex.Message & ex.StackTrace)
        End Try

    End Sub


    Private Overloads Sub setCurrentBoutique(ByRef magasin As String)

    End Sub
    ''' <summary>
    ''' Updates a customer's running average basket with one more ticket of amount cout. Example: a
    ''' count of 4 and an average of 10 with cout 15 gives (4 × 10 + 15) / 5 = 11, and the count is
    ''' stored as 5.
    ''' </summary>
    Private Overloads Sub CalculPanierMoyen(ByVal client As String, ByVal ocomp As SAPbobsCOM.Company, ByVal cout As Double)
        Dim panierMoyen As Double
        Dim SQL As String
        Dim rs As SAPbobsCOM.Recordset
        Dim nbTicket As Integer
        Dim newnbTicket As Object

        ' Apostrophes in the code are doubled so that the code stays inside the SQL literal.
        SQL = "Select U_IXVINOR_B1E_EASYREST_NBTICKET, U_IXVINOR_B1E_EASYREST_PANMOY from OCRD where CardCode='" & Replace(client, "'", "''") & "'"
        rs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(SQL)
        ' The customer is updated only when exactly one row matches. Otherwise nothing is written.
        If rs.EoF = False AndAlso rs.RecordCount = 1 Then
            nbTicket = 0
            Dim oldPanierMoyen As Double = 0
            ' An empty field counts as 0 for both the count and the average.
            If Not rs.Fields.Item(0).Value = "" Then
                nbTicket = rs.Fields.Item(0).Value
            End If
            If Not rs.Fields.Item(1).Value = "" Then
                oldPanierMoyen = rs.Fields.Item(1).Value
            End If
            newnbTicket = nbTicket + 1
            panierMoyen = ((nbTicket * oldPanierMoyen) + cout) / newnbTicket

            ' The new count and average are written back as text literals into the two OCRD
            ' fields.
            rs.DoQuery("Update OCRD set U_IXVINOR_B1E_EASYREST_NBTICKET='" &
                       newnbTicket & "',U_IXVINOR_B1E_EASYREST_PANMOY='" & panierMoyen & "' where CardCode='" & Replace(client, "'", "''") & "' --")
        End If

    End Sub

    ''' <summary>
    ''' Returns the OITM TreeType of the item, read by SBOTools.GetSelect. The code is passed
    ''' through Objets.StrClean before it goes into the SQL.
    ''' </summary>
    Public Function GetTreeTypeItem(ByVal itemcode As String) As String
        Dim SQL As String

        SQL = "SELECT TreeType FROM OITM WHERE ItemCode = '" & Objets.StrClean(itemcode, False) & "'"

        Return SBOTools.GetSelect(SQL)

    End Function

    ''' <summary>
    ''' Any tree type other than "N" counts as a bill of materials here.
    ''' </summary>
    Public Function isTreeTypeItem(ByVal itemcode As String) As Boolean


        Return GetTreeTypeItem(itemcode) <> "N"


    End Function


    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        'Pas implémenté pour ce format
        'Le fichier produit doit aller en base...
    End Sub
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        'Pas implémenté pour ce format
        'Le fichier produit doit aller en base...
    End Sub
    ''' <summary>
    ''' The file-line getters here and below return 0 or "" because this format posts its documents
    ''' itself and does not expose lines to the framework.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return 0
    End Function
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return ""
    End Function
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' The test is case-sensitive, so ".CSV" is rejected along with every other extension.
        If Me.Item(0).EndsWith(".csv") Then
            Return "FC"
        End If
        Throw New Exception("Fichier non géré par ce format")
    End Function
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return ""
    End Function
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function
    ''' <summary>Cette fonction n'est pas implémentée pour ce format</summary>
    ''' <remarks></remarks>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        'Pas implémenté pour ce format
        'Le fichier produit doit aller en base...
    End Sub
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Checks the client of each group against OCRD. GetSelectFromWhere returning "" means not
    ''' found. A missing client is recorded once per group it appears in, so one client with tickets
    ''' on two dates is listed twice.
    ''' </summary>
    Private Function VerificationPresenceClients() As Boolean
        Me.ClientsEnDefaut = New Collection
        Dim code As String
        Dim tpc As TicketsParClient
        Dim retour As Boolean = True
        For Each key As String In Me.htTicketsByClient.Keys()
            tpc = Me.htTicketsByClient.Item(key)
            code = tpc.Client
            ' The code is cleaned with StrClean and quoted before it goes into the where clause.
            If String.Compare(SBOTools.GetSelectFromWhere("CardCode", "OCRD", "CardCode", "'" & Objets.StrClean(code, False) & "'"), "") = 0 Then
                retour = False
                Me.ClientsEnDefaut.Add(code)
            End If
        Next
        Return retour
    End Function

    ''' <summary>
    ''' Checks every item code that each group reports through getArticles against OITM, and records
    ''' each code not found. Apostrophes are doubled for the SQL literal.
    ''' </summary>
    Private Function VerificationPresenceArticles() As Boolean
        Dim retour As Boolean = True
        Me.ArticlesEnDefaut = New Collection
        Dim tpc As TicketsParClient
        Dim Articles As Collection
        Dim code As String
        Dim where As String
        For Each key As String In Me.htTicketsByClient.Keys()
            tpc = Me.htTicketsByClient.Item(key)
            Articles = tpc.getArticles()
            For Each code In Articles


                where = "'" & Replace(code, "'", "''") & "'"

                If String.Compare(SBOTools.GetSelectFromWhere("ItemCode", "OITM", "ItemCode", where), "") = 0 Then
                    retour = False
                    Me.ArticlesEnDefaut.Add(code)
                End If
            Next
        Next
        Return retour

    End Function

    ''' <summary>
    ''' Builds the message shown when a check fails: missing items first, then missing customers,
    ''' each code on its own line, each block followed by two blank lines. The result is empty when
    ''' both lists are empty.
    ''' </summary>
    Private Function afficheErreur() As String
        Dim message As String = ""
        If Me.ArticlesEnDefaut.Count > 0 Then
            message = message & "Articles manquant :"
            message = message & vbCrLf
            Dim article As String
            For Each article In Me.ArticlesEnDefaut
                message = message & article
                message = message & vbCrLf
            Next
            message = message & vbCrLf
            message = message & vbCrLf
        End If
        If Me.ClientsEnDefaut.Count > 0 Then
            message = message & "Clients manquant :"
            message = message & vbCrLf
            Dim client As String
            For Each client In Me.ClientsEnDefaut
                message = message & client
                message = message & vbCrLf
            Next
            message = message & vbCrLf
            message = message & vbCrLf
        End If

        Return message
    End Function

    ''' <summary>
    ''' Loads positive batch quantities for every item named on a LIG line, using the store
    ''' warehouse only. The file is read again directly rather than from the parsed tickets, so
    ''' every LIG item gets an entry even if it is not batch-managed.
    ''' </summary>
    Private Sub ChargementStockArticles(ByVal ocomp As SAPbobsCOM.Company)
        Dim lignesFichiers() As String
        Dim lignesFichiersSplit() As String
        Dim ligneFichiers As String
        Dim unStockArticle As StockArticle

        ' Clearing first keeps stock from an earlier pass out of this run.
        Me.StockArticles.Clear()

        lignesFichiers = Me.FileString.Split(vbCr)
        For Each ligneFichiers In lignesFichiers
            lignesFichiersSplit = ligneFichiers.Split(vbPv)

            ' Lines without a separator, such as an empty trailing fragment, are skipped.
            If lignesFichiersSplit.Length > 1 Then
                ' The key is the trimmed item code. Batch lookups at 597 trim the code from the
                ' line as well.
                If lignesFichiersSplit(0).Trim = "LIG" And Not Me.StockArticles.ContainsKey(lignesFichiersSplit(1).Trim) Then
                    Me.StockArticles.Add(lignesFichiersSplit(1).Trim, New StockArticle(lignesFichiersSplit(1).Trim))
                End If
            End If
        Next

        Dim rs As SAPbobsCOM.Recordset
        'FAIRE UN PAR STOCK ARTICLE
        For Each unStockArticle In Me.StockArticles.Values()
            rs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Batch numbers and quantities come from OBTQ joined to OBTN on item and system
            ' number, restricted to the store warehouse and positive quantities, and ordered by
            ' expiry date.
            rs.DoQuery("SELECT T1.DistNumber, T0.Quantity, T1.ExpDate FROM OBTQ T0 INNER JOIN OBTN T1 on T0.SysNumber = T1.SysNumber and T0.ItemCode = T1.ItemCode WHERE WhsCode ='" & Replace(Me.currentBoutique.numSAP.Trim, "'", "''") & "' AND T0.Quantity > 0 AND T0.ItemCode = '" & Replace(unStockArticle.article, "'", "''") & "' ORDER BY T1.ExpDate ASC --")
            While Not rs.EoF
                ' Each batch is stored as batch number to quantity. Allocation later lowers these
                ' values or removes the entries.
                unStockArticle.stock.Add(rs.Fields.Item(0).Value, rs.Fields.Item(1).Value)
                rs.MoveNext()
            End While
        Next
    End Sub
End Class
