' Reads one stored EDI import line from the import database and turns it into a line object. Load
' builds a query keyed by the document entry and the line number, takes the first matching row,
' and copies each non-null standard column into the matching property. It then copies every
' non-null column whose name starts with "U_" into UserFields. The status enumeration gives each
' import status a fixed integer value.
Imports System.Xml
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class clsDocBaseEDI_Carton

#Region "Enumerations"
    ''' <summary>
    ''' The values are set explicitly from 0 to 5, so a status stored as a number reads back as the
    ''' same member even if members are reordered.
    ''' </summary>
    Public Enum en_statusB1EDI
        Waiting = 0
        ErrorEDI = 1
        OKForAdding = 2
        AddingSAP = 3
        ErrorSAP = 4
        InSAP = 5
    End Enum
#End Region

#Region "Carton/Lignes"
    Partial Public Class clsDocBaseEDI_Lines_Carton

        Public Shared Function Load(ByVal pADOcn As ADODB.Connection, ByVal EntryB1EDI As Integer, ByVal pLineNum As Integer) As clsDocBaseEDI_Carton.clsDocBaseEDI_Lines_Carton
            ' Two timers run: oChronoTot covers the whole call, and oChrono is read after the
            ' query and after each copy phase. The readings only go into local variables.
            Dim oChronoTot As New clsChrono(True)
            Dim oChrono As New clsChrono(fActivate:=True, fDisplayMessageBox:=True)
            Dim res As New clsDocBaseEDI_Lines_Carton
            res.HasBeenLoaded = True

            Dim xmlDoc As XmlDocument
            Dim oRow As DataRow
            Dim dtData As DataTable
            Dim ImportDBName As String
            Dim TimeBeforeField As Double, TimeAfterField As Double
            Dim TimeLoadData As Double, TimeToLoadFromDB As Double, DBExcecTime As Double
            Dim dc As DataColumn

            ImportDBName = clsFileFormatType.buildImportDBName(SBOTools.SBOcomp)

            Dim DBCommand As String
            DBCommand = "SELECT * FROM """ & ImportDBName & """" & IIf(SBOTools.IsB1HVersion, "", ".") & ".""Import_Ligne"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString & " AND ""LineNum"" = " & pLineNum.ToString
            dtData = ADOTools.QueryToDataTable(pADOcn, DBCommand)
            DBExcecTime = oChrono.ValueSeconds

            ' When no row matches, the call throws instead of returning an empty line, so callers
            ' must expect an exception for an unknown entry or line.
            If dtData.Rows.Count = 0 Then
                Throw New Exception("Aucune données trouvées")
            Else
                res._EntryB1EDI = EntryB1EDI
                res._LineNum = pLineNum

                TimeToLoadFromDB = 0
                TimeLoadData = 0

                ' If the query returns more than one row, only the first is read and the rest are
                ' ignored.
                oRow = dtData.Rows(0)                'dans cette table, il ne doit y avoir qu'une seule ligne

                ' A null column leaves its property at the value a new instance starts with. A
                ' non-null value that CStr, CDbl, CInt or CDate cannot convert raises an
                ' InvalidCastException, and no object is returned.
                If Not oRow.IsNull("ItemEAN") Then
                    res.ItemEAN = CStr(oRow("ItemEAN"))
                End If
                If Not oRow.IsNull("ItemClientCode") Then
                    res.ItemClientCode = CStr(oRow("ItemClientCode"))
                End If
                If Not oRow.IsNull("ItemCode") Then
                    res.ItemCode = CStr(oRow("ItemCode"))
                End If
                If Not oRow.IsNull("ItemDescription") Then
                    res.ItemDescription = CStr(oRow("ItemDescription"))
                End If
                If Not oRow.IsNull("Quantity") Then
                    res.Quantity = CDbl(oRow("Quantity"))
                End If
                If Not oRow.IsNull("UnitPrice") Then
                    res.UnitPrice = CDbl(oRow("UnitPrice"))
                End If
                If Not oRow.IsNull("PriceBase") Then
                    ' CInt rounds a fractional value to the nearest integer, with halves going to
                    ' the even neighbour, so 2.5 becomes 2 and 3.5 becomes 4.
                    res.PriceBase = CInt(oRow("PriceBase"))
                End If
                If Not oRow.IsNull("DiscPrcnt") Then
                    res.DiscPrcnt = CDbl(oRow("DiscPrcnt"))
                End If
                If Not oRow.IsNull("LineTotal") Then
                    res.LineTotal = CDbl(oRow("LineTotal"))
                End If
                If Not oRow.IsNull("Expected_UnitPrice") Then
                    res.Expected_UnitPrice = CDbl(oRow("Expected_UnitPrice"))
                End If
                If Not oRow.IsNull("Expected_DiscPrcnt") Then
                    res.Expected_DiscPrcnt = CDbl(oRow("Expected_DiscPrcnt"))
                End If
                If Not oRow.IsNull("WhsCode") Then
                    res.WhsCode = CStr(oRow("WhsCode"))
                End If
                If Not oRow.IsNull("ShipDate") Then
                    res.ShipDate = CDate(oRow("ShipDate"))
                End If
                If Not oRow.IsNull("LineNumSAP") Then
                    res.LineNumSAP = CInt(oRow("LineNumSAP"))
                End If
                If Not oRow.IsNull("OcrCode") Then
                    res.OcrCode = CStr(oRow("OcrCode"))
                End If
                If Not oRow.IsNull("OcrCode2") Then
                    res.OcrCode2 = CStr(oRow("OcrCode2"))
                End If
                If Not oRow.IsNull("Text") Then
                    res.Text = CStr(oRow("Text"))
                End If
                If Not oRow.IsNull("UoMEntry") Then
                    res.UoMEntry = CInt(oRow("UoMEntry"))
                End If
                If Not oRow.IsNull("UoMCode") Then
                    res.UoMCode = CStr(oRow("UoMCode"))
                End If

                TimeToLoadFromDB = oChrono.ValueSeconds

                ' User-defined columns are found by their "U_" prefix rather than by a fixed list.
                ' Each value is stored unconverted, keyed by its column name, and null values are
                ' skipped.
                For Each dc In dtData.Columns
                    If Not oRow.IsNull(dc.ColumnName) Then
                        If dc.ColumnName.StartsWith("U_") Then
                            res.UserFields.Add(dc.ColumnName, oRow(dc.ColumnName))
                        End If
                    End If
                Next

                TimeLoadData = oChrono.ValueSeconds

                oRow = Nothing
            End If

            TimeLoadData = oChronoTot.ValueSeconds()

            Return res
        End Function

    End Class

#End Region


End Class
