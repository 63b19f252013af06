' Represents one line of an imported EDI document stored in the Import_Ligne table, and turns it
' into SQL text for that table. Load reads one row by EntryB1EDI and LineNum through an SAP
' Business One DI API recordset, copies the non-null columns onto a new instance, gathers every
' non-null column whose name starts with "U_" into UserFields, and marks the instance as loaded.
' ToUpdateStrReq builds an UPDATE keyed on EntryB1EDI and LineNum for a loaded line, and hands a
' line built in memory to ToInsertStrReq instead. Both builders emit a string column only when it
' is not Nothing, while numeric, ShipDate, UoMEntry and LineNumSAP columns are always emitted;
' pForHANA turns the SQL Server "db..table" form into "db.table".
Imports System.Runtime.InteropServices.Marshal
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Partial Public Class clsDocBaseEDI

#Region "Propriétés propres à la classe clsDocBase"


    ''' <summary>
    ''' Hands out the Collection held in sReqUptLineNum itself, so ReadOnly only stops replacing the
    ''' reference; callers can still add to or remove from the collection.
    ''' </summary>
    Public ReadOnly Property RequeteUpdateLineNum() As Collection
        Get
            Return Me.sReqUptLineNum
        End Get
    End Property


#End Region

#Region "Sous classes"
    Partial Public Class clsDocBaseEDI_Lines
        ''' <summary>
        ''' Starts False and is set to True only inside Load, so it decides whether ToUpdateStrReq
        ''' emits an UPDATE or falls back to an INSERT.
        ''' </summary>
        Private HasBeenLoaded As Boolean

#Region "Variables membres"
        ''' <summary>
        ''' Has no public setter and is assigned only by Load, so a line built with New keeps 0
        ''' here; the LineNum setter and the UPDATE WHERE clause both rely on it.
        ''' </summary>
        Private _EntryB1EDI As Integer = 0

        Private _LineNum As Integer = 0
        Private _ItemEAN As String = Nothing
        Private _ItemClientCode As String = Nothing
        Private _ItemCode As String = Nothing
        Private _ItemDescription As String = Nothing
        Private _Quantity As Double = 0.0
        Private _UnitPrice As Double = 0.0
        Private _PriceBase As Integer = 0
        Private _DiscPrcnt As Double = 0.0
        Private _LineTotal As Double = 0.0

        ''' <summary>
        ''' Both Expected_ fields start at -1 and are always written by the builders, so a line that
        ''' never sets them stores -1 rather than NULL.
        ''' </summary>
        Private _Expected_UnitPrice As Double = -1
        Private _Expected_DiscPrcnt As Double = -1
        Private _WhsCode As String = Nothing
        ''' <summary>
        ''' The builders treat any year of 1900 or earlier as no date and write the literal
        ''' '19000101', so this default is stored as that literal.
        ''' </summary>
        Private _ShipDate As DateTime = New DateTime(1900, 1, 1)
        ''' <summary>
        ''' Always written, as a quoted string, by both builders; a NULL column read by Load leaves
        ''' this -1 in place.
        ''' </summary>
        Private _LineNumSAP As Integer = -1

        Private _OcrCode As String = Nothing
        Private _OcrCode2 As String = Nothing
        Private _Text As String = Nothing
        ''' <summary>
        ''' Always written unquoted by both builders, so -1 is stored when no unit of measure entry
        ''' was set.
        ''' </summary>
        Private _UoMEntry As Integer = -1
        Private _UoMCode As String = Nothing

        ''' <summary>
        ''' Keys are used verbatim as quoted column names in the generated SQL; the runtime type of
        ''' each value picks how it is formatted (date, number or text).
        ''' </summary>
        Private _UserFields As New Collections.Generic.Dictionary(Of String, Object)()
#End Region

