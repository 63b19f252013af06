' Holds one line of an EDI carton import document, read from and written to the Import_Ligne
' table. Load reads one row through an SAP Business One DI API recordset and marks the line as
' loaded. ToUpdateStrReq and ToInsertStrReq turn the line back into SQL text. ToUpdateStrReq falls
' back to ToInsertStrReq for a line that was never loaded, so callers can ask for an update on new
' and existing lines alike. Columns whose names start with "U_" travel through the UserFields
' dictionary in both directions. For HANA, the SQL Server "Db..Table" form becomes "Db.Table".
Imports IXVINOR_ClassLib
Partial Public Class clsDocBaseEDI_Carton
    ''' <summary>
    ''' Exposes the outer class's sReqUptLineNum collection as read-only; the collection itself is
    ''' still shared, not copied.
    ''' </summary>
    Public ReadOnly Property RequeteUpdateLineNum As Collection
        Get
            Return sReqUptLineNum
        End Get
    End Property

    Partial Public Class clsDocBaseEDI_Lines_Carton
        '------------------------------------------------------------------------------------------------
        '----------------------  Variables privées
        '------------------------------------------------------------------------------------------------
        Private HasBeenLoaded As Boolean = False
        ''' <summary>
        ''' Stays zero for lines built in memory; only Load sets it, which is what makes the LineNum
        ''' setter refuse changes on stored lines.
        ''' </summary>
        Private _EntryB1EDI As Integer = 0
        ''' <summary>
        ''' Load writes this field directly, bypassing the setter's guard.
        ''' </summary>
        Private _LineNum As Integer = 0

        '------------------------------------------------------------------------------------------------
        '----------------------  Variables publiques
        '------------------------------------------------------------------------------------------------
        Public ReadOnly Property EntryB1EDI As Integer
            Get
                Return _EntryB1EDI
            End Get
        End Property
        Public Property LineNum As Integer
            Get
                Return _LineNum
            End Get
            Set(value As Integer)
                ' A line that came from the database (non-zero entry) keeps its number, because
                ' the UPDATE statement locates its row by EntryB1EDI and LineNum.
                If Me.EntryB1EDI <> 0 Then
                    Throw New Exception("Impossible de modifier le numéro d'une ligne d'un documents intégré")
                End If
                _LineNum = value
            End Set
        End Property

        Public Property ItemEAN As String
        Public Property ItemClientCode As String
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property Quantity As Double = 0
        Public Property UnitPrice As Double = 0
        Public Property PriceBase As Integer = 0
        Public Property DiscPrcnt As Double = 0
        Public Property LineTotal As Double = 0
        ''' <summary>
        ''' The -1 defaults of both Expected_ fields are written to the table as they stand when
        ''' never set, since both statements always include these columns.
        ''' </summary>
        Public Property Expected_UnitPrice As Double = -1
        Public Property Expected_DiscPrcnt As Double = -1
        Public Property WhsCode As String
        ''' <summary>
        ''' The 1900 default stands for "no date"; both statements test the year against 1900 to
        ''' tell a set date from this default.
        ''' </summary>
        Public Property ShipDate As Date = #1/1/1900#
        ''' <summary>
        ''' Stays -1 when Load finds the column NULL, and is always written by both statements.
        ''' </summary>
        Public Property LineNumSAP As Integer = -1
        Public Property OcrCode As String
        Public Property OcrCode2 As String
        Public Property Text As String
        Public Property UoMEntry As Integer = -1
        Public Property UoMCode As String
        ''' <summary>
        ''' Keys are used verbatim as column names (quoted by QuoteIdent); Load fills it only with
        ''' non-NULL columns named "U_…".
        ''' </summary>
        Public Property UserFields As New Dictionary(Of String, Object)
        '------------------------------------------------------------------------------------------------
        '----------------------  Fonctions de base d'accés aux données
        '------------------------------------------------------------------------------------------------
        Public Function ToUpdateStrReq(ByVal DbName As String, ByVal pEntryB1EDI As String, Optional pForHANA As Boolean = False) As String
            ' A line built in memory has no row to update, so the INSERT text is returned instead;
            ' the entry string is handed to the Integer parameter of ToInsertStrReq.
            If Me.HasBeenLoaded = False Then Return Me.ToInsertStrReq(DbName, pEntryB1EDI, pForHANA)

            Dim sRet As String = ""
            ' Identifiers are double-quoted so the same text works on SQL Server and HANA.
            sRet += "UPDATE """ & DbName & """..""Import_Ligne"" SET "
            ' Turns the SQL Server form Db..Import_Ligne into Db.Import_Ligne for HANA. Only the
            ' statement's start is rewritten, so ".." inside the values is left as it is.
            If pForHANA Then sRet = sRet.Replace("..", ".")
            ' String properties left as Nothing are skipped, so their stored column keeps its
            ' value; any non-Nothing value, even an empty one, overwrites it.
            If Me.ItemEAN IsNot Nothing Then sRet += " ""ItemEAN"" = '" & Objets.StrClean(Me.ItemEAN, False) & "', "
            If Me.ItemClientCode IsNot Nothing Then sRet += " ""ItemClientCode"" = '" & Objets.StrClean(Me.ItemClientCode, False) & "', "
            If Me.ItemCode IsNot Nothing Then sRet += " ""ItemCode"" = '" & Objets.StrClean(Me.ItemCode, False) & "', "
            ' LEFT cuts the description to 100 characters on the database side rather than in
            ' .NET.
            If Me.ItemDescription IsNot Nothing Then sRet += " ""ItemDescription"" = LEFT('" & Objets.StrClean(Me.ItemDescription, False) & "',100), "
            ' Numeric columns are always written, each as a quoted literal produced by ValClean.
            sRet += " ""Quantity"" = '" & Objets.ValClean(Me.Quantity, False, True) & "', "
            sRet += " ""UnitPrice"" = '" & Objets.ValClean(Me.UnitPrice, False, True) & "', "
            sRet += " ""PriceBase"" = '" & Objets.ValClean(Me.PriceBase, False, True) & "', "
            sRet += " ""DiscPrcnt"" = '" & Objets.ValClean(Me.DiscPrcnt, False, True) & "', "
            sRet += " ""LineTotal"" = '" & Objets.ValClean(Me.LineTotal, False, True) & "', "
            sRet += " ""Expected_UnitPrice"" = '" & Objets.ValClean(Me.Expected_UnitPrice, False, True) & "', "
            sRet += " ""Expected_DiscPrcnt"" = '" & Objets.ValClean(Me.Expected_DiscPrcnt, False, True) & "', "
            If Me.WhsCode IsNot Nothing Then sRet += " ""WhsCode"" = '" & Objets.StrClean(Me.WhsCode, False) & "', "
            ' Any date in 1900 or earlier is written as '19000101'; for example 31/12/1900 has
            ' Year 1900 and so stores the same value as the default.
            If Me.ShipDate.Year > 1900 Then
                sRet += " ""ShipDate"" = '" & Objets.Date2SQL(Me.ShipDate, False, False) & "', "
            Else
                sRet += " ""ShipDate"" =  '19000101',"
            End If
            If Me.OcrCode IsNot Nothing Then sRet += " ""OcrCode"" = '" & Objets.StrClean(Me.OcrCode, False) & "', "
            If Me.OcrCode2 IsNot Nothing Then sRet += " ""OcrCode2"" = '" & Objets.StrClean(Me.OcrCode2, False) & "', "
            If Me.Text IsNot Nothing Then sRet += " ""Text"" = '" & Objets.StrClean(Me.Text, False) & "', "
            ' UoMEntry is the only numeric column written without quotes.
            sRet += " ""UoMEntry"" = " & Objets.ValClean(Me.UoMEntry, False, True) & ", "
            If Me.UoMCode IsNot Nothing Then sRet += " ""UoMCode"" = '" & Objets.StrClean(Me.UoMCode, False) & "', "

            Dim sKey As String
            ' Each user field is typed at run time: dates go through Date2SQL, floating values
            ' through ValClean, everything else through ToString and StrClean.
            For Each sKey In Me.UserFields.Keys
                If TypeOf Me.UserFields(sKey) Is DateTime Then
                    ' The late-bound comparison converts Nothing to a default Date, so an unset
                    ' DateTime (01/01/0001) is written as NULL.
                    If Me.UserFields(sKey) <> Nothing Then
                        sRet += QuoteIdent(sKey) & " = '" & Objets.Date2SQL(CType(Me.UserFields(sKey), Date), False, False) & "', "
                    Else
                        sRet += QuoteIdent(sKey) & " = NULL, "
                    End If
                ElseIf TypeOf Me.UserFields(sKey) Is Double Or TypeOf Me.UserFields(sKey) Is Decimal Or TypeOf Me.UserFields(sKey) Is Single Then
                    If Me.UserFields(sKey) IsNot Nothing Then sRet += QuoteIdent(sKey) & " = '" & Objets.ValClean(Me.UserFields(sKey), False, True) & "', "
                Else
                    ' A Nothing value matches no TypeOf test and ends up here, where it is
                    ' skipped, leaving the column unchanged.
                    If Me.UserFields(sKey) IsNot Nothing Then sRet += QuoteIdent(sKey) & " = '" & Objets.StrClean(Me.UserFields(sKey).ToString, False) & "', "
                End If
            Next sKey
            ' Every earlier fragment ends with a comma, so this column has to stay last in the SET
            ' list.
            sRet += " ""LineNumSAP"" = '" & Objets.StrClean(Me.LineNumSAP.ToString, False) & "' "
            ' The row is found by the loaded entry and line number; the pEntryB1EDI parameter
            ' plays no part in the WHERE clause.
            sRet += " WHERE ""EntryB1EDI"" = " & Me.EntryB1EDI.ToString & " AND ""LineNum"" = " & Me.LineNum.ToString

            Return sRet
        End Function
        ''' <summary>
        ''' The column list and the VALUES list are built side by side; every branch appends to both
        ''' so that the nth column always matches the nth value.
        ''' </summary>
        Public Function ToInsertStrReq(ByVal DbName As String, ByVal pEntryEdi As Integer, Optional pForHANA As Boolean = False) As String
            Dim sRet As String = "", sVal As String = ""

            ' Starts in the SQL Server "Db..Table" form; the HANA rewrite is applied at the end.
            sRet += "INSERT INTO """ & DbName & """..""Import_Ligne"" ( "
            sVal += "VALUES ( "
            If Me.ItemEAN IsNot Nothing Then sRet += " ""ItemEAN""," : sVal += "  '" & Objets.StrClean(Me.ItemEAN, False) & "', "
            If Me.ItemClientCode IsNot Nothing Then sRet += " ""ItemClientCode""," : sVal += "  '" & Objets.StrClean(Me.ItemClientCode, False) & "', "
            If Me.ItemCode IsNot Nothing Then sRet += " ""ItemCode""," : sVal += " '" & Objets.StrClean(Me.ItemCode, False) & "', "
            ' The description is cut to 100 characters in SQL, as in the update.
            If Me.ItemDescription IsNot Nothing Then sRet += " ""ItemDescription""," : sVal += " LEFT('" & Objets.StrClean(Me.ItemDescription, False) & "',100), "
            sRet += " ""Quantity""," : sVal += " '" & Objets.ValClean(Me.Quantity, False, True) & "', "
            sRet += " ""UnitPrice""," : sVal += " '" & Objets.ValClean(Me.UnitPrice, False, True) & "', "
            sRet += " ""PriceBase""," : sVal += " '" & Objets.ValClean(Me.PriceBase, False, True) & "', "
            sRet += " ""DiscPrcnt""," : sVal += " '" & Objets.ValClean(Me.DiscPrcnt, False, True) & "', "
            sRet += " ""LineTotal""," : sVal += " '" & Objets.ValClean(Me.LineTotal, False, True) & "', "
            sRet += " ""Expected_UnitPrice""," : sVal += " '" & Objets.ValClean(Me.Expected_UnitPrice, False, True) & "', "
            sRet += " ""Expected_DiscPrcnt""," : sVal += " '" & Objets.ValClean(Me.Expected_DiscPrcnt, False, True) & "', "
            If Me.WhsCode IsNot Nothing Then sRet += " ""WhsCode""," : sVal += " '" & Objets.StrClean(Me.WhsCode, False) & "', "
            If Me.ShipDate.Year > 1900 Then
                sRet += " ""ShipDate""," : sVal += " '" & Objets.Date2SQL(Me.ShipDate, False, False) & "',"
            Else
                ' Dates up to 1900 are stored as the same '19000101' literal used by the update.
                sRet += " ""ShipDate""," : sVal += " '19000101',"
            End If
            ' Unlike the update, LineNumSAP sits in the middle here, since the key columns close
            ' both lists.
            sRet += " ""LineNumSAP""," : sVal += " '" & Objets.StrClean(Me.LineNumSAP.ToString, False) & "', "
            If Me.OcrCode IsNot Nothing Then sRet += " ""OcrCode""," : sVal += " '" & Objets.StrClean(Me.OcrCode, False) & "', "
            If Me.OcrCode2 IsNot Nothing Then sRet += " ""OcrCode2""," : sVal += " '" & Objets.StrClean(Me.OcrCode2, False) & "', "
            If Me.Text IsNot Nothing Then sRet += " ""Text""," : sVal += " '" & Objets.StrClean(Me.Text, False) & "', "
            ' Not quoted, matching the update statement.
            sRet += " ""UoMEntry"", " : sVal += " " & Objets.ValClean(Me.UoMEntry, False, True) & ", "
            If Me.UoMCode IsNot Nothing Then sRet += " ""UoMCode""," : sVal += " '" & Objets.StrClean(Me.UoMCode, False) & "', "

            Dim sKey As String
            For Each sKey In Me.UserFields.Keys
                If TypeOf Me.UserFields(sKey) Is DateTime Then
                    ' Date user fields always add their column, with a value of NULL when the date
                    ' is the default.
                    sRet += QuoteIdent(sKey) & ","
                    If Me.UserFields(sKey) <> Nothing Then
                        sVal += " '" & Objets.Date2SQL(CType(Me.UserFields(sKey), Date), False, False) & "', "
                    Else
                        sVal += " NULL, "
                    End If
                ElseIf TypeOf Me.UserFields(sKey) Is Double Or TypeOf Me.UserFields(sKey) Is Decimal Or TypeOf Me.UserFields(sKey) Is Single Then
                    ' Floating and other user fields add a column only when their value is not
                    ' Nothing, keeping both lists the same length.
                    If Me.UserFields(sKey) IsNot Nothing Then
                        sRet += QuoteIdent(sKey) & ", "
                        sVal += " '" & Objets.ValClean(Me.UserFields(sKey), False, True) & "', "
                    End If
                Else
                    If Me.UserFields(sKey) IsNot Nothing Then
                        sRet += QuoteIdent(sKey) & ", "
                        sVal += " '" & Objets.StrClean(Me.UserFields(sKey).ToString, False) & "', "
                    End If
                End If
            Next sKey
            ' The entry number comes from the parameter, not from EntryB1EDI, which is zero for a
            ' line that was never loaded.
            sRet += " ""EntryB1EDI""," : sVal += pEntryEdi.ToString & ", "
            ' LineNum closes both parentheses, so no trailing comma is left in either list.
            sRet += " ""LineNum"")" : sVal += Me.LineNum.ToString & ") "
            ' Only the column list is rewritten; values appended to sVal keep any ".." they
            ' contain.
            If pForHANA Then sRet = sRet.Replace("..", ".")
            Return sRet & " " & sVal
        End Function

        Private Shared Function QuoteIdent(ByVal pName As String) As String
            ' Embedded quotes are doubled, so a key such as U_A"B becomes "U_A""B" and cannot end
            ' the identifier early.
            Return """" & pName.Replace("""", """""") & """"
        End Function

        '------------------------------------------------------------------------------------------------
        '----------------------  A partir de la BDD
        '------------------------------------------------------------------------------------------------
        Public Shared Function Load(ByVal pCompany As SAPbobsCOM.Company, ByVal EntryB1EDI As Integer, ByVal pLineNum As Integer) As clsDocBaseEDI_Lines_Carton
            ' Two timers are started so the log can show how long the query and the user-field
            ' scan took relative to the whole load.
            Dim vchrono As IXVINOR_ClassLib.clsChrono = New IXVINOR_ClassLib.clsChrono(True, False)
            Dim vchrono1 As IXVINOR_ClassLib.clsChrono = New IXVINOR_ClassLib.clsChrono(True, True)

            AddLog("clsDocBaseEDI_Lines_Carton.Load : start", 6)
            Dim aRet As New clsDocBaseEDI_Lines_Carton
            ' Marks the line as stored, so a later ToUpdateStrReq produces an UPDATE rather than
            ' an INSERT.
            aRet.HasBeenLoaded = True
            Dim oRS As SAPbobsCOM.Recordset
            oRS = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Selects every column, so user-defined "U_" columns come back with the fixed ones.
            Dim sReq As String = "SELECT * FROM """ & clsFileFormatType.buildImportDBName(pCompany) & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString & " AND ""LineNum"" = " & pLineNum.ToString
            ' HANA takes "Db.Table" where SQL Server accepts "Db..Table".
            If pCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                sReq = sReq.Replace("..", ".")
            End If
            AddLog("clsDocBaseEDI_Lines_Carton.Load requête récupération de la ligne: " & sReq, 6)
            oRS.DoQuery(sReq)
            Dim Duree4 As Double = vchrono1.ValueSeconds
            AddLog("clsDocBaseEDI_Lines_Carton.Load : après récupération de la ligne", 6)
            ' No matching row means the line does not exist; the recordset is released before
            ' throwing so the COM object is not left open.
            If oRS.EoF = True Then
                modFileFormatTools.ReleaseComObject(oRS)
                Throw New Exception("Aucune données trouvées")
            End If
            ' Fields are set directly; going through the LineNum property after _EntryB1EDI is
            ' non-zero would throw.
            aRet._EntryB1EDI = EntryB1EDI
            aRet._LineNum = pLineNum
            Dim DureeDebutUserFields As Double
            Dim DureeFinUserFields As Double
            With oRS.Fields
                ' Each column is copied only when it is not NULL, so NULL columns leave the
                ' property defaults (Nothing, 0, -1 or 1900).
                If (CType(.Item("ItemEAN"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.ItemEAN = CType(.Item("ItemEAN"), SAPbobsCOM.Field).Value
                If (CType(.Item("ItemClientCode"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.ItemClientCode = CType(.Item("ItemClientCode"), SAPbobsCOM.Field).Value
                If (CType(.Item("ItemCode"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.ItemCode = CType(.Item("ItemCode"), SAPbobsCOM.Field).Value
                If (CType(.Item("ItemDescription"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.ItemDescription = CType(.Item("ItemDescription"), SAPbobsCOM.Field).Value
                If (CType(.Item("Quantity"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.Quantity = CType(.Item("Quantity"), SAPbobsCOM.Field).Value
                If (CType(.Item("UnitPrice"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.UnitPrice = CType(.Item("UnitPrice"), SAPbobsCOM.Field).Value
                If (CType(.Item("PriceBase"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.PriceBase = CType(.Item("PriceBase"), SAPbobsCOM.Field).Value
                If (CType(.Item("DiscPrcnt"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.DiscPrcnt = CType(.Item("DiscPrcnt"), SAPbobsCOM.Field).Value
                If (CType(.Item("LineTotal"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.LineTotal = CType(.Item("LineTotal"), SAPbobsCOM.Field).Value
                If (CType(.Item("Expected_UnitPrice"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.Expected_UnitPrice = CType(.Item("Expected_UnitPrice"), SAPbobsCOM.Field).Value
                If (CType(.Item("Expected_DiscPrcnt"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.Expected_DiscPrcnt = CType(.Item("Expected_DiscPrcnt"), SAPbobsCOM.Field).Value
                If (CType(.Item("WhsCode"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.WhsCode = CType(.Item("WhsCode"), SAPbobsCOM.Field).Value
                If (CType(.Item("ShipDate"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.ShipDate = CType(.Item("ShipDate"), SAPbobsCOM.Field).Value
                If (CType(.Item("LineNumSAP"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.LineNumSAP = CType(.Item("LineNumSAP"), SAPbobsCOM.Field).Value
                If (CType(.Item("OcrCode"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.OcrCode = CType(.Item("OcrCode"), SAPbobsCOM.Field).Value
                If (CType(.Item("OcrCode2"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.OcrCode2 = CType(.Item("OcrCode2"), SAPbobsCOM.Field).Value
                If (CType(.Item("Text"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.Text = CType(.Item("Text"), SAPbobsCOM.Field).Value
                If (CType(.Item("UoMEntry"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.UoMEntry = CType(.Item("UoMEntry"), SAPbobsCOM.Field).Value
                If (CType(.Item("UoMCode"), SAPbobsCOM.Field).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then aRet.UoMCode = CType(.Item("UoMCode"), SAPbobsCOM.Field).Value

                DureeDebutUserFields = vchrono1.ValueSeconds()

                Dim i As Integer
                ' All non-NULL columns whose names start with "U_" are gathered; NULL ones are
                ' left out, so a later update will not write them.
                For i = 0 To .Count - 1
                    If (CType(.Item(i), SAPbobsCOM.Field).IsNull = SAPbobsCOM.BoYesNoEnum.tNO) AndAlso (CType(.Item(i), SAPbobsCOM.Field).Name.StartsWith("U_")) Then
                        aRet.UserFields.Add(CType(.Item(i), SAPbobsCOM.Field).Name, CType(.Item(i), SAPbobsCOM.Field).Value)
                    End If
                Next i
                DureeFinUserFields = vchrono1.ValueSeconds()
            End With
            Dim Total As Double = vchrono.ValueSeconds()
            ' The percentages divide by Total; with Doubles a zero total gives Infinity or NaN in
            ' the log instead of an exception.
            AddLog("Temps pour la ligne : " & Total.ToString & "(" & Duree4.ToString & "[" & (Duree4 * 100 / Total).ToString & "%], " & DureeDebutUserFields.ToString & "[" & (DureeDebutUserFields * 100 / Total).ToString & "%], " & DureeFinUserFields.ToString & "[" & (DureeFinUserFields * 100 / Total).ToString & "%])", 6)
            vchrono.Stop()
            vchrono1.Stop()
            vchrono = Nothing
            vchrono1 = Nothing
            ' The recordset is a COM object and is released explicitly once every field has been
            ' copied into aRet.
            modFileFormatTools.ReleaseComObject(oRS)
            oRS = Nothing
            Return aRet
        End Function
    End Class
End Class
