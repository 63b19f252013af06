' Stand-in for the maker's SAP Business One helper library (IXVINOR_SBOClass), namespace SBOTools (continued):
' its nested helpers DI (business objects, user fields copy, user table inserts, document addresses),
' UI (SAP client combo boxes, grids, forms), ADO (catalogue checks on an ADO connection) and ParamsStdO1
' (DEEE / SORECOP eco-fees kept on the items).
Imports System.Globalization

Namespace SBOTools

Partial Public Module modSBOTools

#Region "DI"
    Public Class DI

        ''' <summary>Hands out DI business objects of one company and releases them all on Dispose.</summary>
        Public Class BusinessObjectManager
            Implements IDisposable
            Private ReadOnly _Comp As SAPbobsCOM.Company
            Private ReadOnly _Objects As New List(Of Object)

            ''' <summary>pComp = Nothing: the shared SBOcomp.</summary>
            Public Sub New(Optional ByVal pComp As SAPbobsCOM.Company = Nothing)
                _Comp = If(pComp, SBOcomp)
            End Sub

            Public Function GetBusinessObject(ByVal pType As SAPbobsCOM.BoObjectTypes) As Object
                Dim c As SAPbobsCOM.Company = If(_Comp, SBOcomp)
                If c Is Nothing Then Throw New InvalidOperationException("BusinessObjectManager : aucune société.")
                Dim o As Object = c.GetBusinessObject(pType)
                _Objects.Add(o)
                Return o
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                For Each o In _Objects
                    ReleaseCom(o)
                Next
                _Objects.Clear()
            End Sub
        End Class

        ''' <summary>Copies the user fields (U_...) of a DI object (document, lines...) onto another; fields the target
        ''' lacks are skipped. pIgnoreErrors: a value the target refuses is skipped instead of thrown.</summary>
        Public Shared Sub UserFieldsCopy(ByVal pSource As Object, ByVal pDest As Object, Optional ByVal pIgnoreErrors As Boolean = True)
            Dim src As Object = pSource.UserFields.Fields
            Dim dst As Object = pDest.UserFields.Fields
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For j As Integer = 0 To CInt(dst.Count) - 1
                names.Add(CStr(dst.Item(j).Name))
            Next
            For i As Integer = 0 To CInt(src.Count) - 1
                Dim f As Object = src.Item(i)
                Dim n As String = CStr(f.Name)
                If Not names.Contains(n) Then Continue For
                Try
                    dst.Item(n).Value = f.Value
                Catch ex As Exception
                    If Not pIgnoreErrors Then Throw New Exception("Copie du champ " & n & " : " & ex.Message, ex)
                End Try
            Next
        End Sub

        Public Class Documents
            ''' <summary>Adds a DI document; returns the DI code (0 = added). pLogError: a refusal goes to the library's log.</summary>
            Public Shared Function Add(ByVal pDoc As Object, Optional ByVal pLogError As Boolean = True) As Integer
                Dim ret As Integer = CInt(pDoc.Add())
                If ret <> 0 AndAlso pLogError AndAlso SBOcomp IsNot Nothing Then AddLog("DI.Documents.Add : " & SBOcomp.GetLastErrorDescription(), 1)
                Return ret
            End Function

            ''' <summary>Puts the ship-to and/or bill-to address of pSource on pDest (already added) and updates pDest.
            ''' Returns the DI Update's code (0 = done).</summary>
            Public Shared Function UpdateAdressesfromBaseDocument(ByVal pSource As Object, ByVal pDest As Object, ByVal pShipTo As Boolean, ByVal pBillTo As Boolean) As Integer
                If pShipTo Then
                    pDest.ShipToCode = pSource.ShipToCode
                    pDest.Address2 = pSource.Address2
                    For Each p In {"ShipToStreet", "ShipToBlock", "ShipToBuilding", "ShipToCity", "ShipToZipCode", "ShipToCounty", "ShipToState", "ShipToCountry"}
                        CopyProp(pSource.AddressExtension, pDest.AddressExtension, p)
                    Next
                End If
                If pBillTo Then
                    pDest.PayToCode = pSource.PayToCode
                    pDest.Address = pSource.Address
                    For Each p In {"BillToStreet", "BillToBlock", "BillToBuilding", "BillToCity", "BillToZipCode", "BillToCounty", "BillToState", "BillToCountry"}
                        CopyProp(pSource.AddressExtension, pDest.AddressExtension, p)
                    Next
                End If
                Return CInt(pDest.Update())
            End Function

            Private Shared Sub CopyProp(ByVal pSrc As Object, ByVal pDst As Object, ByVal pName As String)
                Dim pi = pSrc.GetType().GetProperty(pName)
                Dim pd = pDst.GetType().GetProperty(pName)
                If pi Is Nothing OrElse pd Is Nothing OrElse Not pd.CanWrite Then Return
                pd.SetValue(pDst, pi.GetValue(pSrc, Nothing), Nothing)
            End Sub
        End Class

        Public Class UserTables
            ''' <summary>Collects rows for a user table ("@NAME") and writes them in one go on Flush; each row gets the next
            ''' free numeric Code (and the same Name).</summary>
            Public Class InsertManager
                Private ReadOnly _Table As String
                Private ReadOnly _BatchSize As Integer
                Private ReadOnly _Rows As New List(Of KeyValuePair(Of String, String))

                ''' <summary>pBatchSize: rows written per statement batch (0 = all at Flush).</summary>
                Public Sub New(ByVal pTable As String, Optional ByVal pBatchSize As Integer = 0)
                    _Table = If(pTable.StartsWith("@"), pTable, "@" & pTable)
                    _BatchSize = pBatchSize
                End Sub

                ''' <summary>Adds a row: its column list and the SQL expressions of its values.</summary>
                Public Sub Push(ByVal pColumns As String, ByVal pValues As String)
                    _Rows.Add(New KeyValuePair(Of String, String)(pColumns, pValues))
                    If _BatchSize > 0 AndAlso _Rows.Count >= _BatchSize Then Flush(False)
                End Sub

                ''' <summary>Writes the pushed rows (pInTransaction: inside one DI transaction, rolled back on error).</summary>
                Public Sub Flush(Optional ByVal pInTransaction As Boolean = False)
                    If _Rows.Count = 0 Then Return
                    Dim nextCode As Long = 0
                    For Each r In QueryRows("SELECT ""Code"" FROM " & QuoteIdent(_Table))
                        Dim n As Long
                        If Long.TryParse(ValueToString(r(0)), n) AndAlso n > nextCode Then nextCode = n
                    Next
                    Dim own As Boolean = pInTransaction AndAlso Not InTransaction
                    If own Then StartTransaction("InsertManager " & _Table)
                    Try
                        For Each row In _Rows
                            nextCode += 1
                            Dim code As String = nextCode.ToString(CultureInfo.InvariantCulture)
                            SQLExec("INSERT INTO " & QuoteIdent(_Table) & " (""Code"", ""Name"", " & row.Key & ") VALUES ('" & code & "', '" & code & "', " & row.Value & ")")
                        Next
                        If own Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                    Catch
                        If own Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        Throw
                    End Try
                    _Rows.Clear()
                End Sub
            End Class
        End Class
    End Class
