' Reads and writes semicolon-separated TNT carrier files for SAP Business One through the DI API.
' On export, GenereDoc runs a SQL template for each document and writes one COM text file per
' document. ConcatFiles then merges those per-document text files into one per run and lists the
' PDFs, the merged file and an empty .TEM marker. On import, OpenFile parses the first listed file
' into the FileContent grid, keyed by line and 1-based column. Extract uses that grid to split the
' file by invoice number, and CreateDocument uses it to build one Facture saved as a purchase
' document. CheckInstall adds the TNT user fields on the sales order table ORDR.
Imports IXVINOR_ClassLib

Public Class Format_ConnecteurTNT
    Inherits clsFormatsTransporteurs

    ''' <summary>
    ''' Column indexes are 1-based, matching ColNum numbering in OpenFile; for example Col_NoFacture
    ''' = 2 is the second semicolon-separated field of a line.
    ''' </summary>
    Const Col_NoFacture As Integer = 2
    Const Col_DateFacture As Integer = 10
    Const Col_NoCompte As Integer = 7
    Const Col_Expediteur As Integer = 12
    Const Col_Destinataire As Integer = 19
    Const Col_NoEnvoi As Integer = 17
    Const Col_NoColis As Integer = 26
    Const Col_RefClient1 As Integer = 9
    Const Col_Devise As Integer = 8
    Const Col_Poids As Integer = 28
    Const Col_PrixTotal As Integer = 31
    ''' <summary>
    ''' Parsed file grid: physical line number to (column number to value). It is rebuilt by each
    ''' OpenFile call, and a line number that was empty in the file has no entry.
    ''' </summary>
    Dim FileContent As New Dictionary(Of Integer, Dictionary(Of Integer, String))


    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get

    End Property

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Dim LeReader As IO.StreamReader = Nothing
        Dim LeWriter As IO.StreamWriter = Nothing
        Dim sSQL As String
        Dim oRs As SAPbobsCOM.Recordset
        Dim LeFLine As String

        ' Both names share a stem built from NumeroDocument padded to five digits; for example 42
        ' gives COM00042.TXT and COM00042.TEM.
        Dim FileName As String = "COM" & NumeroDocument.ToString.PadLeft(5, "0"c) & ".TXT"
        Dim TemFileName As String = "COM" & NumeroDocument.ToString.PadLeft(5, "0"c) & ".TEM"

        Try

            'Lecture des entetes du SQL d'origine
            LeReader = New System.IO.StreamReader(My.Application.Info.DirectoryPath & "\Reqsql_ConnecteurTNT.sql")
            ' The whole SQL template is read from the application folder. It must return one row
            ' per output line, with a FileLine column, plus a docmuent column used in the error
            ' message.
            sSQL = LeReader.ReadToEnd()
            LeReader.Close()
            LeReader = Nothing

            oRs = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'On lance la requete
            sSQL = sSQL.Replace("Latable", DocType.TableName)
            ' Placeholders are substituted textually: "Latable" becomes the table name and
            ' "@DocEntry" becomes the DocEntry string as passed, so DocEntry ends up directly
            ' inside the SQL text.
            sSQL = sSQL.Replace("@DocEntry", DocEntry.ToString)

            oRs.DoQuery(sSQL)

            ' An empty result aborts before the output file is opened, so no file is left behind.
            If oRs.EoF Then Throw New ExceptionSysteme("Aucune lignes générées")

            'Creation du fichier
            LeWriter = New IO.StreamWriter(Me.DirectoryName & "\" & FileName, False, System.Text.Encoding.ASCII)

            'On parcours l'ensemble 
            Do While Not oRs.EoF
                ' Each row is already a formatted output line and is written as is. The ASCII
                ' encoding turns any non-ASCII character into '?'.
                LeFLine = oRs.Fields.Item("FileLine").Value.ToString

                'Cas ou un enregistrement est vide
                If LeFLine = "" Then
                    ' The partial file is closed and deleted before throwing so no truncated
                    ' export remains. The throw is then handled by the Catch below.
                    LeWriter.Close()
                    LeWriter = Nothing
                    System.IO.File.Delete(Me.DirectoryName & "\" & FileName)
                    Throw New ExceptionSysteme("La traduction du document " & _
                                               oRs.Fields.Item("docmuent").Value.ToString _
                                               & " a renvoyé une valeur non valide")
                End If

                LeWriter.WriteLine(LeFLine)

                oRs.MoveNext()

            Loop

            LeWriter.Close()

            'INFO : Attention l'ordre d'affectation des File est important >> Executable puis SubFiles

            'Detection du nom du fichier
            Me.Item(Format.FileTypes.Executable) = FileName
            ' File.Create returns an open stream; closing it at once leaves an empty marker file
            ' that does not stay locked.
            System.IO.File.Create(Me.DirectoryName & "\" & TemFileName).Close()
            Me.Item(Format.FileTypes.SubFiles) = TemFileName

        Catch ex As System.Exception
            ' Errors are not rethrown: the caller sees failure through the cleared File list and
            ' LastErrorString. File.Delete does nothing when the file was never created.
            Me.File.Clear()
            Me.LastErrorString = ex.Message
            If Not LeWriter Is Nothing Then
                LeWriter.Close()
                LeWriter = Nothing
            End If
            'valeur forcé car sinon on peut avoir une erreur quand le GENERE 
            System.IO.File.Delete(Me.DirectoryName & "\" & FileName)

        End Try

    End Sub

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer

    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return "0"
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double


    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String

    End Function

    Public Overrides Function GetLinesCount() As Integer


    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Sub New()

        Me.isExportable = True
        Me.isImportable = True
        Me.isConcatenable = True
        Me.isMasterDataEnabled = False
        Me.FormatID = "TNT"
        Me.FormatName = "Echanges Transporteur TNT"

    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get

    End Property

    Public Overrides Sub ConcatFiles()


        ' Named from NumeroExecution rather than NumeroDocument, giving one merged file per run;
        ' for example 7 gives COM00007.TXT.
        Dim FileName As String = "COM" & NumeroExecution.ToString.PadLeft(5, "0"c) & ".TXT"
        Dim TemFileName As String = "COM" & NumeroExecution.ToString.PadLeft(5, "0"c) & ".TEM"
        ' The writer is opened before scanning, so the target file already appears in the
        ' directory listing; the comparison below keeps it from being appended into itself.
        Dim oWrite As New System.IO.StreamWriter(Me.Dir & "\" & FileName, False, System.Text.Encoding.ASCII)
        Me.File.Clear()

        Dim sTmp As String
        Dim oRead As System.IO.StreamReader

        Try
            For Each sTmp In System.IO.Directory.GetFiles(Me.Dir)
                ' The .TXT test is case-sensitive, while the .pdf test below lowercases the path
                ' first.
                If sTmp.EndsWith(".TXT") Then

                    ' Slashes are normalised on both sides so the same path written with different
                    ' separators still matches.
                    If System.IO.Path.Combine(Me.Dir, FileName).Replace("/", "\") = sTmp.Replace("/", "\") Then
                        'Rien à faire
                    Else
                        oRead = New System.IO.StreamReader(sTmp)
                        Try
                            ' Contents are appended raw with no separator, so each source file
                            ' must end with a line break for its last line to stay separate from
                            ' the next file.
                            oWrite.Write(oRead.ReadToEnd)
                        Finally
                            oRead.Close()
                        End Try
                    End If


                ElseIf (sTmp.ToLower).EndsWith(".pdf") Then
                    ' PDFs are stored by bare file name at the next free index, so they come
                    ' before the merged TXT and the .TEM in the File list.
                    Me.Item(File.Count) = sTmp.Substring((sTmp.Replace("/", "\")).LastIndexOf("\") + 1)
                End If
            Next
        Finally
            oWrite.Close()
        End Try

        ' The merged file and then the marker are appended after any PDFs.
        Me.Item(Me.File.Count) = FileName


        System.IO.File.Create(Me.Dir & "\" & TemFileName).Close()
        Me.Item(Me.File.Count) = TemFileName
    End Sub

    Public Overrides Function GetExtNum() As String


    End Function

    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        ' Base installation runs first, then each TNT field on ORDR.
        MyBase.CheckInstall(oCompany)

        Dim oUserField As SAPbobsCOM.UserFieldsMD

        'Nombre de réceptacles
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_TNTNb") Then
            ' Each field is created only when UDFExists reports it missing, so rerunning is
            ' harmless. On a non-zero Add result the COM object is released before throwing, and
            ' the remaining fields are not attempted.
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_TNTNb"
            oUserField.Description = "TNT : Nombre de colis"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric

            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If


        'Horaire de production
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_TNTProd") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_TNTProd"
            oUserField.Description = "TNT : Horaire de livraison"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 2
            ' The first value/description pair fills the current row. ValidValues.Add() appends a
            ' new row that the second pair then fills. The field is mandatory with J as its
            ' default.
            oUserField.ValidValues.Value = "J"
            oUserField.ValidValues.Description = "13:00 Express"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "JP"
            oUserField.ValidValues.Description = "13:00 Express Retour Paiement"
            oUserField.DefaultValue = "J"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        'Montant de remboursement
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_TNTRemb") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_TNTRemb"
            oUserField.Description = "TNT : Mnt. de remboursement"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' The st_Sum subtype makes this float an amount field.
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum

            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        'Complément d'adresse opt.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_TNTComp") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_TNTComp"
            oUserField.Description = "TNT : Complément d'adresse Opt"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size is given as a string and converted implicitly to an integer.
            oUserField.Size = "30"

            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If


        'Nom de personne à contacter opt.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_TNTCntc") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_TNTCntc"
            oUserField.Description = "TNT : Nom d'interlocuteur Opt."
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = "30"

            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If


        'Telephone Opt.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_TNTTel") Then
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_TNTTel"
            oUserField.Description = "TNT : Téléphone Opt."
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = "25"

            If oUserField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUserField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

    End Sub

    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    Protected Overrides Sub OpenFile()

        Dim FileLine As String, LineNum As Integer
        Dim ReadLine As System.IO.StreamReader
        ' Cleared first because rows are added with Add, which would throw on a line number
        ' already present from a previous call.
        FileContent.Clear()

        ' Me(0) is the first entry of the file list. The file is read with the reader's default
        ' encoding, whatever encoding Extract later receives.
        ReadLine = New IO.StreamReader(Me.Dir & "\" & Me(0))
        FileLine = ReadLine.ReadLine
        ' LineNum counts every physical line, blank ones included, so its numbers match the line
        ' count kept in Extract.
        LineNum = 1

        Do Until FileLine Is Nothing

            Dim oCols As New Dictionary(Of Integer, String)
            Dim ColNum As Integer = 1
            Dim Avant As String

            'Recuperation des differents éléments
            FileLine = FileLine.Replace("""""""", """&guil&")
            ' The triple-quote replacement just above must run first. For `"""abc"` it keeps the
            ' opening quote and gives `"&guil&abc"`, whereas replacing `""` first would consume
            ' the opening quote. Doubled quotes become a placeholder so the quote search below
            ' ignores them.
            FileLine = FileLine.Replace("""""", "&guil&")
            Do Until FileLine.Length = 0
                ' A quoted field ends at the next quote. The +2 skips the closing quote and the
                ' following ';', and Math.Min avoids going past the end; for example `"A;B";12`
                ' yields A;B, leaving 12.
                If FileLine.StartsWith("""") Then
                    If FileLine.IndexOf("""", 1) >= 0 Then
                        Avant = FileLine.Substring(1, FileLine.IndexOf("""", 1) - 1)
                        FileLine = FileLine.Substring(Math.Min(FileLine.IndexOf("""", 1) + 2, FileLine.Length))
                    Else
                        ' A field with no closing quote takes the rest of the line.
                        Avant = FileLine.Substring(1)
                        FileLine = ""
                    End If
                Else
                    ' An unquoted field runs up to the next ';'. A trailing empty field after a
                    ' final ';' adds no column, because the loop stops once the remainder is
                    ' empty.
                    If FileLine.IndexOf(";") >= 0 Then
                        Avant = FileLine.Substring(0, FileLine.IndexOf(";"))
                        FileLine = FileLine.Substring(FileLine.IndexOf(";") + 1)
                    Else
                        Avant = FileLine
                        FileLine = ""
                    End If
                End If
                
                ' The row dictionary is created lazily, which is why an empty line gets no key.
                If Not FileContent.ContainsKey(LineNum) Then
                    FileContent.Add(LineNum, New Dictionary(Of Integer, String))
                End If

                ' The placeholder is turned back into a single quote character in the stored
                ' value.
                FileContent(LineNum).Add(ColNum, Avant.Replace("&guil&", """"))
                ColNum += 1
            Loop

            'Lecture de la nouvelle ligne
            FileLine = ReadLine.ReadLine
            LineNum += 1

        Loop
        ReadLine.Close()


    End Sub

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' GetDocType returns "FF" in this class, so the splitting branch is the one taken here.
        If Me.GetDocType(0, Nothing) = "FF" Then
            'Extrait un fichier de commande pour TNT On décompose les différentes commandes dans une netite de décomposition de fichiers
            OpenFile()
            Dim oRead As System.IO.StreamReader

            If pEncoding Is Nothing Then
                ' Raw lines are read again so each output line keeps its exact original text;
                ' FileContent only supplies the invoice number for the same LineNum.
                oRead = New System.IO.StreamReader(Me.Dir & "\" & Me(0))
            Else
                oRead = New System.IO.StreamReader(Me.Dir & "\" & Me(0), pEncoding)
            End If

            Dim LineNum As Integer = 1
            Dim htFiles As New Hashtable
            Dim FileLine As String = oRead.ReadLine
            Dim CurFacture As String
            Dim oNewFF As System.IO.StreamWriter

            While Not FileLine Is Nothing

                If FileContent.ContainsKey(LineNum) Then
                    ' Lines without a second column, such as blank lines, are dropped.
                    If FileContent(LineNum).ContainsKey(Col_NoFacture) Then
                        CurFacture = FileContent(LineNum)(Col_NoFacture).Trim
                        ' One writer is kept per distinct trimmed invoice number, named after the
                        ' number passed through Objets.CleanNomChamp plus "-SAV.csv", and written
                        ' in Unicode.
                        If Not htFiles.ContainsKey(CurFacture) Then htFiles.Add(CurFacture, New System.IO.StreamWriter(Me.Dir & "\" & Objets.CleanNomChamp(CurFacture) & "-SAV.csv", False, System.Text.Encoding.Unicode))

                        CType(htFiles(CurFacture), System.IO.StreamWriter).WriteLine(FileLine)
                    End If
                End If
                LineNum += 1

                FileLine = oRead.ReadLine

            End While

            ' Writers stay open until every line is read and are closed together here.
            For Each oNewFF In htFiles.Values

                oNewFF.Close()

            Next

            oRead.Close()
        Else
            'cas d'une non facture fournisseur (inutile pour le TNT donc incompatible
            Dim sFileName As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV" & Me(0).Substring(Me(0).LastIndexOf("."))
            If System.IO.File.Exists(sFileName) Then System.IO.File.Delete(sFileName)
            If pEncoding Is Nothing Then
                ' Without an encoding the file is copied byte for byte; with one, it is reread in
                ' that encoding and written back as Unicode.
                System.IO.File.Copy(DirDest & Me(0), sFileName)
            Else
                Objets.FileWrite(sFileName, Objets.FileRead(DirDest & Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
            End If
        End If
    End Sub


    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "FF"
    End Function

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType

        ' This format can produce only purchase invoices or purchase delivery notes.
        If Me.GetDocType(0, ocomp) = "FF" AndAlso (oDoc.DocObjectCode <> SAPbobsCOM.BoObjectTypes.oPurchaseInvoices And oDoc.DocObjectCode <> SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes) Then
            Throw New ExceptionSysteme("Il n'est pas possible de générer un document autres qu'une facture ou BL fournisseur a partir de ce fichier")
        End If

        ' The file is parsed again on each call, so FileContent reflects the current Me(0).
        OpenFile()
        Dim orset As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oFact As Facture
        Dim oFactLine As Facture.Fact_Line

        oFact = Nothing
        ' All lines go into a single Facture; the invoice number, date and account come from the
        ' first line only. Each parsed line needs columns up to 31, otherwise the dictionary
        ' lookup throws KeyNotFoundException.
        For Each i As Integer In FileContent.Keys
            If oFact Is Nothing Then
                oFact = New Facture("TNT", FileContent(i)(Col_NoFacture))
                Try
                    ' The date is parsed by SQL Server CONVERT style 103 (day/month/year), with
                    ' single quotes doubled so the value stays a literal. Any failure is rethrown
                    ' as ExceptionPrestataire showing the raw text.
                    orset.DoQuery("SELECT CONVERT(datetime,'" & FileContent(i)(Col_DateFacture).Replace("'", "''") & "',103)")
                    oFact.DateFacture = orset.Fields.Item(0).Value
                Catch ex As System.Exception
                    Throw New ExceptionPrestataire("La date de la facture n'est pas valide : " & FileContent(i)(Col_DateFacture))
                End Try
                oFact.NoCompte = FileContent(i)(Col_NoCompte)
            End If
            ' Invoice lines are obtained through the Facture indexer, keyed by physical file line
            ' number.
            oFactLine = oFact(i)
            oFactLine.Expediteur = FileContent(i)(Col_Expediteur)
            oFactLine.Destinataire = FileContent(i)(Col_Destinataire)
            oFactLine.NoEnvoi = FileContent(i)(Col_NoEnvoi)
            oFactLine.NoColis = FileContent(i)(Col_NoColis)
            oFactLine.RefClient1 = FileContent(i)(Col_RefClient1)
            ' Weight and total price are converted from text by Objets.xVal.
            oFactLine.Poids = Objets.xVal(FileContent(i)(Col_Poids))
            oFactLine.PrixTotal = Objets.xVal((FileContent(i)(Col_PrixTotal)))
            ' The currency is set to EUR whatever the file contains.
            oFactLine.Devise = "EUR"
        Next

        ' The outcome of Facture.Save is returned as this method's result type.
        Return oFact.Save(ocomp, oDoc)

    End Function

End Class
