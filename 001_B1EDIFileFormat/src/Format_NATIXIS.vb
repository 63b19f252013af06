' Builds the export files for this EDI format in two versions, chosen by the "U_Version" field of
' "@MG2S_EDI_NATIXISP", and supplies the SAP Business One menus, forms and event handlers used to
' prepare them. In version 1 the user preloads open partner items into "@MG2S_EDI_NAT1" under a
' header in "@MG2S_EDI_NATIXIS", validates partners, and then validates the export. The export
' engine then lists the header through getselect, builds the fixed-width text file in GenereDoc,
' and closes it through CommitExport or RollbackExport. In version 2 the V2 form generates TIF or
' FLS files into the company attachment folder and records them in "@MG2S_EDI_NATIXISV2", and
' GenereDoc later copies the stored file. Both versions share one status scheme: the
' LA_ZU_AEXPORTER field holds N (in progress), Y (validated) or Z (cancelled), and the
' LA_ZU_EXPORTER field holds N, E or O.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

''' <summary>
''' Export-only format plugged into the clsFileFormatType framework. The framework calls getselect,
''' then GenereDoc, then CommitExport or RollbackExport for each selected key, and forwards UI menu
''' and item events.
''' </summary>
Public Class Format_NATIXIS
    Inherits clsFileFormatType

    ''' <summary>
    ''' Shared counter, incremented on each menu click, that makes each opened form UID unique: the
    ''' first opening gets "MG2S_NAT1", the second "MG2S_NAT2", and so on.
    ''' </summary>
    Private Shared MG2S_EDI_NATIXIS As Integer = 0

    ''' <summary>
    ''' Reports this format as usable on HANA. CheckSQLInstall and GenereDoc still branch on
    ''' IsB1HVersion for the SQL dialect.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs the base install first, then applies the user-defined metadata file
    ''' "Format_NATIXIS.o1umd" found in the application path.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        Call SBOTools.CheckInstall(Objets.AppPath(True) & "Format_NATIXIS.o1umd", True, False, False, False, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Creates the SQL objects the format needs, each only when it is missing, so the method can
    ''' run on every start. Scripts come from resources and are picked per database type.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        ' Création de la fonction de calcul des numéros de pièce Natixis
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "MG2S_NATIXIS_fnGetPIECE_NO", SBOTools.SBOcomp.DbServerType) Then
            ' The piece-number function has separate HANA and MSSQL scripts in the resources.
            If IsB1HVersion Then cn.Execute(My.Resources.resFormat_NATIXIS.CreateFunction_fnGetPIECE_NO_HANA) Else cn.Execute(My.Resources.resFormat_NATIXIS.CreateFunction_fnGetPIECE_NO_MSSQL)
        End If

        ' Création de la vue
        If Not ADOTools.ViewExists(cn, SBOTools.SBOcomp.CompanyDB, "vwMG2S_EDI_NATIXIS", SBOTools.SBOcomp.DbServerType) Then
            ' A single view script is kept in HANA syntax. For MSSQL it is adapted by swapping
            ' TIMESTAMP for DATETIME and the "||" concatenation for "+".
            If IsB1HVersion Then cn.Execute(My.Resources.resFormat_NATIXIS.CreateView_vwMG2S_EDI_NATIXIS) Else cn.Execute(My.Resources.resFormat_NATIXIS.CreateView_vwMG2S_EDI_NATIXIS.Replace("TIMESTAMP", "DATETIME").Replace("||", "+"))
        End If

        ' V2 Functions
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_fnNATIXIS_FACTURES", SBOTools.SBOcomp.DbServerType) Then If IsB1HVersion Then cn.Execute(My.Resources.resFormat_NATIXIS.CreateFunction_OPT1_fnNATIXIS_FACTURES_HANA)
        ' The three V2 table functions exist only as HANA scripts, so on MSSQL they are never
        ' created. This matches GenereDoc and the V2 form, which require HANA.
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_fnNATIXIS_LETTRAGE", SBOTools.SBOcomp.DbServerType) Then If IsB1HVersion Then cn.Execute(My.Resources.resFormat_NATIXIS.CreateFunction_OPT1_fnNATIXIS_LETTRAGE_HANA)
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_fnNATIXIS_PAIEMENT", SBOTools.SBOcomp.DbServerType) Then If IsB1HVersion Then cn.Execute(My.Resources.resFormat_NATIXIS.CreateFunction_OPT1_fnNATIXIS_PAIEMENT_HANA)
    End Sub

    ''' <summary>
    ''' Registers the two form types handled in ItemEvents and sets the capability flags: document
    ''' export only, with no import, master data or concatenation.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        formType.Add("MG2S_Natixis_Params", "MG2S_Natixis_Params", Nothing, Nothing)
        formType.Add("MG2S_Natixis_V2", "MG2S_Natixis_V2", Nothing, Nothing)
        DocServiceExportable = True
        isExportable = True
        isMasterDataEnabled = False
        isImportable = False
        isConcatenable = False
        FormatID = "NATIXIS"
        FormatName = "Export NATIXIS"
    End Sub

    ''' <summary>
    ''' Tax import is not supported by this export-only format.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function DocCount() As Integer

    End Function

    ''' <summary>
    ''' Left empty. Files are written by GenereDoc into DirectoryName instead.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        'Do nothing
    End Sub

    ''' <summary>
    ''' Gives the export engine the SQL that lists header codes ready to export. Only the "to
    ''' export" list of UDT-type documents is handled; any other call gets Nothing.
    ''' </summary>
    Public Overrides Function getselect(DocDef As clsDocTypeDefinition,
                                        Export_AllowExportErrDocs As Boolean,
                                        complement As String,
                                        Optional ByRef oComp As SAPbobsCOM.Company = Nothing,
                                        Optional pListType As en_TypeListDoc = en_TypeListDoc.A_exporter) _
                                                As String

        ' Other list types and non-UDT document definitions yield Nothing, which tells the caller
        ' there is nothing to list for this format.
        If pListType <> en_TypeListDoc.A_exporter Then Return Nothing
        If DocDef.TypeCourt <> "UDT" Then Return Nothing

        ' The UNION reads the V1 and V2 header tables. Each half is guarded by an EXISTS on a
        ' parameter row of its own version, so only the version configured in "@MG2S_EDI_NATIXISP"
        ' returns codes. A header qualifies when it is validated (Y) and not yet exported (N).
        ' With Export_AllowExportErrDocs set, headers in error (E) are retried too.
        Return "SELECT ""Code"" FROM ""@MG2S_EDI_NATIXIS"" WHERE ""U_" & LA_ZU_AEXPORTER & """ = 'Y' AND ""U_" & LA_ZU_EXPORTER & """ IN (" & IIf(Export_AllowExportErrDocs, "'N', 'E'", "'N'") &
               ") AND EXISTS (SELECT 1 FROM ""@MG2S_EDI_NATIXISP"" Where ""U_Version"" = 1) UNION " & vbCrLf &
               "SELECT ""Code"" FROM ""@MG2S_EDI_NATIXISV2"" WHERE ""U_" & LA_ZU_AEXPORTER & """ = 'Y' AND ""U_" & LA_ZU_EXPORTER & """ IN (" & IIf(Export_AllowExportErrDocs, "'N', 'E'", "'N'") &
               ") AND EXISTS (SELECT 1 FROM ""@MG2S_EDI_NATIXISP"" Where ""U_Version"" = 2)"
    End Function

    ''' <summary>
    ''' Undoes an export of one header. Without an error, LA_ZU_EXPORTER goes back to N with the
    ''' message "Export annulé". With an error, it becomes E and stores the cleaned message. In both
    ''' cases the export date and export id are cleared.
    ''' </summary>
    Public Overrides Sub RollbackExport(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String, Optional errorString As String = "")
        Dim sql As String = "UPDATE ""@Table"" SET " &
                            """U_" & LA_ZU_EXPORTER & """ = " & IIf(errorString = "", "'N'", "'E'") & ", """ &
                            "U_" & LA_ZU_ETATEXPORT & """ = " & IIf(errorString = "", "'Export annulé'", "'" & StrClean(errorString, False) & "'") & ", """ &
                            "U_" & LA_ZU_DATEEXPORT & """ = " & "NULL " & ", """ &
                            "U_" & LA_ZU_IDEXPORT & """ = " & "NULL WHERE ""Code"" = '" & StrClean(DocEntry.ToString, False) & "' ;"
        ' The target table is chosen at run time. If no parameter row has version 1, the update
        ' goes to "@MG2S_EDI_NATIXISV2"; otherwise it goes to "@MG2S_EDI_NATIXIS". The "@Table"
        ' placeholder is replaced accordingly.
        Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT 1 FROM ""@MG2S_EDI_NATIXISP"" Where ""U_Version"" = 1")
        rs.DoQuery(IIf(rs.EoF, sql.Replace("@Table", "@MG2S_EDI_NATIXISV2"), sql.Replace("@Table", "@MG2S_EDI_NATIXIS")))

        ' Empties the in-memory file list so nothing from this header stays attached to the
        ' export.
        File.Clear()
    End Sub
    ''' <summary>
    ''' Records the result of an export using the same version-based table choice as RollbackExport.
    ''' </summary>
    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String, Optional errorString As String = "")
        ' On success the header is marked O with "Export effectué", the run number NumeroExecution
        ' and today's date as yyyyMMdd. On error it is marked E with the message and a null id,
        ' and the date part is left out, so any earlier export date stays.
        Dim sql As String = "UPDATE ""@Table"" SET " &
                    """U_" & LA_ZU_EXPORTER & """ = " & IIf(errorString = "", "'O'", "'E'") & ", """ &
                    "U_" & LA_ZU_ETATEXPORT & """ =  " & IIf(errorString = "", "'Export effectué'", "'" & StrClean(errorString, False) & "'") & ", """ &
                    "U_" & LA_ZU_IDEXPORT & """ = " & IIf(errorString = "", NumeroExecution.ToString, "null") & IIf(errorString = "", ", """ &
                    "U_" & LA_ZU_DATEEXPORT & """ = '" & Format(Now, "yyyyMMdd") & "' ", "") & " WHERE ""Code"" = '" & StrClean(DocEntry.ToString, False) & "';"
        Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT 1 FROM ""@MG2S_EDI_NATIXISP"" Where ""U_Version"" = 1")
        ' When no parameter row has version 1, the V2 header table is updated; otherwise the V1
        ' table is.
        rs.DoQuery(IIf(rs.EoF, sql.Replace("@Table", "@MG2S_EDI_NATIXISV2"), sql.Replace("@Table", "@MG2S_EDI_NATIXIS")))
        File.Clear()
    End Sub

    ''' <summary>
    ''' Writes the export file for one header Code (DocEntry). In V2 it only copies the file already
    ''' generated on the V2 form. In V1 it builds a fixed-width ASCII file with one header record,
    ''' one record per validated line and one total record. Any failure is caught, stored in
    ''' LastErrorString, and leaves the file list empty.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        Try
            Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim srs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim srs2 As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Only UDT-type definitions are handled, the same guard as in getselect.
            If DocType.TypeCourt <> "UDT" Then Throw New ExceptionSysteme("Ce document n'est pas géré par le modèle d'export")

            ' Only the first parameter row is read. Its version decides the branch, and in V1 its
            ' contract and name fill the header and total records.
            rs.DoQuery("SELECT TOP 1 ""U_Contract"", ""U_Name"", ""U_Version"" FROM ""@MG2S_EDI_NATIXISP""")
            If rs.EoF Then Throw New Exception("Les paramètres du flux NATIXIS n'ont pas été défini dans la table utilisateur ""@MG2S_EDI_NATIXISP""")

            ' V2 branch. The file was already written to the attachment folder when generated on
            ' the form. Here it is only copied into the export directory, overwriting any copy
            ' already there, and registered as the single output file.
            If rs.Fields.Item("U_Version").Value = 2 Then
                If IsB1HVersion Then
                    'Export final de la V2
                    rs.DoQuery("SELECT ""U_FileName"" FROM ""@MG2S_EDI_NATIXISV2"" where ""Code"" ='" & Objets.StrClean(DocEntry, False) & "'")
                    If rs.EoF Then Throw New Exception("Impossible d'accéder au fichier de code " & DocEntry)
                    ' The stored "U_FileName" is used on both sides, so the exported file keeps
                    ' the name it got at generation, such as "TIF00000012.txt".
                    IO.File.Copy(oComp.AttachMentPath & "\" & rs.Fields.Item(0).Value.ToString, DirectoryName & "\" & rs.Fields.Item(0).Value.ToString, True)
                    Me.Item(0) = rs.Fields.Item(0).Value.ToString
                Else : Throw New Exception("V2 Exclusivement réservé version SAP sur B1H")
                End If
                Exit Sub
            End If

            'Code de gestion de l'export V1
            Dim Contract As String = rs.Fields.Item("U_Contract").Value.ToString
            ' V1 header record: "01", sequence 000001, the constant 138, the contract, the name
            ' padded to 25, yesterday's and today's dates as ddMMyyyy, a 3-digit file number and
            ' 209 spaces.
            Dim Name As String = rs.Fields.Item("U_Name").Value.ToString

            ' ******************
            ' *** HEADER *******
            Dim TextHeader As String = "01"
            TextHeader &= "000001"
            TextHeader &= "138"
            TextHeader &= Contract
            TextHeader &= Name.PadRight(25, " ")
            TextHeader &= Format(Now.AddDays(-1), "ddMMyyyy")
            TextHeader &= Format(Now, "ddMMyyyy")

            ' File numbers restart each year. The next number is one more than the highest
            ' "U_NumFichier" among headers whose export date falls in the current year. For MSSQL,
            ' NOW() is rewritten to GETDATE().
            Dim qry = "SELECT MAX(COALESCE(""U_NumFichier"", 0)) FROM ""@MG2S_EDI_NATIXIS"" WHERE YEAR(""U_" & LA_ZU_DATEEXPORT & """) = YEAR(NOW())"
            If Not IsB1HVersion Then qry = qry.Replace("NOW()", "GETDATE()")
            srs.DoQuery(qry)
            ' An empty result means no earlier file this year, so the file is numbered 001 and the
            ' header records it.
            If srs.EoF Then
                TextHeader &= "001"
                srs.DoQuery("UPDATE ""@MG2S_EDI_NATIXIS"" SET ""U_NumFichier"" = 1 WHERE ""Code"" = '" & StrClean(DocEntry, False) & "'")
            Else
                ' Pads the next number to 3 digits; for example, a highest value of 7 gives "008".
                ' The same value is saved on the current header, so a later call counts it.
                TextHeader &= (srs.Fields.Item(0).Value + 1).ToString.PadLeft(3, "0")
                srs.DoQuery("UPDATE ""@MG2S_EDI_NATIXIS"" SET ""U_NumFichier"" = " & (srs.Fields.Item(0).Value + 1).ToString & " WHERE ""Code"" = '" & StrClean(DocEntry, False) & "'")
            End If

            ' Fills the header record to its fixed width and ends it with CRLF.
            TextHeader &= "".PadLeft(209, " ")
            TextHeader &= vbCrLf

            ' ***************
            ' *** LINES *****
            Dim methPaiement As New Collections.Hashtable

            ' Maps each payment method code to "TYPE;KeyCode". The type is CHQ for codes starting
            ' with "Chèque", TRT when BankTransf is "B", and VIR otherwise. The records split on
            ' ";": part 0 feeds the payment type of a line and part 1 the effet method.
            ' Hashtable.Add throws if a code repeats.
            srs.DoQuery("SELECT ""PayMethCod"", ""BankTransf"", ""KeyCode"" FROM OPYM")
            While Not srs.EoF
                Dim cd = srs.Fields.Item(0).Value.ToString
                If cd.StartsWith("Chèque") Then
                    methPaiement.Add(cd, "CHQ;" & srs.Fields.Item(2).Value.ToString)
                Else
                    methPaiement.Add(cd, IIf(srs.Fields.Item(1).Value = "B", "TRT", "VIR") & ";" & srs.Fields.Item(2).Value.ToString)
                End If
                srs.MoveNext()
            End While

            'Récupération des informations client (code et extension parterres, export)
            Dim ClientInfos As New Collections.Hashtable
            ' Loads every partner flagged for export as "AddID;U_MG2S_NAT_CODE;U_MG2S_NAT_EXP",
            ' keyed by CardCode. A flagged partner with an empty "U_MG2S_NAT_CODE" aborts the
            ' whole file.
            srs.DoQuery("SELECT ""CardCode"", ""AddID"", ""U_MG2S_NAT_CODE"", ""U_MG2S_NAT_EXP"" FROM OCRD WHERE ""U_MG2S_NAT_EXP"" <> 'N'")
            While Not srs.EoF
                Dim Adid As String = srs.Fields.Item(2).Value.ToString
                If Adid = "" Then Throw New ExceptionSysteme("Le client " & srs.Fields.Item(0).Value.ToString & " ne possede pas de contrat valide (ZU U_MG2S_NAT_CODE)")
                ClientInfos.Add(srs.Fields.Item(0).Value.ToString, srs.Fields.Item(1).Value.ToString & ";" & Adid & ";" & srs.Fields.Item(3).Value.ToString)
                srs.MoveNext()
            End While

            ' SUFFIXE
            'Gestion des n° de piece
            Dim suffix As String() = {"A", "B", "C", "D", "E", "F", "G", "H", "I"}
            ' Finds validated piece numbers that occur more than once in this export, so each
            ' duplicate can get its own letter suffix. This must run before the line query below,
            ' which reads the updated numbers.
            rs.DoQuery("SELECT ""U_PieceNF"" FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Export"" = '" & StrClean(DocEntry, False) & "' AND ""U_Validated"" = 'Y' GROUP BY ""U_PieceNF"" HAVING COUNT(*) > 1")
            While Not rs.EoF
                srs.DoQuery("SELECT ""Code"" FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Export"" = '" & StrClean(DocEntry, False) & "' AND ""U_Validated"" = 'Y' AND ""U_PieceNF"" = '" & rs.Fields.Item(0).Value.ToString & "'")
                Dim i As Integer = 0
                While Not srs.EoF
                    ' Appends A, B, C… in row order and keeps the rightmost 7 characters. For
                    ' example, two rows with "123456" become "123456A" and "123456B", while
                    ' "1234567" would become "234567A". The "||" or "+" concatenation follows the
                    ' database type.
                    srs2.DoQuery("UPDATE ""@MG2S_EDI_NAT1"" SET ""U_PieceNF"" = RIGHT(LTRIM(RTRIM(""U_PieceNF"")) " & IIf(IsB1HVersion, "||", "+") & " '" & suffix(i) & "', 7) WHERE ""Code"" = '" & srs.Fields.Item(0).Value.ToString & "'")
                    i += 1
                    srs.MoveNext()
                End While
                rs.MoveNext()
            End While

            ' Append is False here, so the header record creates or overwrites DocEntry.txt in
            ' DirectoryName. Every later write appends.
            Call FileWrite(DirectoryName & "\" & DocEntry & ".txt", TextHeader, False, False, System.Text.Encoding.ASCII)
            ' The record sequence counter starts at 1 for the header. Each detail line
            ' pre-increments it, so with three lines they are numbered 2, 3 and 4 and the total
            ' record gets 5.
            Dim cpt As Integer = 1
            Dim totAmount As Double = 0

            ' Only validated lines of this export are written, ordered by partner and then by the
            ' now unique piece number.
            rs.DoQuery("SELECT * FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Export"" = '" & StrClean(DocEntry, False) & "' AND ""U_Validated"" = 'Y' ORDER BY ""U_CardCode"", ""U_PieceNF""")
            While Not rs.EoF

                ' A line whose partner is absent from ClientInfos makes this lookup return
                ' Nothing. ToString then throws, which lands in the Catch and ends the file.
                Dim ClientInfo As String() = ClientInfos(rs.Fields.Item("U_CardCode").Value.ToString).ToString.Split(";")

                cpt += 1
                Dim text As String = "02"
                text &= cpt.ToString.PadLeft(6, "0")
                ' Partner fields: AddID right-padded with zeros to 14, U_MG2S_NAT_CODE padded with
                ' spaces to 10, then U_MG2S_NAT_EXP as stored, followed by 29 spaces.
                text &= ClientInfo(0).PadRight(14, "0")
                text &= Left(rs.Fields.Item("U_CardName").Value.ToString, 15).ToUpper.PadRight(15, " ")
                text &= ClientInfo(1).PadRight(10, " ")
                text &= ClientInfo(2)
                text &= "".PadLeft(29, " ")
                text &= Left(rs.Fields.Item("U_RefPiece").Value.ToString, 20).ToUpper.PadRight(20, " ")
                ' The piece number is cut to 7 characters and left-padded with zeros.
                text &= Left(rs.Fields.Item("U_PieceNF").Value.ToString, 7).ToUpper.PadLeft(7, "0")
                text &= rs.Fields.Item("U_TypePiece").Value.ToString

                ' An empty method writes 3 spaces. A method missing from methPaiement makes the
                ' lookup return Nothing and the line throws.
                Dim TypeRegl As String = rs.Fields.Item("U_PeyMethod").Value.ToString
                If TypeRegl <> "" Then
                    text &= methPaiement(TypeRegl).ToString.Split(";")(0)
                Else
                    text &= "   "
                End If

                ' Both piece dates are written as ddMMyyyy.
                text &= Format(rs.Fields.Item("U_DatePiece").Value, "ddMMyyyy")
                text &= Format(rs.Fields.Item("U_DateEchPiece").Value, "ddMMyyyy")

                Dim Montant As Double = rs.Fields.Item("U_Montant").Value
                ' The total is signed and skips ENI pieces, while the line itself always shows the
                ' absolute amount in cents. For example, -150.5 is written as "0000000015050" and
                ' lowers the total by 150.5.
                If rs.Fields.Item("U_TypePiece").Value.ToString <> "ENI" Then totAmount += Montant
                If Montant > 0 Then
                    text &= CInt(Montant * 100).ToString.PadLeft(13, "0")
                Else
                    text &= CInt(-Montant * 100).ToString.PadLeft(13, "0")
                End If
                text &= "EUR"

                ' Twelve NUL characters, produced by padding an empty string with vbNullChar.
                text &= "".ToString.PadLeft(12, vbNullChar)

                Dim Effet As String = rs.Fields.Item("U_Effet").Value.ToString

                If Effet <> "" Then
                    'Il y a un effet associé, on renseigne ces données
                    text &= IIf(Effet <> "", "O", " ")
                    text &= Effet.PadLeft(7, " ")
                    text &= CInt(rs.Fields.Item("U_MontantEffet").Value * 100).ToString.PadLeft(13, "0")
                    text &= CInt(rs.Fields.Item("U_MontantEffetI").Value * 100).ToString.PadLeft(13, "0")
                    text &= rs.Fields.Item("U_RIB").Value.ToString.PadLeft(23, " ")
                    ' A null effet due date is written as 8 spaces instead of a date.
                    text &= IIf(rs.Fields.Item("U_DateEchEffet").IsNull = SAPbobsCOM.BoYesNoEnum.tYES, "        ", Format(rs.Fields.Item("U_DateEchEffet").Value, "ddMMyyyy"))
                    text &= Left(rs.Fields.Item("U_CardCode").Value.ToString, 10).ToUpper.PadRight(10, " ")

                    ' The effet method uses the KeyCode part (index 1) of the methPaiement record,
                    ' or a single space when the line has no method.
                    Dim meff As String = rs.Fields.Item("U_MethodEffet").Value.ToString
                    If meff <> "" Then
                        text &= methPaiement(meff).ToString.Split(";")(1)
                    Else
                        text &= " "
                    End If
                Else
                    ' Without an effet, the 76-character block matches the width of the effet
                    ' fields: 1+7+13+13+23+8+10+1.
                    text &= "".PadLeft(76, " ") ' Espace pour les informations de l'effet
                End If

                text &= "".PadLeft(40, " ")

                text &= vbCrLf ' Fin de ligne

                ' Each record is appended as soon as it is built, so on failure DocEntry.txt can
                ' hold a partial file. The Catch still clears the registered output.
                Call FileWrite(DirectoryName & "\" & DocEntry & ".txt", text, True, False, System.Text.Encoding.ASCII)
                rs.MoveNext()
            End While

            ' Total record: "09", the next sequence number, 138, contract, name, the signed total
            ' in cents padded to 13, and 215 spaces.
            cpt += 1
            Dim TextTotal As String = "09"
            TextTotal &= cpt.ToString.PadLeft(6, "0")
            TextTotal &= "138"
            TextTotal &= Contract
            TextTotal &= Name.PadRight(25, " ")
            TextTotal &= CInt(totAmount * 100).ToString.PadLeft(13, "0")
            TextTotal &= "".PadLeft(215, " ")
            TextTotal &= vbCrLf

            Call FileWrite(DirectoryName & "\" & DocEntry & ".txt", TextTotal, True, False, System.Text.Encoding.ASCII)

            ' Ajout du fichier dans le zip
            Me.Item(0) = DocEntry & ".txt"
        Catch ex As Exception
            ' Errors are not rethrown. The export engine sees the message in LastErrorString and
            ' an empty file list.
            LastErrorString = ex.Message
            File.Clear()
        End Try

    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        ' Rien à faire pas d'export de données de base sur le format Natixis
    End Sub
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer

    End Function

    ''' <summary>
    ''' Base-document lookups are meaningless for an export-only format, so this and the similar
    ''' getters throw or return defaults.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New Exception("La fonction GetBaseNum n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double

    End Function

    Public Overrides Function GetDocType(i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New Exception("La fonction GetDocType n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Throw New Exception("La fonction GetItemCode n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer

    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double

    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        'Rien à faire pas d'import de données de base sur le format Natixis
    End Sub

    ''' <summary>
    ''' Adds the export entry at position 2 under menu 43535, only once per session, because
    ''' Menus.Exists guards against adding it again.
    ''' </summary>
    Public Overrides Sub InitMenus(ByRef sboapp As SAPbouiCOM.Application)

        If Not sboapp.Menus.Exists("MG2S_NATIXIS_EXP") Then
            sboapp.Menus.Item("43535").SubMenus.Add("MG2S_NATIXIS_EXP", "Exports EDI Natixis", SAPbouiCOM.BoMenuType.mt_STRING, 2)
        End If

    End Sub

    ''' <summary>
    ''' Opens the version 1 or version 2 export form when the menu entry is clicked. Acting only
    ''' after the action leaves the default menu processing untouched.
    ''' </summary>
    Public Overrides Function menuEvents(pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Try
            If Not pEvent.BeforeAction Then
                If pEvent.MenuUID = "MG2S_NATIXIS_EXP" Then
                    Dim SBOfrm As SAPbouiCOM.Form
                    Dim sXML As New Xml.XmlDocument
                    Try
                        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' Each click opens a new form instance with a fresh UID, so several export
                        ' forms can be open at the same time.
                        MG2S_EDI_NATIXIS += 1
                        Dim frmID As String = "MG2S_NAT" & MG2S_EDI_NATIXIS.ToString
                        rs.DoQuery("SELECT * from ""@MG2S_EDI_NATIXISP""")
                        ' No parameter row, or version "1" on the first row, opens the V1 form.
                        ' Any other version opens the V2 form.
                        If rs.EoF OrElse rs.Fields.Item("U_Version").Value = "1" Then
                            sXML = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmNatixisExports.srf")
                            sXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = frmID : sboapp.LoadBatchActions(sXML.InnerXml)
                            SBOfrm = sboapp.Forms.Item(frmID)
                            ' Preloading is allowed only when no header is in progress (N) and
                            ' none is validated but not yet exported. This keeps a single open V1
                            ' export at a time, and LoadExportV1 repeats the same check.
                            rs.DoQuery("SELECT 1 FROM ""@MG2S_EDI_NATIXIS"" WHERE ""U_" & LA_ZU_AEXPORTER & """ = 'N' OR (""U_" & LA_ZU_AEXPORTER & """ = 'Y' AND ""U_" & LA_ZU_EXPORTER & """ <> 'O') ")
                            If rs.EoF Then SBOfrm.Items.Item("bPrecharge").Enabled = True Else SBOfrm.Items.Item("bPrecharge").Enabled = False

                            Dim itemCli As SAPbouiCOM.ComboBox = SBOfrm.Items.Item("cFiltreCli").Specific
                            SBOfrm.Items.Item("cFiltreCli").DisplayDesc = True
                            itemCli.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                            ' Only OK mode is supported, so the form never switches to add or find
                            ' mode.
                            SBOfrm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
                        Else
                            ' The V2 form restores its saved layout here. ItemEventsV2 saves it
                            ' again when the form closes.
                            sXML = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmNatixisExportsV2.srf")
                            sXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = frmID : sboapp.LoadBatchActions(sXML.InnerXml)
                            Dim SBOBobFrm As SAPbouiCOM.Form = sboapp.Forms.Item(frmID)
                            SBOBobFrm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
                            ' Settings are keyed by AppName and the per-instance form UID.
                            SBOTools.FormLoadSettings(AppName, frmID, True, False, "")
                        End If
                    Catch ex As Exception
                        sboapp.SetStatusBarMessage("B1-EDI NATIXIS : Menu Events : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
                    End Try
                    Return True
                End If
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("B1-EDI NATIXIS : Menu Events : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Selection dialog shared by both forms. WithEvents routes its SelectCompleted event to the
    ''' handler below, and each "bHisto" click replaces the instance.
    ''' </summary>
    Private WithEvents frmSelect As IXVINOR_SBOClass.frmSelect

    ''' <summary>
    ''' Receives the Code chosen in the history dialog. Its first selected value is the key column
    ''' "Code". For a V1 form it loads that export into the form; for a V2 form it opens the
    ''' generated file with the program the shell associates with it.
    ''' </summary>
    Private Sub frmSelect_SelectCompleted(ParentFormUid As String, Colselected As Collection) Handles frmSelect.SelectCompleted
        Try
            If Colselected.Count = 0 Then Exit Sub
            Select Case SBOTools.SBOforms.Item(ParentFormUid).TypeEx
                Case "MG2S_Natixis_Params"
                    ' Writing the code into tExpNum first matters, because the V1 buttons read the
                    ' current export from that field.
                    SBOTools.SBOforms.Item(ParentFormUid).Items.Item("tExpNum").Specific.String = Colselected(1)
                    Call LoadExportV1(SBOTools.SBOforms.Item(ParentFormUid), Colselected(1), SBOTools.SBOcomp, False)
                Case "MG2S_Natixis_V2"
                    ' The file path is built from the attachment folder and the "U_FileName"
                    ' stored for the chosen code.
                    Process.Start(SBOTools.SBOcomp.AttachMentPath & "\" & SBOTools.GetSelect("SELECT ""U_FileName"" from ""@MG2S_EDI_NATIXISV2"" where ""Code""= '" & StrClean(Colselected(1), False) & "'"))
            End Select
        Catch ex As Exception
            SBOTools.SBOapp.SetStatusBarMessage(ex.Message, , True)
        End Try
    End Sub

    ''' <summary>
    ''' Routes item events by form type. Events of other form types fall through and return the
    ''' default False.
    ''' </summary>
    Public Overrides Function ItemEvents(pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        If pEvent.FormTypeEx = "MG2S_Natixis_Params" Then
            Return ItemEventsV1(pEvent, pBubbleEvent, sboapp, sbocomp)
        ElseIf pEvent.FormTypeEx = "MG2S_Natixis_V2" Then
            Return ItemEventsV2(pEvent, pBubbleEvent, sboapp, sbocomp)
        End If

    End Function

    ''' <summary>
    ''' Handles V1 form events after the action. These are the filter combo, preload, history,
    ''' validation and cancellation of the whole export or of one partner. Each button changes the
    ''' status fields and then reloads the form through LoadExportV1.
    ''' </summary>
    Private Function ItemEventsV1(pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Dim SBOfrm As SAPbouiCOM.Form

        If pEvent.Before_Action = True Then

        Else
            SBOfrm = sboapp.Forms.Item(pEvent.FormUID)
            Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Select Case pEvent.ItemUID
                Case "cFiltreCli"
                    ' Changing the client filter reloads the grid in filter mode, which keeps the
                    ' combo values and shows only the chosen partner.
                    If SBOfrm.Items.Item("tExpNum").Specific.String <> "" Then Call LoadExportV1(SBOfrm, SBOfrm.Items.Item("tExpNum").Specific.String, sbocomp, True)

                Case "bPrecharge"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then

                        If sboapp.MessageBox("Un nouvel export va être créer en pré-renseignant les soldes partenaires à exporter." & vbCrLf &
                                             "Vous pourrez ensuite valider ou annuler cet export. " & vbCrLf &
                                             " Confirmer?", , "Oui", "Non") = 1 Then

                            ' The new export code is the highest numeric Code plus one, or "1"
                            ' when the table is empty. It is computed before the transaction
                            ' starts.
                            rs.DoQuery("SELECT MAX(CAST(""Code"" AS INTEGER)) FROM ""@MG2S_EDI_NATIXIS""")
                            Dim NewExportNO As String = "1"
                            If Not rs.EoF Then NewExportNO = (rs.Fields.Item(0).Value + 1).ToString
                            Try
                                ' The header insert and the line insert share one transaction, so
                                ' an export with no lines never remains in the table.
                                sbocomp.StartTransaction()
                                ' Création du document export
                                rs.DoQuery("INSERT INTO ""@MG2S_EDI_NATIXIS"" (""Code"", ""Name"", ""U_" & LA_ZU_AEXPORTER & """) VALUES ('" & NewExportNO & "', 'Export n°" & NewExportNO & " du " & Format(Now, "dd/MM/yyyy") & "', 'N')")

                                Dim RowNum As Integer = 0
                                ' Line codes continue after the highest existing numeric code. For
                                ' example, with 40 as the highest and three view rows, the new
                                ' lines get codes 41, 42 and 43 through ROW_NUMBER ordered by
                                ' partner and piece date.
                                rs.DoQuery("SELECT COALESCE(MAX(CAST(""Code"" AS INTEGER)), 0) FROM ""@MG2S_EDI_NAT1""")
                                If Not rs.EoF Then RowNum = CInt(rs.Fields.Item(0).Value)

                                'Insertion des lignes de l'export
                                rs.DoQuery("INSERT INTO ""@MG2S_EDI_NAT1"" " & vbCrLf &
                                           "           (""Code"", ""Name"", ""U_Export"", ""U_CardCode"" " & vbCrLf &
                                           "           ,""U_CardName"", ""U_RefPiece"", ""U_PieceNF"", ""U_TypePiece"" " & vbCrLf &
                                           "           ,""U_PeyMethod"", ""U_DatePiece"", ""U_DateEchPiece"", ""U_Montant"" " & vbCrLf &
                                           "           ,""U_Currency"", ""U_Effet"", ""U_MontantEffet"", ""U_MontantEffetI"" " & vbCrLf &
                                           "           ,""U_RIB"", ""U_DateEchEffet"", ""U_MethodEffet"", ""U_TransId"") " & vbCrLf &
"SELECT CAST(" & RowNum.ToString & " + ""Row"" AS NVARCHAR(30)), CAST(" & RowNum.ToString & " + ""Row"" AS NVARCHAR(30)), " & vbCrLf &
                                           "           '" & NewExportNO & "', V.""CardCode"", V.""CardName"", V.""RefPiece"", V.""NoPiece"", V.""TypePiece"", V.""RegMethod"", " & vbCrLf &
                                           "           V.""DatePiece"", V.""DueDatePiece"", V.""OpenAmount"", V.""Currency"", V.""NoEffet"", V.""MontantEffet"", V.""MontantEffetPrec"", V.""RIB"", " & vbCrLf &
                                           "           V.""DueDateEffet"", V.""RegMethodEffet"", V.""TransId"" " & vbCrLf &
                                            "FROM ( " & vbCrLf &
                                            "SELECT ROW_NUMBER() OVER (ORDER BY ""CardCode"", ""DatePiece"") AS ""Row"", *  " & vbCrLf &
                                            "       FROM ""vwMG2S_EDI_NATIXIS""" & vbCrLf &
                                            "       WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_MG2S_NAT_EXP"" <> 'N')) V ")

                                ' If the view returned nothing for the flagged partners, the
                                ' transaction is rolled back and the user is told to check the
                                ' partner scope.
                                rs.DoQuery("SELECT 1 FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Export"" = '" & NewExportNO & "'")
                                If rs.EoF Then
                                    sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                    sboapp.MessageBox("Aucun export généré. Veuillez vérifier votre périmètre partenaire", , "Ok")
                                    Return True
                                Else
                                    ' After commit, the new code goes into tExpNum so the form and
                                    ' the later buttons act on this export.
                                    sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SBOfrm.Items.Item("tExpNum").Specific.String = NewExportNO
                                End If
                            Catch ex As Exception
                                ' Any error rolls back an open transaction before reporting it,
                                ' which keeps header and lines consistent.
                                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                sboapp.MessageBox("Erreur lors de la création de l'export : " & ex.Message, , "Ok")
                                Return True
                            End Try

                            ' Chargement de l'écran
                            Call LoadExportV1(SBOfrm, NewExportNO, sbocomp, False)
                        End If
                    End If
                Case "bHisto"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then

                        ' Opens the history list of V1 exports. The CASE gives the same status
                        ' labels as LoadExportV1, and the choice comes back through
                        ' frmSelect_SelectCompleted.
                        frmSelect = New IXVINOR_SBOClass.frmSelect(SBOfrm.UniqueID, False, "")
                        With frmSelect
                            .SQL_Select(False, Nothing) = "SELECT ""Code"", ""Name"" AS ""Nom"", CASE ""U_" & LA_ZU_AEXPORTER & """ WHEN 'Z' THEN 'Annuler' WHEN 'N' THEN 'En Cours' ELSE (CASE ""U_" & LA_ZU_EXPORTER & """ WHEN 'O' THEN 'Exporté' WHEN 'E' THEN 'En erreur' ELSE 'A Exporter' END) END AS ""Statut"",  ""U_" & LA_ZU_DATEEXPORT & """ AS ""Date Export"", ""U_NumFichier"" AS ""Numéro Fichier"", ""U_" & LA_ZU_ETATEXPORT & """ AS ""Etat Export"" FROM ""@MG2S_EDI_NATIXIS"""
                            .KeyColumn = "Code"
                            .title = "Selectionner un export"
                        End With

                    End If
                Case "bValide"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then


                        'Vérification validation clients
                        rs.DoQuery("SELECT 1 FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Validated"" = 'Y' AND ""U_Export"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "'")
                        If rs.EoF Then
                            ' MessageBox returns the 1-based index of the pressed button, so 2
                            ' means "Annuler" here.
                            If sboapp.MessageBox("Vous n'avez valider aucun client spécifiquement. Vous pouvez valider l'intégralité de l'export en cliquant sur 'Exporter Tout', ou annuler et sélectionner les clients pour lesquels procéder à l'export.", 2, "Exporter Tout", "Annuler") = 2 Then Return True
                            rs.DoQuery("UPDATE ""@MG2S_EDI_NAT1"" SET ""U_Validated""= 'Y' WHERE ""U_Export"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "'")
                        End If

                        Dim listeClient As String = ""
                        rs.DoQuery("SELECT ""U_CardName"" FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Validated"" = 'Y' AND ""U_Export"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "' GROUP BY ""U_CardName""")
                        While Not rs.EoF
                            listeClient &= rs.Fields.Item(0).Value.ToString & ", "
                            rs.MoveNext()
                        End While

                        ' Builds a comma-separated list of validated partner names. Left with
                        ' Length-2 drops the trailing ", ". Confirming sets the header to Y, which
                        ' makes getselect pick it up.
                        If sboapp.MessageBox("Les partenaires validés sont les suivants : " & Left(listeClient, listeClient.Length - 2) & vbCrLf &
                                             "Confirmez vous la validation de l'export?", , "Oui", "Non") = 1 Then
                            'Validation de l'export
                            rs.DoQuery("UPDATE ""@MG2S_EDI_NATIXIS"" SET ""U_" & LA_ZU_AEXPORTER & """ = 'Y' WHERE ""Code"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "'")
                        End If
                        ' Chargement de l'écran
                        Call LoadExportV1(SBOfrm, SBOfrm.Items.Item("tExpNum").Specific.String, sbocomp, False)

                    End If
                Case "bAnnule"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        ' Cancelling sets the header to Z. It then shows as "Annuler" and is never
                        ' selected for export.
                        If sboapp.MessageBox("L'export va être annulé. Confirmer?", , "Oui", "Non") = 1 Then
                            rs.DoQuery("UPDATE ""@MG2S_EDI_NATIXIS"" SET ""U_" & LA_ZU_AEXPORTER & """ = 'Z' WHERE ""Code"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "'")
                            ' Chargement de l'écran
                            Call LoadExportV1(SBOfrm, SBOfrm.Items.Item("tExpNum").Specific.String, sbocomp, False)
                        End If
                    End If
                Case "bValideCli"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        ' The per-partner buttons act on the partner chosen in cFiltreCli by
                        ' setting "U_Validated" to Y or N on that partner's lines of the current
                        ' export.
                        Dim cli As SAPbouiCOM.ComboBox = SBOfrm.Items.Item("cFiltreCli").Specific
                        If cli.Selected IsNot Nothing Then
                            If sboapp.MessageBox("L'export du client va être validé. Confirmer? ", , "Oui", "Non") = 1 Then
                                'Validation du client
                                rs.DoQuery("UPDATE ""@MG2S_EDI_NAT1"" SET ""U_Validated"" = 'Y' WHERE ""U_Export"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "' AND ""U_CardCode"" = '" & StrClean(cli.Selected.Value, False) & "'")
                                ' Chargement de l'écran
                                Call LoadExportV1(SBOfrm, SBOfrm.Items.Item("tExpNum").Specific.String, sbocomp, True)
                            End If
                        Else
                            sboapp.MessageBox("Veuillez d'abord sélectionner un client .", , "Ok")
                        End If
                    End If
                Case "bAnnuleCli"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        Dim cli As SAPbouiCOM.ComboBox = SBOfrm.Items.Item("cFiltreCli").Specific
                        If cli.Selected IsNot Nothing Then
                            If sboapp.MessageBox("L'export du client va être annulé. Confirmer?", , "Oui", "Non") = 1 Then
                                'Décocher la ligne (re charger les éléments)
                                rs.DoQuery("UPDATE ""@MG2S_EDI_NAT1"" SET ""U_Validated"" = 'N' WHERE ""U_Export"" = '" & StrClean(SBOfrm.Items.Item("tExpNum").Specific.String, False) & "' AND ""U_CardCode"" = '" & StrClean(cli.Selected.Value, False) & "'")
                                ' Chargement de l'écran
                                Call LoadExportV1(SBOfrm, SBOfrm.Items.Item("tExpNum").Specific.String, sbocomp, True)
                            End If
                        Else
                            sboapp.MessageBox("Veuillez d'abord sélectionner un client .", , "Ok")
                        End If
                    End If

            End Select
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fills the V1 form for one export code. It loads the lines grid, rebuilds the client combo
    ''' unless ModeFiltre is set, shows the date, message and status, and enables buttons for that
    ''' status. The form stays frozen during the update.
    ''' </summary>
    Private Sub LoadExportV1(Sboform As SAPbouiCOM.Form, ExportCode As String, ByRef sbocomp As SAPbobsCOM.Company, Optional ModeFiltre As Boolean = False)

        Dim grd As SAPbouiCOM.Grid = Sboform.Items.Item("ZeGrid").Specific
        Sboform.Freeze(True)

        Dim cboCli As SAPbouiCOM.ComboBox = Sboform.Items.Item("cFiltreCli").Specific

        Dim codeClient As String = "Tous"
        ' "Tous" means no filter. The grid query's "OR 'Tous' = 'Tous'" condition is then true for
        ' every row of the export.
        If ModeFiltre AndAlso Not cboCli.Selected Is Nothing Then codeClient = cboCli.Selected.Value

        ' Chargement de la grille
        grd.DataTable.ExecuteQuery("SELECT ""Code"", ""U_Validated"" AS ""Valider"", ""U_CardCode"" AS ""Partenaire"", ""U_CardName"" AS ""Nom"", ""U_TransId"" AS ""No Ecriture"", ""U_RefPiece"" AS ""No Document"", ""U_PieceNF"" AS ""No Piece. Natixis"", ""U_TypePiece"" AS ""Type"", ""U_PeyMethod"" AS ""Methode Paiement"", ""U_DatePiece"" AS ""Date comptable"", ""U_DateEchPiece"" AS ""Date échéance"", ""U_Montant"" AS ""Montant ouvert"", ""U_Currency"" AS ""Devise"", ""U_Effet"" AS ""No Effet"", ""U_MontantEffet"" AS ""Montant Effet"", ""U_MontantEffetI"" AS ""Montant Effet imputé"", ""U_DateEchEffet"" AS ""Echéance effet"", ""U_MethodEffet"" AS ""Meth. Pmt. effet"" FROM ""@MG2S_EDI_NAT1""  WHERE ""U_Export"" = '" & StrClean(ExportCode, False) & "' AND (""U_CardCode"" = '" & StrClean(codeClient, False) & "' OR '" & StrClean(codeClient, False) & "' = 'Tous') ORDER BY ""U_CardCode"", ""U_PieceNF""")

        ' Formatage de la grille
        With grd.Columns
            ' Every column is read-only and the technical Code is hidden. Only the links, the
            ' Valider checkbox display and the auto-summed open amount are set up.
            For i As Integer = 0 To .Count - 1
                If .Item(i).UniqueID = "Code" Then .Item(i).Visible = False Else .Item(i).Editable = False
            Next
            CType(.Item("Partenaire"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oBusinessPartners
            CType(.Item("No Ecriture"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oJournalEntries
            .Item("Valider").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            CType(.Item("Montant ouvert"), SAPbouiCOM.EditTextColumn).ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto
        End With
        grd.AutoResizeColumns()

        ' Formatage du formulaire
        Sboform.ActiveItem = "tDateExp"
        ' The export number cannot be typed in; it changes only through preload or the history
        ' dialog.
        Sboform.Items.Item("tExpNum").Enabled = False

        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Chargement du Filtre clients
        If Not ModeFiltre Then

            ' Outside filter mode the combo is rebuilt with one entry per partner of the export
            ' plus "Tous". In filter mode the current selection is kept.
            SBOTools.UI.ComboBox.Clear(cboCli)
            rs.DoQuery("SELECT ""U_CardCode"", ""U_CardName"" FROM ""@MG2S_EDI_NAT1"" WHERE ""U_Export"" = '" & StrClean(ExportCode, False) & "' GROUP BY ""U_CardCode"", ""U_CardName""")
            With cboCli.ValidValues
                While Not rs.EoF
                    .Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString)
                    rs.MoveNext()
                End While
                .Add("Tous", "Tous les clients")
            End With

        End If


        ' Formatage des champs
        rs.DoQuery("SELECT * FROM ""@MG2S_EDI_NATIXIS"" WHERE ""Code"" = '" & StrClean(ExportCode, False) & "'")
        ' The status label comes from LA_ZU_AEXPORTER first (Z, N) and otherwise from
        ' LA_ZU_EXPORTER (N, E, O). An unknown code leaves the label empty, which disables the
        ' validate and cancel buttons.
        Dim status As String = ""
        If Not rs.EoF Then
            Sboform.Items.Item("tDateExp").Specific.String = IIf(rs.Fields.Item("U_" & LA_ZU_DATEEXPORT).IsNull = SAPbobsCOM.BoYesNoEnum.tYES, "", Format(rs.Fields.Item("U_" & LA_ZU_DATEEXPORT).Value, "dd/MM/yyyy"))
            Sboform.Items.Item("tMessage").Specific.String = rs.Fields.Item("U_" & LA_ZU_ETATEXPORT).Value.ToString
            If rs.Fields.Item("U_" & LA_ZU_AEXPORTER).Value = "Z" Then
                status = "Annuler"
            ElseIf rs.Fields.Item("U_" & LA_ZU_AEXPORTER).Value = "N" Then
                status = "En Cours"
            Else
                Select Case rs.Fields.Item("U_" & LA_ZU_EXPORTER).Value
                    Case "N" : status = "A Exporter"
                    Case "E" : status = "En Erreur"
                    Case "O" : status = "Exporté"
                End Select
            End If
            Sboform.Items.Item("tStatut").Specific.String = status
        End If

        ' Gestion des bouton
        If status = "En Cours" Then
            ' Validation and cancellation are possible only while the export is in progress.
            ' Cancellation is also allowed on an export in error.
            Sboform.Items.Item("bValide").Enabled = True
            Sboform.Items.Item("bAnnule").Enabled = True
        Else
            Sboform.Items.Item("bValide").Enabled = False
            If status = "En Erreur" Then Sboform.Items.Item("bAnnule").Enabled = True Else Sboform.Items.Item("bAnnule").Enabled = False
        End If

        ' Affichage bouton de prechargement
        rs.DoQuery("SELECT 1 FROM ""@MG2S_EDI_NATIXIS"" WHERE ""U_" & LA_ZU_AEXPORTER & """ = 'N' OR (""U_" & LA_ZU_AEXPORTER & """ = 'Y' AND ""U_" & LA_ZU_EXPORTER & """ <> 'O')")
        ' Same rule as in menuEvents: preload is possible only when no export is open or waiting
        ' to be exported.
        If rs.EoF Then Sboform.Items.Item("bPrecharge").Enabled = True Else Sboform.Items.Item("bPrecharge").Enabled = False

        ' Boutons de la gestion partenaire
        If status = "En Cours" AndAlso codeClient <> "Tous" Then
            ' Per-partner buttons appear only for an in-progress export filtered on one partner.
            Sboform.Items.Item("bValideCli").Visible = True
            Sboform.Items.Item("bAnnuleCli").Visible = True
        Else
            Sboform.Items.Item("bValideCli").Visible = False
            Sboform.Items.Item("bAnnuleCli").Visible = False
        End If

        Sboform.Freeze(False)
    End Sub

    ''' <summary>
    ''' Handles V2 form events. Before the action it opens documents from grid links and saves
    ''' settings on close. After the action it runs history, preview and generation. Generation
    ''' checks for date overlap, creates the header row in a transaction, writes the file to the
    ''' attachment folder, and commits only when everything succeeded.
    ''' </summary>
    Private Function ItemEventsV2(pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Dim SBOfrm As SAPbouiCOM.Form

        If pEvent.Before_Action = True Then
            ' A link in the NoPiece column opens the source document using the hidden ObjType and
            ' DocEntry columns of the grid row. Setting pBubbleEvent to False stops the default
            ' link handling.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED AndAlso
               pEvent.ItemUID = "ZeGrid" AndAlso
               pEvent.ColUID = "NoPiece" AndAlso
               pEvent.Row >= 0 Then

                Dim RowIndex As Integer
                SBOfrm = sboapp.Forms.Item(pEvent.FormUID)
                Dim Grd As SAPbouiCOM.Grid = SBOfrm.Items.Item("ZeGrid").Specific
                ' GetDataTableRowIndex maps the visual row to the data table row, so a sorted grid
                ' still opens the right document.
                RowIndex = Grd.GetDataTableRowIndex(pEvent.Row)
                sboapp.OpenForm(Grd.DataTable.GetValue("ObjType", RowIndex), Nothing, Grd.DataTable.GetValue("DocEntry", RowIndex))
                pBubbleEvent = False
            End If

            ' Stores the form layout so FormLoadSettings in menuEvents can restore it next time.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                SBOTools.FormSaveSettings(AppName, pEvent.FormUID, True, False, "")
            End If
        Else
            SBOfrm = sboapp.Forms.Item(pEvent.FormUID)
            Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sbobob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

            Select Case pEvent.ItemUID
                Case "bEnd"
                    SBOfrm.Close()
                Case "bHisto"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then

                        frmSelect = New IXVINOR_SBOClass.frmSelect(SBOfrm.UniqueID, False, "")
                        With frmSelect
                            ' History list of V2 files, with the same status labels as V1. The
                            ' chosen code opens the stored file through frmSelect_SelectCompleted.
                            .SQL_Select(False, Nothing) = "SELECT ""Code"", ""U_FileType"" AS ""Type Fichier"",  ""U_Activite"" AS ""Activité"",  ""U_DateDu"" AS ""Date Du"",  " &
                                " ""U_DateAu"" AS ""Date Au"",  " &
                                " CASE ""U_" & LA_ZU_AEXPORTER & """ WHEN 'Z' THEN 'Annuler' WHEN 'N' THEN 'En Cours' ELSE (CASE ""U_" & LA_ZU_EXPORTER & """ WHEN 'O' THEN 'Exporté' WHEN 'E' THEN 'En erreur' ELSE 'A Exporter' END) END AS ""Statut"",  ""U_" & LA_ZU_DATEEXPORT & """ AS ""Date Export"", " &
                                """U_" & LA_ZU_ETATEXPORT & """ AS ""Etat Export"" " &
                                "FROM ""@MG2S_EDI_NATIXISV2"""
                            .KeyColumn = "Code"
                            .title = "Selectionner un export"
                        End With
                    End If
                Case "bPrevisu", "bGenerer"
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then

                        Dim EditDateDu As SAPbouiCOM.EditText = SBOfrm.Items.Item("tDateDu").Specific
                        Dim EditDateAu As SAPbouiCOM.EditText = SBOfrm.Items.Item("tDateAu").Specific
                        Dim EditType As SAPbouiCOM.ComboBox = SBOfrm.Items.Item("cTypeFile").Specific
                        Dim EditActivite As SAPbouiCOM.ComboBox = SBOfrm.Items.Item("cActivity").Specific
                        Dim ZeGrid As SAPbouiCOM.Grid = SBOfrm.Items.Item("ZeGrid").Specific

                        ' All four parameters are required for both preview and generation.
                        If EditDateDu.String = "" OrElse
                            EditDateAu.String = "" OrElse
                            EditType.Selected Is Nothing OrElse
                            EditActivite.Selected Is Nothing Then
                            sboapp.MessageBox("Veuillez renseigner tous les paramètres", , "Ok")
                            Return True
                        End If

                        Dim Activite As String = EditActivite.Selected.Value
                        Dim FileType As String = EditType.Selected.Value
                        ' The date fields are converted to Date values through
                        ' SBObob.Format_StringToDate, which reads the display string.
                        Dim DateDu As Date = CDate(sbobob.Format_StringToDate(EditDateDu.String).Fields.Item(0).Value)
                        Dim DateAu As Date = CDate(sbobob.Format_StringToDate(EditDateAu.String).Fields.Item(0).Value)
                        Dim SQLstring As String

                        Try
                            ' The file number stays 1 in preview, where nothing is written to
                            ' disk.
                            Dim NewFileNumber As Integer = 1

                            If pEvent.ItemUID = "bGenerer" Then
                                ' A new file is refused when an existing one with the same
                                ' activity and type overlaps the period. This covers an existing
                                ' start inside the new range, an existing end inside it, or the
                                ' new range inside the existing one. For example, an existing file
                                ' from 1 to 15 January blocks a new range from 10 to 20 January.
                                SQLstring = "SELECT TOP 1 * from ""@MG2S_EDI_NATIXISV2"" where ""U_Activite""= '$[Activite]' and  ""U_FileType""= '$[Type]' and " &
                                                    "(('$[DateDu]'<=""U_DateDu"" and '$[DateAu]'>=""U_DateDu"") OR " &
                                                    " ('$[DateDu]'<=""U_DateAu"" and '$[DateAu]'>=""U_DateAu"") OR " &
                                                    " ('$[DateDu]'>=""U_DateDu"" and '$[DateAu]'<=""U_DateAu"")) "
                                SQLstring = SQLstring.Replace("$[Activite]", StrClean(Activite, False)).Replace("$[Type]", StrClean(FileType, False)).
                                            Replace("$[DateDu]", Date2SQL(DateDu, False, False)).Replace("$[DateAu]", Date2SQL(DateAu, False, False))

                                rs.DoQuery(SQLstring)

                                ' TIF files skip the overlap refusal. Repeats are handled in
                                ' GenereTIF, which leaves out documents already recorded in
                                ' "@MG2S_EDI_NATV2_DOC".
                                If Not rs.EoF AndAlso FileType <> "TIF" Then 'Normalement le fichier Débit Fournisseur (TIF) n'est pas généré à chaque échéance
                                    sboapp.MessageBox("Il existe un fichier généré le " & Format(rs.Fields.Item("U_FileDate").Value, "dd/MM/yyyy") & " dont les dates chevauchent l'export actuel. Génération Impossible", , "Ok")
                                    Return True
                                End If

                                'Création du document d'export
                                sbocomp.StartTransaction()
                                ' The transaction started above covers the new header, the
                                ' document marks made by GenereTIF and the file name update, so a
                                ' failure undoes them together.
                                rs.DoQuery("SELECT MAX(Cast(""Code"" as integer)) from ""@MG2S_EDI_NATIXISV2""")
                                If Not rs.EoF Then NewFileNumber = (rs.Fields.Item(0).Value + 1).ToString

                                ' The header is created already validated (Y), so getselect offers
                                ' it for export once committed. "U_FileDate" uses the database's
                                ' current time function.
                                rs.DoQuery("Insert Into ""@MG2S_EDI_NATIXISV2"" (""Code"", ""Name"", ""U_FileDate"", ""U_FileType"",""U_Activite"",""U_DateDu"",""U_DateAu"",""U_" & LA_ZU_AEXPORTER & """) " & vbCrLf &
                                       "VALUES ('" & NewFileNumber.ToString & "'," & vbCrLf &
                                       " '" & NewFileNumber.ToString & "'," & vbCrLf &
                                       IIf(IsB1HVersion, "Now()", "getdate()") & "," & vbCrLf &
                                       " '" & StrClean(FileType, False) & "'," & vbCrLf &
                                       " '" & StrClean(Activite, False) & "'," & vbCrLf &
                                       " '" & Date2SQL(DateDu, False, False) & "', " & vbCrLf &
                                       "'" & Date2SQL(DateAu, False, False) & "', 'Y')")

                            End If

                            ' Preview and generation share this path. The DoPrevisu flag makes the
                            ' generator fill the grid only, in which case BuildFile stays Nothing.
                            SBOfrm.Freeze(True)
                            Dim BuildFile As String
                            Dim FileName As String

                            Select Case FileType

                                Case "TIF"
                                    ' Names are the type plus the file number padded to 8 digits;
                                    ' for example, file 12 gives "TIF00000012.txt".
                                    FileName = "TIF" & NewFileNumber.ToString.PadLeft(8, "0") & ".txt"
                                    BuildFile = GenereTIF(Activite, DateDu, DateAu, ZeGrid, rs, NewFileNumber, pEvent.ItemUID = "bPrevisu", sbocomp)

                                Case "FLS"
                                    FileName = "FLS" & NewFileNumber.ToString.PadLeft(8, "0") & ".txt"
                                    BuildFile = GenereFLS(Activite, DateDu, DateAu, ZeGrid, rs, NewFileNumber, pEvent.ItemUID = "bPrevisu")

                                Case Else
                                    Throw New Exception("Fichier non implémenté")

                            End Select


                            ' Only generation writes the file into the attachment folder, stores
                            ' its name on the header and commits. GenereDoc and the history dialog
                            ' later find the file by that name.
                            If pEvent.ItemUID = "bGenerer" Then
                                FileWrite(sbocomp.AttachMentPath & "\" & FileName, BuildFile, False, False, Nothing)

                                rs.DoQuery("Update ""@MG2S_EDI_NATIXISV2"" SET ""U_FileName"" ='" & StrClean(FileName, False) & "' " &
                                    "Where ""Code"" = '" & NewFileNumber.ToString & "'")
                                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                sboapp.SetStatusBarMessage("Fichier généré avec succés", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If

                        Catch ex As Exception
                            ' Any failure, including field checks in CheckStr, CheckDate or
                            ' CheckAmount, rolls back the open transaction and shows the message
                            ' with its stack trace.
                            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            sboapp.SetStatusBarMessage(ex.Message & vbCrLf & ex.StackTrace, , True)
                        End Try

                        SBOfrm.Freeze(False)

                    End If
            End Select

        End If

        Return True

    End Function

    Public Function GenereTIF(Activite As String, DateDu As Date, DateAu As Date, ZeGrid As SAPbouiCOM.Grid, tb As SAPbobsCOM.Recordset, FileNumber As Integer, DoPrevisu As Boolean, pComp As SAPbobsCOM.Company) As String
        ' The LEFT JOIN with a null test leaves out every document already recorded for any V2
        ' export, so a document goes into at most one generated TIF file.
        Dim sql As String = "SELECT T0.* from ""OPT1_fnNATIXIS_FACTURES""('$[DateDu]' ,'$[DateAu]' ,'$[Activite]') T0 " & vbCrLf &
                            "LEFT JOIN (SELECT DISTINCT ""U_ObjType"", ""U_DocEntry"" from ""@MG2S_EDI_NATV2_DOC"" T0 " & vbCrLf &
                            "           INNER JOIN  ""@MG2S_EDI_NATIXISV2"" T1 ON T1.""Code"" = T0.""U_ExportNum"" " & vbCrLf &
                            ") V ON V.""U_ObjType""= T0.""ObjType"" and  V.""U_DocEntry""= T0.""DocEntry"" where V.""U_ObjType"" is null order by ""DocDate"""

        ' Activity and dates replace the $[…] placeholders before the function call.
        sql = sql.Replace("$[Activite]", StrClean(Activite, False)).Replace("$[DateDu]", Date2SQL(DateDu, False, False)).Replace("$[DateAu]", Date2SQL(DateAu, False, False))

        ' In preview the grid shows the same rows generation would use, with technical columns
        ' hidden and NoPiece linked to invoices. ItemEventsV2 uses that link to open the document.
        If DoPrevisu Then
            ZeGrid.DataTable.ExecuteQuery(sql)

            With ZeGrid.Columns
                For i As Integer = 0 To .Count - 1
                    Select Case .Item(i).UniqueID
                        Case "DocEntry", "ObjType" : .Item(i).Visible = False
                        Case "Type" : .Item(i).TitleObject.Caption = "Type Document"
                        Case "NoPiece" : .Item(i).TitleObject.Caption = "No Document Natixis" : CType(.Item(i), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oInvoices
                        Case "Activite" : .Item(i).Visible = False
                        Case "Acheteur" : .Item(i).TitleObject.Caption = "Code Acheteur Natixis"
                        Case "DocDate" : .Item(i).TitleObject.Caption = "Date comptable"
                        Case "DueDate" : .Item(i).TitleObject.Caption = "Date échéance"
                        Case "PeyMethod" : .Item(i).TitleObject.Caption = "Méthode paiement"
                        Case "Info" : .Item(i).TitleObject.Caption = "No Document"
                        Case "Total" : .Item(i).TitleObject.Caption = "Total Document"
                    End Select
                    .Item(i).Editable = False
                Next
            End With
        Else
            ' Generation needs a parameter row; its contract goes into each record.
            tb.DoQuery("SELECT TOP 1 ""U_Contract"", ""U_Name"" FROM ""@MG2S_EDI_NATIXISP""")
            Dim srs As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If tb.EoF Then Throw New Exception("Les paramètres du flux NATIXIS n'ont pas été défini dans la table utilisateur ""@MG2S_EDI_NATIXISP""")

            Dim Contract As String = tb.Fields.Item("U_Contract").Value.ToString
            Dim Name As String = tb.Fields.Item("U_Name").Value.ToString

            tb.DoQuery(sql)
            ' A period without unrecorded documents raises an error. The caller then rolls back
            ' and no file is written.
            If tb.EoF Then Throw New Exception("Aucune ligne à générer")

            ' The currency is read from the first row only and reused in the header, every line
            ' and the total.
            Dim Devise As String = tb.Fields.Item("Devise").Value.ToString

            'Construire le fichier
            Dim TIFfile As String = "01000001138FA"
            ' Header layout: "01000001138FA", contract (6), currency (3), today as yyyyMMdd, 22
            ' spaces, the activity code, 77 spaces and 30 zeros. CheckStr rejects contracts or
            ' currencies longer than their width.
            TIFfile &= CheckStr("Numero de client", Contract, 6, True)
            TIFfile &= CheckStr("Devise", Devise, 3, True)
            TIFfile &= Format(Now, "yyyyMMdd")
            TIFfile &= New String(" ", 22)

            ' The activity code is written as received from the combo, without width checks.
            TIFfile &= Activite

            TIFfile &= New String(" ", 77)
            TIFfile &= New String("0", 30)
            TIFfile &= vbCrLf

            ' nbLines counts detail records and TotalAmountLC sums their totals in cents for the
            ' closing record.
            Dim nbLines As Integer = 0
            Dim TotalAmountLC As Integer = 0
            While Not tb.EoF

                With srs
                    ' Marks the document as exported with this file number and today's date. The
                    ' same update runs on OINV and ORIN, and the ObjType and DocEntry filter
                    ' selects the row in whichever table holds the document.
                    .DoQuery("UPDATE OINV SET U_MG2S_B1E_ISEXP = 'O', " &
                                " U_MG2S_B1E_IDEXP = '" & FileNumber.ToString & "', U_MG2S_B1E_DAEXP = '" & Date2SQL(Now, False, False) & "', " &
                                " U_MG2S_B1E_STEXP = 'Export Effectué' where ""ObjType""=" & tb.Fields.Item("ObjType").Value.ToString & " and ""DocEntry"" = " & tb.Fields.Item("DocEntry").Value.ToString)
                    .DoQuery("UPDATE ORIN SET U_MG2S_B1E_ISEXP = 'O', " &
                                " U_MG2S_B1E_IDEXP = '" & FileNumber.ToString & "', U_MG2S_B1E_DAEXP = '" & Date2SQL(Now, False, False) & "', " &
                                " U_MG2S_B1E_STEXP = 'Export Effectué' where ""ObjType""=" & tb.Fields.Item("ObjType").Value.ToString & " and ""DocEntry"" = " & tb.Fields.Item("DocEntry").Value.ToString)
                    ' Records the document against this export. The next Code is computed inside
                    ' the insert as the current maximum plus one, so each document adds one row.
                    .DoQuery("INSERT INTO ""@MG2S_EDI_NATV2_DOC""(""Code"", ""Name"", ""U_ExportNum"", ""U_DocEntry"",""U_ObjType"")  " & vbCrLf &
                             "SELECT CAST(COALESCE(MAX(Cast(""Code"" as integer)), 0)+1 as NVARCHAR(30)), " &
                             " CAST(COALESCE(MAX(Cast(""Code"" as integer)), 0)+1 as NVARCHAR(30)),  " & vbCrLf &
                             FileNumber.ToString & ", " &
                             tb.Fields.Item("DocEntry").Value.ToString & "," & tb.Fields.Item("ObjType").Value.ToString &
                             " FROM ""@MG2S_EDI_NATV2_DOC""")
                End With
                Dim TIFLine As String = "04"
                ' Detail sequence numbers start at 2 because the header is record 1; for example,
                ' three documents are numbered 2, 3 and 4.
                TIFLine &= Right("000000" & (nbLines + 2).ToString, 6)
                TIFLine &= "138"
                TIFLine &= CheckStr("Type document", tb.Fields.Item("Type").Value.ToString, 2, True)
                TIFLine &= CheckStr("Numero de client", Contract, 6, True)
                TIFLine &= CheckStr("Devise", Devise, 3, True)
                TIFLine &= "0"
                ' Piece number (7), buyer (10) and document date are mandatory; an empty or too
                ' long value aborts generation through CheckStr or CheckDate.
                TIFLine &= CheckStr("Numero de pièce", tb.Fields.Item("NoPiece").Value.ToString, 7, True)
                TIFLine &= CheckStr("Acheteur", tb.Fields.Item("Acheteur").Value.ToString, 10, True)
                TIFLine &= New String(" ", 5)
                TIFLine &= CheckDate("Date document", tb.Fields.Item("DocDate").Value, True)
                ' Only FA documents carry a due date and a payment method. Other types get 11
                ' spaces, the width of an 8-character date plus a 3-character method.
                If tb.Fields.Item("Type").Value.ToString = "FA" Then
                    TIFLine &= CheckDate("Date échéance", tb.Fields.Item("DueDate").Value, True)
                    TIFLine &= CheckStr("Méthode Paiement", tb.Fields.Item("PeyMethod").Value.ToString, 3, True)
                Else
                    TIFLine &= New String(" ", 11)
                End If
                TIFLine &= CheckStr("Info", tb.Fields.Item("Info").Value.ToString, 10, False)
                ' The IBAN is required and written only for FA documents paid with method AVP; any
                ' other combination gets 27 spaces.
                If tb.Fields.Item("Type").Value.ToString = "FA" AndAlso tb.Fields.Item("PeyMethod").Value.ToString = "AVP" Then
                    TIFLine &= CheckStr("IBAN", tb.Fields.Item("IBAN").Value.ToString, 27, True)
                Else
                    TIFLine &= New String(" ", 27)
                End If
                TIFLine &= New String(" ", 29)
                TIFLine &= New String("0", 15)
                TIFLine &= CheckAmount("Montant Document", tb.Fields.Item("Total").Value, 15, True)

                ' Each total is added in cents, matching the amount field, which CheckAmount also
                ' writes in cents.
                TotalAmountLC = TotalAmountLC + CInt(tb.Fields.Item("Total").Value * 100)

                nbLines += 1

                TIFfile &= TIFLine & vbCrLf

                tb.MoveNext()
            End While

            Dim TotalLine As String = "09"

            ' The total record takes the next sequence number after the last detail (nbLines + 2).
            ' It adds the count of detail records and the total in cents, each zero-padded to 15.
            TotalLine &= Right("000000" & (nbLines + 2).ToString, 6)
            TotalLine &= "138FA"
            TotalLine &= Contract
            TotalLine &= Devise
            TotalLine &= New String(" ", 108) 'Blanc
            TotalLine &= Right("0000000000000000" & nbLines.ToString, 15)
            TotalLine &= Right("0000000000000000" & TotalAmountLC.ToString, 15)

            TIFfile &= TotalLine & vbCrLf

            Return TIFfile

        End If
    End Function

    ''' <summary>
    ''' Produces the FLS content from the reconciliation lines of an activity and period. In preview
    ''' it only fills the grid. Otherwise it writes a header, one "02" record per line and a "09"
    ''' record with cheque, effet and transfer sums from the payment function. Unlike GenereTIF, it
    ''' neither marks documents nor records them.
    ''' </summary>
    Public Function GenereFLS(Activite As String, DateDu As Date, DateAu As Date, ZeGrid As SAPbouiCOM.Grid, tb As SAPbobsCOM.Recordset, FileNumber As Integer, DoPrevisu As Boolean) As String
        ' Lines come ordered by reconciliation number, while totals come from a separate payment
        ' function with the same parameters.
        Dim sqlLines As String = "SELECT * from ""OPT1_fnNATIXIS_LETTRAGE""('$[DateDu]' ,'$[DateAu]' ,'$[Activite]') order by ""ReconNum"""
        Dim sqlTotal As String = "SELECT * from ""OPT1_fnNATIXIS_PAIEMENT""('$[DateDu]' ,'$[DateAu]' ,'$[Activite]') "

        sqlLines = sqlLines.Replace("$[Activite]", StrClean(Activite, False)).Replace("$[DateDu]", Date2SQL(DateDu, False, False)).Replace("$[DateAu]", Date2SQL(DateAu, False, False))
        sqlTotal = sqlTotal.Replace("$[Activite]", StrClean(Activite, False)).Replace("$[DateDu]", Date2SQL(DateDu, False, False)).Replace("$[DateAu]", Date2SQL(DateAu, False, False))

        ' The preview grid shows the reconciliation lines with captions set; all columns are
        ' read-only.
        If DoPrevisu Then
            ZeGrid.DataTable.ExecuteQuery(sqlLines)

            With ZeGrid.Columns
                For i As Integer = 0 To .Count - 1
                    Select Case .Item(i).UniqueID
                        Case "ReconNum" : .Item(i).TitleObject.Caption = "No Lettrage" : CType(.Item(i), SAPbouiCOM.EditTextColumn).LinkedObjectType = 321 'SAPbobsCOM.BoObjectTypes.oInternalReconciliation 'bug sur le type BoObjectTypes.oInternalReconciliation 2017
                        Case "Rsoc" : .Item(i).TitleObject.Caption = "Raison Sociale"
                        Case "TypeRegl" : .Item(i).TitleObject.Caption = "Type Réglement"
                        Case "NoEffet" : .Item(i).TitleObject.Caption = "No Effet"
                        Case "TypeEffet" : .Item(i).TitleObject.Caption = "Type Effet"
                        Case "MontantEffet" : .Item(i).TitleObject.Caption = "Montant Effet"
                        Case "DueDateEffet" : .Item(i).TitleObject.Caption = "Date d'échéance Effet"
                        Case "RefTire" : .Item(i).TitleObject.Caption = "Référence Tiré"
                        Case "NoPieceClient" : .Item(i).TitleObject.Caption = "No Document"
                        Case "NoPieceNATIXIS" : .Item(i).TitleObject.Caption = "No Document Natixis"
                        Case "TypePiece" : .Item(i).TitleObject.Caption = "Type Document"
                        Case "DatePiece" : .Item(i).TitleObject.Caption = "Date comptable"
                        Case "DueDateFac" : .Item(i).TitleObject.Caption = "Date d'échéance"
                        Case "MontantLettrePiece" : .Item(i).TitleObject.Caption = "Montant lettré"
                    End Select
                    .Item(i).Editable = False
                Next
            End With
        Else
            ' The parameter row must exist. Its contract and name fill the header.
            tb.DoQuery("SELECT TOP 1 ""U_Contract"", ""U_Name"" FROM ""@MG2S_EDI_NATIXISP""")
            If tb.EoF Then Throw New Exception("Les paramètres du flux NATIXIS n'ont pas été défini dans la table utilisateur ""@MG2S_EDI_NATIXISP""")

            Dim Contract As String = tb.Fields.Item("U_Contract").Value.ToString
            Dim Name As String = tb.Fields.Item("U_Name").Value.ToString

            tb.DoQuery(sqlLines)
            If tb.EoF Then Throw New Exception("Aucune ligne à générer")

            ' The currency of the first line is used for the header only.
            Dim Devise As String = tb.Fields.Item("Devise").Value.ToString

            'Construire le fichier
            Dim FLSfile As String = "01      138"
            ' Header layout: "01", six spaces, 138, contract (6), activity code, currency (3),
            ' name fixed to 25, today as yyyyMMdd, the file number right-aligned in 8 digits, and
            ' 288 spaces.
            FLSfile &= CheckStr("Numero de client", Contract, 6, True)
            FLSfile &= Activite
            FLSfile &= CheckStr("Devise", Devise, 3, True)
            FLSfile &= StrFix(Name, 25, False)
            FLSfile &= Format(Now, "yyyyMMdd")
            ' Eight digits from a zero-filled string, so file 12 gives "00000012".
            FLSfile &= Right("00000000000" & FileNumber.ToString, 8)
            FLSfile &= New String(" ", 288)
            FLSfile &= vbCrLf

            Dim nbLines As Integer = 0
            Dim TotalAmountLC As Integer = 0
            ' Detail records have no sequence number; the six-character slot after "02" stays
            ' blank.
            While Not tb.EoF
                Dim FLSLine As String = "02"
                FLSLine &= New String(" ", 6)
                FLSLine &= CheckStr("SIREN", tb.Fields.Item("SIREN").Value.ToString, 15, False)
                FLSLine &= CheckStr("Raison sociale", tb.Fields.Item("RSoc").Value.ToString, 20, False)
                FLSLine &= New String(" ", 10)
                FLSLine &= CheckStr("Acheteur", tb.Fields.Item("Acheteur").Value.ToString, 10, True)
                FLSLine &= CheckStr("Type reglèment", tb.Fields.Item("TypeRegl").Value.ToString, 1, True)
                ' Effet fields (number, amount, type, due date, IBAN, drawee reference) are
                ' mandatory only when the settlement type is "E". For other types they may be
                ' empty and are still written at their fixed widths.
                FLSLine &= CheckStr("Numéro d'effet", tb.Fields.Item("NoEffet").Value.ToString, 7, tb.Fields.Item("TypeRegl").Value.ToString = "E")
                FLSLine &= New String(" ", 10)
                FLSLine &= CheckAmount("Montant d'effet", tb.Fields.Item("MontantEffet").Value, 13, tb.Fields.Item("TypeRegl").Value.ToString = "E")
                FLSLine &= New String(" ", 3)
                FLSLine &= CheckStr("Type d'effet", tb.Fields.Item("TypeEffet").Value.ToString, 1, tb.Fields.Item("TypeRegl").Value.ToString = "E")
                FLSLine &= CheckDate("Date échéance effet", tb.Fields.Item("DueDateEffet").Value, tb.Fields.Item("TypeRegl").Value.ToString = "E")
                FLSLine &= CheckStr("IBAN", tb.Fields.Item("IBAN").Value.ToString, 34, tb.Fields.Item("TypeRegl").Value.ToString = "E")
                FLSLine &= New String(" ", 7)
                FLSLine &= CheckStr("Référence Tiré", tb.Fields.Item("RefTire").Value.ToString, 10, tb.Fields.Item("TypeRegl").Value.ToString = "E")
                FLSLine &= CheckStr("N° Pièce client", tb.Fields.Item("NoPieceClient").Value.ToString, 30, False)
                FLSLine &= CheckStr("N° Pièce NATIXIS", tb.Fields.Item("NoPieceNATIXIS").Value.ToString, 7, True)
                FLSLine &= New String(" ", 23)
                ' Piece type, piece and due dates, the matched amount and the piece number are
                ' mandatory on every line.
                FLSLine &= CheckStr("Type Pièce", tb.Fields.Item("TypePiece").Value, 1, True)
                FLSLine &= CheckDate("Date Pièce", tb.Fields.Item("DatePiece").Value, True)
                FLSLine &= CheckDate("Date d'échéance Pièce", tb.Fields.Item("DueDateFac").Value, True)
                FLSLine &= CheckAmount("Montant Lettré Pièce", tb.Fields.Item("MontantLettrePiece").Value, 13, True)

                FLSLine &= New String(" ", 103)

                FLSfile &= FLSLine & vbCrLf

                tb.MoveNext()
            End While

            'obtenir les sommes cheque/virement/montant
            tb.DoQuery(sqlTotal)
            ' Generation fails when the payment function returns no row, even if lines were found.
            If tb.EoF Then Throw New Exception("Impossible de retrouver le montant total des paiement du compte bancaire")

            Dim TotalLine As String = "09      138"
            ' The three sums may be zero, since they are not mandatory, and are each written in
            ' cents over 13 characters.
            TotalLine &= CheckAmount("Somme des cheques", tb.Fields.Item("CheckSum").Value, 13, False)
            TotalLine &= CheckAmount("Somme des effets", tb.Fields.Item("BoeSum").Value, 13, False)
            TotalLine &= CheckAmount("Somme des virement", tb.Fields.Item("VirSum").Value, 13, False)
            TotalLine &= New String(" ", 300)

            FLSfile &= TotalLine & vbCrLf

            Return FLSfile

        End If
    End Function

    ''' <summary>
    ''' Validates a text field and returns it at a fixed width. An empty value throws only when
    ''' mandatory. A value longer than plen always throws instead of being cut; for example, "EURO"
    ''' for the 3-character currency field aborts the file.
    ''' </summary>
    Public Function CheckStr(pStrName As String, pStr As String, plen As Integer, pMandatory As Boolean) As String
        If pStr = "" AndAlso pMandatory Then Throw New Exception("Le champ '" & pStrName & "' est obligatoire")
        ' The message repeats the field name in parentheses.
        If pStr.Length > plen Then Throw New Exception("Le champ '" & pStrName & "' ne peut pas dépasser " & plen.ToString & " caractères : (" & pStrName & ")")
        Return StrFix(pStr, plen, False)
    End Function

    ''' <summary>
    ''' Formats a date as yyyyMMdd. Any date before 1 January 2000 counts as missing: mandatory
    ''' fields then throw, and optional ones become 8 spaces.
    ''' </summary>
    Public Function CheckDate(pDateName As String, pDate As Date, pMandatory As Boolean) As String
        If pDate < #1/1/2000# AndAlso pMandatory Then Throw New Exception("Le champ '" & pDateName & "' est obligatoire")
        If pDate < #1/1/2000# Then Return New String(" ", 8)
        Return Format(pDate, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' Formats an amount in cents, right-aligned and zero-filled to plen; for example, 1234.5 over
    ''' 15 gives "000000000123450". A zero amount counts as missing, so mandatory fields throw on
    ''' it.
    ''' </summary>
    Public Function CheckAmount(pAmountName As String, pAmount As Double, plen As Integer, pMandatory As Boolean) As String
        If pAmount = 0 AndAlso pMandatory Then Throw New Exception("Le champ '" & pAmountName & "' est obligatoire")
        ' CInt rounds the cent value to a whole number before padding, and Right keeps only the
        ' last plen characters.
        Return Right(New String("0", plen) & CInt(pAmount * 100).ToString, plen)
    End Function

End Class