#End Region

#Region "UI"
    Public Class UI
        Public Class ComboBox
            ''' <summary>Fills a combo box of a SAP client form with a query's rows (value = 1st column, description = 2nd).</summary>
            Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pSQL As String, Optional ByVal pAddEmpty As Boolean = False)
                Dim cb As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox)
                Clear(cb)
                If pAddEmpty Then cb.ValidValues.Add("", "")
                For Each r In QueryRows(pSQL)
                    Dim v As String = ValueToString(r(0))
                    Dim d As String = If(r.Length > 1, ValueToString(r(1)), v)
                    cb.ValidValues.Add(v, d)
                Next
            End Sub

            ''' <summary>Removes every valid value of a SAP client combo box.</summary>
            Public Shared Sub Clear(ByVal pCombo As SAPbouiCOM.ComboBox)
                While pCombo.ValidValues.Count > 0
                    pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                End While
            End Sub
        End Class

        Public Class Forms
            ''' <summary>Sets a SAP client form's size, kept within the client's desktop.</summary>
            Public Shared Sub Resize(ByVal pForm As SAPbouiCOM.Form, ByVal pWidth As Integer, ByVal pHeight As Integer)
                If SBOapp IsNot Nothing Then
                    pWidth = Math.Min(pWidth, SBOapp.Desktop.Width)
                    pHeight = Math.Min(pHeight, SBOapp.Desktop.Height)
                End If
                If pWidth > 0 Then pForm.Width = pWidth
                If pHeight > 0 Then pForm.Height = pHeight
            End Sub
        End Class

        Public Class Grid
            ''' <summary>Makes every column of a SAP client grid editable or read-only.</summary>
            Public Shared Sub EditableAllColumns(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEditable As Boolean)
                For i As Integer = 0 To pGrid.Columns.Count - 1
                    pGrid.Columns.Item(i).Editable = pEditable
                Next
            End Sub
        End Class
    End Class
