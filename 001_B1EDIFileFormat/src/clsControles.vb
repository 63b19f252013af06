' Checks one EDI order held in an external import database (a header row in Import_Entete and its
' rows in Import_Ligne) against the SAP Business One company, and records the outcome on the
' header row. ControlImport and ControlImport_v2 follow the same path: read switches from the EDI
' parameter table, load the header chosen by entry number, resolve the customer, check contact,
' carrier, duplicate order number and addresses, then resolve and price each line, appending a
' French message for every failure. The joined messages are written back to the header's LogsB1EDI
' column, or cleared when nothing failed, and the method returns False whenever any check failed.
' When a form is passed, the same pass first turns the form items and grid cells named in
' fieldEntete and fieldLigne black, then reddens the failing ones; setPersoFields fills those two
' maps. The parameterless ControlImport and ControlImportThread call ControlImport_v2 with the
' public fields as arguments.
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass

''' <summary>
''' Holds the connection objects, the entry to check and the two field maps as public state, so a
''' caller sets them once and then calls the parameterless ControlImport or ControlImportThread. The
''' two check methods that take parameters read only fieldEntete, fieldLigne and importDBName from
''' this state.
''' </summary>
Public Class clsControles
    ''' <summary>
    ''' VB names are case-insensitive, so inside the check methods the parameters sboApp and sbocomp
    ''' hide these fields, and the local Entry text hides the entry field. The fields are read only
    ''' by the parameterless wrappers and, for sbocomp, by setPersoFields.
    ''' </summary>
    Public sboapp As SAPbouiCOM.Application
    Public sbocomp As SAPbobsCOM.Company
    Public form As SAPbouiCOM.Form
    ''' <summary>
    ''' Entry number that the wrappers pass as pEntry. The header query matches it against
    ''' EntryB1EDI. If no eligible header carries this number (for example when it is left at 0),
    ''' the check finds nothing, writes nothing and still reports success.
    ''' </summary>
    Public entry As Integer = 0
    ''' <summary>
    ''' Maps an import header column name to a semicolon-separated list of form item UIDs, for
    ''' example DocClientNum to tDocCliNum;sDocCliNum. The reset loop blackens every listed item and
    ''' the error paths redden them, so each listed UID must exist on the form or Items.Item throws.
    ''' </summary>
    Public fieldEntete As New Hashtable
    ''' <summary>
    ''' Maps an import line column name to the UniqueID of one column in the gLignes grid. The line
    ''' checks compare the value with Columns.Item(i).UniqueID, so a value that matches no column
    ''' leaves that error uncoloured.
    ''' </summary>
    Public fieldLigne As New Hashtable
    ''' <summary>
    ''' Name of the import database. Queries write it as "name".."table" for SQL Server and rewrite
    ''' the double dot to a single one on HANA, where the schema qualifies the table directly.
    ''' </summary>
    Public importDBName As String

    ''' <summary>
    ''' Column names read from the header and line rows. Most of them also serve as keys into
    ''' fieldEntete or fieldLigne when a failed check colours its field.
    ''' </summary>
    Public Const CTRL_Series As String = "Series"
    Public Const CTRL_DocCardCode As String = "DocCardCode"
    Public Const CTRL_EANDocCardCode As String = "EANDocCardCode"
    Public Const CTRL_DocTotalHT As String = "DocTotalHT"
    Public Const CTRL_DocNumClient As String = "DocClientNum"
    Public Const CTRL_DocDate As String = "DocClientDate"
    Public Const CTRL_DocDueDate As String = "DocClientDueDate"
    Public Const CTRL_DocCardName As String = "DocClientCardName"
    Public Const CTRL_CodeAdresseS As String = "CodeAdresseS"
    Public Const CTRL_AdresseS As String = "AdresseS"
    Public Const CTRL_Adresse2S As String = "Adresse2S"
    Public Const CTRL_ZipCodeS As String = "ZipCodeS"
    Public Const CTRL_CountryS As String = "CountryS"
    Public Const CTRL_CityS As String = "CityS"
    Public Const CTRL_CodeAdresseB As String = "CodeAdresseB"
    Public Const CTRL_AdresseB As String = "AdresseB"
    Public Const CTRL_Adresse2B As String = "Adresse2B"
    Public Const CTRL_ZipCodeB As String = "ZipCodeB"
    Public Const CTRL_CountryB As String = "CountryB"
    Public Const CTRL_CityB As String = "CityB"
    Public Const CTRL_Commentaire As String = "Commentaire"
    Public Const CTRL_Transporteur As String = "TrnspName"
    Public Const CTRL_Contact As String = "CntctName"

    Public Const CTRL_PickRmrck As String = "PickRmrk"
    Public Const CTRL_DiscPrcnt As String = "DiscPrcnt"
    Public Const CTRL_PortFile As String = "ShippingCosts"

    ''' <summary>
    ''' Runs every check for one header and its lines. It uses SQL Server bracket syntax for the
    ''' line query, the check procedure and the final UPDATE, so only the header and duplicate
    ''' queries get the HANA rewrite. The check procedure is called once with -1 for header findings
    ''' and again for each line with its LineNum. On an exception the form is unfrozen and the
    ''' recordsets are released. The error then goes to the status bar, or is wrapped in
    ''' ExceptionSysteme when no application object was passed.
    ''' </summary>
    Public Function ControlImport(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, Optional ByRef pForm As SAPbouiCOM.Form = Nothing, Optional ByVal pEntry As Integer = 0) As Boolean

        Dim chrono As New clsChrono(True, False)

        Dim stopwatch As New clsChrono(True, True)

        ' sboRecordSet serves the short lookups and each lookup overwrites it. sboRecordSet2 keeps
        ' the header row for the whole run. sboRecordSet3 walks the lines and is reused for the
        ' closing UPDATE only after the loop ends. sboRecordSet4 reads the check procedure
        ' results.
        Dim sboRecordSet, sboRecordSet2, sboRecordSet3, sboRecordSet4 As SAPbobsCOM.Recordset

        sboRecordSet = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sboRecordSet2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sboRecordSet3 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sboRecordSet4 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' True on HANA. In this method it only drives the double-dot rewrite.
        Dim ServerType As Boolean = (sbocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)

        Dim CardCode As String = ""
        Dim EanNum As String = ""

        Dim GereCntct, GereTrnsp, StdCheckPrice, UseFileCardName As Boolean
        Dim MethodAdress As String
        Dim BillingMethodAdress As String

        Dim controlGrid As SAPbouiCOM.Grid

        Dim statut As clsDocBaseEDI.en_statusB1EDI
        statut = clsDocBaseEDI.en_statusB1EDI.Waiting

        Dim Msg As String = ""

        Try

            Dim Entry As String = ""

            ' Each switch is read with its own query. Only the exact text Y turns a switch on, so
            ' any other value, or no row at all, leaves it off.
            GereCntct = SBOTools.GetSelect("SELECT ""U_GereCntct"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            GereTrnsp = SBOTools.GetSelect("SELECT ""U_GereTrnsp"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            ' These two are kept as text because their first and last characters each choose a
            ' separate block of address checks further down.
            MethodAdress = SBOTools.GetSelect("SELECT ""U_MetAdrS"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            BillingMethodAdress = SBOTools.GetSelect("SELECT ""U_MetAdrB"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            UseFileCardName = SBOTools.GetSelect("SELECT ""U_UseFileCardName"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"

            StdCheckPrice = SBOTools.GetSelect("SELECT ""U_StdCheckPrice"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"

            Dim FindDocument As String
            ' Picks the header only when its status is below 3 and its log does not contain
            ' manuel. A header with such a log, or with a higher status, skips every check. With
            ' pEntry 42 the filter ends in EntryB1EDI = 42.
            FindDocument = "SELECT * FROM """ + importDBName + """..""Import_Entete"" WHERE COALESCE(LogsB1EDI, '') NOT LIKE '%manuel%' AND ""StatusB1EDI"" < 3 AND ""EntryB1EDI"" = " + pEntry.ToString()
            ' Replace changes every double dot in the text, and here the only one is the
            ' database-table separator.
            If ServerType Then FindDocument = FindDocument.Replace("..", ".")
            Dim key As String
            Dim elem As String
            Dim lineobs As String
            Dim col As String
            Dim i As Integer

            controlGrid = Nothing
            If Not pForm Is Nothing Then

                ' Freezing stops redraw while many colours change. Both the normal exit and the
                ' Catch unfreeze the form, so any new early exit must do the same.
                pForm.Freeze(True)

                ' Every mapped header item is set back to black first, so after the run only the
                ' fields that failed this time are red.
                For Each key In fieldEntete.Values
                    For Each elem In key.Split(";")
                        pForm.Items.Item(elem).ForeColor = RGB(0, 0, 0)
                    Next
                Next

                controlGrid = pForm.Items.Item("gLignes").Specific
                ' Grid rows are addressed from 1 here, hence i + 1. The line loop numbers its rows
                ' from 1 in the same way.
                For i = 0 To controlGrid.DataTable.Rows.Count - 1
                    controlGrid.CommonSetting.SetRowFontColor(i + 1, RGB(0, 0, 0))
                Next

            End If

            sboRecordSet2.DoQuery(FindDocument)

            ' When no eligible header is found, statut stays at Waiting, so the method returns
            ' True without running any check or writing a log.
            If Not sboRecordSet2.EoF Then

                statut = clsDocBaseEDI.en_statusB1EDI.Waiting

                ' Kept as text because it is concatenated into every later query on this entry.
                Entry = sboRecordSet2.Fields.Item("EntryB1EDI").Value.ToString

                EanNum = sboRecordSet2.Fields.Item(CTRL_EANDocCardCode).Value.ToString

                ' Resolves the customer first by the file's customer code and, if that finds
                ' nothing, by the customer EAN user field. The literal comparison in the second
                ' query stops it from matching any customer when the file's EAN is blank.
                FindDocument = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""CardCode"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_DocCardCode).Value.ToString, False) + "'"
                sboRecordSet.DoQuery(FindDocument)
                If sboRecordSet.EoF Then
                    FindDocument = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "' AND '" + StrClean(EanNum, False) + "' <> ''"
                    sboRecordSet.DoQuery(FindDocument)
                End If
                ' There are three outcomes: no row; several rows, as when two customers carry the
                ' same EAN; or exactly one row, which alone sets CardCode. CardCode stays empty on
                ' both error paths, and later checks branch on that.
                If sboRecordSet.EoF Then
                    Msg = Msg & "Le code client du document n'est pas présent dans SAP!" & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                ElseIf sboRecordSet.RecordCount > 1 Then
                    Msg = Msg & "Le code EAN client du document référence plusieurs clients dans SAP!" & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                Else
                    CardCode = sboRecordSet.Fields.Item("CardCode").Value.ToString
                    ' A frozen customer still sets CardCode, so the contact, address and catalogue
                    ' checks keep running against it.
                    If sboRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                        Msg = Msg + "Ce client est inactif!"
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        End If

                    End If
                    ' The EAN field, on a form that maps one, is hidden once one customer was
                    ' resolved.
                    If Not pForm Is Nothing AndAlso fieldEntete.ContainsKey(CTRL_EANDocCardCode) Then
                        '2011-08-23:Ajout d'inactivation du champ
                        For Each elem In fieldEntete(CTRL_EANDocCardCode).Split(";")
                            pForm.Items.Item(elem).Visible = False
                        Next
                    End If

                End If

                ' The contact must exist under the resolved customer with the exact name from the
                ' file. Without a customer only the field is coloured, because the failed customer
                ' lookup has already added the message and set the error status.
                If GereCntct Then
                    Dim errCntct As Boolean = False

                    If CardCode <> "" Then
                        sboRecordSet.DoQuery("SELECT 1 FROM OCPR WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""Name"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_Contact).Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            Msg = Msg & "Le contact du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCntct = True
                        End If
                    Else
                        errCntct = True

                    End If
                    If errCntct Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_Contact)
                        End If

                    End If
                End If

                ' The carrier is checked by exact name in OSHP, independently of the customer.
                If GereTrnsp Then
                    Dim errtrsnp As Boolean = False
                    sboRecordSet.DoQuery("SELECT 1 FROM OSHP WHERE ""TrnspName"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_Transporteur).Value.ToString, False) + "'")
                    If sboRecordSet.EoF Then
                        Msg = Msg & "Le transporteur du document n'existe pas" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        errtrsnp = True
                    End If
                    If errtrsnp Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_Transporteur)
                        End If

                    End If
                End If

                ' Counts clashes for the client order number in two places: other import headers
                ' with the same number whose status is not 1, and existing sales orders whose
                ' NumAtCard equals it. Example: one other import row with status 2 and no order
                ' gives 1 + 0 = 1, which is above zero and flags the number.
                Dim docNum As String = sboRecordSet2.Fields.Item(CTRL_DocNumClient).Value.ToString
                FindDocument = "SELECT SUM(""v"".""nb"") AS ""nb"" FROM (" _
                            & "SELECT COUNT(""EntryB1EDI"") AS ""nb"" FROM """ + importDBName + """..""Import_Entete"" WHERE ""DocClientNum"" = '" + StrClean(docNum, False) + "' AND ""EntryB1EDI"" <> " + Entry + " AND ""StatusB1EDI"" <> 1" _
                            & " UNION ALL " _
                            & "SELECT COUNT(""DocEntry"") AS ""nb"" FROM ORDR WHERE ""NumAtCard"" = '" + StrClean(docNum, False) + "') ""v"""

                If ServerType Then FindDocument = FindDocument.Replace("..", ".")

                sboRecordSet.DoQuery(FindDocument)
                ' SUM over the UNION ALL yields exactly one row, so the field can be read without
                ' an EoF test.
                If sboRecordSet.Fields.Item("nb").Value > 0 Then
                    Msg = Msg & "Le n° de commande client est déjà présent dans SAP ou en doublon dans la base EDI !" & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocNumClient)
                    End If

                End If

                ' With the file card name switch on, an empty DocCardClientName is an error.
                If UseFileCardName Then
                    If sboRecordSet2.Fields.Item("DocCardClientName").Value.ToString = "" Then
                        Msg = Msg & "La raison sociale du client de livraison est vide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_DocCardName)
                        End If

                    End If
                End If

                'Validation des adresses pour livraison
                'S'il y a une commande par adresse 
                If Right(MethodAdress, 1) = "F" Then
                    ' A last character of F requires the delivery address code to match one of the
                    ' customer's ship-to rows in CRD1 (AdresType S), first by address name and
                    ' then by the address EAN user field. A MethodAdress of FF runs this block and
                    ' the next one; XF runs only this one.
                    Dim errCodeAddr As Boolean = False

                    '2012-01-23 : code remplacé par la seconde partie de la condition
                    If CardCode <> "" Then
                        ' Both lookups must miss before the error is raised. The second query
                        ' reuses sboRecordSet, so the EoF after it reflects only the EAN attempt.
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'S' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressS").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressS").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de livraison du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If
                    Else
                        'Si le client n'est pas présent, on teste sur l'adresse du client EAN
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'S' AND Address = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressS").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressS").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de livraison du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If

                    End If
                    If errCodeAddr Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CodeAdresseS)
                        End If

                    End If
                End If
                ' A first character of F makes the file's own address mandatory: the address line
                ' must be filled, the country must exist in OCRY, and for FR the zip code is
                ' checked.
                If Left(MethodAdress, 1) = "F" Then
                    'Si la méthode de récupération de l'adresse est par fichier. Alors tous les champs adresses sont obligatoires
                    If sboRecordSet2.Fields.Item("AddressS").Value.ToString = "" Then
                        Msg = Msg & "L'adresse de livraison est vide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseS)
                        End If

                    End If

                    ' A country code with no OCRY row counts as invalid; the code treats an empty
                    ' GetSelect result as that case.
                    If SBOTools.GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_CountryS).Value.ToString, False) + "'") = "" Then
                        Msg = Msg & "Le pays de livraison n'est pas valide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryS)
                        End If

                    End If

                    '2011-08-09 : Vérif de la France seulement
                    If sboRecordSet2.Fields.Item(CTRL_CountryS).Value.ToString = "FR" Then
                        Dim studtZipCode As String

                        studtZipCode = sboRecordSet2.Fields.Item(CTRL_ZipCodeS).Value.ToString

                        ' Passes only when StrOnlyNums leaves the zip unchanged and the zip has
                        ' exactly 5 characters. 75001 passes, while 750010 fails on length
                        ' whatever StrOnlyNums returns. Other countries get no zip check.
                        If StrOnlyNums(studtZipCode, False, False, False) <> studtZipCode Or studtZipCode.Length <> 5 Then
                            Msg = Msg & "Le code postal de livraison ne contient pas 5 chiffres!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeS)
                            End If

                        End If
                    End If
                End If
                'Validation de la facturation
                If Right(BillingMethodAdress, 1) = "F" Then

                    ' Same two-step lookup as for the delivery address, but on bill-to rows
                    ' (AdresType B) with CodeAddressB and EANCodeAddressB, driven by the last
                    ' character of BillingMethodAdress.
                    Dim errCodeAddr As Boolean = False
                    If CardCode <> "" Then
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'B' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressB").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressB").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de facturation du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If
                    Else
                        ' Without a resolved customer, the bill-to address may belong to any
                        ' customer holding the header EAN, so an EAN shared by several customers
                        ' widens the match.
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'B' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressB").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressB").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de facturation du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If
                    End If
                    If errCodeAddr Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CodeAdresseB)
                        End If

                    End If
                End If
                ' A first character of F in BillingMethodAdress applies the delivery rules to
                ' billing: a mandatory billing address line, a country that exists in OCRY and,
                ' for FR, a 5-character zip.
                If Left(BillingMethodAdress, 1) = "F" Then
                    'Si la méthode de récupération de l'adresse est par fichier. Alors tous les champs adresses sont obligatoires
                    If sboRecordSet2.Fields.Item("AddressB").Value.ToString = "" Then
                        Msg = Msg & "L'adresse de facturation est vide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseB)
                        End If

                    End If

                    If SBOTools.GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_CountryB).Value.ToString, False) + "'") = "" Then
                        Msg = Msg & "Le pays de facturation n'est pas valide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryB)
                        End If

                    End If

                    '2011-08-09 : Vérif de la France seulement
                    If sboRecordSet2.Fields.Item(CTRL_CountryB).Value.ToString = "FR" Then
                        Dim BilltZipCode As String

                        BilltZipCode = sboRecordSet2.Fields.Item(CTRL_ZipCodeB).Value.ToString

                        ' Same zip rule as for delivery: the value must be unchanged by
                        ' StrOnlyNums and exactly 5 characters long.
                        If StrOnlyNums(BilltZipCode, False, False, False) <> BilltZipCode Or BilltZipCode.Length <> 5 Then
                            Msg = Msg & "Le code postal de facturation ne contient pas 5 chiffres!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeB)
                            End If

                        End If
                    End If
                End If

                'Verification auto des enregistrements 
                FindDocument = "Exec [" + importDBName + "].dbo.OPT1_B1EDI_spCheckData_BaseEDI " + Entry + ", -1"
                ' Called with -1, the check procedure returns header-level findings. Each row adds
                ' its ErrDetail to the log and forces ErrorEDI, and its FieldName, when mapped,
                ' reddens the matching header items.
                sboRecordSet4.DoQuery(FindDocument)
                While Not sboRecordSet4.EoF
                    Msg = Msg & sboRecordSet4.Fields.Item("ErrDetail").Value.ToString & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        If fieldEntete.ContainsKey(sboRecordSet4.Fields.Item("FieldName").Value.ToString) Then
                            lineobs = fieldEntete(sboRecordSet4.Fields.Item("FieldName").Value.ToString)

                            For Each col In lineobs.Split(";")
                                ' Each item is coloured in its own Try, so a mapped item absent
                                ' from the form stops neither the other items nor the run.
                                Try
                                    pForm.Items.Item(col).ForeColor = RGB(255, 0, 0)
                                Catch e As Exception
                                    'B1Su le champ n'est pas affiché
                                End Try
                            Next

                        End If
                    End If
                    sboRecordSet4.MoveNext()
                End While

                ' Lines are read in LineNum order. The running row counter below assumes the grid
                ' lists the lines in that same order.
                FindDocument = "SELECT * FROM [" + importDBName + "].dbo.Import_Ligne WHERE EntryB1EDI = " + Entry + " ORDER BY LineNum"
                sboRecordSet3.DoQuery(FindDocument)

                If Not pForm Is Nothing Then
                    controlGrid = pForm.Items.Item("gLignes").Specific

                End If

                ' LineNum is the grid row to colour. With a form it is overwritten by a counter
                ' starting at 1; without one it holds the import LineNum but is never used for
                ' colouring.
                Dim LineNum As Integer = -1
                Dim bInserted As Boolean = False

                Dim index As Integer = 1

                'pour tous les articles
                While Not sboRecordSet3.EoF

                    LineNum = sboRecordSet3.Fields.Item("LineNum").Value
                    If Not pForm Is Nothing Then
                        LineNum = index
                        index += 1
                    End If

                    ' Item resolution tries four keys and keeps the first hit: the SAP item code,
                    ' then CodeBars against ItemEAN, then the customer's catalogue entry in OSCN
                    ' against ItemClientCode, and finally the item's SuppCatNum against
                    ' ItemClientCode. itemCode stays Nothing when all four miss.
                    FindDocument = "SELECT ItemCode FROM OITM WHERE ItemCode = '" + StrClean(sboRecordSet3.Fields.Item("ItemCode").Value.ToString, False) + "'  "
                    sboRecordSet.DoQuery(FindDocument)

                    'Recherche des articles par code article SAP
                    Dim itemCode As String = Nothing
                    If (sboRecordSet.EoF) Then

                        ' The literal comparison makes this query match nothing when the line's
                        ' EAN is blank, so a blank barcode never resolves to an item.
                        FindDocument = "SELECT ItemCode FROM OITM WHERE CodeBars = '" + StrClean(sboRecordSet3.Fields.Item("ItemEAN").Value.ToString, False) + "' and '" + StrClean(sboRecordSet3.Fields.Item("ItemEAN").Value.ToString, False) + "' <>'' "
                        sboRecordSet.DoQuery(FindDocument)
                        If sboRecordSet.EoF Then
                            'Recherche par le catalogue fournisseur différent de l'EAN
                            FindDocument = "SELECT art.ItemCode FROM OITM art" _
                                         & " INNER JOIN OSCN cat ON cat.ItemCode = art.ItemCode AND cat.CardCode = '" + StrClean(CardCode, False) + "' AND cat.Substitute = '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' " _
                                         & " and '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' <>'' "
                            ' Catalogue rows are looked up for the resolved customer only.
                            sboRecordSet.DoQuery(FindDocument)
                            If sboRecordSet.EoF Then
                                'Compatibilité mode de converion 2.1.1 si catalogue fournisseur id égale à EAN
                                FindDocument = "SELECT ItemCode FROM OITM where SuppCatNum = '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' " _
                                                 & " and '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' <>'' "
                                ' SuppCatNum is matched without regard to the customer, so any
                                ' item carrying that number qualifies. Fields.Item(0) takes the
                                ' first row returned.
                                sboRecordSet.DoQuery(FindDocument)
                                If sboRecordSet.EoF Then

                                Else
                                    itemCode = sboRecordSet.Fields.Item(0).Value.ToString
                                End If
                            Else
                                itemCode = sboRecordSet.Fields.Item(0).Value.ToString
                            End If
                        Else
                            itemCode = sboRecordSet.Fields.Item(0).Value.ToString
                        End If


                    Else
                        itemCode = sboRecordSet.Fields.Item(0).Value.ToString

                    End If

                    ' When no item is resolved, grid columns 2 to 5 of the row are reddened.
                    If itemCode Is Nothing Then
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        Msg += "Un des articles n'est pas présent dans la base SAP!" & vbCrLf
                        If Not pForm Is Nothing Then
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 2, RGB(255, 0, 0))
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 3, RGB(255, 0, 0))
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 4, RGB(255, 0, 0))
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 5, RGB(255, 0, 0))
                        End If

                    Else
                        'Recherche si l'article est inactif
                        sboRecordSet.DoQuery("Select frozenFor from OITM where ItemCode = '" + StrClean(itemCode, False) + "'")
                        ' The item was found just before, so this single-row read is not checked
                        ' for EoF.
                        If sboRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                            Msg += "Un des articles est inactif!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 2, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 3, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 4, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 5, RGB(255, 0, 0))
                            End If

                        End If

                        ' The LEFT JOIN returns the item row even when this customer has no
                        ' catalogue entry for the client code. The check then relies on the
                        ' unmatched Substitute reading back as empty, which flags column 3. The
                        ' guard skips the check when the line has no client code, so an item found
                        ' by code or EAN with a blank client code passes.
                        FindDocument = "SELECT art.ItemCode, cat.Substitute FROM OITM art" _
                                     & " LEFT JOIN OSCN cat ON cat.ItemCode = art.ItemCode AND cat.Substitute = '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' AND cat.CardCode = '" + StrClean(CardCode, False) + "' " _
                                     & "  Where art.ItemCode = '" + StrClean(itemCode, False) + "' AND '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' <>'' "
                        sboRecordSet.DoQuery(FindDocument)
                        If Not sboRecordSet.EoF Then
                            If sboRecordSet.Fields.Item("Substitute").Value = "" Then
                                Msg += "Le numéro de catalogue partenaire n'est pas valide!" & vbCrLf
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 3, RGB(255, 0, 0))
                                End If

                            End If
                        End If
                    End If

                    'Quantité
                    If sboRecordSet3.Fields.Item("Quantity").Value <= 0 Then
                        ' Zero or negative quantities are errors. The quantity sits in grid column
                        ' 6 here and in column 7 in ControlImport_v2.
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        Msg += "Un des articles a une quantité <= 0!" & vbCrLf
                        If Not pForm Is Nothing Then
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 6, RGB(255, 0, 0))

                        End If


                    End If

                    'Vérification des prix
                    If sboRecordSet3.Fields.Item("Expected_UnitPrice").Value = -1 Then
                        ' An Expected_UnitPrice of -1 means the file carries no expected price, so
                        ' the price has to be looked up. Any other value is compared with the
                        ' file's own unit price further down.
                        Dim rsprd As SAPbobsCOM.Recordset
                        ' A fresh recordset for each line, released at the end of this block.
                        rsprd = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                        Try
                            ' Builds a one-row recordset of literals whose six columns feed the
                            ' price query template and GetPrice/GetDiscount. If even this fails,
                            ' the line jumps to continue_Art and skips the price checks and the
                            ' per-line procedure call.
                            rsprd.DoQuery("SELECT '" + StrClean(CardCode, False) + "' AS 'DocCardCode', '" + StrClean(CStr(sboRecordSet2.Fields.Item(CTRL_DocDate).Value), False) + "' AS 'DocClientDate', '" + StrClean(sboRecordSet3.Fields.Item("ItemEAN").Value.ToString, False) + "' AS 'ItemEAN', '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' AS 'ItemClientCode', '" + StrClean(sboRecordSet3.Fields.Item("ItemCode").Value.ToString, False) + "' AS 'ItemCode', " + ValClean(sboRecordSet3.Fields.Item("Quantity").Value.ToString, False, True) + " AS 'Quantity'")
                        Catch ex As Exception
                            Msg += "Erreur lors de l'exécution de la pré-requête pour la requête du prix!"
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                            End If

                            GoTo continue_Art
                        End Try

                        ' When U_UseStdPriceDet is exactly N, a parameterised query is built by
                        ' getRFToReq from getRFPrix and the rsprd values. Any other value goes
                        ' straight to GetPrice.
                        If SBOTools.GetSelect("Select U_UseStdPriceDet from [@IXVINOR_EDI_PARAMBASE]") = "N" Then

                            'Par la requête paramétrée ?
                            FindDocument = Format_BaseEDI.getRFToReq(Format_BaseEDI.getRFPrix(sboApp, sbocomp), rsprd, True, "Prix", sbocomp)


                            ' An empty template still falls through to the DoQuery below, whose
                            ' failure is caught next.
                            If (FindDocument = "") Then
                                Msg = Msg + "Le paramétrage de la requête des tarifs n'est pas faite! Pour cela allez dans la table 'MG2S_PARAMBASE'. Lors de la prochaine reconnexion de B1EDI avec le login 'manager' les recherches formatées se metteront à jour." + vbCrLf
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                End If

                            End If

                            Try
                                ' Without a form, a failing price query ends this line's checks.
                                ' With a form, the columns are coloured and checking goes on.
                                sboRecordSet.DoQuery(FindDocument)
                            Catch ex As Exception
                                Msg = Msg + "La requête de prix attendu n'est pas executable : " + vbCrLf + FindDocument
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                Else
                                    GoTo continue_Art
                                End If
                            End Try


                            ' The custom query must return at least two columns. Fewer columns are
                            ' logged, but the line still continues to GetPrice.
                            If sboRecordSet.Fields.Count < 2 Then
                                Msg = Msg + "La requête de prix doit retourner au moins le prix unitaire et la remise!"
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                End If
                            End If

                        End If

                        'Récupération du tarif attendu
                        '**************************************
                        'La réquête présente six paramètres
                        'DocCardCode, DocClientDate, ItemEAN, ItemClientCode, ItemCode, Quantity
                        Dim ItmPrice As Double = Format_BaseEDI.GetPrice(sbocomp, CardCode, rsprd.Fields.Item(CTRL_DocDate).Value, rsprd.Fields.Item("ItemEAN").Value, rsprd.Fields.Item("ItemClientCode").Value, rsprd.Fields.Item("ItemCode").Value, rsprd.Fields.Item("Quantity").Value, -1)
                        If ItmPrice <> -1 Then
                            ' With StdCheckPrice on, the file's net price is compared exactly with
                            ' the looked-up net price. With it off, finding any price is enough.
                            ' Example: UnitPrice 10 and DiscPrcnt 5 give 10 - 10 × 5 / 100 = 9.5,
                            ' and a GetPrice of 10 with a GetDiscount of 5 also gives 9.5, so they
                            ' match.
                            If StdCheckPrice Then
                                Dim DiscPerc As Double
                                Dim expectedPrice As Double

                                'Test avec prix StdCheck
                                expectedPrice = Math.Round(sboRecordSet3.Fields.Item("UnitPrice").Value, 2)
                                ' The price and the discount percentage are each rounded to 2
                                ' decimals before the discount is applied, but the net result is
                                ' not rounded.
                                expectedPrice = expectedPrice - expectedPrice * Math.Round(sboRecordSet3.Fields.Item(CTRL_DiscPrcnt).Value, 2) / 100

                                DiscPerc = Format_BaseEDI.GetDiscount(sbocomp, CardCode, rsprd.Fields.Item(CTRL_DocDate).Value, rsprd.Fields.Item("ItemEAN").Value, rsprd.Fields.Item("ItemClientCode").Value, rsprd.Fields.Item("ItemCode").Value, rsprd.Fields.Item("Quantity").Value, -1)
                                ' The looked-up price is treated the same way: the discount is
                                ' rounded to 2 decimals and applied, and the result is left
                                ' unrounded.
                                ItmPrice -= ItmPrice * Math.Round(DiscPerc, 2) / 100.0#
                                If expectedPrice <> ItmPrice Then
                                    Msg += "Le tarif ne correspond pas à celui attendu!" & vbCrLf
                                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                    If Not pForm Is Nothing Then
                                        controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                        controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                    End If

                                End If

                            End If
                        Else
                            ' Finding no price is an error even when StdCheckPrice is off.
                            Msg += "Il n'y a pas de tarif attendu!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                            End If

                        End If
                        modFileFormatTools.ReleaseComObject(rsprd)

                    Else

                        ' The file carries both its price and the expected price, and they are
                        ' compared only when StdCheckPrice is on. Example: UnitPrice 20 with
                        ' DiscPrcnt 10 gives 18, and Expected_UnitPrice 18 with Expected_DiscPrcnt
                        ' 0 also gives 18, so no error.
                        If StdCheckPrice Then
                            Dim TotalLine As Double
                            Dim expectedPrice As Double

                            'Test avec prix StdCheck
                            TotalLine = Math.Round(sboRecordSet3.Fields.Item("UnitPrice").Value, 2)
                            TotalLine = TotalLine - TotalLine * Math.Round(sboRecordSet3.Fields.Item(CTRL_DiscPrcnt).Value, 2) / 100

                            expectedPrice = Math.Round(sboRecordSet3.Fields.Item("Expected_UnitPrice").Value, 2)
                            expectedPrice = expectedPrice - expectedPrice * Math.Round(sboRecordSet3.Fields.Item("Expected_DiscPrcnt").Value, 2) / 100

                            If TotalLine <> expectedPrice Then
                                Msg += "Le tarif ne correspond pas à celui attendu!" & vbCrLf
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 8, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))

                                End If
                            End If

                        End If
                    End If


                    'Affichage des erreurs pour chaque ligne
                    sboRecordSet4.DoQuery("Exec [" + importDBName + "].dbo.OPT1_B1EDI_spCheckData_BaseEDI " + Entry + ", " + sboRecordSet3.Fields.Item("LineNum").Value.ToString)
                    ' Per-line findings from the check procedure for this import LineNum.
                    ' FieldName is looked up in fieldLigne, and the grid column with that UniqueID
                    ' is reddened. The colour call counts columns from 1, hence i + 1.
                    While Not sboRecordSet4.EoF
                        Msg = Msg & sboRecordSet4.Fields.Item("ErrDetail").Value.ToString & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            If fieldLigne.ContainsKey(sboRecordSet4.Fields.Item("FieldName").Value.ToString) Then
                                lineobs = fieldLigne(sboRecordSet4.Fields.Item("FieldName").Value.ToString)

                                For i = 0 To controlGrid.Columns.Count - 1
                                    If controlGrid.Columns.Item(i).UniqueID = lineobs Then
                                        controlGrid.CommonSetting.SetCellFontColor(LineNum, i + 1, RGB(255, 0, 0))
                                        Exit For
                                    End If
                                Next


                            End If
                        End If
                        sboRecordSet4.MoveNext()
                    End While