#Region "Propriétés"
        Public ReadOnly Property EntryB1EDI() As Integer
            Get
                Return Me._EntryB1EDI
            End Get
        End Property

        Public Property LineNum() As Integer
            Get
                Return Me._LineNum
            End Get
            Set(value As Integer)
                ' LineNum is part of the row key used by the UPDATE WHERE clause, so it is locked
                ' once EntryB1EDI is non-zero; Load writes _LineNum directly and is not blocked by
                ' this check.
                If Me.EntryB1EDI <> 0 Then Throw New Exception("Impossible de modifier le numéro d'une ligne d'un documents intégré")
                Me._LineNum = value
            End Set
        End Property

        Public Property ItemEAN() As String
            Get
                Return Me._ItemEAN
            End Get
            Set(value As String)
                Me._ItemEAN = value
            End Set
        End Property

        Public Property ItemClientCode() As String
            Get
                Return Me._ItemClientCode
            End Get
            Set(value As String)
                Me._ItemClientCode = value
            End Set
        End Property

        Public Property ItemCode() As String
            Get
                Return Me._ItemCode
            End Get
            Set(value As String)
                Me._ItemCode = value
            End Set
        End Property

        Public Property ItemDescription() As String
            Get
                Return Me._ItemDescription
            End Get
            Set(value As String)
                Me._ItemDescription = value
            End Set
        End Property

        Public Property Quantity() As Double
            Get
                Return Me._Quantity
            End Get
            Set(value As Double)
                Me._Quantity = value
            End Set
        End Property

        Public Property UnitPrice() As Double
            Get
                Return Me._UnitPrice
            End Get
            Set(value As Double)
                Me._UnitPrice = value
            End Set
        End Property

        Public Property PriceBase() As Integer
            Get
                Return Me._PriceBase
            End Get
            Set(value As Integer)
                Me._PriceBase = value
            End Set
        End Property

        Public Property DiscPrcnt() As Double
            Get
                Return Me._DiscPrcnt
            End Get
            Set(value As Double)
                Me._DiscPrcnt = value
            End Set
        End Property

        Public Property LineTotal() As Double
            Get
                Return Me._LineTotal
            End Get
            Set(value As Double)
                Me._LineTotal = value
            End Set
        End Property

        Public Property Expected_UnitPrice() As Double
            Get
                Return Me._Expected_UnitPrice
            End Get
            Set(value As Double)
                Me._Expected_UnitPrice = value
            End Set
        End Property

        Public Property Expected_DiscPrcnt() As Double
            Get
                Return Me._Expected_DiscPrcnt
            End Get
            Set(value As Double)
                Me._Expected_DiscPrcnt = value
            End Set
        End Property

        Public Property WhsCode() As String
            Get
                Return Me._WhsCode
            End Get
            Set(value As String)
                Me._WhsCode = value
            End Set
        End Property

        Public Property ShipDate() As DateTime
            Get
                Return Me._ShipDate
            End Get
            Set(value As DateTime)
                Me._ShipDate = value
            End Set
        End Property

        Public Property LineNumSAP() As Integer
            Get
                Return Me._LineNumSAP
            End Get
            Set(value As Integer)
                Me._LineNumSAP = value
            End Set
        End Property

        Public Property OcrCode() As String
            Get
                Return Me._OcrCode
            End Get
            Set(value As String)
                Me._OcrCode = value
            End Set
        End Property

        Public Property OcrCode2() As String
            Get
                Return Me._OcrCode2
            End Get
            Set(value As String)
                Me._OcrCode2 = value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return Me._Text
            End Get
            Set(value As String)
                Me._Text = value
            End Set
        End Property

        Public Property UoMEntry() As Integer
            Get
                Return Me._UoMEntry
            End Get
            Set(value As Integer)
                Me._UoMEntry = value
            End Set
        End Property

        Public Property UoMCode() As String
            Get
                Return Me._UoMCode
            End Get
            Set(value As String)
                Me._UoMCode = value
            End Set
        End Property

        ''' <summary>
        ''' Both builders enumerate this dictionary, so it must not be Nothing when ToUpdateStrReq
        ''' or ToInsertStrReq runs.
        ''' </summary>
        Public Property UserFields() As System.Collections.Generic.Dictionary(Of String, Object)
            Get
                Return Me._UserFields
            End Get
            Set(value As System.Collections.Generic.Dictionary(Of String, Object))
                Me._UserFields = value
            End Set
        End Property
#End Region