#End Region

#Region "ADO"
    ''' <summary>Catalogue checks on an ADO connection to SBOcomp's server (ADOcnSBO).</summary>
    Public Class ADO
        Public Shared ADOcnSBO As ADODB.Connection

        ''' <summary>True when the view exists in the database.</summary>
        Public Shared Function ViewExists(ByVal pDataBase As String, ByVal pName As String) As Boolean
            Return ObjectExists(pDataBase, pName, "VIEW")
        End Function

        ''' <summary>True when the stored procedure exists in the database.</summary>
        Public Shared Function ProcExists(ByVal pDataBase As String, ByVal pName As String) As Boolean
            Return ObjectExists(pDataBase, pName, "PROCEDURE")
        End Function

        Private Shared Function ObjectExists(ByVal pDataBase As String, ByVal pName As String, ByVal pKind As String) As Boolean
            If ADOcnSBO Is Nothing Then Throw New InvalidOperationException("SBOTools.ADO.ADOcnSBO n'est pas initialisé.")
            Dim sqls As New List(Of String)
            If IsB1HVersion Then
                sqls.Add(If(pKind = "VIEW", "SELECT ""SCHEMA_NAME"", ""VIEW_NAME"" FROM ""SYS"".""VIEWS""", "SELECT ""SCHEMA_NAME"", ""PROCEDURE_NAME"" FROM ""SYS"".""PROCEDURES"""))
            Else
                sqls.Add("SELECT ""ROUTINE_CATALOG"", ""ROUTINE_NAME"" FROM " & QuoteIdent(pDataBase) & ".INFORMATION_SCHEMA.ROUTINES WHERE ""ROUTINE_TYPE"" = '" & pKind & "'")
                If pKind = "VIEW" Then sqls(0) = "SELECT ""TABLE_CATALOG"", ""TABLE_NAME"" FROM " & QuoteIdent(pDataBase) & ".INFORMATION_SCHEMA.VIEWS"
            End If
            ' The SQLite file of the stand-in server: views in sqlite_master, no stored procedures.
            sqls.Add("SELECT '', ""name"" FROM " & QuoteIdent(pDataBase) & ".sqlite_master WHERE ""type"" = '" & pKind.ToLowerInvariant() & "'")
            Dim lastErr As Exception = Nothing
            For Each s In sqls
                Try
                    Dim rs As ADODB.Recordset = ADOcnSBO.Execute(s)
                    Dim found As Boolean = False
                    While Not rs.EOF
                        If String.Equals(CStr(rs.Fields(1).Value), pName, StringComparison.OrdinalIgnoreCase) AndAlso
                           (Not IsB1HVersion OrElse String.Equals(CStr(rs.Fields(0).Value), pDataBase, StringComparison.OrdinalIgnoreCase)) Then found = True
                        rs.MoveNext()
                    End While
                    rs.Close()
                    Return found
                Catch ex As Exception
                    lastErr = ex
                End Try
            Next
            Throw New Exception("Lecture du catalogue de " & pDataBase & " impossible : " & lastErr.Message, lastErr)
        End Function
    End Class
#End Region

#Region "ParamsStdO1 (DEEE / SORECOP per item)"
    ''' <summary>Eco-fees kept on each item: DEEE in OITM.U_OPT1_DEEE, SORECOP in OITM.U_OPT1_SORECOP (unit amounts),
    ''' charged on documents as the additional expense (freight) named "DEEE" / "SORECOP".</summary>
    Public Class ParamsStdO1
        Public Enum en_ParamStdO1Type
            DEEE = 1
            SORECOP = 2
            en_DEEE = 1
            en_SORECOP = 2
        End Enum

        Private Shared Function FieldOf(ByVal t As en_ParamStdO1Type) As String
            Return If(t = en_ParamStdO1Type.DEEE, "OPT1_DEEE", "OPT1_SORECOP")
        End Function

        ''' <summary>Code of the additional expense (freight) named like the fee, -1 when there is none.</summary>
        Public Shared Function GetFretCode(ByVal pType As en_ParamStdO1Type) As Integer
            Dim name As String = If(pType = en_ParamStdO1Type.DEEE, "DEEE", "SORECOP")
            For Each r In QueryRows("SELECT ""ExpnsCode"", ""ExpnsName"" FROM ""OEXD""")
                If ValueToString(r(1)).Trim().StartsWith(name, StringComparison.OrdinalIgnoreCase) Then Return CInt(r(0))
            Next
            Return -1
        End Function

        Private Shared Function ItemAmount(ByVal pItemCode As String, ByVal pType As en_ParamStdO1Type) As Double
            If String.IsNullOrEmpty(pItemCode) Then Return 0
            Dim oItm As SAPbobsCOM.Items = CType(Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
            Try
                If Not oItm.GetByKey(pItemCode) Then Return 0
                Dim v As Object = oItm.UserFields.Fields.Item("U_" & FieldOf(pType)).Value
                If v Is Nothing OrElse IsDBNull(v) OrElse CStr(v) = "" Then Return 0
                Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Finally
                ReleaseCom(oItm)
            End Try
        End Function

        Public Shared Function GetDEEEPriceForItm(ByVal pItemCode As String) As Double
            Return ItemAmount(pItemCode, en_ParamStdO1Type.DEEE)
        End Function

        Public Shared Function GetSORECOPPriceForItm(ByVal pItemCode As String) As Double
            Return ItemAmount(pItemCode, en_ParamStdO1Type.SORECOP)
        End Function

        Public Shared Function GetDEEEAmountForItm(ByVal pItemCode As String, ByVal pQuantity As Double) As Double
            Return Math.Round(GetDEEEPriceForItm(pItemCode) * pQuantity, 6)
        End Function

        Public Shared Function GetSORECOPAmountForItm(ByVal pItemCode As String, ByVal pQuantity As Double) As Double
            Return Math.Round(GetSORECOPPriceForItm(pItemCode) * pQuantity, 6)
        End Function

        ''' <summary>Adds OITM.U_OPT1_DEEE when missing.</summary>
        Public Shared Sub CheckInstallDEEE()
            CheckItemField(en_ParamStdO1Type.DEEE, "DEEE (montant unitaire)")
        End Sub

        ''' <summary>Adds OITM.U_OPT1_SORECOP when missing.</summary>
        Public Shared Sub CheckInstallSORECOP()
            CheckItemField(en_ParamStdO1Type.SORECOP, "SORECOP (montant unitaire)")
        End Sub

        Private Shared Sub CheckItemField(ByVal pType As en_ParamStdO1Type, ByVal pDescription As String)
            If UDFExists("OITM", FieldOf(pType)) Then Return
            Dim oFld As SAPbobsCOM.UserFieldsMD = CType(Comp().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oFld.TableName = "OITM"
            oFld.Name = FieldOf(pType)
            oFld.Description = pDescription
            oFld.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oFld.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            If oFld.Add() <> 0 Then Throw New Exception("Création du champ OITM." & FieldOf(pType) & " : " & Comp().GetLastErrorDescription())
            ReleaseCom(oFld)
        End Sub
    End Class
#End Region

End Module

End Namespace