' Jumps from price failures land here, so the row still advances and the loop moves on to the next
' line.
continue_Art:


                    sboRecordSet3.MoveNext()
                End While

                ' Waiting clears the stored log and the form's tLogs, while ErrorEDI stores the
                ' messages. Msg is never empty on the ErrorEDI path, because every place that sets
                ' ErrorEDI also appends text.
                Select Case statut
                    Case clsDocBaseEDI.en_statusB1EDI.Waiting
                        FindDocument = "UPDATE [" + importDBName + "].dbo.Import_Entete SET LogsB1EDI = '' WHERE EntryB1EDI = " + Entry
                        If Not pForm Is Nothing Then
                            pForm.Items.Item("tLogs").Specific.Value = ""

                        End If

                    Case clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        ' Left(Msg, Length - 1) drops the last character, which is the line feed
                        ' of the trailing vbCrLf when the last message ended with one. The text
                        ' then passes through StrClean and is cut to 200 characters before it goes
                        ' into the UPDATE.
                        FindDocument = "UPDATE [" + importDBName + "].dbo.Import_Entete SET LogsB1EDI = '" + Left(StrClean(Left(Msg, Msg.Length - 1), False), 200) + "' WHERE EntryB1EDI = " + Entry
                        If Not pForm Is Nothing Then
                            pForm.Items.Item("tLogs").Specific.Value = Left(Msg, Msg.Length - 1)

                        End If

                End Select
                ' The lines are fully read by now, so sboRecordSet3 can be reused for the UPDATE.
                sboRecordSet3.DoQuery(FindDocument)

            End If


            If Not pForm Is Nothing Then
                pForm.Freeze(False)

            End If

            modFileFormatTools.ReleaseComObject(sboRecordSet)

            modFileFormatTools.ReleaseComObject(sboRecordSet2)

            modFileFormatTools.ReleaseComObject(sboRecordSet3)

            ' True only when no check set ErrorEDI, which includes the case where no eligible
            ' header was found.
            Return (statut = clsDocBaseEDI.en_statusB1EDI.Waiting)

        Catch ex As Exception
            'pilote un état de log
            If Not pForm Is Nothing Then
                ' The Catch mirrors the normal exit: it unfreezes the form first so it stays
                ' usable, then releases the recordsets.
                pForm.Freeze(False)

            End If

            modFileFormatTools.ReleaseComObject(sboRecordSet)

            modFileFormatTools.ReleaseComObject(sboRecordSet2)

            modFileFormatTools.ReleaseComObject(sboRecordSet3)

            If Not sboApp Is Nothing Then
                ' When an application object exists, the exception is only shown and the method
                ' returns False. Without one, it is rethrown as ExceptionSysteme carrying the
                ' message and stack text.
                sboApp.SetStatusBarMessage("B1 EDI Base : Controles : " & ex.Message & vbCrLf & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Else
                Throw New ExceptionSysteme("B1 EDI Base : Controles : " & ex.Message & vbCrLf & ex.StackTrace)
            End If

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Same checks as ControlImport, written for both SQL Server and HANA: quoted identifiers and
    ''' double-dot rewrites throughout, FROM DUMMY on HANA, and a CALL or Exec of the check
    ''' procedure chosen by server type. The barcode lookup goes through a database function,
    ''' U_GereSubstitute switches the catalogue check, and prices take the line's UoMEntry. The
    ''' check procedure runs once for the whole document after the line loop, through pADOCn, and
    ''' its results are mapped back to grid rows. A document with no lines raises an exception.
    ''' </summary>
    Public Function ControlImport_v2(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pADOCn As ADODB.Connection, Optional ByRef pForm As SAPbouiCOM.Form = Nothing, Optional ByVal pEntry As Integer = 0) As Boolean

        Dim chrono As New clsChrono(True, False)

        Dim stopwatch As New clsChrono(True, True)

        Dim sboRecordSet, sboRecordSet2, sboRecordSet3, sboRecordSet4 As SAPbobsCOM.Recordset

        sboRecordSet = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sboRecordSet2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sboRecordSet3 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sboRecordSet4 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim ServerType As Boolean = (sbocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)

        Dim CardCode As String = ""
        Dim EanNum As String = ""

        Dim GereCntct, GereTrnsp, StdCheckPrice, UseFileCardName As Boolean
        Dim MethodAdress As String
        Dim BillingMethodAdress As String
        ' Read from U_GereSubstitute. Only Y enables the per-line partner catalogue check.
        Dim bGereSubstitute As Boolean

        Dim controlGrid As SAPbouiCOM.Grid

        Dim statut As clsDocBaseEDI.en_statusB1EDI
        statut = clsDocBaseEDI.en_statusB1EDI.Waiting

        Dim Msg As String = ""

        Try

            Dim Entry As String = ""

            GereCntct = SBOTools.GetSelect("SELECT ""U_GereCntct"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            GereTrnsp = SBOTools.GetSelect("SELECT ""U_GereTrnsp"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            MethodAdress = SBOTools.GetSelect("SELECT ""U_MetAdrS"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            BillingMethodAdress = SBOTools.GetSelect("SELECT ""U_MetAdrB"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            UseFileCardName = SBOTools.GetSelect("SELECT ""U_UseFileCardName"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"

            StdCheckPrice = SBOTools.GetSelect("SELECT ""U_StdCheckPrice"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            bGereSubstitute = SBOTools.GetSelect("SELECT ""U_GereSubstitute"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"

            Dim FindDocument As String
            ' Same eligibility filter as in ControlImport, with LogsB1EDI quoted for HANA.
            FindDocument = "SELECT * FROM """ + importDBName + """..""Import_Entete"" WHERE COALESCE(""LogsB1EDI"", '') NOT LIKE '%manuel%' AND ""StatusB1EDI"" < 3 AND ""EntryB1EDI"" = " + pEntry.ToString()
            If ServerType Then FindDocument = FindDocument.Replace("..", ".")
            Dim key As String
            Dim elem As String
            Dim lineobs As String
            Dim col As String
            Dim i As Integer

            controlGrid = Nothing
            If Not pForm Is Nothing Then

                pForm.Freeze(True)

                For Each key In fieldEntete.Values
                    For Each elem In key.Split(";")
                        pForm.Items.Item(elem).ForeColor = RGB(0, 0, 0)
                    Next
                Next

                controlGrid = pForm.Items.Item("gLignes").Specific
                For i = 0 To controlGrid.DataTable.Rows.Count - 1
                    controlGrid.CommonSetting.SetRowFontColor(i + 1, RGB(0, 0, 0))
                Next

            End If

            sboRecordSet2.DoQuery(FindDocument)

            If Not sboRecordSet2.EoF Then

                statut = clsDocBaseEDI.en_statusB1EDI.Waiting

                Entry = sboRecordSet2.Fields.Item("EntryB1EDI").Value.ToString

                EanNum = sboRecordSet2.Fields.Item(CTRL_EANDocCardCode).Value.ToString

                FindDocument = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""CardCode"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_DocCardCode).Value.ToString, False) + "'"
                sboRecordSet.DoQuery(FindDocument)
                If sboRecordSet.EoF Then
                    FindDocument = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "' AND '" + StrClean(EanNum, False) + "' <> ''"
                    sboRecordSet.DoQuery(FindDocument)
                End If
                If sboRecordSet.EoF Then
                    Msg = Msg & "Le code client du document n'est pas présent dans SAP!" & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                ElseIf sboRecordSet.RecordCount > 1 Then
                    Msg = Msg & "Le code EAN client du document référence plusieurs clients dans SAP!" & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                Else
                    CardCode = sboRecordSet.Fields.Item("CardCode").Value.ToString
                    If sboRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                        Msg = Msg + "Ce client est inactif!"
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        End If

                    End If
                    ' The EAN field, on a form that maps one, is hidden only after one customer was
                    ' resolved; when the customer is flagged it stays visible.
                    If Not pForm Is Nothing AndAlso fieldEntete.ContainsKey(CTRL_EANDocCardCode) Then
                        '2011-08-23:Ajout d'inactivation du champ
                        For Each elem In fieldEntete(CTRL_EANDocCardCode).Split(";")
                            pForm.Items.Item(elem).Visible = False
                        Next
                    End If

                End If

                If GereCntct Then
                    Dim errCntct As Boolean = False

                    If CardCode <> "" Then
                        sboRecordSet.DoQuery("SELECT 1 FROM OCPR WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""Name"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_Contact).Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            Msg = Msg & "Le contact du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCntct = True
                        End If
                    Else
                        errCntct = True

                    End If
                    If errCntct Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_Contact)
                        End If

                    End If
                End If

                If GereTrnsp Then
                    Dim errtrsnp As Boolean = False
                    sboRecordSet.DoQuery("SELECT 1 FROM OSHP WHERE ""TrnspName"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_Transporteur).Value.ToString, False) + "'")
                    If sboRecordSet.EoF Then
                        Msg = Msg & "Le transporteur du document n'existe pas" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        errtrsnp = True
                    End If
                    If errtrsnp Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_Transporteur)
                        End If

                    End If
                End If

                Dim docNum As String = sboRecordSet2.Fields.Item(CTRL_DocNumClient).Value.ToString
                FindDocument = "SELECT SUM(""v"".""nb"") AS ""nb"" FROM (" _
                            & "SELECT COUNT(""EntryB1EDI"") AS ""nb"" FROM """ + importDBName + """..""Import_Entete"" WHERE ""DocClientNum"" = '" + StrClean(docNum, False) + "' AND ""EntryB1EDI"" <> " + Entry + " AND ""StatusB1EDI"" <> 1" _
                            & " UNION ALL " _
                            & "SELECT COUNT(""DocEntry"") AS ""nb"" FROM ORDR WHERE ""NumAtCard"" = '" + StrClean(docNum, False) + "') ""v"""

                If ServerType Then FindDocument = FindDocument.Replace("..", ".")

                sboRecordSet.DoQuery(FindDocument)
                If sboRecordSet.Fields.Item("nb").Value > 0 Then
                    Msg = Msg & "Le n° de commande client est déjà présent dans SAP ou en doublon dans la base EDI !" & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocNumClient)
                    End If

                End If

                If UseFileCardName Then
                    If sboRecordSet2.Fields.Item("DocCardClientName").Value.ToString = "" Then
                        Msg = Msg & "La raison sociale du client de livraison est vide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_DocCardName)
                        End If

                    End If
                End If

                'Validation des adresses pour livraison
                'S'il y a une commande par adresse 
                If Right(MethodAdress, 1) = "F" Then
                    Dim errCodeAddr As Boolean = False

                    '2012-01-23 : code remplacé par la seconde partie de la condition
                    If CardCode <> "" Then
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'S' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressS").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressS").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de livraison du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If
                    Else
                        'Si le client n'est pas présent, on teste sur l'adresse du client EAN
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'S' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressS").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressS").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de livraison du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If

                    End If
                    If errCodeAddr Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CodeAdresseS)
                        End If

                    End If
                End If
                If Left(MethodAdress, 1) = "F" Then
                    'Si la méthode de récupération de l'adresse est par fichier. Alors tous les champs adresses sont obligatoires
                    If sboRecordSet2.Fields.Item("AddressS").Value.ToString = "" Then
                        Msg = Msg & "L'adresse de livraison est vide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseS)
                        End If

                    End If

                    If SBOTools.GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_CountryS).Value.ToString, False) + "'") = "" Then
                        Msg = Msg & "Le pays de livraison n'est pas valide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryS)
                        End If

                    End If

                    '2011-08-09 : Vérif de la France seulement
                    If sboRecordSet2.Fields.Item(CTRL_CountryS).Value.ToString = "FR" Then
                        Dim studtZipCode As String

                        studtZipCode = sboRecordSet2.Fields.Item(CTRL_ZipCodeS).Value.ToString

                        If StrOnlyNums(studtZipCode, False, False, False) <> studtZipCode Or studtZipCode.Length <> 5 Then
                            Msg = Msg & "Le code postal de livraison ne contient pas 5 chiffres!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeS)
                            End If

                        End If
                    End If
                End If
                'Validation de la facturation
                If Right(BillingMethodAdress, 1) = "F" Then

                    Dim errCodeAddr As Boolean = False
                    If CardCode <> "" Then
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'B' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressB").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressB").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de facturation du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If
                    Else
                        sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'B' AND ""Address"" = '" + StrClean(sboRecordSet2.Fields.Item("CodeAddressB").Value.ToString, False) + "'")
                        If sboRecordSet.EoF Then
                            sboRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" + StrClean(EanNum, False) + "') AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" + StrClean(sboRecordSet2.Fields.Item("EANCodeAddressB").Value.ToString, False) + "'")
                        End If
                        If sboRecordSet.EoF Then
                            Msg = Msg & "L'adresse de facturation du document n'existe pas" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            errCodeAddr = True
                        End If
                    End If
                    If errCodeAddr Then
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CodeAdresseB)
                        End If

                    End If
                End If
                If Left(BillingMethodAdress, 1) = "F" Then
                    'Si la méthode de récupération de l'adresse est par fichier. Alors tous les champs adresses sont obligatoires
                    If sboRecordSet2.Fields.Item("AddressB").Value.ToString = "" Then
                        Msg = Msg & "L'adresse de facturation est vide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseB)
                        End If

                    End If

                    If SBOTools.GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" + StrClean(sboRecordSet2.Fields.Item(CTRL_CountryB).Value.ToString, False) + "'") = "" Then
                        Msg = Msg & "Le pays de facturation n'est pas valide!" & vbCrLf
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryB)
                        End If

                    End If

                    '2011-08-09 : Vérif de la France seulement
                    If sboRecordSet2.Fields.Item(CTRL_CountryB).Value.ToString = "FR" Then
                        Dim BilltZipCode As String

                        BilltZipCode = sboRecordSet2.Fields.Item(CTRL_ZipCodeB).Value.ToString

                        If StrOnlyNums(BilltZipCode, False, False, False) <> BilltZipCode Or BilltZipCode.Length <> 5 Then
                            Msg = Msg & "Le code postal de facturation ne contient pas 5 chiffres!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeB)
                            End If

                        End If
                    End If
                End If

                ' The line query is written with quoted identifiers so the same text works on HANA
                ' after the rewrite.
                FindDocument = "SELECT * FROM """ + importDBName + """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " + Entry + " ORDER BY ""LineNum"""
                If ServerType Then FindDocument = FindDocument.Replace("..", ".")
                sboRecordSet3.DoQuery(FindDocument)

                If Not pForm Is Nothing Then
                    controlGrid = pForm.Items.Item("gLignes").Specific

                End If

                Dim LineNum As Integer = -1
                Dim bInserted As Boolean = False

                Dim index As Integer = 1
                Dim iRowCorrespondance As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)

                'pour tous les articles
                While Not sboRecordSet3.EoF

                    LineNum = sboRecordSet3.Fields.Item("LineNum").Value
                    If Not pForm Is Nothing Then
                        LineNum = index
                        index += 1
                    End If
                    ' The import LineNum is recorded before any lookup, so even a line that later
                    ' jumps to continue_Art keeps its grid row for the procedure results.
                    iRowCorrespondance.Add(sboRecordSet3.Fields.Item("LineNum").Value, LineNum)

                    FindDocument = "SELECT ""ItemCode"" FROM OITM WHERE ""ItemCode"" = '" + StrClean(sboRecordSet3.Fields.Item("ItemCode").Value.ToString, False) + "'  "
                    sboRecordSet.DoQuery(FindDocument)

                    'Recherche des articles par code article SAP
                    Dim itemCode As String = Nothing
                    If (sboRecordSet.EoF) Then

                        ' The barcode lookup is delegated to the database function
                        ' OPT1_fnGetItemCodeByBarCode, which receives the cleaned ItemEAN.
                        FindDocument = "SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" + StrClean(sboRecordSet3.Fields.Item("ItemEAN").Value.ToString, False) + "')"
                        sboRecordSet.DoQuery(FindDocument)
                        If sboRecordSet.EoF Then
                            'Recherche par le catalogue fournisseur différent de l'EAN
                            FindDocument = "SELECT ""art"".""ItemCode"" FROM OITM ""art"""
                            ' The query is built in three pieces. The closing literal comparison
                            ' keeps a blank client code from matching catalogue rows.
                            FindDocument &= " INNER JOIN OSCN ""cat"" ON ""cat"".""ItemCode"" = ""art"".""ItemCode"" AND ""cat"".""CardCode"" = '" + StrClean(CardCode, False) + "' AND ""cat"".""Substitute"" = '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "'"
                            FindDocument &= " AND '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' <> '' "
                            sboRecordSet.DoQuery(FindDocument)
                            If sboRecordSet.EoF Then
                                'Compatibilité mode de converion 2.1.1 si catalogue fournisseur id égale à EAN
                                FindDocument = "SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "'" _
                                                 & " AND '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' <> '' "
                                sboRecordSet.DoQuery(FindDocument)
                                If sboRecordSet.EoF Then

                                Else
                                    itemCode = sboRecordSet.Fields.Item(0).Value.ToString
                                End If
                            Else
                                itemCode = sboRecordSet.Fields.Item(0).Value.ToString
                            End If
                        Else
                            itemCode = sboRecordSet.Fields.Item(0).Value.ToString
                        End If


                    Else
                        itemCode = sboRecordSet.Fields.Item(0).Value.ToString

                    End If

                    If itemCode Is Nothing Then
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        Msg += "Un des articles n'est pas présent dans la base SAP!" & vbCrLf
                        If Not pForm Is Nothing Then
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 2, RGB(255, 0, 0))
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 3, RGB(255, 0, 0))
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 4, RGB(255, 0, 0))
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 5, RGB(255, 0, 0))
                        End If

                    Else
                        'Recherche si l'article est inactif
                        sboRecordSet.DoQuery("SELECT ""frozenFor"" FROM OITM WHERE ""ItemCode"" = '" + StrClean(itemCode, False) + "'")
                        If sboRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                            Msg += "Un des articles est inactif!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 2, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 3, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 4, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 5, RGB(255, 0, 0))
                            End If

                        End If

                        ' The partner catalogue check runs only when U_GereSubstitute is Y.
                        ' Otherwise, an item found by code or barcode is accepted whatever its
                        ' client code.
                        If bGereSubstitute Then

                            FindDocument = "SELECT ""art"".""ItemCode"", ""cat"".""Substitute"" FROM OITM ""art"""
                            FindDocument &= " LEFT JOIN OSCN ""cat"" ON ""cat"".""ItemCode"" = ""art"".""ItemCode"" AND ""cat"".""Substitute"" = '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' AND ""cat"".""CardCode"" = '" + StrClean(CardCode, False) + "'"
                            FindDocument &= " WHERE ""art"".""ItemCode"" ='" & StrClean(itemCode, False) & "' AND '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' <>'' "
                            sboRecordSet.DoQuery(FindDocument)
                            If Not sboRecordSet.EoF Then
                                If sboRecordSet.Fields.Item("Substitute").Value = "" Then
                                    Msg += "Le numéro de catalogue partenaire n'est pas valide!" & vbCrLf
                                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                    If Not pForm Is Nothing Then
                                        controlGrid.CommonSetting.SetCellFontColor(LineNum, 3, RGB(255, 0, 0))
                                    End If

                                End If
                            End If
                        End If
                    End If

                    'Quantité
                    If sboRecordSet3.Fields.Item("Quantity").Value <= 0 Then
                        statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        Msg += "Un des articles a une quantité <= 0!" & vbCrLf
                        If Not pForm Is Nothing Then
                            ' Grid columns here sit one place further right than in ControlImport:
                            ' quantity in 7, prices in 9 and 10.
                            controlGrid.CommonSetting.SetCellFontColor(LineNum, 7, RGB(255, 0, 0))

                        End If


                    End If

                    'Vérification des prix
                    If sboRecordSet3.Fields.Item("Expected_UnitPrice").Value = -1 Then
                        Dim rsprd As SAPbobsCOM.Recordset
                        rsprd = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                        Try
                            ' Adds UoMEntry as a seventh column. On HANA a SELECT needs a FROM
                            ' clause, hence FROM DUMMY, which SQL Server does not need.
                            rsprd.DoQuery("SELECT '" + StrClean(CardCode, False) + "' AS ""DocCardCode"", '" + StrClean(CStr(sboRecordSet2.Fields.Item(CTRL_DocDate).Value), False) + "' AS ""DocClientDate"", '" + StrClean(sboRecordSet3.Fields.Item("ItemEAN").Value.ToString, False) + "' AS ""ItemEAN"", '" + StrClean(sboRecordSet3.Fields.Item("ItemClientCode").Value.ToString, False) + "' AS ""ItemClientCode"", '" + StrClean(sboRecordSet3.Fields.Item("ItemCode").Value.ToString, False) + "' AS ""ItemCode"", " + ValClean(sboRecordSet3.Fields.Item("Quantity").Value.ToString, False, True) + " AS ""Quantity"", " + ValClean(sboRecordSet3.Fields.Item("UoMEntry").Value.ToString, False, True) + " AS ""UoMEntry""" + IIf(ServerType, " FROM DUMMY", ""))
                        Catch ex As Exception
                            Msg += "Erreur lors de l'exécution de la pré-requête pour la requête du prix!"
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))
                            End If

                            ' Here the jump skips only the rest of this line's price checks,
                            ' because the check procedure runs later for the whole document
                            ' regardless.
                            GoTo continue_Art
                        End Try

                        ' The switch is read again for every line that needs a price lookup.
                        If SBOTools.GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "N" Then

                            'Par la requête paramétrée ?
                            FindDocument = Format_BaseEDI.getRFToReq(Format_BaseEDI.getRFPrix(sboApp, sbocomp), rsprd, True, "Prix", sbocomp)


                            If (FindDocument = "") Then
                                Msg = Msg + "Le paramétrage de la requête des tarifs n'est pas faite! Pour cela allez dans la table 'MG2S_PARAMBASE'. Lors de la prochaine reconnexion de B1EDI avec le login 'manager' les recherches formatées se metteront à jour." + vbCrLf
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))
                                End If

                            End If

                            Try
                                sboRecordSet.DoQuery(FindDocument)
                            Catch ex As Exception
                                Msg = Msg + "La requête de prix attendu n'est pas executable : " + vbCrLf + FindDocument
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))
                                Else
                                    GoTo continue_Art
                                End If
                            End Try


                            If sboRecordSet.Fields.Count < 2 Then
                                Msg = Msg + "La requête de prix doit retourner au moins le prix unitaire et la remise!"
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))
                                End If
                            End If

                        End If

                        'Récupération du tarif attendu
                        '**************************************
                        'La réquête présente sept paramètres
                        'DocCardCode, DocClientDate, ItemEAN, ItemClientCode, ItemCode, Quantity, UoMEntry
                        Dim ItmPrice As Double = Format_BaseEDI.GetPrice(sbocomp, CardCode, rsprd.Fields.Item(CTRL_DocDate).Value, rsprd.Fields.Item("ItemEAN").Value, rsprd.Fields.Item("ItemClientCode").Value, rsprd.Fields.Item("ItemCode").Value, rsprd.Fields.Item("Quantity").Value, rsprd.Fields.Item("UoMEntry").Value)
                        If ItmPrice <> -1 Then
                            If StdCheckPrice Then
                                Dim DiscPerc As Double
                                Dim expectedPrice As Double

                                'Test avec prix StdCheck
                                expectedPrice = Math.Round(sboRecordSet3.Fields.Item("UnitPrice").Value, 2)
                                expectedPrice = expectedPrice - expectedPrice * Math.Round(sboRecordSet3.Fields.Item(CTRL_DiscPrcnt).Value, 2) / 100

                                DiscPerc = Format_BaseEDI.GetDiscount(sbocomp, CardCode, rsprd.Fields.Item(CTRL_DocDate).Value, rsprd.Fields.Item("ItemEAN").Value, rsprd.Fields.Item("ItemClientCode").Value, rsprd.Fields.Item("ItemCode").Value, rsprd.Fields.Item("Quantity").Value, rsprd.Fields.Item("UoMEntry").Value)
                                ItmPrice -= ItmPrice * Math.Round(DiscPerc, 2) / 100.0#
                                If expectedPrice <> ItmPrice Then
                                    Msg += "Le tarif ne correspond pas à celui attendu!" & vbCrLf
                                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                    If Not pForm Is Nothing Then
                                        controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                        controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))
                                    End If

                                End If

                            End If
                        Else
                            Msg += "Il n'y a pas de tarif attendu!" & vbCrLf
                            statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))
                            End If

                        End If
                        modFileFormatTools.ReleaseComObject(rsprd)

                    Else

                        If StdCheckPrice Then
                            Dim TotalLine As Double
                            Dim expectedPrice As Double

                            'Test avec prix StdCheck
                            TotalLine = Math.Round(sboRecordSet3.Fields.Item("UnitPrice").Value, 2)
                            TotalLine = TotalLine - TotalLine * Math.Round(sboRecordSet3.Fields.Item(CTRL_DiscPrcnt).Value, 2) / 100

                            expectedPrice = Math.Round(sboRecordSet3.Fields.Item("Expected_UnitPrice").Value, 2)
                            expectedPrice = expectedPrice - expectedPrice * Math.Round(sboRecordSet3.Fields.Item("Expected_DiscPrcnt").Value, 2) / 100

                            If TotalLine <> expectedPrice Then
                                Msg += "Le tarif ne correspond pas à celui attendu!" & vbCrLf
                                statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 9, RGB(255, 0, 0))
                                    controlGrid.CommonSetting.SetCellFontColor(LineNum, 10, RGB(255, 0, 0))

                                End If
                            End If

                        End If
                    End If

