' Checks one EDI order staged in the import database before it becomes a Business One sales order.
' ControlImport and ControlImport_v2 load the Import_Entete header row for an entry and check the
' customer, contact, carrier, duplicate order number, addresses, and each line's item, quantity
' and price against the company database, plus a stored procedure in the import database. They
' collect the French error texts in one string and write it to LogsB1EDI. When a form is passed,
' each failure also colors header items and gLignes grid cells red, using fieldEntete and
' fieldLigne (filled by setPersoFields) to turn import column names into item IDs and grid column
' IDs. The result is True only while the status stays Waiting, and the parameterless ControlImport
' and ControlImportThread run ControlImport_v2 with the public fields, which must be set first.
Imports System.Xml
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Data.SqlClient
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools
Imports System.Data
Imports IXVINOR_Waiter.Excel

''' <summary>
''' Holds the context of one check run in public fields instead of constructor arguments: the
''' Business One objects, the entry to check, the import database name and the two maps from import
''' column names to form controls.
''' </summary>
Public Class clsControles_Carton
    ''' <summary>
    ''' The application, company and form used by the parameterless ControlImport and
    ''' ControlImportThread. form may stay Nothing, in which case the checks run and write the log
    ''' but color nothing.
    ''' </summary>
    Public sboapp As SAPbouiCOM.Application
    Public sbocomp As SAPbobsCOM.Company
    Public form As SAPbouiCOM.Form
    ''' <summary>
    ''' EntryB1EDI of the header to check. It is 0 unless the caller sets it, and the header query
    ''' then looks for entry 0.
    ''' </summary>
    Public entry As Integer = 0
    ''' <summary>
    ''' Maps an Import_Entete column name to one or more form item IDs joined by ';'. setPersoFields
    ''' fills it, and the coloring code splits each value and colors every listed item.
    ''' </summary>
    Public fieldEntete As New Hashtable
    ''' <summary>
    ''' Maps an Import_Ligne column name to the UniqueID of a column in the gLignes grid. The
    ''' ControlImport methods scan the grid columns for that UniqueID to find which cell to color.
    ''' </summary>
    Public fieldLigne As New Hashtable
    ''' <summary>
    ''' Name of the EDI import database, concatenated into every query on Import_Entete,
    ''' Import_Ligne and the check procedure. On HANA it is used as a schema name.
    ''' </summary>
    Public importDBName As String

    ''' <summary>
    ''' Import_Entete column names. Several also serve as fieldEntete keys, so the same constant
    ''' picks the value read from the header row and the form items colored when that value fails.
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

    Public Function ControlImport(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, Optional ByRef pForm As SAPbouiCOM.Form = Nothing, Optional ByVal pEntry As Integer = 0) As Boolean
        '%% Execution chrono
        Dim lChrono As New clsChrono(True)
        Dim lchronoTrame As New clsChrono(True, True)
        '%%

        Dim oRecordSet As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        ' Each recordset has one role. oRecordSetD keeps the header row for the whole run,
        ' oRecordSetB walks the lines, and oRecordSetI reads stored procedure results. oRecordSet
        ' is reused for every one-off lookup, so each DoQuery overwrites what the previous check
        ' read.
        Dim oRecordSetB As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim oRecordSetD As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim oRecordSetI As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        ' SQL Server addresses a table of another database as db..table, while HANA uses
        ' schema.table. Queries on the import database are written with '..' and rewritten when
        ' this flag is true.
        Dim isHANA As Boolean = sbocomp.DbServerType = BoDataServerTypes.dst_HANADB
        Dim transValue As String, cardCode As String, DocCardCode As String
        Dim gereCntct As Boolean, GereTrnsp As Boolean

        ' Collects every error message. Each branch that sets ErrorEDI also appends text here, so
        ' sErr is not empty when the error log is written at the end.
        Dim sErr As String = ""
        DocCardCode = ""
        cardCode = ""
        transValue = ""

        Dim metAdresseS As String, metAdresseB As String
        Dim oGrid As Grid
        Dim req As String
        Dim statutInsert As clsDocBaseEDI_Carton.en_statusB1EDI
        Dim useFileCardName As Boolean, checkStdPrice As Boolean
        Dim field As String
        Dim fieldCtrl As String
        Dim enrLignes As Integer
        Try
            ' Starts as Waiting. Every failed check lowers it to ErrorEDI and nothing raises it
            ' back, so a single failure decides the result while the remaining checks still run
            ' and add their messages.
            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting

            ' Each flag is read from @IXVINOR_EDI_PARAMBASE. Only the exact value 'Y' turns a check
            ' on.
            GereCntct = GetSelect("SELECT ""U_GereCntct"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            GereTrnsp = (GetSelect("SELECT ""U_GereTrnsp"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"
            metAdresseS = (GetSelect("SELECT ""U_MetAdrS"" FROM ""@IXVINOR_EDI_PARAMBASE"""))
            metAdresseB = (GetSelect("SELECT ""U_MetAdrB"" FROM ""@IXVINOR_EDI_PARAMBASE"""))
            useFileCardName = (GetSelect("SELECT ""U_UseFileCardName"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"
            checkStdPrice = (GetSelect("SELECT ""U_StdCheckPrice"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"

            ' Only a header whose log does not contain 'manuel' and whose StatusB1EDI is below 3
            ' is selected. Otherwise no row comes back, statutInsert stays Waiting and the method
            ' returns True without running any check.
            req = "SELECT * FROM """ & importDBName & """..""Import_Entete"" WHERE COALESCE(LogsB1EDI, '') NOT LIKE '%manuel%' AND ""StatusB1EDI"" < 3 AND ""EntryB1EDI"" = " & pEntry.ToString

            If isHANA Then
                ' Turns "db".."Import_Entete" into "db"."Import_Entete" for HANA.
                req = req.Replace("..", ".")
            End If

            oGrid = Nothing
            If Not pForm Is Nothing Then
                ' Freezing stops redrawing while many items change color. Both the normal end and
                ' the Catch unfreeze the form, so it cannot stay frozen after a failure.
                pForm.Freeze(True)
                ' Resets every mapped header item to black, so only failures found in this run end
                ' up red.
                For Each field In fieldEntete.Values
                    For Each fieldCtrl In field.Split(";")
                        pForm.Items.Item(fieldCtrl).ForeColor = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
                    Next

                Next
                ' gLignes is the line grid colored by the line checks below.
                oGrid = pForm.Items.Item("gLignes").Specific

                For enrLignes = 0 To oGrid.DataTable.Rows.Count - 1
                    ' CommonSetting addresses grid rows from 1, hence enrLignes + 1 for the
                    ' 0-based DataTable index.
                    oGrid.CommonSetting.SetRowFontColor(enrLignes + 1, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
                Next
            End If

            ' Loads the single header row that all later checks read from.
            oRecordSetD.DoQuery(req)

            If Not oRecordSetD.EoF Then
                ' Statuts EDI
                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting

                ' The entry number is kept as text because it is concatenated into every later
                ' query on the import tables.
                transValue = oRecordSetD.Fields.Item("EntryB1EDI").Value.ToString
                ' The customer EAN from the file. It is the fallback key when the customer code is
                ' unknown, and it is used again by the address checks when no customer was
                ' resolved.
                DocCardCode = oRecordSetD.Fields.Item(CTRL_EANDocCardCode).Value.ToString

                ' recherche du CardCode

                req = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_DocCardCode).Value.ToString, False) & "'"

                ' First attempt: the customer code from the file taken as an OCRD CardCode.
                oRecordSet.DoQuery(req)

                If oRecordSet.EoF Then
                    ' Fallback: match the EAN stored in U_IXVINOR_EDI_EAN. The extra '<> '''
                    ' comparison makes the query return nothing when the file has no EAN, so
                    ' customers with an empty EAN cannot match.
                    req = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "' AND '" & StrClean(DocCardCode, False) & "' <> ''"
                    oRecordSet.DoQuery(req)
                End If

                If oRecordSet.EoF Then
                    sErr = sErr & "Le code client du document n'est pas présent dans SAP!" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI

                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                ElseIf oRecordSet.RecordCount > 1 Then
                    ' The EAN fallback can return several customers. The document is then
                    ' ambiguous, cardCode stays empty, and the checks that need a customer treat
                    ' it as unresolved.
                    sErr = sErr & "Le code EAN client du document référence plusieurs clients dans SAP!" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                Else
                    ' cardCode is set only on a unique match. The contact, address, catalog and
                    ' price checks test cardCode <> "" to know whether a customer was resolved.
                    cardCode = oRecordSet.Fields.Item("CardCode").Value.ToString
                    ' A frozen customer is reported, but cardCode is kept, so the remaining checks
                    ' still run against that customer.
                    If oRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                        sErr = sErr & "Ce client est inactif!"
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        End If
                    End If
                    ' Once a single customer is resolved, the EAN items are hidden on a form that
                    ' maps them.
                    If Not pForm Is Nothing AndAlso fieldEntete.ContainsKey(CTRL_EANDocCardCode) Then
                        For Each champ As String In fieldEntete(CTRL_EANDocCardCode).Split(";")
                            pForm.Items.Item(champ).Visible = False
                        Next
                    End If
                End If

                ' Contact check, only when U_GereCntct is 'Y'. Without a resolved customer there
                ' is nothing to search, so the contact items are colored without adding a message,
                ' because the customer error already explains it.
                If GereCntct Then
                    Dim contactLogued As Boolean = False
                    If cardCode <> "" Then

                        oRecordSet.DoQuery("SELECT 1 FROM OCPR WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""Name"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_Contact).Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            sErr = sErr & "Le contact du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            contactLogued = True
                        End If
                    Else
                        contactLogued = True
                    End If
                    If contactLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_Contact)
                    End If
                End If
                If GereTrnsp Then
                    Dim transportLogued As Boolean = False
                    ' The carrier is matched by exact name in OSHP. This check does not depend on
                    ' the customer.
                    oRecordSet.DoQuery("SELECT 1 FROM OSHP WHERE ""TrnspName"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_Transporteur).Value.ToString, False) & "'")

                    If oRecordSet.EoF Then
                        sErr = sErr & "Le transporteur du document n'existe pas" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        transportLogued = True
                    End If
                    If transportLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_Transporteur)
                    End If
                End If 'If GereTrnsp

                Dim docNumClient As String = oRecordSetD.Fields.Item(CTRL_DocNumClient).Value.ToString

                ' Counts other EDI entries with the same customer order number, excluding this
                ' entry and entries with StatusB1EDI 1, plus sales orders in ORDR whose NumAtCard
                ' equals it. UNION ALL keeps both counts and SUM adds them. Example: one earlier
                ' sales order and no other EDI entry gives nb = 1, which is an error.
                req = "SELECT SUM(""v"".""nb"") AS ""nb"" FROM (" &
                        "SELECT COUNT(""EntryB1EDI"") AS ""nb"" FROM """ & importDBName & """..""Import_Entete"" WHERE ""DocClientNum"" = '" & StrClean(docNumClient, False) & "' AND ""EntryB1EDI"" <> " & transValue & " AND ""StatusB1EDI"" <> 1" &
                        " UNION ALL " &
                         "SELECT COUNT(""DocEntry"") AS ""nb"" FROM ORDR WHERE ""NumAtCard"" = '" & StrClean(docNumClient, False) & "')" &
                        " ""v"""


                If isHANA Then
                    req = req.Replace("..", ".")
                End If

                oRecordSet.DoQuery(req)

                ' SUM without GROUP BY yields exactly one row, so nb can be read without testing
                ' EoF.
                If oRecordSet.Fields.Item("nb").Value > 0 Then
                    sErr = sErr & "Le n° de commande client est déjà présent dans SAP ou en doublon dans la base EDI !" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocNumClient)
                    End If
                End If

                ' Gestion du test du nom de la société
                If useFileCardName AndAlso oRecordSetD.Fields.Item("DocCardClientName").Value.ToString = "" Then
                    ' The file's company name must be present only when U_UseFileCardName is 'Y'.
                    sErr = sErr & "La raison sociale du client de livraison est vide!" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardName)
                    End If
                End If
                '  _______________________________________________
                '  __________________ GESTION DES ADRESSES_________
                '   1/ Test de l'existance de l'adresse
                '     - Pour une adresse de livraison test du clcode + code adresse
                '  2/ Test du format de l'adresse en fonction du pays de livraison
                '  _______________________________________________


                '  _______________________________________________
                '  __________________ LIVRAISON ___________________
                If Right(metAdresseS, 1) = "F" Then
                    ' Ship-to existence check, enabled by the last character of U_MetAdrS.
                    Dim addLogued As Boolean = False
                    If cardCode <> "" Then

                        ' The address is searched by its address code first, then by the EAN in
                        ' U_IXVINOR_EDI_EAN.
                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'S' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressS").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressS").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de livraison du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    Else

                        ' Without a resolved customer, the address is searched among every
                        ' customer carrying the document's EAN. An address can therefore still be
                        ' found when the customer lookup was ambiguous.
                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'S' AND Address = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressS").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressS").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de livraison du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    End If
                    ' One item marks a failure of either the code search or the EAN search.
                    If addLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_CodeAdresseS)
                    End If
                End If
                '  _____________2/ Test presence ligne 1_____________
                If Left(metAdresseS, 1) = "F" Then
                    If oRecordSetD.Fields.Item("AddressS").Value.ToString = "" Then
                        sErr = sErr & "L'adresse de livraison est vide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseS)
                        End If
                    End If
                    ' An empty string from GetSelect is taken to mean the country code was not
                    ' found in OCRY.
                    If GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_CountryS).Value.ToString, False) & "'") = "" Then
                        sErr = sErr & "Le pays de livraison n'est pas valide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryS)
                        End If
                    End If
                    ' The zip rule applies only when the country is exactly 'FR'.
                    If oRecordSetD.Fields.Item(CTRL_CountryS).Value.ToString = "FR" Then
                        Dim zipCodeS As String = oRecordSetD.Fields.Item(CTRL_ZipCodeS).Value.ToString
                        ' The zip must come back unchanged from StrOnlyNums and be exactly 5
                        ' characters long. For example '75001' passes, and '7501' fails on length
                        ' alone.
                        If StrOnlyNums(zipCodeS, False, False, False) <> zipCodeS Or zipCodeS.Length <> 5 Then
                            sErr = sErr & "Le code postal de livraison ne contient pas 5 chiffres!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeS)
                            End If
                        End If
                    End If
                End If
                '  _______________________________________________
                '  __________________ FACTURATION __________________
                If Right(metAdresseB, 1) = "F" Then
                    ' Bill-to existence check, enabled by the last character of U_MetAdrB. It uses
                    ' the same two-step search (address code, then EAN) as the ship-to check, but
                    ' on rows with AdresType 'B'.
                    Dim addLogued As Boolean = False
                    If cardCode <> "" Then

                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'B' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressB").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressB").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de facturation du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    Else

                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'B' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressB").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressB").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de facturation du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    End If
                    If addLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_CodeAdresseB)
                    End If

                End If
                '  _____________2/ Test presence ligne 1_____________
                If Left(metAdresseB, 1) = "F" Then
                    If oRecordSetD.Fields.Item("AddressB").Value.ToString = "" Then
                        sErr = sErr & "L'adresse de facturation est vide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseB)
                        End If
                    End If
                    If GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_CountryB).Value.ToString, False) & "'") = "" Then
                        sErr = sErr & "Le pays de facturation n'est pas valide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryB)
                        End If
                    End If
                    If oRecordSetD.Fields.Item(CTRL_CountryB).Value.ToString = "FR" Then
                        Dim zipCodeB As String = oRecordSetD.Fields.Item(CTRL_ZipCodeB).Value.ToString
                        If StrOnlyNums(zipCodeB, False, False, False) <> zipCodeB Or zipCodeB.Length <> 5 Then
                            sErr = sErr & "Le code postal de facturation ne contient pas 5 chiffres!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeB)
                            End If
                        End If
                    End If
                End If

                ' Controles des données en base EDI
                oRecordSetI.DoQuery("Exec [" & importDBName & "].dbo.OPT1_B1EDI_spCheckData_BaseEDI " & transValue & ", -1")
                ' The check procedure has just been called with -1 instead of a line number, and
                ' the same procedure is called again per line further down. Each returned row adds
                ' its ErrDetail to sErr, and its FieldName decides which header items turn red.
                Dim enrField As Integer
                While Not oRecordSetI.EoF
                    sErr &= oRecordSetI.Fields.Item("ErrDetail").Value.ToString & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        If fieldEntete.ContainsKey(oRecordSetI.Fields.Item("FieldName").Value.ToString) Then
                            field = fieldEntete(oRecordSetI.Fields.Item("FieldName").Value.ToString)
                            For Each fieldCtrl In field.Split(";")
                                ' A mapped item ID that the form does not have is skipped, so one
                                ' bad mapping does not abort the run.
                                Try
                                    pForm.Items.Item(fieldCtrl).ForeColor = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                    End If
                    oRecordSetI.MoveNext()
                End While

                ' Gestion des lignes !
                req = "SELECT * FROM [" & importDBName & "].dbo.Import_Ligne WHERE EntryB1EDI = " & transValue & " ORDER BY LineNum"
                ' Lines are read in LineNum order, so the running counter below follows the same
                ' order as the loop.
                oRecordSetB.DoQuery(req)
                If Not pForm Is Nothing Then
                    oGrid = pForm.Items.Item("gLignes").Specific
                End If

                enrLignes = -1
                Dim useTotalInLineDoc As Boolean = False
                Dim iLigne As Integer = 1
                While Not oRecordSetB.EoF
                    ' Without a form, enrLignes keeps the line's own LineNum. With a form, it is
                    ' replaced by a running counter from 1, because grid cells are addressed by
                    ' display row. Example: LineNums 10, 20 and 30 become rows 1, 2 and 3.
                    enrLignes = oRecordSetB.Fields.Item("LineNum").Value
                    If Not pForm Is Nothing Then
                        enrLignes = iLigne
                        iLigne += 1
                    End If
                    ' Item resolution tries four keys in order and stops at the first hit: the
                    ' file's ItemCode in OITM, the EAN through OPT1_fnGetItemCodeByBarCode, the
                    ' customer's catalog number in OSCN, and SuppCatNum in OITM. The '<> '''
                    ' guards switch off the last two when ItemClientCode is empty.
                    req = "SELECT ""ItemCode"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(oRecordSetB.Fields.Item("ItemCode").Value.ToString, False) & "'  "
                    ' PROD - Recherche articel par bar code
                    oRecordSet.DoQuery(req)

                    ' Stays Nothing when every lookup fails. The check after the not_exists label
                    ' relies on this.
                    Dim codeArticle As String = Nothing

                    If oRecordSet.EoF Then
                        req = "SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(oRecordSetB.Fields.Item("ItemEAN").Value.ToString, False) & "')"

                        oRecordSet.DoQuery(req)
                        If oRecordSet.EoF Then
                            req = "SELECT ""art"".""ItemCode"" FROM OITM ""art"" INNER JOIN OSCN ""cat"" ON ""cat"".""ItemCode"" = ""art"".""ItemCode"" AND ""cat"".""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""cat"".""Substitute"" = '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' " & " AND '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' <> '' "
                            oRecordSet.DoQuery(req)
                            If oRecordSet.EoF Then
                                req = "SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' AND '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' <> '' "
                                oRecordSet.DoQuery(req)
                                If oRecordSet.EoF Then
                                    ' Jumps past the assignment, leaving codeArticle as Nothing.
                                    GoTo not_exists
                                End If
                                codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                            Else
                                codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                            End If
                        Else
                            codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                        End If
                    Else
                        codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                    End If

