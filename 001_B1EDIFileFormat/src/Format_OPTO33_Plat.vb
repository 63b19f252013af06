' Exports SAP Business One documents as flat files to the OPTO33 norm and keeps a log row per
' execution with the running exported total. CheckInstall creates the log user table, its fields,
' a partner field on OINV and an index on it. CheckSQLInstall adds a stored procedure that copies
' the customer's FatherCard into that field. For each document, GenereDoc writes the file from the
' SQL template ReqSql_OPTO33_Plat.sql, and CommitExport then updates the log and runs the
' procedure. GenereDoc reports failures through LastErrorString rather than by throwing.
Option Explicit On
Imports System.IO
Imports IXVINOR_SBOClass

Public Class Format_OPTO33_Plat
    Inherits clsFileFormatType

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Registers the format under the ID OPTO33_Plat, with export enabled and import and master
    ''' data disabled.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        isExportable = True
        isImportable = False
        isConcatenable = True
        isMasterDataEnabled = False
        FormatID = "OPTO33_Plat"
        FormatName = "Fichier plat norme OPTO33"

    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each object is created only when absent, so the method can run repeatedly. The base install
    ''' runs first, and SBOTools.SBOcomp is pointed at this company so that the existence checks and
    ''' CreateIndex act on it.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        Dim Err As Integer = 0

        MyBase.CheckInstall(oCompany)

        SBOTools.SBOcomp = oCompany

        'Vérification de la structure de la table Entête OINV
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        'Creation de la table de log
        If (SBOTools.UDTExists("IXVINOR_O33_LOGS") = False) Then
            ' The table is created without an object type. SQL then reaches it as
            ' [@IXVINOR_O33_LOGS], and its fields as U_ID and U_TotalExport, as CommitExport does.
            Dim oUDT As SAPbobsCOM.UserTablesMD
            oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_O33_LOGS"
            oUDT.TableDescription = "B1-EDI : Log d'export OPTO 33"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Every failed Add releases the COM metadata object before throwing, and passes on the
            ' company's last error description.
            If oUDT.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDT)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDT)
        End If

        ' U_ID holds the execution number, which is the key CommitExport uses to find the one log
        ' row per execution.
        If (SBOTools.UDFExists("IXVINOR_O33_LOGS", "ID") = False) Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_O33_LOGS"
            oUDF.Name = "ID"
            oUDF.Description = "Numéro de l'export"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUDF.EditSize = 10
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
            oUDF = Nothing

        End If

        ' U_TotalExport accumulates the DocTotal of each document committed without error during
        ' the execution.
        If (SBOTools.UDFExists("IXVINOR_O33_LOGS", "TotalExport") = False) Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_O33_LOGS"
            oUDF.Name = "TotalExport"
            oUDF.Description = "Montant de l'Export"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)

            oUDF = Nothing

        End If

        ' Becomes U_IXVINOR_O33_Part in SQL, and the stored procedure fills it with the partner's
        ' FatherCard.
        If (SBOTools.UDFExists("OINV", "IXVINOR_O33_Part") = False) Then
            oUDF = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OINV"
            oUDF.Name = "IXVINOR_O33_Part"
            oUDF.Description = "Centrale Export EDI"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 50
            If oUDF.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUDF)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUDF)
            oUDF = Nothing

        End If


        If (SBOTools.IndexExists("OINV", "IO33_Part") = False) Then
            ' CreateIndex returns non-zero on failure, which is turned into an exception carrying
            ' the company's last error.
            Err = SBOTools.CreateIndex("OINV", "IO33_Part", "IXVINOR_O33_Part", False)
            If Err <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer l'index 'IO33_Part' pour la table 'OINV' : " & oCompany.GetLastErrorDescription)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the database name from SBOTools.SBOcomp, which CheckInstall sets, so CheckInstall is
    ''' expected to run first. The procedure is only created when missing; nothing drops or alters
    ''' it, so editing the body below does not change an existing installation.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        SBOTools.ADO.ADOcnSBO = cn

        If SBOTools.ADO.ProcExists(SBOTools.SBOcomp().CompanyDB, "OPT1_EDI033_spPostExport") = False Then
            ' For ObjType 13 the procedure updates OINV, and for 14 it updates ORIN. In each case
            ' it sets U_IXVINOR_O33_Part to the FatherCard found in OCRD for the document's
            ' CardCode. Any other object type changes nothing.
            cn.Execute("CREATE PROCEDURE OPT1_EDI033_spPostExport (@ObjType int, @DocEntry int)  " & vbNewLine & _
                        "as " & vbCrLf & _
                        "begin " & vbCrLf & _
                        "IF @ObjType = 13  " & vbCrLf & _
                        vbTab & "Update OINV  " & vbCrLf & _
                        vbTab & "Set U_IXVINOR_O33_Part= " & vbCrLf & _
                        vbTab & vbTab & "(Select T0.FatherCard  " & vbCrLf & _
                        vbTab & vbTab & "from OCRD T0  " & vbCrLf & _
                        vbTab & vbTab & "inner join OINV T1 on T1.CardCode=T0.CardCode  " & vbCrLf & _
                        vbTab & vbTab & "where T1.DocEntry=@DocEntry)  " & vbCrLf & _
                        vbTab & "where DocEntry =@DocEntry " & vbCrLf & _
                        " " & vbCrLf & _
                        "IF @ObjType = 14 " & vbCrLf & _
                        vbTab & "Update ORIN  " & vbCrLf & _
                        vbTab & "Set U_IXVINOR_O33_Part= " & vbCrLf & _
                        vbTab & vbTab & "(Select T0.FatherCard  " & vbCrLf & _
                        vbTab & vbTab & "from OCRD T0  " & vbCrLf & _
                        vbTab & vbTab & "inner join ORIN T1 on T1.CardCode=T0.CardCode  " & vbCrLf & _
                        vbTab & vbTab & "where T1.DocEntry=@DocEntry)  " & vbCrLf & _
                        vbTab & "where DocEntry =@DocEntry " & vbCrLf & _
                        " " & vbCrLf & _
                        "END")
        End If
    End Sub

#Region "export"

    ''' <summary>
    ''' Builds the flat file for one document and records its name in Item(0). CommitExport is
    ''' expected to follow for the same document.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)

        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter = Nothing

        Dim sDoquery As String

        Try
            'Lecture du Sql spécifique

            sr = New StreamReader(My.Application.Info.DirectoryPath & "\ReqSql_OPTO33_Plat.sql")
            sDoquery = sr.ReadToEnd
            sr.Close()
            sr = Nothing

            Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Both substitutions are plain, case-sensitive text replacements of every occurrence.
            ' CLng turns "0042" into 42, and a non-numeric entry throws into the Catch.
            sDoquery = sDoquery.Replace("Latable", DocType.TableName)
            sDoquery = sDoquery.Replace("@DocEntry", CLng(DocEntry).ToString)


            oRs.DoQuery(sDoquery)

            ' The query runs before the file is opened, so an empty result throws "Aucune lignes
            ' générées" and no file is created.
            If oRs.EoF Then Throw New ExceptionSysteme("Aucune lignes générées")

            'Ouverture du fichier à produire
            Dim _filename As String = Me.NumeroExecution.ToString & Me.NumeroDocument.ToString.PadLeft(8, "0") & ".edi"
            ' The name is the execution number followed by the document number padded to eight
            ' digits: execution 3 and document 45 give 300000045.edi; the file is overwritten and
            ' written as ISO-8859-1.
            sw = New StreamWriter(Me.DirectoryName & "\" & _filename, False, System.Text.Encoding.GetEncoding("iso-8859-1"))

            Do While Not oRs.EoF

                ' An empty FileLine deletes the partial file and throws, and the message names the
                ' row's Ligne column.
                If oRs.Fields.Item("FileLine").Value.ToString = "" Then
                    sw.Close()
                    sw = Nothing
                    System.IO.File.Delete(Me.DirectoryName & "\" & _filename)
                    Throw New ExceptionSysteme("La Ligne " & oRs.Fields.Item("Ligne").Value.ToString & " a renvoyé une valeur non valide")
                End If

                ' The #InterChangeRef# and #MessageNum# tokens take the same counters as the file
                ' name, without padding.
                sw.WriteLine(oRs.Fields.Item("FileLine").Value.ToString.Replace("#InterChangeRef#", Me.NumeroExecution.ToString).Replace("#MessageNum#", Me.NumeroDocument.ToString))
                oRs.MoveNext()
            Loop
            sw.Close()

            ' The file name is stored only once every line has been written.
            Me.Item(0) = _filename

        Catch ex As Exception
            ' The exception is swallowed: File is cleared, the message goes to LastErrorString,
            ' and any open writer is closed.
            File.Clear()
            LastErrorString = ex.Message
            If sw IsNot Nothing Then
                sw.Close()
                sw = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the base commit first, with errorString empty when the export succeeded. It then makes
    ''' sure a log row exists for the current execution; only on success does it add the document's
    ''' total and run the post-export procedure.
    ''' </summary>
    Public Overrides Sub CommitExport(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String, Optional ByVal errorString As String = "")
        Dim oRs As SAPbobsCOM.Recordset
        MyBase.CommitExport(oComp, DocType, DocEntry, errorString)

        oRs = CType(oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        ' The execution number is concatenated into the SQL as a bare number.
        oRs.DoQuery("Select Code from [@IXVINOR_O33_LOGS] where U_ID=" & Me.NumeroExecution.ToString)

        If oRs.EoF Then
            ' A new row takes the largest existing Code, read as an integer, plus one, and uses it
            ' for both Code and Name: a maximum of 7 gives '8'.
            oRs.DoQuery("Select MAx(cast(Code as integer)) from [@IXVINOR_O33_LOGS] ")
            If oRs.EoF Then
                ' Code and Name '0' are used when the maximum query returns no row.
                oRs.DoQuery("Insert into [@IXVINOR_O33_LOGS] (Code, Name, U_ID) values ('0','0'," & Me.NumeroExecution.ToString & ")")
            Else
                Dim l As Integer
                l = oRs.Fields.Item(0).Value + 1
                oRs.DoQuery("Insert into [@IXVINOR_O33_LOGS] (Code, Name, U_ID) values ('" & l.ToString & "','" & l.ToString & "'," & Me.NumeroExecution.ToString & ")")
            End If
        End If

        ' A failed export still gets its execution row, but it adds nothing to the total and does
        ' not tag the document.
        If errorString = "" Then
            ' The header table is "O" plus DocType.TableName, so INV gives OINV, while GenereDoc
            ' substitutes TableName without the prefix. isnull makes a missing document or a null
            ' total count as 0.
            Dim s As String = "Select DocTotal from O" & DocType.TableName & " where DocEntry =" & CLng(DocEntry).ToString
            oRs.DoQuery("Update [@IXVINOR_O33_LOGS] Set U_TotalExport=isnull(U_TotalExport,0)+isnull((" & s & "),0) where U_ID=" & Me.NumeroExecution.ToString)
            ' Passes the object type and the normalised entry to the procedure, which acts only
            ' for types 13 and 14.
            s = "EXEC OPT1_EDI033_spPostExport " & DocType.ObjType & "," & CLng(DocEntry).ToString
            oRs.DoQuery(s)
        End If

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

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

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