' Label for the price-failure jumps: the row advances and the next line starts.
continue_Art:


                    sboRecordSet3.MoveNext()
                End While

                'Affichage des erreurs du document et de chaque ligne
                Dim minLineNum As String
                Dim firstLineNum As Integer
                ' MIN(LineNum) only proves that the entry has at least one line. When GetSelect
                ' gives back empty text, the method throws, which ends in the Catch. The IIf
                ' writes a single dot on HANA and two dots on SQL Server.
                minLineNum = SBOTools.GetSelect("SELECT MIN(""LineNum"") FROM """ + importDBName + """." + IIf(ServerType, "", ".") + """Import_Ligne"" WHERE ""EntryB1EDI"" = " + Entry)
                If minLineNum = "" Then
                    Throw New Exception("Il n'y a pas de ligne pour le document EDI n°" + Entry)
                End If
                firstLineNum = CInt(minLineNum)

                ' Only the entry is passed. The procedure returns header and line findings
                ' together, each row carrying its LineNum, with -1 for the header.
                If ServerType Then
                    FindDocument = "CALL """ + importDBName + """.""OPT1_B1EDI_spCheckData_BaseEDI""(" + Entry + ")"
                Else
                    FindDocument = "Exec [" + importDBName + "].dbo.OPT1_B1EDI_spCheckData_BaseEDI " + Entry
                End If

                ' The procedure runs through pADOCn and its rows are loaded into a DataTable. Each
                ' row appends its ErrDetail and forces ErrorEDI whether or not a form is shown.
                Dim dtCheck As DataTable = ADOTools.QueryToDataTable(pADOCn, FindDocument, "")
                For Each checkRow As DataRow In dtCheck.Rows
                    Msg = Msg & checkRow("ErrDetail").ToString & vbCrLf
                    statut = clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        ' A LineNum of -1 marks a header finding, which is coloured through
                        ' fieldEntete like the header checks above.
                        If checkRow("LineNum") = -1 Then
                            If fieldEntete.ContainsKey(checkRow("FieldName").ToString) Then
                                lineobs = fieldEntete(checkRow("FieldName").ToString)

                                For Each col In lineobs.Split(";")
                                    Try
                                        pForm.Items.Item(col).ForeColor = RGB(255, 0, 0)
                                    Catch e As Exception
                                        'B1Su le champ n'est pas affiché
                                    End Try
                                Next

                            End If
                        ElseIf fieldLigne.ContainsKey(checkRow("FieldName").ToString) Then
                            ' A line finding is reddened in the grid column whose UniqueID matches
                            ' the fieldLigne value, at the row that iRowCorrespondance gives for
                            ' that LineNum.
                            lineobs = fieldLigne(checkRow("FieldName").ToString)

                            For i = 0 To controlGrid.Columns.Count - 1
                                If controlGrid.Columns.Item(i).UniqueID = lineobs Then
                                    Try
                                        ' A LineNum not loaded in the line loop has no entry, so
                                        ' this lookup throws. The exception is caught and reported
                                        ' as a short status-bar warning, and the column search
                                        ' stops.
                                        Dim gridRow As Integer = iRowCorrespondance(CInt(checkRow("LineNum")))
                                        controlGrid.CommonSetting.SetCellFontColor(gridRow, i + 1, RGB(255, 0, 0))
                                        Exit For
                                    Catch exI As Exception
                                        'LA lignes a pu erre divisée et n'est plus affichée
                                        sboApp.SetStatusBarMessage("B1 EDI Base : Avertissement affichage (Ligne " + GetStr(checkRow("LineNum"), False) + ") : " + exI.Message, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        Exit For
                                    End Try
                                End If
                            Next

                        End If
                    End If
                Next

                Select Case statut
                    Case clsDocBaseEDI.en_statusB1EDI.Waiting
                        FindDocument = "UPDATE """ + importDBName + """..""Import_Entete"" SET ""LogsB1EDI"" = '' WHERE ""EntryB1EDI"" = " + Entry
                        If Not pForm Is Nothing Then
                            pForm.Items.Item("tLogs").Specific.Value = ""

                        End If

                    Case clsDocBaseEDI.en_statusB1EDI.ErrorEDI
                        ' Here the 200-character cut is done by LEFT inside SQL, after StrClean,
                        ' rather than in VB.
                        FindDocument = "UPDATE """ + importDBName + """..""Import_Entete"" SET ""LogsB1EDI"" = LEFT('" + StrClean(Left(Msg, Msg.Length - 1), False) + "', 200) WHERE ""EntryB1EDI"" = " + Entry
                        If Not pForm Is Nothing Then
                            ' The form's log is written through the user data source Log rather
                            ' than the tLogs item.
                            pForm.DataSources.UserDataSources.Item("Log").ValueEx = Left(Msg, Msg.Length - 1)

                        End If

                End Select
                ' Both UPDATE texts use db..table, so HANA needs it turned into db.table. Only that
                ' qualifier is rewritten, so the log text keeps its dots.
                If ServerType Then FindDocument = FindDocument.Replace("""" & importDBName & """..""Import_", """" & importDBName & """.""Import_")
                ' As in ControlImport, the lines are fully read, so sboRecordSet3 is free for the
                ' UPDATE.
                sboRecordSet3.DoQuery(FindDocument)

            End If


            If Not pForm Is Nothing Then
                pForm.Freeze(False)

            End If

            modFileFormatTools.ReleaseComObject(sboRecordSet)

            modFileFormatTools.ReleaseComObject(sboRecordSet2)

            modFileFormatTools.ReleaseComObject(sboRecordSet3)

            ' True for an error-free run, or when no eligible header was found.
            Return (statut = clsDocBaseEDI.en_statusB1EDI.Waiting)

        Catch ex As Exception
            'pilote un état de log
            If Not pForm Is Nothing Then
                pForm.Freeze(False)

            End If

            modFileFormatTools.ReleaseComObject(sboRecordSet)

            modFileFormatTools.ReleaseComObject(sboRecordSet2)

            modFileFormatTools.ReleaseComObject(sboRecordSet3)

            If Not sboApp Is Nothing Then
                sboApp.SetStatusBarMessage("B1 EDI Base : Controles : " & ex.Message & vbCrLf & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Else
                ' Throw rethrows the original exception with its own stack, whereas ControlImport
                ' wraps it. With an application object, the error is shown and False is returned
                ' instead.
                Throw
            End If

            Return False

        End Try
    End Function


    ''' <summary>
    ''' Reddens every form item mapped to a header column name. The Hashtable indexer gives Nothing
    ''' for an unknown key, so a name absent from fieldEntete is ignored. A listed item missing from
    ''' the form makes Items.Item throw.
    ''' </summary>
    Public Sub SetErrorFieldEntete(ByVal pform As SAPbouiCOM.Form, ByVal fields As String)
        Dim cols As String

        cols = fieldEntete(fields)
        If Not cols Is Nothing Then
            For Each elem As String In cols.Split(";")
                pform.Items.Item(elem).ForeColor = RGB(255, 0, 0)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Runs ControlImport_v2 with the public fields and an ADO connection from SBOTools.GetADOcnx.
    ''' sboapp, sbocomp, entry and importDBName must be set first, and, for highlighting, form and
    ''' the two maps as well.
    ''' </summary>
    Public Function ControlImport() As Boolean
        Return ControlImport_v2(sboapp, sbocomp, SBOTools.GetADOcnx(), form, entry)
    End Function

    ''' <summary>
    ''' Same call as the parameterless ControlImport, but the result is discarded. The outcome is
    ''' visible only in the log written to the header row and on the form.
    ''' </summary>
    Public Sub ControlImportThread()
        ControlImport_v2(sboapp, sbocomp, SBOTools.GetADOcnx(), form, entry)
    End Sub

    ''' <summary>
    ''' Rebuilds both maps from scratch. It adds fixed header entries pointing at form items, then
    ''' one entry per name that the Req_LoadDoc_ZUList resource query returns for Import_Entete. It
    ''' then adds fixed line entries pointing at grid column UniqueIDs, then one entry per name
    ''' returned for Import_Ligne. Hashtable.Add throws on a duplicate key, so a returned name equal
    ''' to a fixed entry aborts the load.
    ''' </summary>
    Public Function setPersoFields() As Boolean
        Dim ServerType As Boolean = (sbocomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)
        Dim RsOrig As SAPbobsCOM.Recordset

        fieldEntete.Clear()
        fieldLigne.Clear()

        ' Each value lists every form item that should turn red with its column. Several address
        ' entries and the carrier also list fLog, so that item is coloured whenever any of them
        ' fails.
        fieldEntete.Add(CTRL_DocNumClient, "tDocCliNum;sDocCliNum")
        fieldEntete.Add(CTRL_DocCardCode, "tCardCode;sCardCode")
        fieldEntete.Add(CTRL_DocDate, "tDocDate;sDocDate")
        fieldEntete.Add(CTRL_Commentaire, "tComCli;sComCli")
        fieldEntete.Add(CTRL_Transporteur, "cTrnspName;sTrnspName;fLog")
        fieldEntete.Add("DocCardClientName", "tCliName;sCliName")
        fieldEntete.Add("AddressS", "tAddress;sAddress;fLog")
        fieldEntete.Add("Address2S", "tAddress2;sAddress2;fLog")
        fieldEntete.Add(CTRL_ZipCodeS, "tZipCode;sZipCode;fLog")
        fieldEntete.Add(CTRL_CityS, "tCity;sCity;fLog")
        fieldEntete.Add(CTRL_CountryS, "cCountry;sCountry;fLog")
        fieldEntete.Add(CTRL_DocTotalHT, "tDocTotal;sDocTotal")

        'fichier

        RsOrig = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        Dim query As String = ""

        ' The query text comes from a resource chosen by server type. Its $[DBEDI], $[DBSBO] and
        ' $[TABLEEDI] placeholders are filled with the import database, the company database and
        ' the table name.
        If ServerType Then
            query = My.Resources.resBaseEDI_HANA.Req_LoadDoc_ZUList
        Else
            query = My.Resources.resBaseEDI_MSSQL.Req_LoadDoc_ZUList
        End If

        query = query.Replace("$[DBEDI]", importDBName).Replace("$[DBSBO]", sbocomp.CompanyDB).Replace("$[TABLEEDI]", "Import_Entete")

        Try
            RsOrig.DoQuery(query)
            While Not RsOrig.EoF

                ' Each returned name maps to itself, so its error colour goes to the form item
                ' whose UID equals the column name.
                fieldEntete.Add(RsOrig.Fields.Item(0).Value.ToString(), RsOrig.Fields.Item(0).Value.ToString())
                RsOrig.MoveNext()

            End While
        Catch ex As Exception
            ' The recordset is released before the exception is passed up.
            modFileFormatTools.ReleaseComObject(RsOrig)

            Throw

        End Try

        ' Values must equal the UniqueID of a gLignes column, because the check loops compare
        ' against UniqueID, not the column title.
        fieldLigne.Add("ItemEAN", "Code barres")
        fieldLigne.Add("ItemClientCode", "N° cat. partenaire")
        fieldLigne.Add("ItemCode", "Code article SAP")
        fieldLigne.Add("ItemDescription", "Description")
        fieldLigne.Add("Quantity", "Quantité")
        fieldLigne.Add("UnitPrice", "Prix unitaire")
        fieldLigne.Add(CTRL_DiscPrcnt, "Remise")
        fieldLigne.Add("LineTotal", "Total ligne")

        Try
            If ServerType Then
                query = My.Resources.resBaseEDI_HANA.Req_LoadDoc_ZUList
            Else
                query = My.Resources.resBaseEDI_MSSQL.Req_LoadDoc_ZUList
            End If

            ' Same resource query, pointed at Import_Ligne, with every ZUDOC in its text replaced
            ' by ZULDOC.
            query = query.Replace("$[DBEDI]", importDBName).Replace("$[DBSBO]", sbocomp.CompanyDB).Replace("$[TABLEEDI]", "Import_Ligne").Replace("ZUDOC", "ZULDOC")

            RsOrig.DoQuery(query)
            While Not RsOrig.EoF
                ' Each returned line column maps to itself, so the grid column that gets coloured
                ' is the one whose UniqueID equals that name.
                fieldLigne.Add(RsOrig.Fields.Item(0).Value.ToString(), RsOrig.Fields.Item(0).Value.ToString())
                RsOrig.MoveNext()
            End While
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(RsOrig)

            Throw ex

        End Try

    End Function
End Class