not_exists:

                    If codeArticle Is Nothing Then
                        '  On teste si l'item existe en base S1
                        '  S'il existe pas => ERREUR!
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        sErr += "Un des articles n'est pas présent dans la base SAP!" & vbNewLine
                        If Not pForm Is Nothing Then
                            ' Grid columns 2 to 5 are colored for an unknown item, and the same
                            ' columns are colored for an inactive one.
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 2, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 3, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 4, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 5, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                        End If
                    Else
                        ' The code found by any of the four keys is checked for frozenFor 'Y' in
                        ' OITM.
                        oRecordSet.DoQuery("Select ""frozenFor"" from OITM where ""ItemCode"" = '" & StrClean(codeArticle, False) & "'")
                        If oRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                            sErr = sErr & "Un des articles est inactif!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI

                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 2, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 3, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 4, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 5, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))

                            End If
                        End If
                        ' Catalog check. The LEFT JOIN keeps the item row even when the customer
                        ' has no OSCN entry with that Substitute, and an empty Substitute then
                        ' rejects the catalog number. An empty ItemClientCode returns no row at
                        ' all, so there is nothing to check.
                        req = "SELECT art.ItemCode, cat.Substitute FROM OITM art LEFT JOIN OSCN cat ON cat.ItemCode = art.ItemCode AND cat.Substitute = '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' AND cat.CardCode = '" & StrClean(cardCode, False) & "' WHERE art.ItemCode = '" & StrClean(codeArticle, False) & "' AND '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' <>'' "
                        oRecordSet.DoQuery(req)
                        If Not oRecordSet.EoF AndAlso oRecordSet.Fields.Item("Substitute").Value = "" Then
                            sErr &= "Le numéro de catalogue partenaire n'est pas valide!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 3, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                        End If
                    End If
                    ' Quantity must be strictly positive. This runs whether or not the item was
                    ' found.
                    If oRecordSetB.Fields.Item("Quantity").Value <= 0 Then
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        sErr = sErr & "Un des articles a une quantité <= 0!" & vbNewLine
                        If Not pForm Is Nothing Then
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 6, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                        End If
                    End If

                    ' An Expected_UnitPrice of -1 means the file carries no expected price, so one
                    ' is computed from Business One pricing. Any other value is compared directly
                    ' in the ElseIf branch below.
                    If oRecordSetB.Fields.Item("Expected_UnitPrice").Value = -1 Then
                        ' A one-row recordset built from the current line's values with literal
                        ' SELECT columns. It is the parameter source for the formatted-search
                        ' price query and for GetPrice and GetDiscount. HANA needs FROM DUMMY for
                        ' a SELECT without a table.
                        Dim oRecordSetIL As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Try

                            oRecordSetIL.DoQuery("SELECT '" & StrClean(cardCode, False) & "' AS 'DocCardCode', '" & StrClean(CStr(oRecordSetD.Fields.Item(CTRL_DocDate).Value), False) & "' AS 'DocClientDate', '" & StrClean(oRecordSetB.Fields.Item("ItemEAN").Value.ToString, False) & "' AS 'ItemEAN', '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' AS 'ItemClientCode', '" & StrClean(oRecordSetB.Fields.Item("ItemCode").Value.ToString, False) & "' AS 'ItemCode', " & ValClean(oRecordSetB.Fields.Item("Quantity").Value.ToString, False, True) & " AS 'Quantity'" & _
                                    IIf(isHANA, " FROM DUMMY", _
                                        ""))
                            ' RFPrix Preferences Requete Prix
                        Catch ex As Exception
                            sErr &= "Erreur lors de l'exécution de la pré-requête pour la requête du prix!"
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                            ' Skips the price checks but still reaches zap1, where the temporary
                            ' recordset is released.
                            GoTo zap1
                        End Try
                        ' With U_UseStdPriceDet = 'N', the configured price query is checked
                        ' first: it must be set up, it must run, and it must return at least two
                        ' columns.
                        If GetSelect("Select U_UseStdPriceDet from [@IXVINOR_EDI_PARAMBASE]") = "N" Then
                            ' getRFToReq turns the formatted search returned by getRFPrix into
                            ' SQL, taking parameter values from the oRecordSetIL row.
                            req = Format_BaseEDI_Carton.getRFToReq(Format_BaseEDI_Carton.getRFPrix(sboApp, sbocomp), oRecordSetIL, True, "Prix", sbocomp)

                            If req = "" Then
                                sErr &= "Le paramétrage de la requête des tarifs n'est pas faite! Pour cela allez dans la table 'MG2S_PARAMBASE'. Lors de la prochaine reconnexion de B1EDI avec le login 'manager' les recherches formatées se metteront à jour." & vbNewLine
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                End If
                            End If

                            Try
                                ' When the query fails with a form, the error is shown and
                                ' execution falls through to the column-count check. Without a
                                ' form, it jumps straight to zap1.
                                oRecordSet.DoQuery(req)
                            Catch ex As Exception
                                sErr = sErr & "La requête de prix attendu n'est pas executable : " & vbNewLine & req
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                Else
                                    GoTo zap1
                                End If
                            End Try
                            'trouver le prix unitaire apres remise pour la quantite = 1
                            If oRecordSet.Fields.Count < 2 Then
                                sErr = sErr & "La requête de prix doit retourner au moins le prix unitaire et la remise!"
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                End If
                            End If
                        End If

                        ' GetPrice returns -1 when no price applies, which is reported as a
                        ' missing expected price. The last argument -1 is passed where
                        ' ControlImport_v2 passes the line's UoMEntry.
                        Dim prix As Double = Format_BaseEDI_Carton.GetPrice(sbocomp, cardCode, oRecordSetIL.Fields.Item(CTRL_DocDate).Value, oRecordSetIL.Fields.Item("ItemEAN").Value, oRecordSetIL.Fields.Item("ItemClientCode").Value, oRecordSetIL.Fields.Item("ItemCode").Value, oRecordSetIL.Fields.Item("Quantity").Value, -1)

                        If prix <> -1 Then

                            If checkStdPrice Then

                                ' Both sides are reduced to a net unit price. One side is the
                                ' file's UnitPrice rounded to 2 decimals, less DiscPrcnt percent.
                                ' The other is the computed price less the computed discount
                                ' percent. Example: 20.00 with 10% gives 18.00 on both sides and
                                ' passes, while a computed 19.99 with 10% gives 17.991 and fails.
                                ' The doubles are compared exactly.
                                Dim remise As Double = Math.Round(oRecordSetB.Fields.Item("UnitPrice").Value, 2, MidpointRounding.ToEven)
                                remise -= (remise * Math.Round(oRecordSetB.Fields.Item(CTRL_DiscPrcnt).Value, 2, MidpointRounding.ToEven)) / 100

                                Dim discnt As Double = Format_BaseEDI_Carton.GetDiscount(sbocomp, cardCode, oRecordSetIL.Fields.Item(CTRL_DocDate).Value, oRecordSetIL.Fields.Item("ItemEAN").Value, oRecordSetIL.Fields.Item("ItemClientCode").Value, oRecordSetIL.Fields.Item("ItemCode").Value, oRecordSetIL.Fields.Item("Quantity").Value, -1)

                                prix -= prix * Math.Round(discnt, 2, MidpointRounding.ToEven) / 100

                                If remise <> prix Then
                                    sErr &= "Le tarif ne correspond pas à celui attendu!" & vbNewLine
                                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                    If Not pForm Is Nothing Then
                                        oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                        oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    End If
                                End If
                            End If
                        Else
                            sErr &= "Il n'y a pas de tarif attendu!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                        End If
