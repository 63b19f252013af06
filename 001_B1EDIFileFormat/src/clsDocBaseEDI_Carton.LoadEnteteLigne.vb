' Builds an EDI carton document from an import database: the header row comes from Import_Entete
' and the detail rows from Import_Ligne, both picked out by the integer EntryB1EDI key. LoadEntete
' creates a new clsDocBaseEDI_Carton and fills its header properties and user fields. LoadLigne
' and CopyLigne take an existing document by reference and append one line object per import line
' to its _Lines collection. Every query runs through a DI API Recordset, and the table separator
' changes with SBOTools.IsB1HVersion. Each step is logged through modFileFormatTools.AddLog with
' the elapsed time read from a clsChrono.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

Partial Public Class clsDocBaseEDI_Carton

#Region "Entête"

    ''' <summary>
    ''' Returns a new document built from the single Import_Entete row for EntryB1EDI. When
    ''' pDocSource is given, that SAP document's user fields are copied in first, and the EDI row's
    ''' own U_ columns are added after them.
    ''' </summary>
    Public Shared Function LoadEntete(ByVal pCompany As SAPbobsCOM.Company, ByVal EntryB1EDI As Integer, Optional ByRef pDocSource As SAPbobsCOM.Documents = Nothing) As clsDocBaseEDI_Carton
        ' Timer behind the ValueSeconds figure appended to each log message in this method.
        Dim Chrono As New IXVINOR_ClassLib.clsChrono(True, True)
        Dim retour As New clsDocBaseEDI_Carton(pCompany)


        modFileFormatTools.AddLog("clsDocBaseEDI_Carton.LoadEntete : Création du docEDI : " & Chrono.ValueSeconds.ToString, 3)

        Dim Sql As String
        Dim rs As SAPbobsCOM.Recordset
        Dim i As Integer

        rs = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' EntryB1EDI is an Integer, so the value appended to the WHERE clause is always a plain
        ' number.
        Sql = "SELECT * FROM """ & clsFileFormatType.buildImportDBName(pCompany) & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString

        ' On the B1H platform the object name takes a single dot, so every ".." in the built
        ' statement becomes "." before it runs.
        If IXVINOR_SBOClass.SBOTools.IsB1HVersion Then
            Sql = Sql.Replace("..", ".")
        End If

        rs.DoQuery(Sql)

        modFileFormatTools.AddLog("clsDocBaseEDI_Carton.LoadEntete : Exécution de la requête : " & Chrono.ValueSeconds.ToString, 3)

        ' An entry with no header row is an error, while the line loaders below simply add nothing
        ' when no rows are found.
        If rs.EoF Then
            Throw New Exception("Aucune données trouvées")
        End If

        ' Set from the argument, not from the row, so the key is present even though the copies
        ' below skip null columns.
        retour._EntryB1EDI = EntryB1EDI

        'traitement sur le rs
        With rs.Fields
            ' Each column is copied only when it is not null, so a null column leaves the property
            ' at whatever the constructor gave it. Only the first row of the recordset is read.
            If .Item("DocTypeB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocTypeB1EDI = .Item("DocTypeB1EDI").Value
            End If
            If .Item("StatusB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.StatusB1EDI = .Item("StatusB1EDI").Value
            End If
            If .Item("LogsB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.LogsB1EDI = .Item("LogsB1EDI").Value
            End If
            If .Item("AccuseB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.AccuseB1EDI = .Item("AccuseB1EDI").Value
            End If
            If .Item("InterchangeCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.InterchangeCode = .Item("InterchangeCode").Value
            End If
            If .Item("InterchangeDate").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.InterchangeDate = .Item("InterchangeDate").Value
            End If
            If .Item("EmetteurCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.EmetteurCode = .Item("EmetteurCode").Value
            End If
            If .Item("DocClientNum").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocClientNum = .Item("DocClientNum").Value
            End If
            If .Item("DocClientDate").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocClientDate = .Item("DocClientDate").Value
            End If
            If .Item("DocClientDueDate").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocClientDueDate = .Item("DocClientDueDate").Value
            End If
            If .Item("DocEntrySAP").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocEntrySAP = .Item("DocEntrySAP").Value
            End If
            If .Item("TestCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.TestCode = .Item("TestCode").Value
            End If
            If .Item("CommentaireCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CommentaireCode = .Item("CommentaireCode").Value
            End If
            If .Item("Commentaire").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.Commentaire = .Item("Commentaire").Value
            End If
            If .Item("EANDocCardCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.EANDocCardCode = .Item("EANDocCardCode").Value
            End If
            If .Item("DocCardCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocCardCode = .Item("DocCardCode").Value
            End If
            If .Item("DocCardName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocCardName = .Item("DocCardName").Value
            End If
            If .Item("DocCardClientCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocCardClientCode = .Item("DocCardClientCode").Value
            End If
            If .Item("DocCardClientName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocCardClientName = .Item("DocCardClientName").Value
            End If
            If .Item("EANCodeAddressB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.EANCodeAddressB = .Item("EANCodeAddressB").Value
            End If
            If .Item("CodeAddressB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CodeAddressB = .Item("CodeAddressB").Value
            End If
            If .Item("AddressB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.AddressB = .Item("AddressB").Value
            End If
            If .Item("Address2B").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.Address2B = .Item("Address2B").Value
            End If
            If .Item("ZipCodeB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.ZipCodeB = .Item("ZipCodeB").Value
            End If
            If .Item("CityB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CityB = .Item("CityB").Value
            End If
            If .Item("CountryB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CountryB = .Item("CountryB").Value
            End If

            If .Item("EANCodeAddressS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.EANCodeAddressS = .Item("EANCodeAddressS").Value
            End If
            If .Item("CodeAddressS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CodeAddressS = .Item("CodeAddressS").Value
            End If
            If .Item("AddressS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.AddressS = .Item("AddressS").Value
            End If
            If .Item("Address2S").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.Address2S = .Item("Address2S").Value
            End If
            If .Item("ZipCodeS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.ZipCodeS = .Item("ZipCodeS").Value
            End If
            If .Item("CityS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CityS = .Item("CityS").Value
            End If
            If .Item("CountryS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CountryS = .Item("CountryS").Value
            End If
            If .Item("CntctName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.CntctName = .Item("CntctName").Value
            End If
            If .Item("TrnspName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.TrnspName = .Item("TrnspName").Value
            End If

            ' Numeric and code columns follow the same null check and go into the property through
            ' an implicit conversion of Value.
            If .Item("DocTotalHT").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DocTotalHT = .Item("DocTotalHT").Value
            End If

            If .Item("PickRmrk").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.PickRmrk = .Item("PickRmrk").Value
            End If

            If .Item("SubtractTaxes").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.SubtractTaxes = .Item("SubtractTaxes").Value
            End If

            If .Item("OwnerCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.OwnerCode = .Item("OwnerCode").Value
            End If

            If .Item("SlpCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.SlpCode = .Item("SlpCode").Value
            End If

            If .Item("DiscPrcnt").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.DiscPrcnt = .Item("DiscPrcnt").Value
            End If

            If .Item("Series").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.Series = .Item("Series").Value
            End If

            If .Item("ShippingCosts").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES Then
                retour.ShippingCosts = .Item("ShippingCosts").Value
            End If

            modFileFormatTools.AddLog("clsDocBaseEDI_Carton.LoadEntete : Alimentation des propriétés d'entête standard : " & Chrono.ValueSeconds.ToString, 3)

            ' The source document's user fields go in before the loop below, so the EDI values are
            ' added on top of what this copy set.
            If (Not pDocSource Is Nothing) Then


                'Copie des UserFields du document SAP
                IXVINOR_SBOClass.SBOTools.DI.UserFieldsCopy(pDocSource, retour, True)

                modFileFormatTools.AddLog("clsDocBaseEDI_Carton.LoadEntete : Alimentation des ZU d'entête par le devis: " & Chrono.ValueSeconds.ToString, 3)

            End If

            'Alimentation des ZU d'entête
            For i = 0 To .Count - 1
                ' Picks up every non-null column whose name starts with "U_", whether or not it
                ' matches a user field on the source document. For example, a row with U_A = 5 and
                ' U_B null adds only U_A.
                If (.Item(i).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) AndAlso .Item(i).Name.StartsWith("U_") Then
                    retour.UserFields.Add(.Item(i).Name, .Item(i).Value)
                End If
            Next

            modFileFormatTools.AddLog("clsDocBaseEDI_Carton.LoadEntete : Alimentation des ZU d'entête par l'EDI: " & Chrono.ValueSeconds.ToString, 3)

        End With

        ' The header is returned without lines; a caller passes it to LoadLigne or CopyLigne to
        ' fill _Lines.
        Return retour
    End Function
#End Region

#Region "Lignes"

    'Liste des lignes lors de l'import


    Public Shared Function LoadLigne(ByVal pCompany As SAPbobsCOM.Company, ByVal EntryB1EDI As Integer, ByRef pdoc As clsDocBaseEDI_Carton) As clsDocBaseEDI_Carton
        ' Appends the lines of EntryB1EDI to pdoc and returns the same object, so the caller's
        ' reference and the return value point to one document.
        Dim Chrono As New IXVINOR_ClassLib.clsChrono(True, True)
        'Récupération de la table destination
        Dim rs As SAPbobsCOM.Recordset
        rs = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Only LineNum is selected, so Fields.Item(0) below is always that column. The separator
        ' is chosen with IIf instead of the Replace used in LoadEntete, and the ORDER BY fixes the
        ' order in which lines are added.
        rs.DoQuery("SELECT ""LineNum"" from """ & clsFileFormatType.buildImportDBName(pCompany) & """" _
                    & IIf(SBOTools.IsB1HVersion, ".", "..") & """Import_Ligne"" WHERE ""EntryB1EDI""=" & EntryB1EDI.ToString _
                    & " order by ""LineNum""")

        modFileFormatTools.AddLog("clsDocBaseEDI_Carton.Load : Exécution de la requête pour les lignes : " & Chrono.ValueSeconds.ToString, 3)

        ' With no matching rows the loop does not run and pdoc is returned unchanged, with no
        ' exception.
        While Not rs.EoF
            ' The key is the collection's current count, not the stored LineNum. For example,
            ' LineNums 10, 20 and 30 become keys 0, 1 and 2, and if pdoc already held two lines
            ' they would become keys 2, 3 and 4. Each line object is loaded by its own call with
            ' the entry and LineNum.
            pdoc._Lines.Add(pdoc._Lines.Count, clsDocBaseEDI_Lines_Carton.Load(pCompany, EntryB1EDI, rs.Fields.Item(0).Value))

            ' Per-line messages use log level 6 rather than the level 3 used for the query, so
            ' they only show at a more detailed log setting.
            modFileFormatTools.AddLog("clsDocBaseEDI_Carton.Load : Alimentation des propriétés de la ligne " & rs.Fields.Item(0).Value.ToString & " : " & Chrono.ValueSeconds.ToString, 6)

            rs.MoveNext()
        End While

        ' The same instance that was passed in, now holding the added lines.
        Return pdoc
    End Function
    ''' <summary>
    ''' Runs the same query and loop as LoadLigne. Lines are appended to pdoc, keyed by the running
    ''' count, in LineNum order.
    ''' </summary>
    Public Shared Function CopyLigne(ByVal pCompany As SAPbobsCOM.Company, ByVal EntryB1EDI As Integer, ByRef pdoc As clsDocBaseEDI_Carton, ByRef pDocSource As SAPbobsCOM.Documents) As clsDocBaseEDI_Carton
        Dim Chrono As New IXVINOR_ClassLib.clsChrono(True, True)
        'Récupération de la table destination
        Dim rs As SAPbobsCOM.Recordset
        rs = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Same statement as in LoadLigne: LineNum only, filtered by EntryB1EDI and sorted so the
        ' keys follow LineNum order.
        rs.DoQuery("SELECT ""LineNum"" from """ & clsFileFormatType.buildImportDBName(pCompany) & """" _
                    & IIf(SBOTools.IsB1HVersion, ".", "..") & """Import_Ligne"" WHERE ""EntryB1EDI""=" & EntryB1EDI.ToString _
                    & " order by ""LineNum""")

        modFileFormatTools.AddLog("clsDocBaseEDI_Carton.Load : Exécution de la requête pour les lignes : " & Chrono.ValueSeconds.ToString, 3)

        While Not rs.EoF
            ' Each line is read from the import tables by clsDocBaseEDI_Lines_Carton.Load;
            ' pDocSource takes no part in building it here.
            pdoc._Lines.Add(pdoc._Lines.Count, clsDocBaseEDI_Lines_Carton.Load(pCompany, EntryB1EDI, rs.Fields.Item(0).Value))

            modFileFormatTools.AddLog("clsDocBaseEDI_Carton.Load : Alimentation des propriétés de la ligne " & rs.Fields.Item(0).Value.ToString & " : " & Chrono.ValueSeconds.ToString, 6)

            rs.MoveNext()
        End While


        ' Returns pdoc itself, the same object the caller passed by reference.
        Return pdoc
    End Function

#End Region

End Class
