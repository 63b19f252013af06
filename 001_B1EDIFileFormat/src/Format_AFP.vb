' Imports tab-separated text files, with one record per carriage return, and turns them into
' documents of type "LC" in the EDI staging area used by the BASEEDI format. Each reader first
' calls OpenFile, which fills the shared FileString that DocCount, Extract, GetItemCode,
' GetQuantity and CreateDocument all parse. In the first record, field 2 must be "F"; fields 0, 1,
' 3, 4 and 5 supply the header, and every record supplies a document line from field 9 (item) and
' field 8 (quantity). Prices come from the BASEEDI pricing rule, so BASEEDI must be installed and
' registered, which CheckInstall and CheckSQLInstall ensure.
Imports System.IO
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

'''<summary>
'''Format AFP
'''</summary>
Public Class Format_AFP

    Inherits clsFileFormatType

    ''' -------------------------------------------------------------------------------
    ''' Propriétés
    ''' -------------------------------------------------------------------------------
    Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Declares the format's capabilities: it can be imported but not exported, files cannot be
    ''' concatenated, and it takes no part in master data import.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        FormatID = "AFP"
        FormatName = "AFP"
        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    ''' -------------------------------------------------------------------------------
    ''' Controles d'installation du format de fichier
    ''' * Vérifie l'existence d'articles dans la table des articles
    ''' -------------------------------------------------------------------------------
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        ' The base checks run first, then the field definitions in Format_AFP.o1umd from the
        ' application folder are installed. Then a new Format_BaseEDI runs its own checks, because
        ' CreateDocument builds its documents with the BASEEDI classes.
        MyBase.CheckInstall(oCompany)
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_AFP.o1umd")
        Dim oFF As New Format_BaseEDI
        oFF.CheckInstall(oCompany)
    End Sub

    ''' -------------------------------------------------------------------------------
    ''' Ce format de fichier prend en charge l'intégration des taxes
    ''' -------------------------------------------------------------------------------
    Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            ' CreateDocument combines this with the caller's flag (withImportTaxes AndAlso
            ' pSubtractTaxes), so the caller's pSubtractTaxes alone decides whether the document
            ' is marked SubtractTaxes.
            Return True
        End Get
    End Property

    ''' -------------------------------------------------------------------------------
    ''' Controles d'installation du format de fichier
    ''' * Verifie l'existence des éléments en DB
    ''' -------------------------------------------------------------------------------
    Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        ' After the base checks, the SQL objects of the registered BASEEDI interpreter are checked
        ' as well.
        MyBase.CheckSQLInstall(cn)
        Dim oFF As Format_BaseEDI = Nothing
        Try
            ' The instance comes from the registry in clsFormatTypeDefinition.FileTypes. A lookup
            ' that throws is reported as BASEEDI missing from the licence options.
            oFF = clsFormatTypeDefinition.FileTypes("BASEEDI")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats BASEEDI n'est pas la liste des options de la licence")
        End Try
        oFF.CheckSQLInstall(cn)
    End Sub

    ''' -------------------------------------------------------------------------------
    ''' Le nombre de document contenu dans le fichier
    ''' -------------------------------------------------------------------------------
    Overrides Function DocCount() As Integer
        ' Counts CR-separated pieces minus one. "A\rB\r" splits into three pieces ("A", "B", "")
        ' and gives 2, while "A\rB" with no final CR gives 1.
        OpenFile()
        Return FileString.Split(vbCr).Length - 1
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Découpe physique des fichiers du documents
    ''' -------------------------------------------------------------------------------
    Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' Splits the loaded file into one text file per run of consecutive records that share
        ' field 1. Records are joined with CR+LF and written to DirDest.
        Dim tFile As String = ""
        Dim refLine As String = ""
        Dim ln() As String
        Dim lastRefLine As String = ""
        Dim tmp() As String
        Dim tmpString As String = ""

        OpenFile()

        ' Splitting only on CR leaves the LF of each CR+LF pair at the start of the next piece,
        ' which is why every piece is stored with Replace(vbLf, "").
        ln = FileString.Split(vbCr)
        ' The loop starts at index 1, so the first CR-separated piece is never copied into an
        ' output file.
        For i As Integer = 1 To ln.Length - 1
            tmp = ln(i).Split(vbTab)
            ' A record with at least one tab carries a reference in field 1. A record with no tab
            ' goes to the Else branch, which flushes the current group.
            If tmp.Length > 1 Then
                ' A change of reference flushes the group collected so far. While lastRefLine is
                ' still empty, nothing is written. Trace for pieces [h, "x\tA", "y\tA", "z\tB"]:
                ' i=2 appends to give "x\tA\r\ny\tA"; i=3 sees B differ, writes the _A file with
                ' both records and starts a new group with "z\tB".
                If lastRefLine <> "" And lastRefLine <> tmp(1) Then
                    'écriture du fichier BL
                    tFile = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "_" & Objets.StrClean(lastRefLine) & "-SAV.txt"
                    ' Any existing file of the same name is deleted before the group is written.
                    If System.IO.File.Exists(tFile) Then System.IO.File.Delete(tFile)
                    Objets.FileWrite(tFile, Objets.StrClean(tmpString))
                    tmpString = ln(i).Replace(vbLf, "")
                Else
                    If tmpString <> "" Then
                        tmpString &= vbCr & vbLf & ln(i).Replace(vbLf, "")
                    Else
                        tmpString = ln(i).Replace(vbLf, "")
                    End If
                End If
                ' Always updated, so the next record is compared with this one's reference.
                lastRefLine = tmp(1)
                ' On the last piece the current group is written at once, because no later record
                ' will trigger a flush. In the trace above, i=3 then also writes the _B file
                ' holding "z\tB".
                If i >= ln.Length - 1 Then    'écriture du fichier BL (dernière ligne)
                    tFile = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "_" & Objets.StrClean(lastRefLine) & "-SAV.txt"
                    If System.IO.File.Exists(tFile) Then System.IO.File.Delete(tFile)
                    Objets.FileWrite(tFile, Objets.StrClean(tmpString))
                End If
            Else
                'écriture du fichier BL
                tFile = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "_" & Objets.StrClean(lastRefLine) & "-SAV.txt"
                If System.IO.File.Exists(tFile) Then System.IO.File.Delete(tFile)
                Objets.FileWrite(tFile, Objets.StrClean(tmpString))

                ' The record with no tab starts the next group.
                tmpString = ln(i).Replace(vbLf, "")
            End If

        Next
    End Sub

    ''' -------------------------------------------------------------------------------
    ''' Retourne le numero de ligne référence (BaseEntry)
    ''' <returns>Retourne -1 si non implémenté pour le format</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return -1
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne le number de Document référence' d'une ligne (BaseRef)
    ''' -------------------------------------------------------------------------------
    Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        ' The file is loaded as a side effect. The value returned is the literal text "Nothing",
        ' not a null reference.
        Return "Nothing"
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne la quantité d'article concerné par le document référence (BaseEntry)
    ''' <returns>Retourne une quantité à -1 si non implémenté pour le format</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return -1
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne le type de document SAP correspondant au type de document du fichier
    ''' -------------------------------------------------------------------------------
    Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' Returns "LC" for every index, so CreateDocument and CreateDocument_old take their LC
        ' branch.
        Return "LC"
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne le num du document externe (unique)
    ''' -------------------------------------------------------------------------------
    Overrides Function GetExtNum() As String
        ' No external document number is read from this format.
        Return ""
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne le code de l'item à la ligne spécifiée
    ''' -------------------------------------------------------------------------------
    Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        ' The file is split on CR here without removing LF, so field 0 may begin with LF. Fields 8
        ' and 9 are not affected.
        OpenFile()
        ' The file is split on CR and FileLineNumber selects the record (0 is the first). Field 9
        ' comes from that record, as long as it has at least ten fields.
        Return FileString.Split(vbCr)(FileLineNumber).Split(vbTab)(9)
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne le nombre de ligne réelles dans le fichier
    ''' -------------------------------------------------------------------------------
    Overrides Function GetLinesCount() As Integer
        ' No count of real lines is given for this format.
        Return -1
    End Function

    ''' -------------------------------------------------------------------------------
    ''' Retourne la quantité d'articles à la ligne
    ''' -------------------------------------------------------------------------------
    Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        OpenFile()
        ' Like GetItemCode, this takes field 8 of the record selected by FileLineNumber and
        ' converts it with xVal.
        Return Objets.xVal(FileString.Split(vbCr)(FileLineNumber).Split(vbTab)(8))
    End Function


    ''' -------------------------------------------------------------------------------
    ''' Création des objets SAP depuis le fichier
    ''' -------------------------------------------------------------------------------
    Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, _
                                      ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, _
                                      Optional pEMAILADRERRSBO As String = "") As en_ResultType

        ' _____________________________
        '| Connection à la base       |
        Const cnstADODB As String = "ADODB.Connection"
        ' In this method the connection is only ever closed in the outer Catch, and only when its
        ' State shows it is open.
        Dim ADOimportcompanydb As New ADODB.Connection
        Dim sqlCmd As String = ""

        Try
            Try
                ' FileString must be loaded before the StringReader below reads it.
                OpenFile()

                ' Header and lines are collected on this in-memory object and written by the
                ' single Save call at the end.
                Dim oDocEDI As New clsDocBaseEDI(ocomp)

                'Creation de l'en-tete
                Dim ret As Boolean = False
                ' With GetDocType returning "LC", the Case Else branch is reached only if a
                ' derived class returns another value.
                Select Case GetDocType(0, ocomp)

                    Case "LC"
                        ' A new document starts as Waiting and not yet acknowledged.
                        oDocEDI.StatusB1EDI = clsDocBaseEDI.en_statusB1EDI.Waiting
                        oDocEDI.AccuseB1EDI = False
                        oDocEDI.DocTypeB1EDI = "LC"
                        oDocEDI.SubtractTaxes = withImportTaxes AndAlso pSubtractTaxes

                        Dim tString As String
                        Dim mt() As String

                        Dim refCde As String

                        ' gestion des adresses et tva
                        Dim sr As New StringReader(FileString)
                        Dim cpt As Integer
                        Dim CardCode As String

                        ' The first record is used twice: for the header fields, and as the first
                        ' document line, because the loop below starts with the same mt. If
                        ' FileString is empty, ReadLine returns Nothing and the Split fails inside
                        ' the Try.
                        tString = sr.ReadLine
                        mt = tString.Split(vbTab)

                        Dim oRsRLine As SAPbobsCOM.Recordset

                        ' _____________________________
                        '| Declaration de Document    |
                        If mt(2) = "F" Then
                            refCde = mt(0)
                            '| Entete du document     |
                            oDocEDI.InterchangeCode = "BLAFP-" & mt(1)
                            oDocEDI.InterchangeDate = SBOTools.DStr2Date(refCde)
                            oDocEDI.EmetteurCode = "AFP"

                            ''RECUPERE LA REFERENCE DOCUMENT
                            oDocEDI.DocClientNum = "Enlèvement m/se plateforme AFP " & mt(1)
                            oDocEDI.DocClientDate = Now
                            oDocEDI.DocClientDueDate = Now

                            ' The comment repeats the interchange date formatted as
                            ' day/month/year.
                            oDocEDI.Commentaire = "Date AFP : " & oDocEDI.InterchangeDate.ToString("dd/MM/yyyy")

                            '| Carnet d'adresse       |
                            ' ADRESSE DE FACTURATION
                            oRsRLine = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' The billing address is the default bill-to address (BillToDef, type
                            ' 'B') of the fixed business partner 'C003893'.
                            oRsRLine.DoQuery("SELECT addr.Street, addr.Block, addr.ZipCode, addr.City, addr.Country FROM OCRD par" & vbTab & "INNER JOIN CRD1 addr ON addr.CardCode = par.CardCode AND addr.Address = par.BillToDef AND addr.AdresType = 'B' AND par.CardCode = 'C003893'")
                            ' The card code is "C" followed by the digits of field 3, left-padded
                            ' with zeros to six. "AB 42" gives digits "42" and then "C000042".
                            ' When there are more than six digits, "1234567", the loop runs zero
                            ' times and the result is "C1234567".
                            CardCode = "C"
                            Dim p As String = Objets.StrOnlyNums(mt(3))
                            For i As Integer = 1 To 6 - p.Length
                                CardCode &= "0"
                            Next
                            CardCode &= p
                            oDocEDI.DocCardCode = CardCode
                            ' VB Left returns the whole string when it is shorter than the limit,
                            ' so short names pass through unchanged.
                            oDocEDI.DocCardName = Left(mt(5), 100)
                            oDocEDI.AddressB = oRsRLine.Fields.Item("Street").Value.ToString
                            oDocEDI.Address2B = oRsRLine.Fields.Item("Block").Value.ToString
                            oDocEDI.ZipCodeB = oRsRLine.Fields.Item("ZipCode").Value.ToString
                            oDocEDI.CityB = oRsRLine.Fields.Item("City").Value.ToString
                            oDocEDI.CountryB = oRsRLine.Fields.Item("Country").Value.ToString

                            ' ADRESSE DE LIVRAISON
                            oRsRLine.DoQuery("SELECT addr.Street, addr.Block, addr.ZipCode, addr.City, addr.Country FROM OCRD par" & vbTab & "INNER JOIN CRD1 addr ON addr.CardCode = par.CardCode AND addr.Address = par.ShipToDef AND addr.AdresType = 'S' AND par.CardCode = '" & CardCode & "'")
                            ' The client code keeps field 3 exactly as read, without the "C"
                            ' prefix or the zero padding.
                            oDocEDI.DocCardClientCode = mt(3)
                            oDocEDI.DocCardClientName = Left(mt(5), 20)
                            oDocEDI.AddressS = oRsRLine.Fields.Item("Street").Value.ToString
                            oDocEDI.Address2S = oRsRLine.Fields.Item("Block").Value.ToString
                            oDocEDI.ZipCodeS = oRsRLine.Fields.Item("ZipCode").Value.ToString
                            oDocEDI.CityS = oRsRLine.Fields.Item("City").Value.ToString
                            oDocEDI.CountryS = oRsRLine.Fields.Item("Country").Value.ToString

                            ''''' INFO FURNITURE
                            oDocEDI.UserFields("U_REF_CDE_AFP") = mt(4)
                            oDocEDI.UserFields("U_BL_AFP") = mt(1)

                            Dim oLine As clsDocBaseEDI.clsDocBaseEDI_Lines
                            Dim Headers As New Hashtable
                            Dim lines As New Hashtable

                            cpt = 0
                            ' Lines are read until ReadLine returns Nothing or a record's field 0
                            ' holds no digits. A blank or trailer record therefore ends the
                            ' document. Because VB "And" evaluates both sides, mt must still hold
                            ' a valid array when tString is Nothing, which is why the next read
                            ' only re-splits a non-null line.
                            While Not tString Is Nothing And Objets.StrOnlyNums(mt(0)) <> ""
                                Try
                                    oLine = oDocEDI.AddLine()
                                    ' Line numbers are 1-based, following the order of records in
                                    ' the file.
                                    oLine.LineNum = cpt + 1
                                    oLine.ItemCode = mt(9)
                                    oLine.Quantity = Objets.xVal(mt(8))

                                    ''''''''''Prix''''''''''
                                    Dim oFFBEDI As New Format_BaseEDI
                                    Dim oRsPrix As SAPbobsCOM.Recordset
                                    oRsPrix = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    ' Builds a one-row recordset of literal columns: DocCardCode,
                                    ' server date, empty EAN and client code, ItemCode with quotes
                                    ' doubled, and Quantity. The pricing rule reads its inputs
                                    ' from these columns.
                                    oRsPrix.DoQuery("SELECT '" & CardCode & "' AS ""DocCardCode"", GETDATE() AS ""DocClientDate"", '' AS ""ItemEAN"", '' AS ""ItemClientCode"", '" & mt(9).Replace("'", "''") & "' AS ""ItemCode"", " & Objets.Double2SQL(Objets.xVal(mt(8))) & " AS ""Quantity""")

                                    ' getRFPrix returns the pricing rule, and getRFToReq turns it
                                    ' into SQL using the values in oRsPrix. The result has the
                                    ' unit price in column 0 and the discount percent in column 1.
                                    sqlCmd = Format_BaseEDI.getRFToReq(Format_BaseEDI.getRFPrix(SBOTools.SBOapp, ocomp), oRsPrix, True, "Prix", ocomp)
                                    ' oRsRLine is reused here. This only works because the
                                    ' delivery address fields were already copied into oDocEDI
                                    ' above; reading them after this query would give the price
                                    ' columns instead.
                                    oRsRLine.DoQuery(sqlCmd)

                                    Dim item As String = mt(9)
                                    Dim unitPrice As Double = Math.Round(oRsRLine.Fields.Item(0).Value, 2)
                                    ' With a French delivery country and pSubtractTaxes set, the
                                    ' item's DEEE and SORECOP amounts are taken off the rounded
                                    ' unit price before it is stored.
                                    If oDocEDI.CountryS = "FR" AndAlso pSubtractTaxes Then
                                        unitPrice -= SBOTools.ParamsStdO1.GetDEEEPriceForItm(item) + SBOTools.ParamsStdO1.GetSORECOPPriceForItm(item)
                                    End If
                                    oLine.UnitPrice = unitPrice
                                    oLine.DiscPrcnt = Math.Round(oRsRLine.Fields.Item(1).Value, 2)
                                    ' The line total is quantity × (price − price × discount /
                                    ' 100), rounded to 2 decimals. Quantity 3, price 10.00 and
                                    ' discount 15 give 3 × (10 − 1.5) = 25.50.
                                    oLine.LineTotal = Math.Round(Objets.xVal(mt(8)) * (unitPrice - unitPrice * Math.Round(oRsRLine.Fields.Item(1).Value, 2) / 100), 2)
                                    ' The expected price and discount receive the same computed
                                    ' values as the actual ones.
                                    oLine.Expected_UnitPrice = unitPrice
                                    oLine.Expected_DiscPrcnt = Math.Round(oRsRLine.Fields.Item(1).Value, 2)
                                Catch ex As Exception
                                    ' Any failure on a line is rethrown with the 1-based line
                                    ' number and the raw record text. The outer handlers add their
                                    ' wrapping to this message.
                                    Throw New Exception("ERREUR sur la ligne " & (cpt + 1).ToString & " : " & vbCr & vbLf & Headers(cpt) & vbCr & vbLf & tString & vbCr & vbLf & ex.Message)
                                End Try

                                ' The next record is read at the end of each pass. The loop
                                ' condition then checks it before the next line is added.
                                tString = sr.ReadLine
                                If tString IsNot Nothing Then mt = tString.Split(vbTab)

                                cpt += 1
                            End While

                            ' When the first record's field 0 holds no digits, the loop never runs
                            ' and this check fires. The inner Catch below rewraps the exception as
                            ' ExceptionSysteme, so callers receive that type.
                            If oDocEDI.LineCount() = 0 Then
                                Throw New ExceptionPrestataire("Il n'y a pas de ligne de document dans le fichier !")
                            End If
                            sr.Close()

                            ' The method returns whatever result Save reports.
                            Return oDocEDI.Save(ocomp, False, False, False, False, False, True)
                        Else
                            Return en_ResultType.Ignore
                        End If

                    Case Else
                        Return en_ResultType.Ignore

                End Select

            Catch ex As System.Exception
                ' The message and stack trace are wrapped. The outer Catch wraps them a second
                ' time.
                Throw New ExceptionSysteme(ex.Message & vbCr & vbLf & " (" & ex.StackTrace & ")")
            End Try

        Catch ex As System.Exception
            ' Before rethrowing, any open connection is closed, the message is kept in
            ' LastErrorString and Me.File is emptied.
            If ADOimportcompanydb.State <> ADODB.ObjectStateEnum.adStateClosed Then ADOimportcompanydb.Close()
            LastErrorString = ex.Message
            Me.File.Clear()
            Throw New ExceptionSysteme(ex.Message & vbCr & vbLf & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Reads the same fields as CreateDocument, but writes Import_Entete and Import_Ligne rows
    ''' directly in the import database through ADO. It then runs clsControles on the new header and
    ''' updates its status.
    ''' </summary>
    Function CreateDocument_old(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, _
                                ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType

        ' _____________________________
        '| Connection à la base       |
        Const cnstADODB As String = "ADODB.Connection"
        Dim ADOimportcompanydb As New ADODB.Connection

        Try
            Try
                '| Ouverture de la connection |
                '|____________________________|
                OpenFile()

                ' The import connection copies the data source from ADOcn and takes its catalog
                ' from buildImportDBName. It uses SSPI when ADOcn does, and otherwise copies
                ' ADOcn's user and password. ADOcn must therefore be supplied, even though it is
                ' declared Optional.
                ADOimportcompanydb.Provider = "sqloledb"
                ADOimportcompanydb.Properties("Data Source").Value = ADOcn.Properties("Data Source").Value
                ADOimportcompanydb.Properties("Initial Catalog").Value = buildImportDBName(ocomp)
                ADOimportcompanydb.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                If ADOcn.Properties("Integrated Security").Value = "SSPI" Then
                    ADOimportcompanydb.Properties("Integrated Security").Value = "SSPI"
                Else
                    ADOimportcompanydb.Properties("User ID").Value = ADOcn.Properties("User ID").Value
                    ADOimportcompanydb.Properties("Password").Value = ADOcn.Properties("Password").Value
                End If
                ADOimportcompanydb.Open()
                'FIN Ouverture connexion

                'Creation de l'en-tete
                Dim ret As Boolean = False
                Select Case GetDocType(0, ocomp)

                    Case "LC"
                        ' Sql collects column names and Sql2 the matching values. Every later
                        ' append to one has a counterpart in the same position in the other, and
                        ' reordering either one shifts values into the wrong columns.
                        Dim Sql As String = "INSERT INTO Import_Entete(StatusB1EDI, AccuseB1EDI, DocTypeB1EDI, SubtractTaxes, "
                        ' Status 0, acknowledgement 0 and type 'LC' are literals. SubtractTaxes is
                        ' 1 only when both the format and the caller allow it.
                        Dim Sql2 As String = "VALUES(0, 0, 'LC', " & IIf(withImportTaxes AndAlso pSubtractTaxes, "1", "0") & ", "

                        Dim oFF As Format_BaseEDI = Nothing
                        Dim oControle As clsControles = Nothing
                        Dim SqlCmd As String = ""

                        Dim tString As String
                        Dim mt() As String

                        Dim refCde As String

                        ' gestion des adresses et tva
                        Dim sr As New StringReader(FileString)
                        Dim cpt As Integer
                        Dim CardCode As String

                        tString = sr.ReadLine
                        mt = tString.Split(vbTab)

                        Dim oRsRLine As SAPbobsCOM.Recordset

                        ' _____________________________
                        '| Declaration de Document    |
                        If mt(2) = "F" Then
                            refCde = mt(0)
                            '| Entete du document     |
                            Sql &= "InterchangeCode, InterchangeDate, EmetteurCode, "
                            ' Here field 0 is converted to a date by the SQL server with
                            ' CONVERT(DATETIME, ...), while the comment date below is parsed
                            ' locally.
                            Sql2 &= "'BLAFP-" & mt(1).Replace("'", "''") & "', CONVERT(DATETIME, '" & refCde.Replace("'", "''") & "'), 'AFP', "

                            ''RECUPERE LA REFERENCE DOCUMENT
                            Sql &= "DocClientNum, DocClientDate, DocClientDueDate, TestCode, "
                            Dim Commentaire As String = "Enlèvement m/se plateforme AFP " & mt(1)
                            Sql2 &= "'" & Commentaire.Replace("'", "''") & "', GETDATE(), GETDATE(), NULL, "

                            Sql &= "CommentaireCode, Commentaire, "
                            Dim dt As Date
                            ' The first four characters of field 0 give the year, characters five
                            ' and six the month, and the last two the day. A field with a
                            ' different layout makes CInt or New Date throw.
                            dt = New Date(CInt(Left(refCde, 4)), CInt(Right(Left(refCde, 6), 2)), CInt(Right(refCde, 2)))
                            Sql2 &= "NULL, 'Date AFP : " & dt.ToString("dd/MM/yyyy") & "', "

                            '| Carnet d'adresse       |
                            ' ADRESSE DE FACTURATION
                            oRsRLine = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            oRsRLine.DoQuery("SELECT addr.Street, addr.Block, addr.ZipCode, addr.City, addr.Country FROM OCRD par" & vbTab & "INNER JOIN CRD1 addr ON addr.CardCode = par.CardCode AND addr.Address = par.BillToDef AND addr.AdresType = 'B' AND par.CardCode = 'C003893'")
                            Sql &= "EANDocCardCode, DocCardCode, DocCardName, AddressB, Address2B, ZipCodeB, CityB, CountryB, "
                            CardCode = "C"
                            Dim p As String = Objets.StrOnlyNums(mt(3))
                            For i As Integer = 1 To 6 - p.Length
                                CardCode &= "0"
                            Next
                            CardCode &= p
                            Sql2 &= "NULL, '" & CardCode & "', '" & _
                                    Left(Objets.StrClean(mt(5)), 100) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("Street").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("Block").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("ZipCode").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("City").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("Country").Value.ToString) & "', "

                            ' ADRESSE DE LIVRAISON
                            oRsRLine.DoQuery("SELECT addr.Street, addr.Block, addr.ZipCode, addr.City, addr.Country FROM OCRD par" & vbTab & "INNER JOIN CRD1 addr ON addr.CardCode = par.CardCode AND addr.Address = par.ShipToDef AND addr.AdresType = 'S' AND par.CardCode = '" & CardCode & "'")
                            Sql &= "DocCardClientCode, DocCardClientName, AddressS, Address2S, ZipCodeS, CityS, CountryS, "
                            ' The delivery country is kept in a variable because oRsRLine is
                            ' overwritten by each price query, and the tax test inside the loop
                            ' still needs it.
                            Dim vCardCountry As String = oRsRLine.Fields("Country").Value.ToString

                            Sql2 &= "'" & mt(3).Replace("'", "''") & "', '" & Left(Objets.StrClean(mt(5)), 20) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("Street").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("Block").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("ZipCode").Value.ToString) & "', '" & _
                                    Objets.StrClean(oRsRLine.Fields("City").Value.ToString) & "', '" & _
                                    Objets.StrClean(vCardCountry) & "', "


                            ''''' INFO FURNITURE
                            Sql &= "U_REF_CDE_AFP, U_BL_AFP)"
                            Sql2 &= "'" & Objets.StrClean(mt(4), False) & "', '" & mt(1).Replace("'", "''") & "')"

                            Dim oLine As SAPbobsCOM.Document_Lines = oDoc.Lines
                            Dim Headers As New Hashtable
                            Dim lines As New Hashtable

                            cpt = 0
                            While Not tString Is Nothing And Objets.StrOnlyNums(mt(0)) <> ""
                                Try
                                    ' Headers and lines are keyed by the same counter from 0. This
                                    ' lets the loop below pair each column list with its VALUES
                                    ' clause in file order. The header entry is added first, so it
                                    ' is available for the error message if pricing fails.
                                    Headers.Add(cpt, "INSERT INTO Import_Ligne(EntryB1EDI, LineNum, ItemEAN, ItemClientCode, ItemCode, " & _
                                        "ItemDescription, Quantity, UnitPrice, PriceBase, DiscPrcnt, LineTotal, Expected_UnitPrice, Expected_DiscPrcnt)")

                                    ''''''''''Prix''''''''''
                                    Dim oFFBEDI As New Format_BaseEDI
                                    Dim oRsPrix As SAPbobsCOM.Recordset
                                    oRsPrix = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    oRsPrix.DoQuery("SELECT '" & CardCode & "' AS 'DocCardCode', GETDATE() AS 'DocClientDate', '' AS 'ItemEAN', '' AS 'ItemClientCode', '" & mt(9).Replace("'", "''") & "' AS 'ItemCode', " & Objets.Double2SQL(Objets.xVal(mt(8))) & " AS 'Quantity'")

                                    SqlCmd = Format_BaseEDI.getRFToReq(Format_BaseEDI.getRFPrix(SBOTools.SBOapp, ocomp), oRsPrix, True, "Prix", ocomp)
                                    oRsRLine.DoQuery(SqlCmd)

                                    Dim item As String = mt(9)
                                    Dim unitPrice As Double = Math.Round(oRsRLine.Fields.Item(0).Value, 2)
                                    If vCardCountry = "FR" AndAlso pSubtractTaxes Then
                                        unitPrice -= SBOTools.ParamsStdO1.GetDEEEPriceForItm(item) + SBOTools.ParamsStdO1.GetSORECOPPriceForItm(item)
                                    End If
                                    ' Each line takes the highest EntryB1EDI in Import_Entete.
                                    ' That ties it to the header only because the header INSERT
                                    ' comes before the line INSERTs in the same batch.
                                    lines.Add(cpt, "VALUES((SELECT CAST(MAX(EntryB1EDI) AS VARCHAR(20)) FROM Import_Entete), " & (cpt + 1).ToString & _
                                              ", NULL, NULL, '" & mt(9).Replace("'", "''") & "', NULL, " & _
                                              Objets.Double2SQL(Objets.xVal(mt(8))) & ", " & _
                                              Objets.Double2SQL(unitPrice) & ", NULL, " & _
                                              Objets.Double2SQL(Math.Round(oRsRLine.Fields.Item(1).Value, 2)) & ", " & _
                                              Objets.Double2SQL(Math.Round(Objets.xVal(mt(8)) * (unitPrice - unitPrice * Math.Round(oRsRLine.Fields.Item(1).Value, 2) / 100), 2)) & ", " & _
                                              Objets.Double2SQL(unitPrice) & ", " & Objets.Double2SQL(Math.Round(oRsRLine.Fields.Item(1).Value, 2)) & _
                                              ")")
                                Catch ex As Exception
                                    Throw New Exception("ERREUR sur la ligne " & (cpt + 1).ToString & " : " & vbCr & vbLf & Headers(cpt) & vbCr & vbLf & tString & vbCr & vbLf & ex.Message)
                                End Try

                                tString = sr.ReadLine
                                If tString IsNot Nothing Then mt = tString.Split(vbTab)

                                cpt += 1
                            End While
                            sr.Close()

                            ' Header and all lines go to the server as one BEGIN TRAN … COMMIT
                            ' batch in a single Execute.
                            SqlCmd = "BEGIN TRAN;" & Sql & " " & Sql2 & ";"

                            For i As Integer = 0 To Headers.Count - 1
                                SqlCmd += Headers(i) & " " & lines(i) & ";"
                            Next
                            SqlCmd &= "COMMIT"

                            ADOimportcompanydb.Execute(SqlCmd)

                            ' GESTION DU RESULTAT DU DOC IMPORTE
                            Dim oRs As ADODB.Recordset = ADOimportcompanydb.Execute("SELECT MAX(EntryB1EDI) AS 'max' FROM Import_Entete")
                            '  gestion des formats de fichiers
                            oFF = clsFormatTypeDefinition.FileTypes("BASEEDI")
                            '  gestion des controles
                            oControle = New clsControles
                            ' The controls run without an application or form, using only the
                            ' company, the new entry and the import database name. setPersoFields
                            ' is called before ControlImport.
                            oControle.sboapp = Nothing
                            oControle.sbocomp = ocomp
                            oControle.form = Nothing
                            oControle.entry = oRs.Fields("max").Value
                            oControle.importDBName = buildImportDBName(ocomp)
                            oControle.setPersoFields()
                            ' A passing control sets StatusB1EDI to 2 and clears the logs. A
                            ' failing control sets AccuseB1EDI to 1 and leaves the status at 0.
                            If oControle.ControlImport() Then
                                ADOimportcompanydb.Execute("UPDATE Import_Entete SET StatusB1EDI = 2, LogsB1EDI = '' WHERE EntryB1EDI = " & oRs.Fields("max").Value.ToString)
                            Else
                                ADOimportcompanydb.Execute("UPDATE Import_Entete SET AccuseB1EDI = 1 WHERE EntryB1EDI = " & oRs.Fields("max").Value.ToString)
                            End If

                        Else
                            ' When the first record is not of type "F", the connection is closed
                            ' before returning Ignore.
                            ADOimportcompanydb.Close()
                            Return en_ResultType.Ignore
                        End If

                    Case Else
                        Return en_ResultType.Ignore

                End Select

            Catch ex As System.Exception
                Throw New ExceptionSysteme(ex.Message & vbCr & vbLf & " (" & ex.StackTrace & ")")
            End Try

            ' The normal path closes the import connection and reports Done.
            ADOimportcompanydb.Close()
            Return en_ResultType.Done

        Catch ex As System.Exception
            ' The handling matches CreateDocument: close the connection if open, record
            ' LastErrorString, empty Me.File and rethrow as ExceptionSysteme.
            If ADOimportcompanydb.State <> ADODB.ObjectStateEnum.adStateClosed Then ADOimportcompanydb.Close()
            LastErrorString = ex.Message
            Me.File.Clear()
            Throw New ExceptionSysteme(ex.Message & vbCr & vbLf & ex.StackTrace)
        End Try
    End Function


    ''' -------------------------------------------------------------------------------
    ''' Génération des objets SAP
    ''' -------------------------------------------------------------------------------
    Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
    End Sub

    ''' -------------------------------------------------------------------------------
    ''' Génération des objets SAP de type données de base
    ''' -------------------------------------------------------------------------------
    Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    ''' -------------------------------------------------------------------------------
    ''' Importation fichier des données de base (articles,CB, fournisseurs,...)
    ''' -------------------------------------------------------------------------------
    Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub


End Class