' Both the normal path and the GoTo jumps meet here, so the temporary recordset is released once
' per priced line.
zap1:
                        modFileFormatTools.ReleaseComObject(oRecordSetIL)

                    ElseIf checkStdPrice Then

                        ' The file carries its own expected price and discount, and they are
                        ' compared with the ordered ones the same way. Example: UnitPrice 15.00
                        ' with 0% gives 15.00, while Expected 16.50 with 10% gives 14.85, so the
                        ' line fails.
                        Dim remise As Double = Math.Round(oRecordSetB.Fields.Item("UnitPrice").Value, 2, MidpointRounding.ToEven)
                        remise -= (remise * Math.Round(oRecordSetB.Fields.Item(CTRL_DiscPrcnt).Value, 2, MidpointRounding.ToEven)) / 100

                        Dim prix As Double = Math.Round(oRecordSetB.Fields.Item("Expected_UnitPrice").Value, 2, MidpointRounding.ToEven)
                        prix -= (prix * Math.Round(oRecordSetB.Fields.Item("Expected_DiscPrcnt").Value, 2, MidpointRounding.ToEven)) / 100

                        If remise <> prix Then
                            sErr = sErr & "Le tarif ne correspond pas à celui attendu!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 8, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                        End If
                    End If

                    ' Per-line run of the check procedure, with the line's own LineNum rather than
                    ' the grid row.
                    oRecordSetI.DoQuery("Exec [" & importDBName & "].dbo.OPT1_B1EDI_spCheckData_BaseEDI " & transValue & ", " & oRecordSetB.Fields.Item("LineNum").Value.ToString)
                    While Not oRecordSetI.EoF
                        sErr &= oRecordSetI.Fields.Item("ErrDetail").Value.ToString & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI

                        ' Without a form, the loop leaves before MoveNext, so only the first error
                        ' row of each line is added to sErr.
                        If pForm Is Nothing Then
                            Exit While
                        End If

                        ' The FieldName is translated to a grid column UniqueID. The matching
                        ' column's 0-based index plus one gives the CommonSetting column to color.
                        If fieldLigne.ContainsKey(oRecordSetI.Fields.Item("FieldName").Value.ToString) Then
                            fieldCtrl = fieldLigne(oRecordSetI.Fields.Item("FieldName").Value.ToString)
                            For enrField = 0 To oGrid.Columns.Count - 1
                                If oGrid.Columns.Item(enrField).UniqueID = fieldCtrl Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, enrField + 1, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    Exit For
                                End If
                            Next
                        End If
                        oRecordSetI.MoveNext()
                    End While
                    oRecordSetB.MoveNext()
                End While

                Select Case statutInsert
                    Case clsDocBaseEDI_Carton.en_statusB1EDI.Waiting
                        ' A clean document gets an empty LogsB1EDI, which erases messages from
                        ' earlier runs.
                        req = "UPDATE [" & importDBName & "].dbo.Import_Entete SET LogsB1EDI = '' WHERE EntryB1EDI = " & transValue
                        If Not pForm Is Nothing Then
                            pForm.Items.Item("tLogs").Specific.Value = ""
                        End If
                    Case clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        ' The message loses its last character, is passed through StrClean and is
                        ' cut to 200 characters in VB before being embedded. The form's tLogs item
                        ' shows the text without the 200-character cut.
                        req = "UPDATE [" & importDBName & "].dbo.Import_Entete SET LogsB1EDI = '" & Left(StrClean(Left(sErr, sErr.Length - 1), False), 200) & "' WHERE EntryB1EDI = " & transValue
                        If Not pForm Is Nothing Then
                            pForm.Items.Item("tLogs").Specific.Value = Left(sErr, sErr.Length - 1)
                        End If
                End Select
                ' The UPDATE reuses oRecordSetB, since the line rows are no longer needed.
                oRecordSetB.DoQuery(req)
            End If

            If Not pForm Is Nothing Then
                pForm.Freeze(False)
            End If

            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSetD)
            modFileFormatTools.ReleaseComObject(oRecordSetB)

            ' True only if no check changed the status from Waiting.
            Return statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting
        Catch ex As Exception
            ' An unexpected failure unfreezes the form and releases the recordsets. With an
            ' application, the message and stack trace go to the status bar and the method returns
            ' False. Without one, it is rethrown as ExceptionSysteme.
            If Not pForm Is Nothing Then
                pForm.Freeze(False)
            End If

            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSetD)
            modFileFormatTools.ReleaseComObject(oRecordSetB)

            If Not sboApp Is Nothing Then
                sboApp.SetStatusBarMessage("B1 EDI Base : Controles : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Else
                Throw New ExceptionSysteme("B1 EDI Base : Controles : " & ex.Message & vbNewLine & ex.StackTrace)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fonction de contrôle avant la validation du fichier plat
    ''' </summary>
    ''' <param name="sboApp">Application SAP Business One</param>
    ''' <param name="pADOCn">Connexion ADO</param>
    ''' <returns>La réussite du contrôle</returns>
    Public Function ControlImport_v2(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pADOCn As ADODB.Connection, Optional ByRef pForm As SAPbouiCOM.Form = Nothing, Optional ByVal pEntry As Integer = 0) As Boolean
        '%% Execution chrono
        Dim lChrono As New clsChrono(True, False)
        ' ControlImport_v2 runs the same header and line checks as ControlImport, with these
        ' differences. The catalog check depends on U_GereSubstitute, and UoMEntry feeds the price
        ' lookup. Quantity errors color grid column 7 and price errors columns 9 and 10. The check
        ' procedure runs once for the whole document through the ADO connection pADOCn after the
        ' line loop. An entry without lines throws, and without an application the exception is
        ' rethrown unchanged.
        Dim lchronoTrame As New clsChrono(True, True)
        '%%

        Dim oRecordSet As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim oRecordSetB As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim oRecordSetD As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim oRecordSetI As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim isHANA As Boolean = sbocomp.DbServerType = BoDataServerTypes.dst_HANADB
        Dim transValue As String, cardCode As String, DocCardCode As String
        Dim gereCntct As Boolean, GereTrnsp As Boolean

        Dim sErr As String = ""
        DocCardCode = ""
        cardCode = ""
        transValue = ""

        Dim metAdresseS As String, metAdresseB As String
        Dim oGrid As Grid
        Dim req As String
        Dim statutInsert As clsDocBaseEDI_Carton.en_statusB1EDI
        Dim useFileCardName As Boolean, checkStdPrice As Boolean
        Dim field As String
        Dim fieldCtrl As String
        Dim enrLignes As Integer
        ' When U_GereSubstitute is 'Y', the partner catalog number of each line is checked against
        ' OSCN. Otherwise that check is skipped.
        Dim gereSubstitute As Boolean
        ' Maps each Import_Ligne LineNum to the grid row used for it. The check procedure's
        ' errors, read only after the loop, can then be colored on the right row.
        Dim mapLineEnctoOrderLine As Dictionary(Of Integer, Integer)

        Try
            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting

            GereCntct = GetSelect("SELECT ""U_GereCntct"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            GereTrnsp = (GetSelect("SELECT ""U_GereTrnsp"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"
            metAdresseS = (GetSelect("SELECT ""U_MetAdrS"" FROM ""@IXVINOR_EDI_PARAMBASE"""))
            metAdresseB = (GetSelect("SELECT ""U_MetAdrB"" FROM ""@IXVINOR_EDI_PARAMBASE"""))
            useFileCardName = (GetSelect("SELECT ""U_UseFileCardName"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"
            checkStdPrice = (GetSelect("SELECT ""U_StdCheckPrice"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"
            gereSubstitute = (GetSelect("SELECT ""U_GereSubstitute"" FROM ""@IXVINOR_EDI_PARAMBASE""")) = "Y"

            ' Same selection rule as in ControlImport, with LogsB1EDI quoted so the statement also
            ' works on HANA after the '..' rewrite.
            req = "SELECT * FROM """ & importDBName & """..""Import_Entete"" WHERE COALESCE(""LogsB1EDI"", '') NOT LIKE '%manuel%' AND ""StatusB1EDI"" < 3 AND ""EntryB1EDI"" = " & pEntry.ToString

            If isHANA Then
                req = req.Replace("..", ".")
            End If

            oGrid = Nothing
            ' The form is frozen and the header items and grid rows are reset to black before any
            ' check, as in ControlImport.
            If Not pForm Is Nothing Then
                pForm.Freeze(True)
                For Each field In fieldEntete.Values
                    For Each fieldCtrl In field.Split(";")
                        pForm.Items.Item(fieldCtrl).ForeColor = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
                    Next

                Next
                oGrid = pForm.Items.Item("gLignes").Specific

                For enrLignes = 0 To oGrid.DataTable.Rows.Count - 1
                    oGrid.CommonSetting.SetRowFontColor(enrLignes + 1, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
                Next
            End If

            ' If no eligible header is found, the whole check block is skipped and the method
            ' returns True.
            oRecordSetD.DoQuery(req)

            If Not oRecordSetD.EoF Then
                ' Statuts EDI
                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting

                ' transValue and DocCardCode feed the later queries exactly as in ControlImport.
                transValue = oRecordSetD.Fields.Item("EntryB1EDI").Value.ToString
                DocCardCode = oRecordSetD.Fields.Item(CTRL_EANDocCardCode).Value.ToString

                ' recherche du CardCode

                req = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_DocCardCode).Value.ToString, False) & "'"

                ' The customer is looked up by CardCode first and then by EAN, under the same
                ' empty-EAN guard.
                oRecordSet.DoQuery(req)

                If oRecordSet.EoF Then
                    req = "SELECT ""CardCode"", ""frozenFor"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "' AND '" & StrClean(DocCardCode, False) & "' <> ''"
                    oRecordSet.DoQuery(req)
                End If

                If oRecordSet.EoF Then
                    sErr = sErr & "Le code client du document n'est pas présent dans SAP!" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI

                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                ElseIf oRecordSet.RecordCount > 1 Then
                    ' An ambiguous EAN leaves cardCode empty, so the dependent checks take their
                    ' no-customer branches.
                    sErr = sErr & "Le code EAN client du document référence plusieurs clients dans SAP!" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        SetErrorFieldEntete(pForm, CTRL_EANDocCardCode)
                    End If
                Else
                    ' cardCode is kept even for a frozen customer, so the remaining checks still
                    ' use it.
                    cardCode = oRecordSet.Fields.Item("CardCode").Value.ToString
                    If oRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                        sErr = sErr & "Ce client est inactif!"
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_DocCardCode)
                        End If
                    End If
                    ' After a unique match, the EAN items are hidden when the form maps them.
                    If Not pForm Is Nothing AndAlso fieldEntete.ContainsKey(CTRL_EANDocCardCode) Then
                        For Each champ As String In fieldEntete(CTRL_EANDocCardCode).Split(";")
                            pForm.Items.Item(champ).Visible = False
                        Next
                    End If
                End If

                ' Contact check, only when U_GereCntct is 'Y'. Its field is colored without a
                ' message when no customer was resolved.
                If GereCntct Then
                    Dim contactLogued As Boolean = False
                    If cardCode <> "" Then

                        oRecordSet.DoQuery("SELECT 1 FROM OCPR WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""Name"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_Contact).Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            sErr = sErr & "Le contact du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            contactLogued = True
                        End If
                    Else
                        contactLogued = True
                    End If
                    If contactLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_Contact)
                    End If
                End If
                ' Carrier name must exist in OSHP when U_GereTrnsp is 'Y'.
                If GereTrnsp Then
                    Dim transportLogued As Boolean = False
                    oRecordSet.DoQuery("SELECT 1 FROM OSHP WHERE ""TrnspName"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_Transporteur).Value.ToString, False) & "'")

                    If oRecordSet.EoF Then
                        sErr = sErr & "Le transporteur du document n'existe pas" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        transportLogued = True
                    End If
                    If transportLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_Transporteur)
                    End If
                End If 'If GereTrnsp

                Dim docNumClient As String = oRecordSetD.Fields.Item(CTRL_DocNumClient).Value.ToString

                ' Duplicate order number: other EDI entries (excluding this one and status 1) plus
                ' sales orders with the same NumAtCard. Any total above zero is an error.
                req = "SELECT SUM(""v"".""nb"") AS ""nb"" FROM (" &
                        "SELECT COUNT(""EntryB1EDI"") AS ""nb"" FROM """ & importDBName & """..""Import_Entete"" WHERE ""DocClientNum"" = '" & StrClean(docNumClient, False) & "' AND ""EntryB1EDI"" <> " & transValue & " AND ""StatusB1EDI"" <> 1" &
                        " UNION ALL " &
                         "SELECT COUNT(""DocEntry"") AS ""nb"" FROM ORDR WHERE ""NumAtCard"" = '" & StrClean(docNumClient, False) & "')" &
                        " ""v"""


                If isHANA Then
                    req = req.Replace("..", ".")
                End If

                oRecordSet.DoQuery(req)

                ' The single SUM row is read directly.
                If oRecordSet.Fields.Item("nb").Value > 0 Then
                    sErr = sErr & "Le n° de commande client est déjà présent dans SAP ou en doublon dans la base EDI !" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocNumClient)
                    End If
                End If

                ' Gestion du test du nom de la société
                If useFileCardName AndAlso oRecordSetD.Fields.Item("DocCardClientName").Value.ToString = "" Then
                    ' Company name is required only under U_UseFileCardName 'Y'.
                    sErr = sErr & "La raison sociale du client de livraison est vide!" & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_DocCardName)
                    End If
                End If
                '  _______________________________________________
                '  __________________ GESTION DES ADRESSES_________
                '   1/ Test de l'existance de l'adresse
                '     - Pour une adresse de livraison test du clcode + code adresse
                '  2/ Test du format de l'adresse en fonction du pays de livraison
                '  _______________________________________________


                '  _______________________________________________
                '  __________________ LIVRAISON ___________________
                If Right(metAdresseS, 1) = "F" Then
                    ' Ship-to existence check, enabled by the last character of U_MetAdrS.
                    Dim addLogued As Boolean = False
                    If cardCode <> "" Then

                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'S' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressS").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressS").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de livraison du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    Else

                        ' Without a customer, addresses of every customer sharing the EAN are
                        ' searched.
                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'S' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressS").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'S' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressS").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de livraison du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    End If
                    If addLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_CodeAdresseS)
                    End If
                End If
                '  _____________2/ Test presence ligne 1_____________
                If Left(metAdresseS, 1) = "F" Then
                    ' Ship-to content check, enabled by the first character of U_MetAdrS.
                    If oRecordSetD.Fields.Item("AddressS").Value.ToString = "" Then
                        sErr = sErr & "L'adresse de livraison est vide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseS)
                        End If
                    End If
                    ' An empty GetSelect result means the ship-to country is unknown.
                    If GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_CountryS).Value.ToString, False) & "'") = "" Then
                        sErr = sErr & "Le pays de livraison n'est pas valide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryS)
                        End If
                    End If
                    If oRecordSetD.Fields.Item(CTRL_CountryS).Value.ToString = "FR" Then
                        Dim zipCodeS As String = oRecordSetD.Fields.Item(CTRL_ZipCodeS).Value.ToString
                        ' A 'FR' ship-to zip must come back unchanged from StrOnlyNums and be 5
                        ' characters long.
                        If StrOnlyNums(zipCodeS, False, False, False) <> zipCodeS Or zipCodeS.Length <> 5 Then
                            sErr = sErr & "Le code postal de livraison ne contient pas 5 chiffres!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeS)
                            End If
                        End If
                    End If
                End If
                '  _______________________________________________
                '  __________________ FACTURATION __________________
                If Right(metAdresseB, 1) = "F" Then
                    ' Bill-to existence check, enabled by the last character of U_MetAdrB, on
                    ' AdresType 'B' rows.
                    Dim addLogued As Boolean = False
                    If cardCode <> "" Then

                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'B' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressB").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressB").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de facturation du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    Else

                        ' The no-customer case searches the bill-to addresses of all customers
                        ' with the document's EAN.
                        oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'B' AND ""Address"" = '" & StrClean(oRecordSetD.Fields.Item("CodeAddressB").Value.ToString, False) & "'")

                        If oRecordSet.EoF Then
                            oRecordSet.DoQuery("SELECT 1 FROM CRD1 WHERE ""CardCode"" IN (SELECT ""CardCode"" FROM OCRD WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(DocCardCode, False) & "') AND ""AdresType"" = 'B' AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(oRecordSetD.Fields.Item("EANCodeAddressB").Value.ToString, False) & "'")
                        End If

                        If oRecordSet.EoF Then
                            sErr = sErr & "L'adresse de facturation du document n'existe pas" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            addLogued = True
                        End If
                    End If
                    If addLogued AndAlso Not pForm Is Nothing Then
                        SetErrorFieldEntete(pForm, CTRL_CodeAdresseB)
                    End If

                End If
                '  _____________2/ Test presence ligne 1_____________
                If Left(metAdresseB, 1) = "F" Then
                    ' Bill-to content check, enabled by the first character of U_MetAdrB.
                    If oRecordSetD.Fields.Item("AddressB").Value.ToString = "" Then
                        sErr = sErr & "L'adresse de facturation est vide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_AdresseB)
                        End If
                    End If
                    ' An empty GetSelect result means the bill-to country is unknown.
                    If GetSelect("SELECT 1 FROM OCRY WHERE ""Code"" = '" & StrClean(oRecordSetD.Fields.Item(CTRL_CountryB).Value.ToString, False) & "'") = "" Then
                        sErr = sErr & "Le pays de facturation n'est pas valide!" & vbNewLine
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        If Not pForm Is Nothing Then
                            SetErrorFieldEntete(pForm, CTRL_CountryB)
                        End If
                    End If
                    If oRecordSetD.Fields.Item(CTRL_CountryB).Value.ToString = "FR" Then
                        Dim zipCodeB As String = oRecordSetD.Fields.Item(CTRL_ZipCodeB).Value.ToString
                        ' A 'FR' bill-to zip follows the same five-character rule.
                        If StrOnlyNums(zipCodeB, False, False, False) <> zipCodeB Or zipCodeB.Length <> 5 Then
                            sErr = sErr & "Le code postal de facturation ne contient pas 5 chiffres!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                SetErrorFieldEntete(pForm, CTRL_ZipCodeB)
                            End If
                        End If
                    End If
                End If

                ' Unlike ControlImport, the line query uses quoted names and the '..' form, so it
                ' can be rewritten for HANA like the header query.
                req = "SELECT * FROM """ & importDBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & transValue & " ORDER BY ""LineNum"""


                If isHANA Then
                    req = req.Replace("..", ".")
                End If

                ' Lines come back in LineNum order, and grid rows are numbered in that order.
                oRecordSetB.DoQuery(req)

                If Not pForm Is Nothing Then
                    oGrid = pForm.Items.Item("gLignes").Specific
                End If

                enrLignes = -1
                Dim useTotalInLineDoc As Boolean = False
                Dim iLigne As Integer = 1
                ' A fresh map for each run, so rows from a previous entry cannot leak into this
                ' one.
                mapLineEnctoOrderLine = New Dictionary(Of Integer, Integer)
                ' Gestion des lignes !
                While Not oRecordSetB.EoF
                    ' Without a form, enrLignes is the LineNum itself. With a form, it is the
                    ' running row counter from 1.
                    enrLignes = oRecordSetB.Fields.Item("LineNum").Value
                    If Not pForm Is Nothing Then
                        enrLignes = iLigne
                        iLigne += 1
                    End If

                    ' Dictionary.Add throws on a repeated LineNum, which sends the whole run to
                    ' the Catch. Example with a form: LineNums 10, 20 and 30 map to rows 1, 2 and
                    ' 3. Without a form, each maps to itself.
                    mapLineEnctoOrderLine.Add(oRecordSetB.Fields.Item("LineNum").Value, enrLignes)

                    ' The same four-key item search as in ControlImport: ItemCode, then barcode,
                    ' then the customer's OSCN catalog number, then SuppCatNum.
                    req = "SELECT ""ItemCode"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(oRecordSetB.Fields.Item("ItemCode").Value.ToString, False) & "'  "
                    ' PROD - Recherche articel par bar code
                    oRecordSet.DoQuery(req)

                    Dim codeArticle As String = Nothing

                    If oRecordSet.EoF Then
                        req = "SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(oRecordSetB.Fields.Item("ItemEAN").Value.ToString, False) & "')"

                        oRecordSet.DoQuery(req)
                        If oRecordSet.EoF Then
                            req = "SELECT ""art"".""ItemCode"" FROM OITM ""art"" INNER JOIN OSCN ""cat"" ON ""cat"".""ItemCode"" = ""art"".""ItemCode"" AND ""cat"".""CardCode"" = '" & StrClean(cardCode, False) & "' AND ""cat"".""Substitute"" = '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' " & " AND '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' <> '' "
                            oRecordSet.DoQuery(req)
                            If oRecordSet.EoF Then
                                req = "SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' AND '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' <> '' "
                                oRecordSet.DoQuery(req)
                                If oRecordSet.EoF Then
                                    ' Leaves codeArticle as Nothing, so the item is reported as
                                    ' missing.
                                    GoTo not_exists
                                End If
                                codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                            Else
                                codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                            End If
                        Else
                            codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                        End If
                    Else
                        codeArticle = oRecordSet.Fields.Item(0).Value.ToString
                    End If

not_exists:

                    ' An unresolved item marks grid columns 2 to 5 of its row.
                    If codeArticle Is Nothing Then
                        '  On teste si l'item existe en base S1
                        '  S'il existe pas => ERREUR!
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        sErr += "Un des articles n'est pas présent dans la base SAP!" & vbNewLine
                        If Not pForm Is Nothing Then
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 2, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 3, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 4, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 5, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                        End If
                    Else
                        ' The resolved item must not be frozen.
                        oRecordSet.DoQuery("SELECT ""frozenFor"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(codeArticle, False) & "'")
                        If oRecordSet.Fields.Item("frozenFor").Value.ToString = "Y" Then
                            sErr = sErr & "Un des articles est inactif!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI

                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 2, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 3, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 4, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 5, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                        End If
                        ' The catalog check runs here only under U_GereSubstitute. As in
                        ' ControlImport, an empty ItemClientCode returns no row and passes.
                        If gereSubstitute Then
                            oRecordSet.DoQuery("SELECT ""art"".""ItemCode"", ""cat"".""Substitute"" FROM OITM ""art"" LEFT JOIN OSCN ""cat"" ON ""cat"".""ItemCode"" = ""art"".""ItemCode"" AND ""cat"".""Substitute"" = '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' AND ""cat"".""CardCode"" = '" & StrClean(cardCode, False) & "' WHERE ""art"".""ItemCode"" ='" & StrClean(codeArticle, False) & "' AND '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' <>'' ")

                            If Not oRecordSet.EoF AndAlso oRecordSet.Fields.Item("Substitute").Value = "" Then
                                sErr &= "Le numéro de catalogue partenaire n'est pas valide!" & vbNewLine
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 3, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                End If
                            End If
                        End If
                    End If
                    ' Quantity must be above zero. In this grid layout its cell is column 7.
                    If oRecordSetB.Fields.Item("Quantity").Value <= 0 Then
                        statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        sErr = sErr & "Un des articles a une quantité <= 0!" & vbNewLine
                        If Not pForm Is Nothing Then
                            oGrid.CommonSetting.SetCellFontColor(enrLignes, 7, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                        End If
                    End If

                    ' -1 again means the file has no expected price, so it is computed.
                    If oRecordSetB.Fields.Item("Expected_UnitPrice").Value = -1 Then
                        Dim oRecordSetIL As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Try

                            ' Compared with ControlImport, the parameter row also carries
                            ' UoMEntry. The price query and GetPrice and GetDiscount can then
                            ' price per unit of measure.
                            oRecordSetIL.DoQuery("SELECT '" & StrClean(cardCode, False) & "' AS ""DocCardCode"", '" & StrClean(CStr(oRecordSetD.Fields.Item(CTRL_DocDate).Value), False) & "' AS ""DocClientDate"", '" & StrClean(oRecordSetB.Fields.Item("ItemEAN").Value.ToString, False) & "' AS ""ItemEAN"", '" & StrClean(oRecordSetB.Fields.Item("ItemClientCode").Value.ToString, False) & "' AS ""ItemClientCode"", '" & StrClean(oRecordSetB.Fields.Item("ItemCode").Value.ToString, False) & "' AS ""ItemCode"", " & ValClean(oRecordSetB.Fields.Item("Quantity").Value.ToString, False, True) & " AS ""Quantity"", " & ValClean(oRecordSetB.Fields.Item("UoMEntry").Value.ToString, False, True) & " AS ""UoMEntry""" &
                                         IIf(isHANA, " FROM DUMMY", _
                                             ""))

                            ' RFPrix Preferences Requete Prix
                        Catch ex As Exception
                            sErr &= "Erreur lors de l'exécution de la pré-requête pour la requête du prix!"
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                            GoTo zap1
                        End Try
                        ' With U_UseStdPriceDet = 'N', the configured price query must be present,
                        ' runnable and return at least two columns.
                        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "N" Then
                            req = Format_BaseEDI_Carton.getRFToReq(Format_BaseEDI_Carton.getRFPrix(sboApp, sbocomp), oRecordSetIL, True, "Prix", sbocomp)

                            If req = "" Then
                                sErr &= "Le paramétrage de la requête des tarifs n'est pas faite! Pour cela allez dans la table 'MG2S_PARAMBASE'. Lors de la prochaine reconnexion de B1EDI avec le login 'manager' les recherches formatées se metteront à jour." & vbNewLine
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                End If
                            End If

                            Try
                                oRecordSet.DoQuery(req)
                            Catch ex As Exception
                                sErr = sErr & "La requête de prix attendu n'est pas executable : " & vbNewLine & req
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                Else
                                    ' Without a form, a failing price query skips straight to
                                    ' releasing the parameter recordset.
                                    GoTo zap1
                                End If
                            End Try
                            'trouver le prix unitaire apres remise pour la quantite = 1
                            If oRecordSet.Fields.Count < 2 Then
                                sErr = sErr & "La requête de prix doit retourner au moins le prix unitaire et la remise!"
                                statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                If Not pForm Is Nothing Then
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                End If
                            End If
                        End If

                        ' The line's UoMEntry is passed instead of -1. A result of -1 still means
                        ' no price was found.
                        Dim prix As Double = Format_BaseEDI_Carton.GetPrice(sbocomp, cardCode, oRecordSetIL.Fields.Item(CTRL_DocDate).Value, oRecordSetIL.Fields.Item("ItemEAN").Value, oRecordSetIL.Fields.Item("ItemClientCode").Value, oRecordSetIL.Fields.Item("ItemCode").Value, oRecordSetIL.Fields.Item("Quantity").Value, oRecordSetIL.Fields.Item("UoMEntry").Value)

                        If prix <> -1 Then

                            If checkStdPrice Then

                                ' Net file price against net computed price, each reduced by its
                                ' discount percent after two-decimal rounding and compared
                                ' exactly.
                                Dim remise As Double = Math.Round(oRecordSetB.Fields.Item("UnitPrice").Value, 2, MidpointRounding.ToEven)
                                remise -= (remise * Math.Round(oRecordSetB.Fields.Item(CTRL_DiscPrcnt).Value, 2, MidpointRounding.ToEven)) / 100

                                Dim discnt As Double = Format_BaseEDI_Carton.GetDiscount(sbocomp, cardCode, oRecordSetIL.Fields.Item(CTRL_DocDate).Value, oRecordSetIL.Fields.Item("ItemEAN").Value, oRecordSetIL.Fields.Item("ItemClientCode").Value, oRecordSetIL.Fields.Item("ItemCode").Value, oRecordSetIL.Fields.Item("Quantity").Value, oRecordSetIL.Fields.Item("UoMEntry").Value)

                                prix -= prix * Math.Round(discnt, 2, MidpointRounding.ToEven) / 100

                                If remise <> prix Then
                                    sErr &= "Le tarif ne correspond pas à celui attendu!" & vbNewLine
                                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                                    If Not pForm Is Nothing Then
                                        oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                        oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                    End If
                                End If
                            End If
                        Else
                            sErr &= "Il n'y a pas de tarif attendu!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                        End If
' Reached by both the normal path and the GoTo jumps, so the parameter recordset is released for
' every priced line.
zap1:
                        modFileFormatTools.ReleaseComObject(oRecordSetIL)

                    ElseIf checkStdPrice Then

                        ' When the file supplies its own expected price and discount, they are
                        ' compared with the ordered ones in the same way.
                        Dim remise As Double = Math.Round(oRecordSetB.Fields.Item("UnitPrice").Value, 2, MidpointRounding.ToEven)
                        remise -= (remise * Math.Round(oRecordSetB.Fields.Item(CTRL_DiscPrcnt).Value, 2, MidpointRounding.ToEven)) / 100

                        Dim prix As Double = Math.Round(oRecordSetB.Fields.Item("Expected_UnitPrice").Value, 2, MidpointRounding.ToEven)
                        prix -= (prix * Math.Round(oRecordSetB.Fields.Item("Expected_DiscPrcnt").Value, 2, MidpointRounding.ToEven)) / 100

                        If remise <> prix Then
                            sErr = sErr & "Le tarif ne correspond pas à celui attendu!" & vbNewLine
                            statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                            If Not pForm Is Nothing Then
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 9, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                oGrid.CommonSetting.SetCellFontColor(enrLignes, 10, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                            End If
                        End If
                    End If

                    ' Unlike ControlImport, no per-line procedure call happens here. Line errors
                    ' come from the single call after the loop.
                    oRecordSetB.MoveNext()
                End While

                ' MIN(LineNum) is empty only when the entry has no line at all. The IIf builds
                ' "db"."Import_Ligne" for HANA and "db".."Import_Ligne" otherwise.
                Dim minLigneTrans As String = GetSelect("SELECT MIN(""LineNum"") FROM """ & importDBName & """." & IIf(isHANA, "", ".") & """Import_Ligne"" WHERE ""EntryB1EDI"" = " & transValue)

                If minLigneTrans = "" Then
                    ' An entry without lines is treated as an unexpected failure and handled by
                    ' the Catch, not logged in LogsB1EDI.
                    Throw New Exception("Il n'y a pas de ligne pour le document EDI n°" & transValue)
                End If

                Dim lineNumTrans As Integer = minLigneTrans

                ' HANA calls procedures with CALL and parentheses, SQL Server with Exec. Here the
                ' procedure receives only the entry number and returns header and line errors
                ' together.
                If isHANA Then
                    req = "CALL """ & importDBName & """.""OPT1_B1EDI_spCheckData_BaseEDI""(" & transValue & ")"
                Else
                    req = "Exec [" & importDBName & "].dbo.OPT1_B1EDI_spCheckData_BaseEDI " & transValue
                End If

                ' The results are read through the ADO connection into a DataTable. Each row
                ' carries ErrDetail, FieldName and LineNum.
                Dim enrBaseField As System.Data.DataTable = QueryToDataTable(pADOCn, req, "")
                Dim enrField As Integer

                For Each rowBaseField As System.Data.DataRow In enrBaseField.Rows
                    sErr &= rowBaseField("ErrDetail").ToString & vbNewLine
                    statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                    If Not pForm Is Nothing Then
                        ' LineNum -1 marks a header error, colored on form items through
                        ' fieldEntete. Any other value is a line error, colored in the grid
                        ' through fieldLigne and the LineNum-to-row map.
                        Select Case rowBaseField("LineNum")
                            Case -1
                                If fieldEntete.ContainsKey(rowBaseField("FieldName").ToString) Then
                                    field = fieldEntete(rowBaseField("FieldName").ToString)
                                    For Each fieldCtrl In field.Split(";")
                                        ' An item ID missing from the form is skipped, so one bad
                                        ' mapping does not stop the loop.
                                        Try
                                            pForm.Items.Item(fieldCtrl).ForeColor = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                                        Catch ex As Exception

                                        End Try
                                    Next
                                End If
                            Case Else
                                If fieldLigne.ContainsKey(rowBaseField("FieldName").ToString) Then
                                    fieldCtrl = fieldLigne(rowBaseField("FieldName").ToString)
                                    For enrField = 0 To oGrid.Columns.Count - 1
                                        If oGrid.Columns.Item(enrField).UniqueID = fieldCtrl Then
                                            Try
                                                ' A LineNum absent from the map raises
                                                ' KeyNotFoundException. It becomes a short status
                                                ' bar warning, and the remaining rows are still
                                                ' colored.
                                                Dim ligneTrans As Integer = mapLineEnctoOrderLine(rowBaseField("LineNum"))
                                                oGrid.CommonSetting.SetCellFontColor(ligneTrans, enrField + 1, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red))
                                            Catch ex As Exception
                                                sboapp.SetStatusBarMessage("B1 EDI Base : Avertissement affichage (Ligne " & GetStr(rowBaseField("LineNum"), False) & ") : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                            End Try
                                            Exit For
                                        End If
                                    Next
                                End If
                        End Select

                    End If

                Next

                Select Case statutInsert
                    Case clsDocBaseEDI_Carton.en_statusB1EDI.Waiting
                        ' A clean run empties LogsB1EDI, erasing messages from earlier runs.
                        req = "UPDATE """ & importDBName & """..""Import_Entete"" SET ""LogsB1EDI"" = '' WHERE ""EntryB1EDI"" = " & transValue
                        If Not pForm Is Nothing Then
                            pForm.Items.Item("tLogs").Specific.Value = ""
                        End If
                    Case clsDocBaseEDI_Carton.en_statusB1EDI.ErrorEDI
                        ' Here the database cuts the text with LEFT(...,200) after StrClean, while
                        ' the form gets the text without that cut through the 'Log' user data
                        ' source.
                        req = "UPDATE """ & importDBName & """..""Import_Entete"" SET ""LogsB1EDI"" = LEFT('" & StrClean(Left(sErr, sErr.Length - 1), False) & "', 200) WHERE ""EntryB1EDI"" = " & transValue
                        If Not pForm Is Nothing Then
                            pForm.DataSources.UserDataSources.Item("Log").ValueEx = Left(sErr, sErr.Length - 1)
                        End If
                End Select

                If isHANA Then
                    ' Only the '..' directly before Import_ is rewritten for HANA, so a '..'
                    ' inside the embedded log text is left as it is.
                    req = req.Replace("""" & importDBName & """..""Import_", """" & importDBName & """.""Import_")
                End If

                ' The UPDATE reuses oRecordSetB, whose line rows are no longer needed.
                oRecordSetB.DoQuery(req)
            End If

            If Not pForm Is Nothing Then
                pForm.Freeze(False)
            End If

            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSetD)
            modFileFormatTools.ReleaseComObject(oRecordSetB)

            ' True only if no check or procedure row changed the status from Waiting.
            Return statutInsert = clsDocBaseEDI_Carton.en_statusB1EDI.Waiting
        Catch ex As Exception
            If Not pForm Is Nothing Then
                pForm.Freeze(False)
            End If

            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSetD)
            modFileFormatTools.ReleaseComObject(oRecordSetB)

            ' With an application, the error is shown in the status bar and the method returns
            ' False. Without one, a bare Throw rethrows the same exception with its original stack
            ' trace.
            If Not sboApp Is Nothing Then
                sboApp.SetStatusBarMessage("B1 EDI Base : Controles : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

            Else
                Throw
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Colors red every form item listed for one header column key. A Hashtable returns Nothing for
    ''' a missing key, so a column that setPersoFields never mapped, such as CodeAdresseS, colors
    ''' nothing.
    ''' </summary>
    Public Sub SetErrorFieldEntete(pform As SAPbouiCOM.Form, ByVal fields As String)
        Dim field, fieldCtrl As String
        field = fieldEntete(fields)
        If Not field Is Nothing Then
            For Each fieldCtrl In field.Split(";")
                pform.Items.Item(fieldCtrl).ForeColor = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
            Next
        End If
    End Sub



    ''' <summary>
    ''' Runs ControlImport_v2 on the instance fields with a connection from GetADOcnx. sboapp,
    ''' sbocomp, form, entry and importDBName must be set before calling.
    ''' </summary>
    Public Function ControlImport() As Boolean
        Return ControlImport_v2(sboapp, sbocomp, GetADOcnx(), form, entry)
    End Function

    ''' <summary>
    ''' The same run with the result discarded. Having no parameters and no return value, it matches
    ''' the ThreadStart delegate and can be used as a thread's entry point.
    ''' </summary>
    Public Sub ControlImportThread()
        ControlImport_v2(sboapp, sbocomp, GetADOcnx(), form, entry)
    End Sub

    ''' <summary>
    ''' Rebuilds both maps. Fixed entries cover the standard columns, then one self-mapped entry is
    ''' added for each name returned by the Req_LoadDoc_ZUList resource query. That query runs once
    ''' for Import_Entete and once, with ZUDOC changed to ZULDOC, for Import_Ligne.
    ''' </summary>
    Public Function setPersoFields() As Boolean
        Dim dbIsHANA As Boolean = sbocomp.DbServerType = BoDataServerTypes.dst_HANADB

        ' Clearing first lets the method run again without Hashtable.Add throwing on the fixed
        ' keys.
        fieldEntete.Clear()
        fieldLigne.Clear()
        ' Values list the form items colored for that column, separated by ';'. For example, an
        ' error on CTRL_DocNumClient colors both tDocCliNum and sDocCliNum.
        fieldEntete.Add(CTRL_DocNumClient, "tDocCliNum;sDocCliNum")
        fieldEntete.Add(CTRL_DocCardCode, "tCardCode;sCardCode")
        fieldEntete.Add(CTRL_DocDate, "tDocDate;sDocDate")
        fieldEntete.Add(CTRL_Commentaire, "tComCli;sComCli")
        ' fLog is listed with the carrier and the shipping address columns, so an error on any of
        ' them also colors that item.
        fieldEntete.Add(CTRL_Transporteur, "cTrnspName;sTrnspName;fLog")
        fieldEntete.Add("DocCardClientName", "tCliName;sCliName")
        fieldEntete.Add("AddressS", "tAddress;sAddress;fLog")
        fieldEntete.Add("Address2S", "tAddress2;sAddress2;fLog")
        fieldEntete.Add(CTRL_ZipCodeS, "tZipCode;sZipCode;fLog")
        fieldEntete.Add(CTRL_CityS, "tCity;sCity;fLog")
        fieldEntete.Add(CTRL_CountryS, "cCountry;sCountry;fLog")
        fieldEntete.Add(CTRL_DocTotalHT, "tDocTotal;sDocTotal")

        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim result As Boolean
        Dim Req As String = ""

        ' The resource query has one version for each database type, since HANA and SQL Server
        ' need different SQL.
        If dbIsHANA Then
            Req = My.Resources.resBaseEDI_HANA.Req_LoadDoc_ZUList
        Else
            Req = My.Resources.resBaseEDI_MSSQL.Req_LoadDoc_ZUList
        End If

        ' The resource query contains $[DBEDI], $[DBSBO] and $[TABLEEDI] placeholders, filled with
        ' the import database, the company database and the table being scanned.
        Req = Req.Replace("$[DBEDI]", importDBName).Replace("$[DBSBO]", sbocomp.CompanyDB).Replace("$[TABLEEDI]", "Import_Entete")

        Try
            rs.DoQuery(Req)
            While Not rs.EoF
                ' Each returned name maps to itself, so the form item for a user column must carry
                ' the column's name as its ID. A name already in the map makes Hashtable.Add
                ' throw, and the Catch releases the recordset before rethrowing.
                fieldEntete.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(0).Value.ToString)
                rs.MoveNext()
            End While
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(rs)
            Throw
        End Try

        ' Values are grid column UniqueIDs, matched against oGrid.Columns.Item(i).UniqueID when a
        ' line error is colored.
        fieldLigne.Add("ItemEAN", "Code barres")
        fieldLigne.Add("ItemClientCode", "N° cat. partenaire")
        fieldLigne.Add("ItemCode", "Code article SAP")
        fieldLigne.Add("ItemDescription", "Description")
        fieldLigne.Add("Quantity", "Quantité")
        fieldLigne.Add("UnitPrice", "Prix unitaire")
        fieldLigne.Add(CTRL_DiscPrcnt, "Remise")
        fieldLigne.Add("LineTotal", "Total ligne")

        Try
            If dbIsHANA Then
                Req = My.Resources.resBaseEDI_HANA.Req_LoadDoc_ZUList
            Else
                Req = My.Resources.resBaseEDI_MSSQL.Req_LoadDoc_ZUList
            End If
            ' The same resource query, aimed at Import_Ligne, with ZUDOC replaced by ZULDOC.
            Req = Req.Replace("$[DBEDI]", importDBName).Replace("$[DBSBO]", sbocomp.CompanyDB).Replace("$[TABLEEDI]", "Import_Ligne").Replace("ZUDOC", "ZULDOC")
            rs.DoQuery(Req)
            While Not rs.EoF
                ' Each line user column maps to itself, so its grid column must use the column
                ' name as UniqueID.
                fieldLigne.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(0).Value.ToString)
                rs.MoveNext()
            End While
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(rs)
            ' Throw ex rethrows the caught exception but restarts its stack trace here, unlike the
            ' bare Throw in the first Catch.
            Throw ex
        End Try

        Return result
    End Function

End Class
