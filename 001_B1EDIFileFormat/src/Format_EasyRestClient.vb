' Reads an EasyRest customer CSV and creates each customer it does not already find as a business
' partner, with its addresses and contacts. ImportMasterData opens one SBOTools transaction,
' checks the "FMT;CLI_1.0" header and loads the shop named on the second line. It then has
' ExtractCLI_1_0 group the record lines into Client objects and passes them to ajoutClient.
' ajoutClient builds each new partner through the DI API. Any exception rolls back the whole file.
' Extract keeps a "-SAV.csv" copy of the source, and the document-related overrides are empty or
' return neutral values.
Imports SAPbobsCOM
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports System.Text

Public Class Format_EasyRestClient
    Inherits clsFileFormatType

    ''' <summary>
    ''' Field separator used for every split of a file line; the files are semicolon-separated.
    ''' </summary>
    Private Const vbPv As Char = ";"

    ''' <summary>
    ''' Filled by ImportMasterData from field 1 of the file's second line, before the customer lines
    ''' are parsed.
    ''' </summary>
    Public boutiqueCourante As EasyRestTools.Boutique


    ''' <summary>
    ''' Only isMasterDataEnabled is True, which matches ImportMasterData doing the work while
    ''' CreateDocument returns Ignore.
    ''' </summary>
    Public Sub New()
        FormatID = "EasyRestClient"
        FormatName = "EasyRest export de clients"
        isExportable = False
        isImportable = False
        isConcatenable = False
        isMasterDataEnabled = True
    End Sub

    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copie originale
    ''' </summary>
    ''' <param name="DirDest"></param>
    ''' <param name="docNum"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As Encoding = Nothing)
        ' Backup name is the source name without its last extension plus "-SAV.csv", e.g.
        ' "clients.csv" gives DirDest & "clients-SAV.csv". DirDest is concatenated as is, so it
        ' must end with a path separator. A name with no dot makes LastIndexOf return -1, and
        ' Substring then throws.
        Dim sSauv As String = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "-SAV.csv"

        If IO.File.Exists(sSauv) Then
            IO.File.Delete(sSauv)
        End If

        ' Without an encoding the bytes are copied unchanged; with one, the text is decoded with
        ' pEncoding and rewritten as UTF-16 (Encoding.Unicode).
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me.Item(0), sSauv)
        Else
            Objets.FileWrite(sSauv, _
                             Objets.FileRead(DirDest & Me.Item(0), False, True, pEncoding, False), _
                             False, False, Encoding.Unicode)
        End If


    End Sub

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        'Pas de format de document
        Return en_ResultType.Ignore
    End Function

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        'Pas de format de document
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        'Pas de format fournisseur
    End Sub

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        'Non utilisé
        Return 0
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        'Non utilisé
        Return ""
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        'Non utilisé
        Return 0
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' The only check is a case-sensitive ".csv" suffix on the first file, so "X.CSV" throws.
        If Me.Item(0).EndsWith(".csv") Then 'FICHIER INVENTAIRE
            Return "TS"
        Else
            Throw New Exception("Fichier non géré par ce format")
        End If
    End Function

    Public Overrides Function GetExtNum() As String
        'inutilisé
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        'inutilisé
        Return ""
    End Function

    Public Overrides Function GetLinesCount() As Integer
        'inutilisé
        Return 0
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        'inutilisé Format
        Return 0
    End Function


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
    ''' Importation des données client
    ''' </summary>
    ''' <param name="oComp"></param>
    ''' <param name="CptOk"></param>
    ''' <param name="cptErr"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

        ' The transaction opens before the Try, so each path below must end it: it is committed
        ' after a successful import and rolled back in the other branches and in the Catch.
        SBOTools.StartTransaction()
        Dim lines() As String
        Dim fields() As String
        Dim fieldsES() As String
        Dim clients As Collection

        Try
            ' GetDocType either returns "TS" or throws, so this test only fails through the Catch.
            If GetDocType(0, Nothing) = "TS" Then
                OpenFile()

                lines = Split(Me.FileString, vbCrLf)
                fields = Split(lines(0), vbPv)
                If fields(0).Trim = "FMT" Then
                    Select Case fields(1)
                        Case "CLI_1.0"
                            fieldsES = Split(lines(1), vbPv)
                            boutiqueCourante = EasyRestTools.LoadDataBoutique(oComp, fieldsES(1))
                            clients = Me.ExtractCLI_1_0(lines)

                            'On ajoute les nouveaux clients

                            ajoutClient(oComp, clients)

                            SBOTools.EndTransaction()


                            ' Counts one success per file, not per customer created.
                            CptOk += 1
                        ' An unknown version or a missing FMT header is counted as an error and
                        ' rolled back quietly, without raising an exception the way the Catch path
                        ' does.
                        Case Else
                            cptErr += 1
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                    End Select

                Else
                    cptErr += 1
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                End If
            End If


        Catch ex As Exception
            ' Rollback here undoes every partner ajoutClient has already added from this file,
            ' since they all share the transaction.
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
            cptErr += 1
            Me.LastErrorString = ex.Message

            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)

        End Try
    End Sub


    ''' <summary>
    ''' Walks lines from index 2 and groups them into clients. An "ENT" line closes the current
    ''' client and opens a new one (field 1 code, field 2 name). "CNT" and "ADR" lines attach to the
    ''' client currently open, and any other tag is ignored. Example: ENT;C1;A /
    ''' ADR;FAC;Siege;l1;l2;75001;V / ENT;C2;B gives two clients, C1 with one address and C2 with
    ''' none.
    ''' </summary>
    Private Function ExtractCLI_1_0(ByRef FileStringSplit() As String) As Collection
        Dim clients As New Collection
        Dim client As New EasyRestTools.Client
        Dim lines() As String

        For i As Integer = 2 To FileStringSplit.Length - 1
            lines = FileStringSplit(i).Split(vbPv)
            ' The first record line is taken as a client header whatever its tag, so a file whose
            ' first record is not "ENT" still opens a client from fields 1 and 2.
            If i = 2 Then

                client.nom = lines(2)
                client.code = lines(1)
                client.adresses = New Collection
                client.contacts = New Collection

            Else

                Select Case lines(0).Trim
                    Case "ENT"
                        clients.Add(client)
                        client = New EasyRestTools.Client
                        client.nom = lines(2)
                        client.code = lines(1)
                        client.adresses = New Collection
                        client.contacts = New Collection
                    Case "CNT"
                        Dim cnt As New EasyRestTools.Contact
                        cnt.nom = lines(2)
                        cnt.prenom = lines(1)
                        cnt.email = lines(4)
                        cnt.telephone = lines(3)
                        client.contacts.Add(cnt)
                    Case "ADR"
                        Dim adr As New EasyRestTools.Adresse
                        adr.cp = lines(5)
                        adr.ligne1 = lines(3)
                        adr.ligne2 = lines(4)
                        adr.nom = lines(2)
                        adr.type = lines(1)
                        adr.ville = lines(6)
                        client.adresses.Add(adr)

                End Select
            End If

            ' The open client is only pushed when the last array element is reached. A trailing
            ' CRLF yields an empty last line, which matches no tag and still triggers this push.
            If i = FileStringSplit.Length - 1 Then
                clients.Add(client)
            End If
        Next

        Return clients

    End Function

    ''' <summary>
    ''' Creates one customer business partner per client not already present, copying addresses and
    ''' contacts into the partner's line collections. Partners are added one by one, and the first
    ''' failed Add stops the loop.
    ''' </summary>
    Private Sub ajoutClient(ByRef oComp As SAPbobsCOM.Company, ByRef clients As Collection)

        Dim oBpl As SAPbobsCOM.BusinessPartners

        Dim client As EasyRestTools.Client
        Dim c As Integer

        ' Clients that VerificationPresenceClient reports as present are skipped. Each new client
        ' gets a BusinessPartners object of its own, so no line of the one before stays on it.
        For Each client In clients

            If Not EasyRestTools.VerificationPresenceClient(oComp, client.code) Then
                oBpl = CType(oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners), SAPbobsCOM.BusinessPartners)
                oBpl.CardCode = client.code
                oBpl.CardName = client.nom
                oBpl.CardType = BoCardTypes.cCustomer

                c = 0
                Dim adresse As EasyRestTools.Adresse
                For Each adresse In client.adresses

                    If c > 0 Then
                        oBpl.Addresses.Add()
                    End If

                    oBpl.Addresses.AddressName = adresse.nom
                    ' Both EasyRest address lines go into the single Street field, separated by
                    ' CRLF.
                    oBpl.Addresses.Street = adresse.ligne1 & vbCrLf & adresse.ligne2
                    oBpl.Addresses.City = adresse.ville
                    oBpl.Addresses.ZipCode = adresse.cp

                    ' "FAC" (trimmed) makes a bill-to address; any other type, including an empty
                    ' one, becomes ship-to.
                    If adresse.type.Trim = "FAC" Then
                        oBpl.Addresses.AddressType = BoAddressType.bo_BillTo
                    Else
                        oBpl.Addresses.AddressType = BoAddressType.bo_ShipTo
                    End If


                    ' After the last address one more Add() is called. With 2 addresses this
                    ' happens when c = 1.
                    If c = client.adresses.Count - 1 Then
                        oBpl.Addresses.Add()
                    End If

                    c += 1
                Next

                c = 0

                Dim contact As EasyRestTools.Contact
                For Each contact In client.contacts

                    If c > 0 Then
                        oBpl.ContactEmployees.Add()
                    End If

                    ' Name is built as first name, space, last name, while FirstName and LastName
                    ' also keep the parts separately.
                    oBpl.ContactEmployees.Name = contact.prenom & " " & contact.nom
                    oBpl.ContactEmployees.E_Mail = contact.email
                    oBpl.ContactEmployees.FirstName = contact.prenom
                    oBpl.ContactEmployees.LastName = contact.nom
                    oBpl.ContactEmployees.Phone1 = contact.telephone

                    If c = client.adresses.Count - 1 Then
                        oBpl.Addresses.Add()
                    End If

                    c += 1
                Next

                ' A non-zero return from Add raises ExceptionSysteme, which reaches
                ' ImportMasterData's Catch and rolls back the whole file.
                If oBpl.Add <> 0 Then
                    Throw New ExceptionSysteme("Failed to add an business partner")

                End If
            End If

        Next

    End Sub
End Class
