Imports IXVINOR_ClassLib

Partial Public Class EnvoisRequeteDefinition

    ''' <summary>
    ''' Creates what Execute uses when SaveDatetimeLastSend is on: the user table
    ''' "@OPT1_EDI_CSVDATE" (fields CSVSendName and DateTime) in the company of the connection Cnx,
    ''' and its row for DatetimeSaveName. Returns False on an error, described in LastError*.
    ''' </summary>
    Public Function Install() As Boolean
        LastErrorSource = ""
        LastErrorCode = 0
        LastErrorDescription = ""
        Try
            If Not SaveDatetimeLastSend Then Return True
            Dim oComp As SAPbobsCOM.Company = GetGSCnx(Cnx).CompanyDI
            IXVINOR_SBOClass.SBOTools.SBOcomp = oComp
            If Not IXVINOR_SBOClass.SBOTools.UDTExists("OPT1_EDI_CSVDATE") Then
                Dim oUdt As SAPbobsCOM.UserTablesMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUdt.TableName = "OPT1_EDI_CSVDATE"
                oUdt.TableDescription = "B1-EDI : Date envoi CSV"
                oUdt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If oUdt.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUdt) : Throw New Exception(oComp.GetLastErrorDescription)
                modFileFormatTools.ReleaseComObject(oUdt)
            End If
            AddField(oComp, "CSVSendName", "Nom de l'envoi CSV", SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
            AddField(oComp, "DateTime", "Date/heure du dernier envoi", SAPbobsCOM.BoFieldTypes.db_Date, 0)

            ExecuteSQLParams(GetGSCnx(Cnx).ADOCnx, "Insert into ""@OPT1_EDI_CSVDATE"" (""Code"", ""Name"", ""U_CSVSendName"") " & _
                             " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0')  as varchar(8)), cast(coalesce(max(cast(""Code"" as integer)+1),'0')  as varchar(8)), ? from ""@OPT1_EDI_CSVDATE"" " & _
                             " having not exists (Select 1 from ""@OPT1_EDI_CSVDATE"" where ""U_CSVSendName""=?)", DatetimeSaveName, DatetimeSaveName)
            Return True
        Catch ex As Exception
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Execute traces its steps with a detail level (3 to 6, the scale of the formats' AddLog): they go to
    ''' the formats' level log, not to the event log, whose entry types these numbers are not.
    ''' </summary>
    Private Shared Sub AddLog(ByVal pStr As String, ByVal pLevel As Integer)
        modFileFormatTools.AddLog(pStr, pLevel)
    End Sub

    Private Sub AddField(ByVal oComp As SAPbobsCOM.Company, ByVal pName As String, ByVal pDescription As String, ByVal pType As SAPbobsCOM.BoFieldTypes, ByVal pSize As Integer)
        If IXVINOR_SBOClass.SBOTools.UDFExists("OPT1_EDI_CSVDATE", pName) Then Return
        Dim oFld As SAPbobsCOM.UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        oFld.TableName = "OPT1_EDI_CSVDATE"
        oFld.Name = pName
        oFld.Description = pDescription
        oFld.Type = pType
        If pSize > 0 Then oFld.Size = pSize
        If oFld.Add <> 0 Then modFileFormatTools.ReleaseComObject(oFld) : Throw New Exception(oComp.GetLastErrorDescription)
        modFileFormatTools.ReleaseComObject(oFld)
    End Sub

End Class