#Region "Procedures"
        ''' <summary>
        ''' When the line was not produced by Load, the call is delegated to ToInsertStrReq with
        ''' pEntryB1EDI as the entry number; for a loaded line the WHERE clause uses the line's own
        ''' EntryB1EDI and LineNum, and pEntryB1EDI is not read.
        ''' </summary>
        Public Function ToUpdateStrReq(ByVal DbName As String, pEntryB1EDI As String, Optional ByVal pForHANA As Boolean = False) As String
            If Me.HasBeenLoaded = False Then
                Return Me.ToInsertStrReq(DbName, pEntryB1EDI, pForHANA)
            End If

            Dim strReq As String = ""

            strReq += "UPDATE """ & DbName & """..""Import_Ligne"" SET "
            ' On SQL Server, db..table uses the default schema. HANA needs schema.table, so ".."
            ' becomes ".". The replace runs on the header only, before any value is appended.
            If (pForHANA) Then strReq = strReq.Replace("..", ".")

            ' A string property left at Nothing is omitted from the SET list, so the stored column
            ' keeps its value; an empty string would overwrite it with ''. Values pass through
            ' StrClean before being placed inside quotes.
            If Me.ItemEAN IsNot Nothing Then strReq += " ""ItemEAN"" = '" & StrClean(Me.ItemEAN, False) & "', "
            If Me.ItemClientCode IsNot Nothing Then strReq += " ""ItemClientCode"" = '" & StrClean(Me.ItemClientCode, False) & "', "
            If Me.ItemCode IsNot Nothing Then strReq += " ""ItemCode"" = '" & StrClean(Me.ItemCode, False) & "', "
            ' LEFT(...,100) truncates on the database side, matching the insert path.
            If Me.ItemDescription IsNot Nothing Then strReq += " ""ItemDescription"" = LEFT('" & StrClean(Me.ItemDescription, False) & "',100), "

            ' Numeric columns are always written, even when zero, as quoted text produced by
            ' ValClean, leaving the database to convert the text to the column type.
            strReq += " ""Quantity"" = '" & ValClean(Me.Quantity, False, True) & "', "
            strReq += " ""UnitPrice"" = '" & ValClean(Me.UnitPrice, False, True) & "', "
            strReq += " ""PriceBase"" = '" & ValClean(Me.PriceBase, False, True) & "', "
            strReq += " ""DiscPrcnt"" = '" & ValClean(Me.DiscPrcnt, False, True) & "', "
            strReq += " ""LineTotal"" = '" & ValClean(Me.LineTotal, False, True) & "', "

            strReq += " ""Expected_UnitPrice"" = '" & ValClean(Me.Expected_UnitPrice, False, True) & "', "
            strReq += " ""Expected_DiscPrcnt"" = '" & ValClean(Me.Expected_DiscPrcnt, False, True) & "', "

            If Me.WhsCode IsNot Nothing Then strReq += " ""WhsCode"" = '" & StrClean(Me.WhsCode, False) & "', "
            ' Example: a ShipDate of 2 March 2024 goes through Date2SQL, while the default 1
            ' January 1900 (year not above 1900) falls to the fixed '19000101' literal.
            If Me.ShipDate.Year > 1900 Then
                strReq += " ""ShipDate"" = '" & Date2SQL(Me.ShipDate, False, False) & "', "
            Else
                strReq += " ""ShipDate"" =  '19000101',"
            End If


            If Me.OcrCode IsNot Nothing Then strReq += " ""OcrCode"" = '" & StrClean(Me.OcrCode, False) & "', "
            If Me.OcrCode2 IsNot Nothing Then strReq += " ""OcrCode2"" = '" & StrClean(Me.OcrCode2, False) & "', "
            If Me.Text IsNot Nothing Then strReq += " ""Text"" = '" & StrClean(Me.Text, False) & "', "
            ' The only numeric column written without quotes.
            strReq += " ""UoMEntry"" = " & ValClean(Me.UoMEntry, False, True) & ", "
            If Me.UoMCode IsNot Nothing Then strReq += " ""UoMCode"" = '" & StrClean(Me.UoMCode, False) & "', "

            ' A key whose value is Nothing matches none of the TypeOf tests, reaches the last
            ' branch and is skipped, so that column is left unchanged. Integer and other
            ' non-floating values also land in the last branch and are written through ToString
            ' and StrClean.
            For Each sKey As String In Me.UserFields.Keys
                If TypeOf Me.UserFields(sKey) Is DateTime Then
                    ' A DateTime equal to its default value (year 1) compares equal to Nothing and
                    ' is written as NULL instead of a date.
                    If Me.UserFields(sKey) <> Nothing Then
                        strReq &= """" & sKey & """ = '" & Date2SQL(CDate(Me.UserFields(sKey)), False, False) & "', "
                    Else
                        strReq &= """" & sKey & """ = NULL, "
                    End If
                ElseIf TypeOf Me.UserFields(sKey) Is Double OrElse TypeOf Me.UserFields(sKey) Is Decimal OrElse TypeOf Me.UserFields(sKey) Is Single Then
                    If Me.UserFields(sKey) IsNot Nothing Then
                        strReq &= """" & sKey & """ = '" & ValClean(Me.UserFields(sKey), False, True) & "', "
                    End If
                Else
                    If Me.UserFields(sKey) IsNot Nothing Then
                        strReq &= """" & sKey & """ = '" & StrClean(Me.UserFields(sKey).ToString(), False) & "', "
                    End If
                End If
            Next

            ' Every item above ends with ", ", so LineNumSAP must stay last: it carries no
            ' trailing comma and closes the SET list before WHERE.
            strReq += " ""LineNumSAP"" = '" & StrClean(Me.LineNumSAP.ToString(), False) & "' "

            ' Targets exactly the row Load read; LineNum cannot have changed since, because its
            ' setter refuses changes while EntryB1EDI is non-zero.
            strReq += " WHERE ""EntryB1EDI"" = " & Me.EntryB1EDI.ToString() & " AND ""LineNum"" = " & Me.LineNum.ToString()
            Return strReq
        End Function

        ''' <summary>
        ''' Builds the column list in strReq and the VALUES list in strReq2 side by side; each
        ''' column appended to one must be paired with exactly one value appended to the other at
        ''' the same point, or the columns and values shift out of step.
        ''' </summary>
        Public Function ToInsertStrReq(ByVal DbName As String, pEntryEdi As Integer, Optional ByVal pForHANA As Boolean = False) As String
            Dim strReq As String = ""
            Dim strReq2 As String = ""
            ' Example: with only ItemEAN = "A1" set among the nullable strings, the lists begin (
            ' "ItemEAN", "Quantity", ... and VALUES ( 'A1', '0', ... after ValClean formatting.
            strReq += "INSERT INTO """ & DbName & """..""Import_Ligne"" ( "
            strReq2 &= "VALUES ( "

            If Me.ItemEAN IsNot Nothing Then
                strReq &= " ""ItemEAN"","
                strReq2 &= "  '" & StrClean(Me.ItemEAN, False) & "', "
            End If

            If Me.ItemClientCode IsNot Nothing Then
                strReq &= " ""ItemClientCode"","
                strReq2 &= "  '" & StrClean(Me.ItemClientCode, False) & "', "
            End If

            If Me.ItemCode IsNot Nothing Then
                strReq &= " ""ItemCode"","
                strReq2 &= " '" & StrClean(Me.ItemCode, False) & "', "
            End If

            If Me.ItemDescription IsNot Nothing Then
                strReq &= " ""ItemDescription"","
                ' The update path writes ItemDescription with the same LEFT.
                strReq2 &= " LEFT('" & StrClean(Me.ItemDescription, False) & "',100), " 'LEFT('X',100) : attention le champs est limité à 100 caractères
            End If

            ' Quantity through Expected_DiscPrcnt are always inserted, so their defaults (0 or -1)
            ' are stored when unset.
            strReq &= " ""Quantity"","
            strReq2 &= " '" & ValClean(Me.Quantity, False, True) & "', "

            strReq &= " ""UnitPrice"","
            strReq2 &= " '" & ValClean(Me.UnitPrice, False, True) & "', "

            strReq &= " ""PriceBase"","
            strReq2 &= " '" & ValClean(Me.PriceBase, False, True) & "', "

            strReq &= " ""DiscPrcnt"","
            strReq2 &= " '" & ValClean(Me.DiscPrcnt, False, True) & "', "

            strReq &= " ""LineTotal"","
            strReq2 &= " '" & ValClean(Me.LineTotal, False, True) & "', "

            strReq &= " ""Expected_UnitPrice"","
            strReq2 &= " '" & ValClean(Me.Expected_UnitPrice, False, True) & "', "

            strReq &= " ""Expected_DiscPrcnt"","
            strReq2 &= " '" & ValClean(Me.Expected_DiscPrcnt, False, True) & "', "

            If Me.WhsCode IsNot Nothing Then
                strReq &= " ""WhsCode"","
                strReq2 &= " '" & StrClean(Me.WhsCode, False) & "', "
            End If

            ' Both branches add the ShipDate column so it is always present; only the value
            ' differs.
            If Me.ShipDate.Year > 1900 Then
                strReq &= " ""ShipDate"","
                strReq2 &= " '" & Date2SQL(Me.ShipDate, False, False) & "',"
            Else
                strReq &= " ""ShipDate"","
                strReq2 &= " '19000101',"
            End If

            ' Placed mid-list here, unlike the update path; order only matters for keeping each
            ' column next to its value.
            strReq &= " ""LineNumSAP"","
            strReq2 &= " '" & StrClean(Me.LineNumSAP.ToString(), False) & "', "

            If Me.OcrCode IsNot Nothing Then
                strReq &= " ""OcrCode"","
                strReq2 &= " '" & StrClean(Me.OcrCode, False) & "', "
            End If

            If Me.OcrCode2 IsNot Nothing Then
                strReq &= " ""OcrCode2"","
                strReq2 &= " '" & StrClean(Me.OcrCode2, False) & "', "
            End If

            If Me.Text IsNot Nothing Then
                strReq &= " ""Text"","
                strReq2 &= " '" & StrClean(Me.Text, False) & "', "
            End If

            strReq &= " ""UoMEntry"", "
            strReq2 &= " " & ValClean(Me.UoMEntry, False, True) & ", "

            If Me.UoMCode IsNot Nothing Then
                strReq &= " ""UoMCode"","
                strReq2 &= " '" & StrClean(Me.UoMCode, False) & "', "
            End If

            ' DateTime entries always add their column, with NULL for the default date; numeric
            ' and other entries add column and value only when the value is not Nothing, so
            ' Nothing entries are left out entirely.
            For Each sKey As String In Me.UserFields.Keys
                If TypeOf Me.UserFields(sKey) Is DateTime Then
                    strReq &= """" & sKey & ""","
                    If Me.UserFields(sKey) <> Nothing Then
                        strReq2 &= " '" & Date2SQL(CDate(Me.UserFields(sKey)), False, False) & "', "
                    Else
                        strReq2 &= " NULL, "
                    End If
                ElseIf TypeOf Me.UserFields(sKey) Is Double OrElse TypeOf Me.UserFields(sKey) Is Decimal OrElse TypeOf Me.UserFields(sKey) Is Single Then
                    If Me.UserFields(sKey) IsNot Nothing Then
                        strReq &= """" & sKey & """, "
                        strReq2 &= " '" & ValClean(Me.UserFields(sKey), False, True) & "', "
                    End If
                Else
                    If Me.UserFields(sKey) IsNot Nothing Then
                        strReq &= """" & sKey & """, "
                        strReq2 &= " '" & StrClean(Me.UserFields(sKey).ToString(), False) & "', "
                    End If
                End If
            Next

            ' The entry number comes from the parameter, not from _EntryB1EDI, which is 0 for a
            ' line not read by Load.
            strReq &= " ""EntryB1EDI"","
            strReq2 &= pEntryEdi.ToString() & ", "

            ' LineNum closes both lists with ")" and carries no trailing comma, so it must stay
            ' last in both.
            strReq &= " ""LineNum"")"
            strReq2 &= Me.LineNum.ToString() & ") "

            ' Only the column-list string is rewritten; the values in strReq2 are never scanned
            ' for "..".
            If (pForHANA) Then strReq = strReq.Replace("..", ".")

            Return strReq & " " & strReq2
        End Function

        ''' <summary>
        ''' Throws when no row matches EntryB1EDI and pLineNum; otherwise returns a line flagged as
        ''' loaded whose later ToUpdateStrReq call emits an UPDATE on the same key.
        ''' </summary>
        Public Shared Function Load(pCompany As SAPbobsCOM.Company, EntryB1EDI As Integer, pLineNum As Integer) As clsDocBaseEDI_Lines
            ' Both timers start here and are only read to build the timing log line near the end.
            Dim cChrono As New clsChrono(True, False)
            Dim cChronoNoDB As New clsChrono(True, True)
            AddLog("clsDocBaseEDI_Lines.Load : start", 6)

            Dim oLine As New clsDocBaseEDI_Lines()
            ' Setting the flag before any field is filled makes this instance take the UPDATE path
            ' in ToUpdateStrReq.
            oLine.HasBeenLoaded = True

            Dim srReq As String, TpsReq, TpsFileds, TpsUserFields As Double
            Dim oRs As SAPbobsCOM.Recordset = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim i As Integer

            'récuperation des données
            srReq = "SELECT * FROM """ & clsFileFormatType.buildImportDBName(pCompany) & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString() & " AND ""LineNum"" = " & pLineNum.ToString()
            ' The database name comes from buildImportDBName, and the ".." form is kept for SQL
            ' Server but reduced to "." for HANA.
            If pCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then srReq = srReq.Replace("..", ".")
            AddLog("clsDocBaseEDI_Lines.Load requête récupération de la ligne: " & srReq, 6)
            oRs.DoQuery(srReq)
            TpsReq = cChronoNoDB.ValueSeconds

            AddLog("clsDocBaseEDI_Lines.Load : après récupération de la ligne", 6)
            'on vérifie les résultats
            If oRs.EoF Then
                ReleaseComObject(oRs)
                Throw New Exception("Aucune données trouvées")
            End If

            ' Private fields are set directly; going through the LineNum property after
            ' _EntryB1EDI became non-zero would throw.
            oLine._EntryB1EDI = EntryB1EDI
            oLine._LineNum = pLineNum

            With oRs.Fields
                ' Each NULL column leaves the field default in place, so a NULL string stays
                ' Nothing and is then omitted from a later UPDATE, keeping the stored NULL.
                If Not (.Item("ItemEAN").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.ItemEAN = .Item("ItemEAN").Value
                If Not (.Item("ItemClientCode").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.ItemClientCode = .Item("ItemClientCode").Value
                If Not (.Item("ItemCode").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.ItemCode = .Item("ItemCode").Value
                If Not (.Item("ItemDescription").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.ItemDescription = .Item("ItemDescription").Value

                If Not (.Item("Quantity").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.Quantity = .Item("Quantity").Value
                If Not (.Item("UnitPrice").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.UnitPrice = .Item("UnitPrice").Value
                If Not (.Item("PriceBase").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.PriceBase = .Item("PriceBase").Value
                If Not (.Item("DiscPrcnt").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.DiscPrcnt = .Item("DiscPrcnt").Value
                If Not (.Item("LineTotal").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.LineTotal = .Item("LineTotal").Value
                If Not (.Item("Expected_UnitPrice").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.Expected_UnitPrice = .Item("Expected_UnitPrice").Value
                If Not (.Item("Expected_DiscPrcnt").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.Expected_DiscPrcnt = .Item("Expected_DiscPrcnt").Value

                If Not (.Item("WhsCode").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.WhsCode = .Item("WhsCode").Value
                ' A NULL ShipDate keeps 1 January 1900, which the builders then write back as
                ' '19000101'.
                If Not (.Item("ShipDate").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.ShipDate = .Item("ShipDate").Value
                If Not (.Item("LineNumSAP").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.LineNumSAP = .Item("LineNumSAP").Value

                If Not (.Item("OcrCode").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.OcrCode = .Item("OcrCode").Value
                If Not (.Item("OcrCode2").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.OcrCode2 = .Item("OcrCode2").Value
                If Not (.Item("Text").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.Text = .Item("Text").Value

                If Not (.Item("UoMEntry").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.UoMEntry = .Item("UoMEntry").Value
                If Not (.Item("UoMCode").IsNull = SAPbobsCOM.BoYesNoEnum.tYES) Then oLine.UoMCode = .Item("UoMCode").Value

                ' Reading taken after the fixed columns, before the user-field loop.
                TpsFileds = cChronoNoDB.ValueSeconds()

                'Récupération des champs utilisateur
                For i = 0 To .Count - 1
                    ' Every column of the row is scanned by index; only non-null "U_" columns are
                    ' kept, so a NULL user field is absent from UserFields and is not touched by a
                    ' later UPDATE.
                    If .Item(i).IsNull = SAPbobsCOM.BoYesNoEnum.tNO AndAlso .Item(i).Name.StartsWith("U_") Then
                        oLine.UserFields.Add(.Item(i).Name, .Item(i).Value)
                    End If
                Next i

                TpsUserFields = cChronoNoDB.ValueSeconds()
            End With

            Dim TpsTot As Double = cChrono.ValueSeconds
            ' Each share is a reading times 100 divided by the total, e.g. TpsReq 0.2 with TpsTot
            ' 0.5 logs 40; these are Double divisions, so a zero total prints Infinity or NaN
            ' instead of raising an error.
            AddLog("Temps pour la ligne : " & TpsTot.ToString() & "(" & TpsReq.ToString() & "[" & (TpsReq * 100 / TpsTot).ToString() & "%], " & TpsFileds.ToString() & "[" & (TpsFileds * 100 / TpsTot).ToString() & "%], " & TpsUserFields.ToString() & "[" & (TpsUserFields * 100 / TpsTot).ToString() & "%])", 6)
            cChrono.[Stop]()
            cChronoNoDB.Stop()
            cChrono = Nothing
            cChronoNoDB = Nothing
            ' The recordset is a COM object and is released explicitly once all its values have
            ' been copied into oLine.
            ReleaseComObject(oRs)
            oRs = Nothing
            Return oLine
        End Function
#End Region
    End Class
#End Region

End Class
