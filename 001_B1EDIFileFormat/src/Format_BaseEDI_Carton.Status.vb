' Reads and changes the EDI status of an import header row kept in a separate import database, and
' reads a price-display query setting from a parameter table. Each method builds its SQL with the
' database name from buildImportDBName and runs it through a Recordset. When IsB1HVersion is set,
' the `db..table` qualifier is rewritten to `db.table`. Each method releases the Recordset on both
' the success and failure paths. Errors are shown on the status bar, or turned into an empty
' string, and are not rethrown.
Imports IXVINOR_ClassLib, System.Xml

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Changer de statut"

    Private Sub ChangeStatusImport(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal entryB1EDI As Integer, ByVal status As Integer, Optional ByVal pLogs As String = "")
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim dbname As String = buildImportDBName(sbocomp)
            ' Status 1 also sets AccuseB1EDI (TRUE under IsB1HVersion, 1 otherwise) and logs
            ' "Refus manuel : " plus pLogs, cut to 200 characters by LEFT. Any other status writes
            ' an empty log and leaves AccuseB1EDI untouched.
            Dim sSql As String = "UPDATE """ & dbname & """..""Import_Entete"" SET " & _
                """StatusB1EDI"" = " & status.ToString & ", " + _
                IIf(status = 1, """AccuseB1EDI"" = " + _
                IIf(IsB1HVersion, True.ToString.ToUpper, "1") + ", ", "") + _
                """LogsB1EDI"" = LEFT('" + Objets.StrClean(IIf(status = 1, "Refus manuel : " & pLogs, ""), False) + "', 200) WHERE ""EntryB1EDI"" = " + entryB1EDI.ToString
            ' Only the qualifier before Import_ is replaced, so dots inside the log text stay
            ' unchanged.
            If IsB1HVersion Then sSql = sSql.Replace("""" & dbname & """..""Import_", """" & dbname & """.""Import_")
            AddLog("ChangeStatusImport : " & sSql, 5)
            oRs.DoQuery(sSql)
            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            sboApp.SetStatusBarMessage(AppName & " Base : ChangeStatus : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

#End Region

#Region "Verification de mise à jour d'un entete d'importation"

    Private Function CheckIfDocCanBeUpdated(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal entryB1EDI As Integer) As Boolean
        Dim functionReturnValue As Boolean = False

        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim dbname As String = buildImportDBName(sbocomp)
            Dim sSql As String = "SELECT ""StatusB1EDI"" from """ & dbname & """..""Import_Entete""  WHERE ""EntryB1EDI"" = " & entryB1EDI.ToString
            If IsB1HVersion Then sSql = sSql.Replace("..", ".")
            AddLog("IsDocCanBeUpdated : " & sSql, 5)
            oRs.DoQuery(sSql)
            If Not oRs.EoF Then
                ' Statuses 5 and 3 block the update. A missing row, or a failed query, also leaves
                ' the result False.
                If (oRs.Fields.Item(0).Value <> 5 AndAlso oRs.Fields.Item(0).Value <> 3) Then functionReturnValue = True
            End If
            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            sboApp.SetStatusBarMessage(AppName & " Base : CheckIfDocCanBeUpdated : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        ' This message is shown for every False result, including query errors and missing rows.
        If Not functionReturnValue Then
            sboApp.SetStatusBarMessage(AppName & " Données modifiées par un autre utilisateur. Recharger le document avant de le mettre à jour", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End If

        Return functionReturnValue
    End Function

#End Region

#Region "Requete de paramétrage d'affichage de prix"

    ''' <summary>
    ''' Returns U_ReqPrix from the first row of the parameter table. Returns an empty string when
    ''' the table is empty or the query fails.
    ''' </summary>
    Public Shared Function getRFPrix(Optional ByRef sboApp As SAPbouiCOM.Application = Nothing, Optional ByRef sbocomp As SAPbobsCOM.Company = Nothing) As String
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim sSql As String = "SELECT ""U_ReqPrix"" FROM ""@IXVINOR_EDI_PARAMBASE"""
            oRs.DoQuery(sSql)
            If Not oRs.EoF Then
                sSql = oRs.Fields.Item("U_ReqPrix").Value.ToString()
                modFileFormatTools.ReleaseComObject(oRs)
                Return sSql
            Else
                modFileFormatTools.ReleaseComObject(oRs)
                Return ""
            End If
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            Return ""
        End Try
    End Function

#End Region

End Class
