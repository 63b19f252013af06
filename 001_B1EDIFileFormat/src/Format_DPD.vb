Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

Public Class Format_DPD
    Inherits clsFormatsTransporteurs

    Public Sub New()
        FormatID = "DPD"
        FormatName = "Echanges Transporteur DPD"
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        SBOTools.SBOcomp = oCompany

        ' The field must exist before the seeding query below reads and writes U_OPT1_DPD_CODE.
        If Not SBOTools.UDFExists("OCRY", "OPT1_DPD_CODE") Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            With oUDF
                .TableName = "OCRY"
                .Name = "OPT1_DPD_CODE"
                .Description = "Code Pays (DPD)"
                .Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' The field allows 10 characters, but GetValidInfos rejects a DestPays longer than
                ' 3.
                .EditSize = 10

                If .Add <> 0 Then
                    modFileFormatTools.ReleaseComObject(oUDF)
                    Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
                End If
            End With

            ' The DI API expects metadata objects to be released before further metadata work on
            ' the company.
            modFileFormatTools.ReleaseComObject(oUDF)
        End If

        Dim DI = New SBOTools.DI.BusinessObjectManager
        Try
            Dim [oR] As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Seeding runs only while no country has a code, so codes edited later are never
            ' overwritten on a rerun. Countries missing from the list keep an empty code, and
            ' their shipments then fail the required DestPays check.
            [oR].DoQuery("SELECT 1 FROM OCRY where U_OPT1_DPD_CODE<>''")
            If [oR].EoF Then
                ' SQL Server ignores trailing spaces in = comparisons, so 'FR  ' still matches
                ' Code 'FR'.
                [oR].DoQuery("Update OCRY SET U_OPT1_DPD_CODE = V.DPD
from OCRY T0 
INNER JOIN (SELECT 'DE' SAP, 'D' DPD UNION ALL 
SELECT 'AD' SAP, 'AND' DPD UNION ALL 
SELECT 'AT' SAP, 'A' DPD UNION ALL 
SELECT 'BE' SAP, 'B' DPD UNION ALL 
SELECT 'BA' SAP, 'BA' DPD UNION ALL 
SELECT 'BG' SAP, 'BG' DPD UNION ALL 
SELECT 'HR' SAP, 'CRO' DPD UNION ALL 
SELECT 'DK' SAP, 'DK' DPD UNION ALL 
SELECT 'ES' SAP, 'E' DPD UNION ALL 
SELECT 'EE' SAP, 'EST' DPD UNION ALL 
SELECT 'FI' SAP, 'SF' DPD UNION ALL 
SELECT 'FR  ' SAP, 'F' DPD UNION ALL 
SELECT 'MC' SAP, 'F' DPD UNION ALL 
SELECT 'GB' SAP, 'GB' DPD UNION ALL 
SELECT 'EL' SAP, 'GR' DPD UNION ALL 
SELECT 'GG' SAP, 'GG' DPD UNION ALL 
SELECT 'HU' SAP, 'H' DPD UNION ALL 
SELECT 'IM' SAP, 'IM' DPD UNION ALL 
SELECT 'IE' SAP, 'IRL' DPD UNION ALL 
SELECT 'IT' SAP, 'I' DPD UNION ALL 
SELECT 'JE' SAP, 'JE' DPD UNION ALL 
SELECT 'LV' SAP, 'LET' DPD UNION ALL 
SELECT 'LI' SAP, 'LIE' DPD UNION ALL 
SELECT 'LT' SAP, 'LIT' DPD UNION ALL 
SELECT 'LU' SAP, 'L' DPD UNION ALL 
SELECT 'NO' SAP, 'N' DPD UNION ALL 
SELECT 'NL' SAP, 'NL' DPD UNION ALL 
SELECT 'PL' SAP, 'PL' DPD UNION ALL 
SELECT 'PT' SAP, 'P' DPD UNION ALL 
SELECT 'CZ' SAP, 'CZ' DPD UNION ALL 
SELECT 'RO' SAP, 'RO' DPD UNION ALL 
SELECT 'RS' SAP, 'RS' DPD UNION ALL 
SELECT 'SK' SAP, 'SK' DPD UNION ALL 
SELECT 'SI' SAP, 'SLO' DPD UNION ALL 
SELECT 'SE' SAP, 'S' DPD UNION ALL 
SELECT 'CH' SAP, 'CH' DPD ) V on T0.Code= V.SAP ")
            End If
        Finally
            If DI IsNot Nothing Then DI.Dispose()
        End Try

    End Sub

    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        ' The function is created only when absent. A customised function therefore survives
        ' reinstalls, and changes to this text never reach an existing database. Column aliases
        ' must match Enr_V100 property names. DPDCompte, which GetValidInfos requires, is not
        ' among the columns returned here. The inner joins drop delivery notes that have no DLN7
        ' row or whose ship-to country is missing from OCRY.
        If Not ADOTools.FunctionExists(cn, cn.DefaultDatabase, "OPT1_EDI_fnGetInfoDPD") Then
            ' Ajout de la function qui retounera les informations DocLignes à mapper dans le template 110.
            cn.Execute("CREATE FUNCTION OPT1_EDI_fnGetInfoDPD (@ObjType nvarchar(100) , @DocEntry int) 
Returns Table as 
-- Fonction paramétrable permettant de mapper les informations à transmettre à la station DPD 
-- Info gérées (O)=Obligatoire : 
-- General : RefCli1 (O) , DPDCompte, DPDRelais, RefCli2, PoidsKG, Valeur, CommandeNo 
-- Destinataire : DestNom (O), DestCP(O), DestVille(O),DestRue(O),DestPays(O), DestAdresse1 , DestAdresse2 , DestAdresse3 , DestAdresse4 , DestAdresse5 ,  DestTel , DestMail , DestGSM 
-- Expéditeur : ExpNom , ExpAdresse1 , ExpCP , ExpVille , ExpRue, ExpPays , ExpTel, ExpMail , ExpGSM 
-- InfoLivraion :  LivCom1 , LivCom2 , LivCom3 , LivCom4 , ExpDate ,CodeBarre , ConsoCode 
-- Option Predict :  Predict (+ = Actif), PredictContact , DigiCode1 , DigiCode2 , InterCom 
Return SELECT Cast(T0.DocNum as nvarchar(20)) as 'RefCli1', T0.CardCode 'DestNom', 
T12.StreetS 'DestRue', T12.CityS 'DestVille', T12.ZipCodeS 'DestCP', OCRY.U_OPT1_DPD_CODE 'DestPays' 
FROM ODLN T0 INNER JOIN DLN12 T12 on T0.DocEntry = T12.DocEntry 
INNER JOIN DLN7 T7 on T0.DocEntry = T7.DocEntry 
INNER JOIN OCRY on OCRY.Code = T12.CountryS 
WHERE @ObjType='15' and T0.DocEntry =  @DocEntry ")

        End If

    End Sub

    ''' <summary>
    ''' Holds the parsed CSV. The outer key is the 1-based line number and the inner key is the
    ''' 1-based field position. Line numbers still advance over empty lines, so the keys can have
    ''' gaps.
    ''' </summary>
    Dim FileContent As New Dictionary(Of Integer, Dictionary(Of Integer, String))
    Private Const Col_NoFacture As Integer = 2
    Private Const Col_DateFacture As Integer = 3
    Private Const Col_NoCompte As Integer = 6
    Private Const Col_SCompteAG As Integer = 7
    Private Const Col_SCompte As Integer = 8
    Private Const Col_Expediteur As Integer = 9
    Private Const Col_Destinataire As Integer = 14
    Private Const Col_NoColis As Integer = 19

    Private Const Col_RefClient1 As Integer = 21
    Private Const Col_RefClient2 As Integer = 22
    Private Const Col_RefClient3 As Integer = 23


    Private Const Col_Poids As Integer = 26
    Private Const Col_PrixTotal As Integer = 36
    Protected Overrides Sub OpenFile()

        FileContent.Clear()

        Dim DataFile As IO.StreamReader = New IO.StreamReader(Dir & "\" & Me(0))
        Dim LineStr As String = DataFile.ReadLine
        Dim LineNum As Integer = 1
        While LineStr IsNot Nothing
            ' Analyse de la ligne
            Dim pos As Integer = 1
            Dim InfoStr As String
            ' traitement des doubles guillemets pour les conserver malgré le remplacement par la suite.
            LineStr = LineStr.Replace("""""""", """&guil&")
            LineStr = LineStr.Replace("""""", "&guil&")
            ' An empty line adds no entry. A trailing separator adds no empty last field, so a;b;
            ' gives two fields, not three.
            While LineStr.Length > 0
                If LineStr.StartsWith("""") Then
                    ' Contenu entre guillemets
                    If LineStr.IndexOf("""", 1) >= 0 Then
                        InfoStr = LineStr.Substring(1, LineStr.IndexOf("""", 1) - 1)
                        ' Adding 2 skips the closing quote and the separator after it. Math.Min
                        ' keeps the index in range when the quoted field ends the line. For
                        ' example, "ab";c yields ab and leaves c for the next field.
                        LineStr = LineStr.Substring(Math.Min(LineStr.IndexOf("""", 1) + 2, LineStr.Length))
                    Else
                        InfoStr = LineStr.Substring(1)
                        LineStr = ""
                    End If
                Else
                    If LineStr.IndexOf(";") >= 0 Then
                        InfoStr = LineStr.Substring(0, LineStr.IndexOf(";"))
                        LineStr = LineStr.Substring(LineStr.IndexOf(";") + 1)
                    Else
                        InfoStr = LineStr
                        LineStr = ""
                    End If
                End If

                ' The entry is created at the first field, so only lines with at least one field
                ' get a key.
                If Not FileContent.ContainsKey(LineNum) Then FileContent.Add(LineNum, New Dictionary(Of Integer, String))

                FileContent(LineNum).Add(pos, InfoStr.Replace("&guil&", """"))

                pos += 1
            End While
            ' lecture de la ligne suivante
            LineStr = DataFile.ReadLine
            LineNum += 1

        End While
        DataFile.Close()


    End Sub
    ''' <summary>
    ''' Informe si le format est géré par un helper
    ''' </summary>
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
    ''' Retourne le nombre de documents traités
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        ' Each file yields a single document.
        Return 1
    End Function
    ''' <summary>
    ''' Extraction d'un document du fichier
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        If GetDocType(0, Nothing) = "FF" Then

            ' OpenFile fills FileContent first. The raw pass below numbers lines the same way, so
            ' FileContent(LineNum) describes the line being copied.
            OpenFile()

            Dim sr As System.IO.StreamReader
            If pEncoding Is Nothing Then
                sr = New System.IO.StreamReader(Dir & "\" & Me(0))
            Else
                sr = New System.IO.StreamReader(Dir & "\" & Me(0), pEncoding)
            End If




            Dim LineNum As Integer = 1
            Dim ListFile As New Hashtable

            Dim line As String = sr.ReadLine
            While Not line Is Nothing
                ' Lines without an invoice-number field are left out of every output file.
                If FileContent.ContainsKey(LineNum) Then
                    If FileContent(LineNum).ContainsKey(Col_NoFacture) Then
                        Dim NoFacture As String
                        NoFacture = FileContent(LineNum)(Col_NoFacture).Trim
                        ' Each distinct invoice number gets one Unicode file named after it plus
                        ' "-SAV.csv". An existing file of that name is overwritten, not appended.
                        ' Raw lines are copied unchanged, quotes included.
                        If Not ListFile.ContainsKey(NoFacture) Then ListFile.Add(NoFacture, New System.IO.StreamWriter(Dir & "\" & CleanNomChamp(NoFacture) & "-SAV.csv", False, System.Text.Encoding.Unicode))
                        CType(ListFile.Item(NoFacture), System.IO.StreamWriter).WriteLine(line)
                    End If
                End If
                LineNum += 1

                line = sr.ReadLine

            End While
            ' The writers stay open until every line is read, and closing them flushes their
            ' content.
            For Each oSW As System.IO.StreamWriter In ListFile.Values
                oSW.Close()
            Next

            sr.Close()
        Else
            Dim file As String
            file = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV" & Me(0).Substring(Me(0).LastIndexOf("."))
            If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
            If pEncoding Is Nothing Then
                System.IO.File.Copy(DirDest & Me(0), file)
            Else
                FileWrite(file, FileRead(DirDest & Me(0), pEncoding:=pEncoding), pEncoding:=System.Text.Encoding.Unicode)
            End If
        End If

    End Sub

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        ' Only the "LC" document type is exported. Any other type clears File and reports an
        ' error.
        If DocType.TypeCourt <> "LC" Then
            LastErrorString = "L'export de documents n'est géré que pour les documents commandes clients"
            Me.File.Clear()
            Exit Sub
        End If

        Dim [oR] As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Val keeps only the leading number, so "12x" queries 12 and a non-numeric DocEntry
        ' queries 0, which finds nothing. The '15' must match the @ObjType test in
        ' OPT1_EDI_fnGetInfoDPD, or no row comes back.
        [oR].DoQuery("SELECT * from OPT1_EDI_fnGetInfoDPD ('15' , " & CLng(Val(DocEntry)).ToString & ") ")
        If [oR].EoF Then
            LastErrorString = "Aucune données trouvées."
            Me.File.Clear()
            Exit Sub
        End If

        Dim file As String
        ' This is the header line of the version-110 template. One fixed-width record per row
        ' follows it.
        file = "$VERSION=110" & vbNewLine

        While Not [oR].EoF
            Dim Enr As New Enr_V100

            Try
                For i As Integer = 0 To [oR].Fields.Count - 1
                    With [oR].Fields.Item(i)
                        ' Columns are matched to Enr_V100 properties by name, ignoring case. A
                        ' column without a matching property is ignored.
                        Enr.SetVal(.Name, .Value)
                    End With
                Next
                Dim infoInvalide As String

                infoInvalide = Enr.GetValidInfos
                ' A single invalid row clears File and nothing is written, so the export is all or
                ' nothing.
                If infoInvalide <> "" Then
                    LastErrorString = infoInvalide
                    Me.File.Clear()
                    Exit Sub
                Else
                    file &= Enr.ToString
                End If


            Catch ex As Exception
                LastErrorString = ex.Message
                Me.File.Clear()
                Exit Sub
            End Try

            [oR].MoveNext()
        End While
        ' The name is the DocEntry plus a timestamp to the second.
        Me.Item(0) = DocEntry & "-" & Strings.Format$(Now(), "yyyyMMddHHmmss") & ".txt"
        ' ISO-8859-1 uses one byte per character, so byte offsets match the character positions
        ' built in Enr_V100.ToString. Characters outside Latin-1 are written as "?".
        FileWrite(Dir & "\" & Me.Item(0), file, pEncoding:=System.Text.Encoding.GetEncoding("iso-8859-1"))

    End Sub
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        ' Master data is disabled in the constructor, so this always throws.
        Throw New Exception("Ce format de fichier ne gére pas de données de base")
    End Sub
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer

    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return "0"
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' The check is case-sensitive, so a name ending in ".CSV" is rejected.
        If Me(0).EndsWith(".csv") Then
            Return "FF"
        Else
            Throw New Exception("Fichier non géré par ce format")
        End If
    End Function

    Public Overrides Function GetExtNum() As String

    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String

    End Function

    Public Overrides Function GetLinesCount() As Integer

    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New Exception("Ce format de fichier ne gére pas de données de base")
    End Sub
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType

        ' Only purchase invoices and purchase delivery notes can be built from this file.
        If GetDocType(0, ocomp) = "FF" AndAlso (Not (oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices) And Not (oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)) Then
            Throw New ExceptionSysteme("Il n'est pas possible de générer un document autres qu'une facture ou BL fournisseur a partir de ce fichier")
        End If

        OpenFile()

        Dim rs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        Dim Facture As Facture = Nothing
        ' This reads the existing line keys, so empty lines that leave gaps are skipped.
        ' A row with fewer fields than a Col_ index raises KeyNotFoundException.
        For Each i As Integer In FileContent.Keys
            Dim Ligne As clsFormatsTransporteurs.Facture.Fact_Line
            ' The header comes from the first row only. Invoice number, date and accounts on later
            ' rows are not read.
            If Facture Is Nothing Then
                ' Creation de l'entête de la facture
                Facture = New Facture("DPD", FileContent(i)(Format_DPD.Col_NoFacture))
                Try
                    ' Style 103 parses dd/mm/yyyy. Single quotes are doubled so the value stays
                    ' one string literal. A value SQL Server cannot convert ends in the Catch.
                    rs.DoQuery("SELECT CONVERT(datetime,'" & FileContent(i)(Format_DPD.Col_DateFacture).Replace("'", "''") & "',103)")
                    Facture.DateFacture = rs.Fields.Item(0).Value
                Catch ex As Exception
                    Throw New ExceptionPrestataire("La date de la facture n'est pas valide : " & FileContent(i)(Format_DPD.Col_DateFacture))
                End Try

                Facture.NoCompte = FileContent(i)(Format_DPD.Col_NoCompte)
                Facture.NoSCompte1 = FileContent(i)(Format_DPD.Col_SCompteAG)
                Facture.NoSCompte2 = FileContent(i)(Format_DPD.Col_SCompte)
            End If
            ' Creation de la ligne de facture
            Ligne = Facture(i)

            Ligne.Expediteur = FileContent(i)(Format_DPD.Col_Expediteur)
            Ligne.Destinataire = FileContent(i)(Format_DPD.Col_Destinataire)
            Ligne.NoColis = FileContent(i)(Format_DPD.Col_NoColis)
            Ligne.RefClient1 = FileContent(i)(Format_DPD.Col_RefClient1)
            Ligne.RefClient2 = FileContent(i)(Format_DPD.Col_RefClient2)
            Ligne.RefClient3 = FileContent(i)(Format_DPD.Col_RefClient3)
            Ligne.Poids = Objets.xVal(FileContent(i)(Format_DPD.Col_Poids))
            Ligne.PrixTotal = Objets.xVal(FileContent(i)(Format_DPD.Col_PrixTotal))
            ' The currency is always EUR, whatever the file holds.
            Ligne.Devise = "EUR"
        Next
        Return Facture.Save(ocomp, oDoc)
    End Function

    Private Class Enr_V100

        Public Property RefCli1 As String = ""
        Public Property RefCli2 As String = ""
        Public Property PoidsKG As Double = 0
        Public Property DestNom As String = ""
        Public Property DestAdresse1 As String = ""
        Public Property DestAdresse2 As String = ""
        Public Property DestAdresse3 As String = ""
        Public Property DestAdresse4 As String = ""
        Public Property DestAdresse5 As String = ""
        Public Property DestCP As String = ""
        Public Property DestVille As String = ""
        Public Property DestRue As String = ""
        Public Property DestPays As String = ""
        Public Property DestTel As String = ""
        Public Property DestMail As String = ""
        Public Property DestGSM As String = ""
        Public Property ExpNom As String = ""
        Public Property ExpAdresse1 As String = ""
        Public Property ExpCP As String = ""
        Public Property ExpVille As String = ""
        Public Property ExpRue As String = ""
        Public Property ExpPays As String = ""
        Public Property ExpTel As String = ""
        Public Property ExpMail As String = ""
        Public Property ExpGSM As String = ""
        Public Property LivCom1 As String = ""
        Public Property LivCom2 As String = ""
        Public Property LivCom3 As String = ""
        Public Property LivCom4 As String = ""
        Public Property ExpDate As DateTime
        Public Property DPDCompte As Integer = 0
        Public Property DPDRelais As String = ""
        Public Property CodeBarre As String = ""
        Public Property CommandeNo As String = ""
        Public Property Valeur As Double = 0
        Public Property ConsoCode As String = ""
        Public Property Predict As String = ""
        Public Property PredictContact As String = ""
        Public Property DigiCode1 As String = ""
        Public Property DigiCode2 As String = ""
        Public Property InterCom As String = ""

        ''' <summary>
        ''' Sets the public field or property whose name matches case-insensitively. members(0).Name
        ''' supplies the exact casing that GetField and GetProperty need. A value of the wrong type,
        ''' DBNull included, raises inside the Try, shows a message box and leaves the default in
        ''' place.
        ''' </summary>
        Public Sub SetVal(ByVal Name As String, ByVal Value As Object)
            Dim T As Type = Me.GetType
            Dim members As Reflection.MemberInfo() = T.GetMember(Name, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.CreateInstance)
            Try
                If members.Length > 0 Then
                    Select Case members(0).MemberType
                        Case System.Reflection.MemberTypes.Field
                            T.GetField(members(0).Name).SetValue(Me, Value)
                        Case System.Reflection.MemberTypes.Property
                            T.GetProperty(members(0).Name).SetValue(Me, Value, Nothing)
                    End Select
                End If
            Catch ex As StackOverflowException
                MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Returns "" when the record is valid. Missing required fields return at once, so length
        ''' errors are listed only after those are filled. Each length limit equals the field's
        ''' width in ToString, so a passing text field never shifts later positions.
        ''' </summary>
        Public Function GetValidInfos() As String
            Dim result As String = ""

            ' verification que les champs obligatoires sont remplis
            If RefCli1 = "" OrElse DestNom = "" OrElse DestCP = "" OrElse DestVille = "" OrElse DestRue = "" OrElse DestPays = "" OrElse DPDCompte = 0 Then
                result &= "Les champs suivants sont obligatoires : RefCli1, DestNom, DestCP, DestVille, DestRue, DestPays , DPDCompte"
                Return result
            End If
            ' verification des longueur max des champs, suivant definition du fichier
            If RefCli1.Length > 35 Then result &= "La valeur du champ RefCli1 est supperieur à 35 car." & vbNewLine
            If PoidsKG < 0 Then result &= "La valeur du champ Poids est inférieur à 0." & vbNewLine

            If DestNom.Length > 35 Then result &= "La valeur du champ DestNom est supperieur à 35 car." & vbNewLine
            If DestAdresse1.Length > 35 Then result &= "La valeur du champ DestAdresse1 est supperieur à 35 car." & vbNewLine
            If DestAdresse2.Length > 35 Then result &= "La valeur du champ DestAdresse2 est supperieur à 35 car." & vbNewLine
            If DestAdresse3.Length > 35 Then result &= "La valeur du champ DestAdresse3 est supperieur à 35 car." & vbNewLine
            If DestAdresse4.Length > 35 Then result &= "La valeur du champ DestAdresse4 est supperieur à 35 car." & vbNewLine
            If DestAdresse5.Length > 35 Then result &= "La valeur du champ DestAdresse5 est supperieur à 35 car." & vbNewLine
            If DestCP.Length > 10 Then result &= "La valeur du champ DestCP est supperieur à 10 car." & vbNewLine
            If DestVille.Length > 35 Then result &= "La valeur du champ DestVille est supperieur à 35 car." & vbNewLine
            If DestRue.Length > 35 Then result &= "La valeur du champ DestRue est supperieur à 35 car." & vbNewLine
            If DestPays.Length > 3 Then result &= "La valeur du champ DestPays est supperieur à 3 car." & vbNewLine
            If DestTel.Length > 20 Then result &= "La valeur du champ DestTel est supperieur à 20 car." & vbNewLine

            If ExpNom.Length > 35 Then result &= "La valeur du champ ExpNom est supperieur à 35 car." & vbNewLine
            If ExpAdresse1.Length > 35 Then result &= "La valeur du champ ExpAdresse1 est supperieur à 35 car." & vbNewLine
            If ExpCP.Length > 10 Then result &= "La valeur du champ ExpCP est supperieur à 10 car." & vbNewLine
            If ExpVille.Length > 35 Then result &= "La valeur du champ ExpVille est supperieur à 35 car." & vbNewLine
            If ExpRue.Length > 35 Then result &= "La valeur du champ ExpRue est supperieur à 35 car." & vbNewLine
            If ExpPays.Length > 3 Then result &= "La valeur du champ ExpPays est supperieur à 3 car." & vbNewLine
            If ExpTel.Length > 20 Then result &= "La valeur du champ ExpTel est supperieur à 20 car." & vbNewLine

            If LivCom1.Length > 35 Then result &= "La valeur du champ LivCom1 est supperieur à 35 car." & vbNewLine
            If LivCom2.Length > 35 Then result &= "La valeur du champ LivCom2 est supperieur à 35 car." & vbNewLine
            If LivCom3.Length > 35 Then result &= "La valeur du champ LivCom3 est supperieur à 35 car." & vbNewLine
            If LivCom4.Length > 35 Then result &= "La valeur du champ LivCom4 est supperieur à 35 car." & vbNewLine

            If CodeBarre.Length > 35 Then result &= "La valeur du champ CodeBarre est supperieur à 35 car." & vbNewLine
            If CommandeNo.Length > 35 Then result &= "La valeur du champ CommandeNo est supperieur à 35 car." & vbNewLine

            If Valeur < 0 Then result &= "La valeur du champ Valeur est inférieur à 0." & vbNewLine

            If RefCli2.Length > 35 Then result &= "La valeur du champ RefCli2 est supperieur à 35 car." & vbNewLine
            If ConsoCode.Length > 35 Then result &= "La valeur du champ ConsoCode est supperieur à 35 car." & vbNewLine
            If ExpMail.Length > 80 Then result &= "La valeur du champ ExpMail est supperieur à 80 car." & vbNewLine
            If ExpGSM.Length > 35 Then result &= "La valeur du champ ExpGSM est supperieur à 35 car." & vbNewLine
            If DestMail.Length > 80 Then result &= "La valeur du champ DestMail est supperieur à 80 car." & vbNewLine
            If DestGSM.Length > 35 Then result &= "La valeur du champ DestGSM est supperieur à 35 car." & vbNewLine

            If DPDRelais.Length > 8 Then result &= "La valeur du champ DPDRelais est supperieur à 8 car." & vbNewLine
            If Predict.Length > 1 Then result &= "La valeur du champ Predict est supperieur à 1 car." & vbNewLine
            If PredictContact.Length > 35 Then result &= "La valeur du champ PredictContact est supperieur à 35 car." & vbNewLine
            If DigiCode1.Length > 10 Then result &= "La valeur du champ DigiCode1 est supperieur à 10 car." & vbNewLine
            If DigiCode2.Length > 10 Then result &= "La valeur du champ DigiCode2 est supperieur à 10 car." & vbNewLine
            If InterCom.Length > 10 Then result &= "La valeur du champ InterCom est supperieur à 10 car." & vbNewLine

            Return result

        End Function

        ''' <summary>
        ''' Builds one 1634-character record followed by CR LF. Every Append must keep its exact
        ''' width, or all later positions move.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim r As New System.Text.StringBuilder
            ' du pos 1 à 35 RefCli1 , remplissage avec espace à droite
            r.Append(RefCli1.PadRight(35, " "c))
            ' du pos 36 à 37 Code de service, non utilisé, remplissage avec espace à droite
            r.Append("  ")
            '  du pos 38 à 45 Poids (en centieme de Kg), remplissage avec zéro à gauche
            If PoidsKG <> 0 Then
                ' The weight is written in hundredths of a kilogram, so 12.5 kg becomes 00001250.
                ' CInt rounds half to even. A weight of 1,000,000 kg or more gives nine digits and
                ' shifts every later field.
                r.Append(CInt(PoidsKG * 100).ToString.PadLeft(8, "0"c))
            Else
                ' A zero weight is left blank rather than zero-filled.
                r.Append("".PadLeft(8, " "c))
            End If

            ' Du pos 46 à 60 , code à barre expéditeur, rempli si utilisé, sinon plutôt champ ExpCodeBarre
            r.Append(" ".PadLeft(15, " "c))
            ' du pos 61 à 95 DestNom , remplissage avec espace à droite
            r.Append(DestNom.PadRight(35, " "c))
            ' du pos 96 à 130 DestAdresse1 , remplissage avec espace à droite
            r.Append(DestAdresse1.PadRight(35, " "c))
            ' du pos 131 à 165 DestAdresse2 , remplissage avec espace à droite
            r.Append(DestAdresse2.PadRight(35, " "c))
            ' du pos 166 à 200 DestAdresse3 , remplissage avec espace à droite
            r.Append(DestAdresse3.PadRight(35, " "c))
            ' du pos 201 à 235 DestAdresse4 , remplissage avec espace à droite
            r.Append(DestAdresse4.PadRight(35, " "c))
            ' du pos 236 à 270 DestAdresse5 , remplissage avec espace à droite
            r.Append(DestAdresse5.PadRight(35, " "c))
            ' du pos 271 à 280 DestCP , remplissage avec espace à droite
            r.Append(DestCP.PadRight(10, " "c))
            ' du pos 281 à 315 DestVille , remplissage avec espace à droite
            r.Append(DestVille.PadRight(35, " "c))
            ' du pos 316 à 325 DestIsoCP , obligatoire seulement pour l'Allemagne (D-ou non), remplissage avec espace à droite
            r.Append(" ".PadLeft(10, " "c))
            ' du pos 326 à 360 DestRue , remplissage avec espace à droite
            r.Append(DestRue.PadRight(35, " "c))
            ' du pos 361 à 370 Ne contient que "123" destnation autres pays que BFE (en cas d'auto affranchissement), remplissage avec espace à droite
            r.Append(" ".PadLeft(10, " "c))
            ' du pos 371 à 373 DestPays (ISO des pays), remplissage avec espace à droite
            r.Append(DestPays.PadRight(3, " "c))
            '  du pos 374 à 393 DestTel , remplissage avec espace à droite
            r.Append(DestTel.PadRight(20, " "c))
            ' du 394 au 418 , twinning number, non utilisé, rempli avec espace
            r.Append(" ".PadLeft(25, " "c))
            ' du pos 419 à 453 ExpNom , remplissage avec espace à droite
            r.Append(ExpNom.PadRight(35, " "c))
            ' du pos 454 à 488 ExpAdresse1 , remplissage avec espace à droite
            r.Append(ExpAdresse1.PadRight(35, " "c))
            ' du pos 489 à 523 ExpAdresse2 , non géré, et rempli à blanc
            r.Append(" ".PadRight(35, " "c))
            ' du pos 524 à 558 ExpAdresse3 , non géré, et rempli à blanc
            r.Append(" ".PadRight(35, " "c))
            ' du pos 559 à 593 ExpAdresse4 , non géré, et rempli à blanc
            r.Append(" ".PadRight(35, " "c))
            ' du pos 594 à 628 ExpAdresse5 , non géré, et rempli à blanc
            r.Append(" ".PadRight(35, " "c))
            ' du pos 629 à 638 ExpCP  , remplissage avec espace à droite
            r.Append(ExpCP.PadRight(10, " "c))
            ' du pos 639 à 673 ExpVille , remplissage avec espace à droite
            r.Append(ExpVille.PadRight(35, " "c))
            ' du pos 674 à 683 ExpIsoCP , obligatoire seulement pour l'Allemagne (D-ou non) pour export à l'étranger, non utilisé, remplissage avec espace à droite
            r.Append(" ".PadLeft(10, " "c))
            ' du pos 684 à 718 ExpRue  , remplissage avec espace à droite
            r.Append(ExpRue.PadRight(35, " "c))
            ' du pos 719 à 728 Ne contient que "123" expéditeur autres pays que BFE (en cas d'auto affranchissement), remplissage avec espace à droite
            r.Append(" ".PadLeft(10, " "c))
            ' du pos 729 à 731 ExpPays (ISO des pays), remplissage avec espace à droite
            r.Append(ExpPays.PadRight(3, " "c))
            '  du pos 732 à 751 ExpTel , remplissage avec espace à droite
            r.Append(ExpTel.PadRight(20, " "c))

            ' du pos 752 à 761 expediteur_station nombre max de 10 caracteres, non géré , remplissage avec espace à droite
            r.Append(" ".PadLeft(10, " "c))
            ' du pos 762 à 796 LivCom1 , remplissage avec espace à droite
            r.Append(LivCom1.PadRight(35, " "c))
            ' du pos 797 à 831 LivCom2 , remplissage avec espace à droite
            r.Append(LivCom2.PadRight(35, " "c))
            ' du pos 832 à 866 LivCom3 , remplissage avec espace à droite
            r.Append(LivCom3.PadRight(35, " "c))
            ' du pos 867 à 901 LivCom4 , remplissage avec espace à droite
            r.Append(LivCom4.PadRight(35, " "c))
            ' pos 902 à 911 Date expedition jour/mois/annee  , remplissage avec espace à droite
            If ExpDate <> Nothing Then
                ' ExpDate is compared with DateTime.MinValue, its value when the query supplies
                ' none. The "/" in the pattern is the current culture's date separator.
                r.Append(Strings.Format$(ExpDate, "dd/MM/yyyy"))
            Else
                r.Append(" ".PadLeft(10, " "c))
            End If
            ' pos 912 à 919 Compte Dpd, remplissage avec zéro à gauche
            If DPDCompte <> 0 Then
                ' The account is zero-filled to 8 digits, so 1234 becomes 00001234.
                r.Append(DPDCompte.ToString.PadLeft(8, "0"c))

            Else
                r.Append(" ".PadLeft(8, " "c))
            End If

            ' pos 920 à 954 CodeBarre , remplissage avec espace à droite
            r.Append(CodeBarre.PadRight(35, " "c))
            ' pos 955 à 989 CommandeNo , remplissage avec espace à droite
            r.Append(CommandeNo.PadRight(35, " "c))
            ' pos 990 à 1018 non utilisé , remplissage avec espace à droite
            r.Append(" ".PadLeft(29, " "c))
            ' pos 1019 à 1027 Valeur , remplissage avec zéro à gauche
            If Valeur <> 0 Then
                ' Format$ uses the culture's decimal separator, hence the comma swap. 12.5 gives
                ' 00012.50, and 0.5 gives 000000.50 because "#" drops the leading zero. Values of
                ' 1,000,000 or more exceed 9 characters.
                r.Append(Strings.Format$(Valeur, "#.00").Replace(",", ".").PadLeft(9, "0"c))
            Else
                r.Append(" ".PadLeft(9, " "c))
            End If

            ' pos 1028 à 1035 non utilisé , remplissage avec espace à droite
            r.Append(" ".PadLeft(8, " "c))

            ' pos 1036 à 1070 RefCli , remplissage avec espace à droite
            r.Append(RefCli2.PadRight(35, " "c))
            ' 1071 Rempli avec espace
            r.Append(" ")
            ' pos 1072 à 1106 conso_Code , remplissage avec espace à droite
            r.Append(ConsoCode.PadRight(35, " "c))
            ' pos 1107 à 1116 Email_Aff , remplissage avec espace à droite
            r.Append(" ".PadLeft(10, " "c))
            ' pos 1117 à 1196 Email expediteur , remplissage avec espace à droite
            r.Append(ExpMail.PadRight(80, " "c))
            ' pos 1197 à 1231 GSM expediteur , remplissage avec espace à droite
            r.Append(ExpGSM.PadRight(35, " "c))
            ' pos 1232 à 1311 Email destinataire , remplissage avec espace à droite
            r.Append(DestMail.PadRight(80, " "c))
            ' pos 1312 à 1346 GSM destinataire , remplissage avec espace à droite
            r.Append(DestGSM.PadRight(35, " "c))
            '  pos 1347 à 1442 / non utilisé, remplissage avec espace à droite
            r.Append(" ".PadLeft(96, " "c))
            ' pos 1443 à 1450 relais DPD , remplissage avec espace à droite
            r.Append(DPDRelais.PadRight(8, " "c))
            ' 1451  à 1563 non utilisé, rempli à blanc
            r.Append(" ".PadLeft(113, " "c))
            ' 1564 à 1567 SBCcods CLUB des CLUBS,valeur : 9999
            r.Append("    ")
            ' 1568 . délimiteur non utilisé
            r.Append(" ")
            ' 1569  Indication  de  prédiction (Predict)
            r.Append(Predict.PadLeft(1, " "c))
            ' PredictContact Nom de contact prévenir en cas interphone en panne/ domicile fermé 1570 à 1604
            r.Append(PredictContact.PadRight(35, " "c))
            ' DigiCode1 Digicode 1605 à 1614
            r.Append(DigiCode1.PadRight(10, " "c))
            ' DigiCode2 Digicode 1615 à 1624
            r.Append(DigiCode2.PadRight(10, " "c))
            ' InterCom Interphone 1625 à 1634
            r.Append(InterCom.PadRight(10, " "c))
            ' 1635 à 1636 fin d'enregistrement
            r.Append(vbNewLine)
            Return r.ToString
        End Function
    End Class
End Class
