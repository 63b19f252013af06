' Reads one imported EDI line from the import database into a new clsDocBaseEDI_Lines, picked by
' document entry and line number, and declares the status codes of a B1EDI import. Load builds the
' table name, runs one SELECT, copies each non-null standard column into the matching property,
' then puts every non-null column whose name starts with U_ into UserFields. A null column leaves
' its property at the default of a fresh instance.
Option Explicit On
Imports System.Data.OleDb
Imports IXVINOR_ExcelLibrary
Imports IXVINOR_ClassLib.ADOTools
Imports B1_EDI_FileFormat.clsFileFormatType
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass.SBOTools
Imports System.Xml.Serialization
Imports System.Net.Mail

Partial Public Class clsDocBaseEDI

#Region "Sous Classes"

#Region "Lignes"

    Partial Public Class clsDocBaseEDI_Lines

        ''' <summary>
        ''' Shared factory: each call runs a new query and returns a new instance, or throws;
        ''' nothing is cached between calls.
        ''' </summary>
        Public Shared Function Load(ByVal pADOcn As ADODB.Connection, _
                                  ByVal EntryB1EDI As Integer, _
                                  ByVal pLineNum As Integer) As clsDocBaseEDI_Lines

            ' TotalChrono times the whole call, while Chrono is read after the query, after the
            ' fixed columns and after the user-field loop, so each reading is cumulative seconds
            ' since the start.
            Dim TotalChrono As New clsChrono(True, False)
            Dim Chrono As New clsChrono(True)
            Dim dt As DataTable
            Dim SQL As String
            Dim rslt As New clsDocBaseEDI_Lines
            rslt.HasBeenLoaded = True

            SQL = buildImportDBName(SBOcomp)

            ' Keys are integers formatted into the SQL text. With IsB1HVersion the name reads
            ' "X"."Import_Ligne"; otherwise an extra dot gives "X".."Import_Ligne", the
            ' database..table form that uses the default schema.
            dt = QueryToDataTable(pADOcn, "SELECT * FROM """ + SQL + """" + IIf(IsB1HVersion, "", ".") + ".""Import_Ligne"" WHERE ""EntryB1EDI"" = " + EntryB1EDI.ToString() + " AND ""LineNum"" = " + pLineNum.ToString(), "")
            Dim QueryChrono As Double = Chrono.ValueSeconds

            ' An empty result is an error, not an empty object; if several rows match, only the
            ' first is read.
            If dt.Rows.Count = 0 Then Throw New Exception("Aucune données trouvées")

            ' Both keys come from the arguments rather than from the row, so they equal what the
            ' caller asked for.
            rslt._EntryB1EDI = EntryB1EDI
            rslt._LineNum = pLineNum
            Dim RowChrono As Double = 0
            Dim ColChrono As Double = 0
            With dt.Rows(0)
                ' Checking IsNull first keeps CType from converting a DBNull, which would throw.
                If Not .IsNull("ItemEAN") Then
                    rslt.ItemEAN = CType(.Item("ItemEAN"), String)
                End If
                If Not .IsNull("ItemClientCode") Then
                    rslt.ItemClientCode = CType(.Item("ItemClientCode"), String)
                End If
                If Not .IsNull("ItemCode") Then
                    rslt.ItemCode = CType(.Item("ItemCode"), String)
                End If
                If Not .IsNull("ItemDescription") Then
                    rslt.ItemDescription = CType(.Item("ItemDescription"), String)
                End If
                If Not .IsNull("Quantity") Then
                    rslt.Quantity = CType(.Item("Quantity"), Double)
                End If
                If Not .IsNull("UnitPrice") Then
                    rslt.UnitPrice = CType(.Item("UnitPrice"), Double)
                End If
                If Not .IsNull("PriceBase") Then
                    ' CType to Integer rounds a fractional value to the nearest integer, ties to
                    ' even: 2.5 gives 2 and 3.5 gives 4.
                    rslt.PriceBase = CType(.Item("PriceBase"), Integer)
                End If
                If Not .IsNull("DiscPrcnt") Then
                    rslt.DiscPrcnt = CType(.Item("DiscPrcnt"), Double)
                End If
                If Not .IsNull("LineTotal") Then
                    rslt.LineTotal = CType(.Item("LineTotal"), Double)
                End If
                If Not .IsNull("Expected_UnitPrice") Then
                    rslt.Expected_UnitPrice = CType(.Item("Expected_UnitPrice"), Double)
                End If
                If Not .IsNull("Expected_DiscPrcnt") Then
                    rslt.Expected_DiscPrcnt = CType(.Item("Expected_DiscPrcnt"), Double)
                End If
                If Not .IsNull("WhsCode") Then
                    rslt.WhsCode = CType(.Item("WhsCode"), String)
                End If
                If Not .IsNull("ShipDate") Then
                    rslt.ShipDate = CType(.Item("ShipDate"), Date)
                End If
                If Not .IsNull("LineNumSAP") Then
                    rslt.LineNumSAP = CType(.Item("LineNumSAP"), Integer)
                End If
                If Not .IsNull("OcrCode") Then
                    rslt.OcrCode = CType(.Item("OcrCode"), String)
                End If
                If Not .IsNull("OcrCode2") Then
                    rslt.OcrCode2 = CType(.Item("OcrCode2"), String)
                End If
                If Not .IsNull("Text") Then
                    rslt.Text = CType(.Item("Text"), String)
                End If
                If Not .IsNull("UoMEntry") Then
                    rslt.UoMEntry = CType(.Item("UoMEntry"), Integer)
                End If
                If Not .IsNull("UoMCode") Then
                    rslt.UoMCode = CType(.Item("UoMCode"), String)
                End If
                RowChrono = Chrono.ValueSeconds
                Dim dc As DataColumn
                ' User fields are found by the U_ prefix rather than a fixed list, so a U_ column
                ' added to the table is picked up without code changes; null ones are skipped.
                For Each dc In dt.Columns
                    If Not (.IsNull(dc.ColumnName)) AndAlso dc.ColumnName.StartsWith("U_") Then
                        rslt.UserFields.Add(dc.ColumnName, .Item(dc.ColumnName))
                    End If
                Next
                ColChrono = Chrono.ValueSeconds
            End With
            Dim TTC As Double = TotalChrono.ValueSeconds
            Return rslt
        End Function

    End Class

#End Region

#End Region

    ''' <summary>
    ''' Members have explicit values, so converting to Integer gives fixed numbers, for example
    ''' CInt(en_statusB1EDI.InSAP) is 5 and ErrorSAP is 4.
    ''' </summary>
    Enum en_statusB1EDI As Integer
        Waiting = 0
        ErrorEDI = 1 'Erreur observée lors de l'import
        OKForAdding = 2
        AddingSAP = 3
        ErrorSAP = 4
        InSAP = 5

    End Enum

End Class
