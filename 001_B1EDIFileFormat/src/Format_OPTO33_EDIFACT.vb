' Exports one SAP Business One document as an EDIFACT file to the OPTO33 norm, and refuses every
' import and master-data operation with an exception. GenereDoc loads a SQL template from
' ReqSql_OPTO33_EDIFACT.sql, next to the executable, and fills in the document's table and entry.
' It then writes each returned FileLine row to a file named from the inherited NumeroExecution and
' NumeroDocument counters. Errors are not rethrown but stored in LastErrorString, so callers must
' check it after each call.
Option Explicit On
Imports System.IO
Imports System.Data.SqlClient
Imports IXVINOR_SBOClass


Public Class Format_OPTO33_EDIFACT
    Inherits clsFileFormatType


    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Registers the format under the ID OPTO33_EFACT, with export enabled and import and master
    ''' data disabled.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        isExportable = True
        isImportable = False


        isConcatenable = True

        isMasterDataEnabled = False
        FormatID = "OPTO33_EFACT"
        FormatName = "EDIFACT Norme OPTO33"

    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

#Region "export"

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter = Nothing

        Dim sDoquery As String

        Try
            'Lecture du Sql spécifique

            sr = New StreamReader(My.Application.Info.DirectoryPath & "\ReqSql_OPTO33_EDIFACT.sql")
            sDoquery = sr.ReadToEnd
            sr.Close()
            sr = Nothing
            Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Both substitutions are plain, case-sensitive text replacements of every occurrence;
            ' CLng normalises the entry, so "0042" becomes 42, and a non-numeric entry throws into
            ' the Catch.
            sDoquery = sDoquery.Replace("Latable", DocType.TableName)
            sDoquery = sDoquery.Replace("@DocEntry", CLng(DocEntry).ToString)

            'Ouverture du fichier à produire
            Dim _filename As String = Me.NumeroExecution.ToString & Me.NumeroDocument.ToString.PadLeft(8, "0") & ".edi"
            ' The name is the execution number followed by the document number padded to eight
            ' digits: execution 15 and document 123 give 1500000123.edi; an existing file is
            ' overwritten, and the text is written as ISO-8859-1.
            sw = New StreamWriter(Me.DirectoryName & "\" & _filename, False, System.Text.Encoding.GetEncoding("iso-8859-1"))

            oRs.DoQuery(sDoquery)


            ' Rows are written in query order; if the query returns no rows, the file is still
            ' created empty and its name is recorded.
            Do While Not oRs.EoF

                ' An empty FileLine aborts the whole document: the partial file is closed and
                ' deleted before throwing, and the message names the row's Segment column.
                If oRs.Fields.Item("FileLine").Value.ToString = "" Then
                    sw.Close()
                    sw = Nothing
                    System.IO.File.Delete(Me.DirectoryName & "\" & _filename)
                    Throw New ExceptionSysteme("Le Segment " & oRs.Fields.Item("Segment").Value.ToString & " a renvoyé une valeur non valide")
                End If

                ' The same two counters fill the #InterChangeRef# and #MessageNum# tokens, here
                ' without padding.
                sw.WriteLine(oRs.Fields.Item("FileLine").Value.ToString.Replace("#InterChangeRef#", Me.NumeroExecution.ToString).Replace("#MessageNum#", Me.NumeroDocument.ToString))
                oRs.MoveNext()
            Loop
            sw.Close()

            Me.Item(0) = _filename

        Catch ex As Exception
            ' The exception is swallowed: the inherited File member is cleared, the message is
            ' kept in LastErrorString, and any open writer is closed.
            File.Clear()
            LastErrorString = ex.Message
            If sw IsNot Nothing Then
                sw.Close()
                sw = Nothing
            End If
        End Try
    End Sub
#End Region

#Region "import"
    ''' <summary>
    ''' Every import entry point throws except GetExtNum, which returns an empty string.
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


    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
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

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function DocCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)

        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Sub
#End Region

#Region "masterdata"
    ''' <summary>
    ''' Master data is disabled, so both directions throw.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub
#End Region

End Class
