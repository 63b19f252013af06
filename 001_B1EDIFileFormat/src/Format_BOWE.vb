' Defines an export-only file format that turns a purchase order into a text file, with one line
' per row returned by a database function. Installation registers metadata and a formatted search,
' then creates the export function on HANA only. GenereDoc queries that function for one document
' entry and writes the rows in ISO-8859-1 into DirectoryName. It records the file name in the
' first Item slot, or clears File and sets LastErrorString on failure. Import and master-data
' members throw, except GetExtNum, which returns an empty string.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Public Class Format_BOWE
    Inherits clsFileFormatType

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Of the capability flags, only export and concatenation are enabled.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        isExportable = True
        isImportable = False
        isConcatenable = True
        isMasterDataEnabled = False
        FormatID = "BOWE"
        FormatName = "BOWE"
    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\" & "Format_BOWE.o1umd")
        ' The saved query lists purchase order lines that are not closed and whose unitMsr has no
        ' matching Name in the unit table, or whose match has an empty Code.
        SBOTools.CheckFormatedSearch("IXVINOR_B1EDI", "BOWE : Lignes commandes achats avec unité de mesures invalides", "SELECT ""DocEntry"", ""LineNum"", ""VisOrder"", ""LineStatus"" FROM POR1 ""ligne"" LEFT JOIN ""@OPT1_EDI_BOWE_UM"" ""unites"" ON ""unites"".""Name"" = ""ligne"".""unitMsr"" WHERE COALESCE(""unites"".""Code"", '') = '' AND ""ligne"".""LineStatus"" <> 'C' ;")

    End Sub

    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        ' The function is created only when absent. On a non-HANA server, a missing function stops
        ' the installation with an exception.
        If Not ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_EDI_BOWE_fnExportCommandeAchat", SBOTools.SBOcomp.DbServerType) Then
            If IsB1HVersion Then
                cn.Execute(My.Resources.resFormat_BOWE_HANA.CreateFunction_Orders)
            Else
                Throw (New Exception("Le format BOWE n'est pas géré avec MSSQL"))
            End If
        End If

    End Sub
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Dim strSQL As String
        Dim strFileName As String
        Dim sw As StreamWriter = Nothing

        Try

            ' CLng throws on a non-numeric DocEntry before any query runs. The Catch then reports
            ' it through LastErrorString.
            strSQL = "SELECT * FROM ""OPT1_EDI_BOWE_fnExportCommandeAchat""(" & CLng(DocEntry).ToString & ")"

            'Run request
            Dim Rst As SAPbobsCOM.Recordset
            Rst = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Rst.DoQuery(strSQL)
            ' An empty result is treated as an error, so no empty file is produced.
            If Rst.EoF Then
                Throw New ExceptionSysteme("Aucune lignes générées")
            End If

            Dim r As DateTime = DateTime.Now

            ' For example, DocEntry 123 gives ORD000123_ plus a 12-digit
            ' year-month-day-hour-minute stamp and .inh. Two exports of the same document in the
            ' same minute overwrite each other, since the writer does not append.
            strFileName = "ORD" & DocEntry.ToString.PadLeft(6, "0") & "_" & r.Year.ToString.PadLeft(4, "0") & r.Month.ToString.PadLeft(2, "0") & r.Day.ToString.PadLeft(2, "0") & r.Hour.ToString.PadLeft(2, "0") & r.Minute.ToString.PadLeft(2, "0") & ".inh"

            sw = New StreamWriter(DirectoryName & "\" & strFileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))

            'Process request
            While Not Rst.EoF
                'Enregistrement de la ligne dans le fichier
                If Rst.Fields.Item("ligne").Value.ToString = "" Then
                    ' An empty ligne value aborts the whole export. The partial file is closed and
                    ' deleted before throwing, so no truncated file is left behind.
                    sw.Close()
                    sw = Nothing
                    System.IO.File.Delete(DirectoryName & "\" & strFileName)
                    Throw New ExceptionSysteme("La Ligne " & (Rst.Fields.Item("Ligne").Value.ToString) & " a renvoyé une valeur non valide")
                End If
                sw.WriteLine(Rst.Fields.Item("ligne").Value.ToString)

                Rst.MoveNext()
            End While

            sw.Close()

            ' The file name is stored only after every line is written and the writer is closed.
            Me.Item(0) = strFileName

        Catch ex As Exception
            ' Errors are not rethrown. File is emptied, the message goes to LastErrorString, and
            ' an open writer is closed, so callers must inspect these after the call.
            File.Clear()
            LastErrorString = ex.Message
            If sw IsNot Nothing Then sw.Close() : sw = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Every import-side member throws, because the constructor marks the format as not importable.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    Public Overrides Function GetLinesCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    ''' <summary>
    ''' Unlike the other import-side members, this returns an empty string instead of throwing.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        Return ""

    End Function

    Public Overrides Function DocCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Sub

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")

    End Function

    ''' <summary>
    ''' The master-data members throw, matching the master-data flag being off in the constructor.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

End Class
