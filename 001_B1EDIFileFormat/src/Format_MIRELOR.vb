''' <summary>
''' Format de fichier pour Le Club Optic Libre
''' </summary>
''' <remarks></remarks>
Public Class Format_MIRELOR
    Inherits clsFileFormatType

#Region "Attributes"

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Constructeur par défaut définissant l'ID et nom du format
    ''' </summary>
    Public Sub New()
        MyBase.New()

        FormatID = "TXT_COL"
        FormatName = "CLUB OPTIC LIBRE"


        'Import possible ?
        isExportable = True
        isImportable = False
        ' This lets ConcatFiles merge the per-document files into one header file and one lines
        ' file.
        isConcatenable = True

        'Import des articles possibles  ? (false par defaut)
        '(Uniquement pour les formats qui inclus la définitio de l'item dans un fichier d'import sans qu'il existe dans SAP)
        isMasterDataEnabled = False
    End Sub

    ''' <summary>
    ''' Propriété du format définissant si il gère les TVA importées. Les taxes importées ne sont pas gérées actuellement par ce format de fichier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False ' Pas de génération de TVA importées
        End Get
    End Property

#End Region

#Region "Export"

    ''' <summary>
    ''' Génération du document
    ''' </summary>
    ''' <param name="oComp">Société cible</param>
    ''' <param name="DocType">Type de document</param>
    ''' <param name="DocEntry">Identifiant du document à exporter</param>
    ''' <remarks></remarks>
    Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Dim fileWriter As IO.StreamWriter
        Dim fileReader As IO.StreamReader = Nothing

        fileWriter = Nothing

        Dim fileNameE As String = DocType.TypeCourt & DocEntry.ToString & "-ENTETE.TXT"
        Dim FileNameL As String = DocType.TypeCourt & DocEntry.ToString & "-LIGNE.TXT"
        Dim oRset As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            ' The SQL templates are read from the application folder. A missing file raises an
            ' error that is caught below.
            fileReader = New IO.StreamReader(My.Application.Info.DirectoryPath & "\ReqSql_COL_Entete.sql")
            Dim sReq As String = fileReader.ReadToEnd
            fileReader.Close()
            fileReader = Nothing

            ' This is a plain text replacement, so every occurrence of "LaTable" in the template
            ' is changed, including inside longer words.
            sReq = sReq.Replace("LaTable", DocType.TableName)
            ' CLng rejects a non-numeric DocEntry before it reaches the SQL text, so only a whole
            ' number is substituted.
            sReq = sReq.Replace("@DocEntry", CLng(DocEntry).ToString)

            oRset.DoQuery(sReq)

            ' With no rows, the error is raised before any header file is created.
            If oRset.EoF Then
                Throw New ExceptionSysteme("Aucune lignes générées")
            End If

            ' Existing files with the same name are overwritten, in ISO-8859-15 encoding.
            fileWriter = New IO.StreamWriter(DirectoryName & "\" & fileNameE, False, System.Text.Encoding.GetEncoding("iso-8859-15"))

            While Not oRset.EoF
                ' An empty row aborts the export and deletes the partly written file, so no
                ' incomplete header file is left behind.
                If oRset.Fields.Item("Document").Value.ToString = "" Then
                    fileWriter.Close()
                    fileWriter = Nothing

                    IO.File.Delete(DirectoryName & "\" & fileNameE)
                    Throw New ExceptionSysteme("La Ligne " & oRset.Fields.Item("Document").Value.ToString & " a renvoyé une valeur non valide")
                End If
                fileWriter.WriteLine(oRset.Fields.Item("Document").Value.ToString)
                oRset.MoveNext()
            End While

            fileWriter.Close()

            ' The header file name goes at index 0 and the lines file name at index 1.
            Me(0) = fileNameE

            fileReader = New IO.StreamReader(My.Application.Info.DirectoryPath & "\ReqSql_COL_Lignes.sql")
            sReq = fileReader.ReadToEnd
            fileReader.Close()
            fileReader = Nothing

            sReq = sReq.Replace("LaTable", DocType.TableName)
            sReq = sReq.Replace("@DocEntry", CLng(DocEntry).ToString)

            oRset.DoQuery(sReq)

            If oRset.EoF Then
                Throw New ExceptionSysteme("Aucune lignes générées")
            End If

            fileWriter = New IO.StreamWriter(DirectoryName & "\" & FileNameL, False, System.Text.Encoding.GetEncoding("iso-8859-15"))

            While Not oRset.EoF
                ' Same rule as for the header: an empty line value deletes the partial lines file
                ' and stops the export.
                If oRset.Fields.Item("LigneDocument").Value.ToString = "" Then
                    fileWriter.Close()
                    fileWriter = Nothing

                    IO.File.Delete(DirectoryName & "\" & FileNameL)
                    Throw New ExceptionSysteme("La Ligne " & oRset.Fields.Item("LigneDocument").Value.ToString & " a renvoyé une valeur non valide")
                End If
                fileWriter.WriteLine(oRset.Fields.Item("LigneDocument").Value.ToString)
                oRset.MoveNext()
            End While

            fileWriter.Close()

            Me(1) = FileNameL

            ' The COM recordset is released on both the success path and the error path.
            modFileFormatTools.ReleaseComObject(oRset)

        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRset)
            File.Clear()

            LastErrorString = ex.Message

            If Not fileWriter Is Nothing Then
                fileWriter.Close()
                fileWriter = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Renvoie le sujet du mail utilisé
    ''' </summary>
    ''' <param name="oComp">Société</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function GetMailSubject(ByRef oComp As SAPbobsCOM.Company)
        Return "Relevé"
    End Function

    ''' <summary>
    ''' Renvoie le message du mail
    ''' </summary>
    ''' <param name="ExpNum">Numéro de l'exportation</param>
    ''' <param name="oComp">Société</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function GetMailMessage(ByRef ExpNum As Integer, ByRef oComp As SAPbobsCOM.Company, ByVal docCourt As String)

        'Record est une table SAP => Obligatoire pourles requetes
        Dim oRset As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim sReq As String =
            "SELECT U_CodeFourCli FROM OCRD WHERE CardName = 'CLUB OPTIC LIBRE'"

        ' The supplier code is read from the first row returned for that exact CardName.
        oRset.DoQuery(sReq)

        ' The period is the current year and month followed by "01" when docCourt is "FC" and "02"
        ' for any other type, so a run in March on "FC" gives the year followed by "0301".
        Dim oMessage As Object = "Fournisseur : " & oRset.Fields.Item("U_CodeFourCli").Value.ToString() & vbCrLf _
        & "Relevé : " & Format(Now, "yyyyMM") + IIf(docCourt = "FC", "01", "02")

        modFileFormatTools.ReleaseComObject(oRset)

        Return oMessage

    End Function

    ''' <summary>
    ''' Concatène tous les fichiers du dossier
    ''' </summary>
    ''' <remarks></remarks>
    Overrides Sub ConcatFiles()

        Dim fileNameE As String = "ENTETE.TXT"
        Dim fileNameL As String = "LIGNE.TXT"

        ' Both merged files are created, overwriting any earlier run, before the directory is
        ' listed.
        Dim fileWriterE As New IO.StreamWriter(Dir & "\" & fileNameE, False, System.Text.Encoding.GetEncoding("iso-8859-15"))
        Dim fileWriterL As New IO.StreamWriter(Dir & "\" & fileNameL, False, System.Text.Encoding.GetEncoding("iso-8859-15"))

        Try

        ' The per-document names are dropped so that only the two merged files are listed
        ' afterwards.
        File.Clear()

        For Each Fichier As String In IO.Directory.GetFiles(Dir)
            ' The "ENTETE" test runs first, so a name containing both words is merged into the
            ' header file. Per-document files end in "-ENTETE.TXT" or "-LIGNE.TXT", which is what
            ' routes them here.
            If Fichier.Contains("ENTETE") Then

                ' Slashes are normalised on both sides so the comparison does not depend on the
                ' separator style of the path.
                If IO.Path.Combine(Dir, fileNameE).Replace("/", "\") <> Fichier.Replace("/", "\") Then
                    Using fileReader As New System.IO.StreamReader(Fichier, System.Text.Encoding.GetEncoding("iso-8859-15"))
                        fileWriterE.Write(fileReader.ReadToEnd)
                    End Using
                End If

            ElseIf Fichier.Contains("LIGNE") Then

                If IO.Path.Combine(Dir, fileNameL).Replace("/", "\") <> Fichier.Replace("/", "\") Then

                    Using fileReader As New System.IO.StreamReader(Fichier, System.Text.Encoding.GetEncoding("iso-8859-15"))
                        fileWriterL.Write(fileReader.ReadToEnd)
                    End Using
                End If

            End If

        Next

        Finally
            fileWriterE.Close()
            fileWriterL.Close()
        End Try

        ' After the clear, Count is 0 and then 1, so the header file ends at index 0 and the lines
        ' file at index 1.
        Me(File.Count) = fileNameE
        Me(File.Count) = fileNameL
    End Sub

#End Region

#Region "Import"

    ''' <summary>
    ''' Renvoie le nombre de documents dans le fichier
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DocCount() As Integer
        ' Every import member throws because isImportable is False.
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Extraction des donnees d'un document dans le repertoire de destination
    ''' </summary>
    ''' <param name="DirDest"></param>
    ''' <param name="docNum">Numéro du document dans le fichier</param>
    ''' <remarks></remarks>

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Sub

    ''' <summary>
    ''' Renvoie le numéro de ligne du document de base à partir du numéro de ligne dans le fichier
    ''' </summary>
    ''' <param name="FileLineNumber">Numéro de ligne dans le fichier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Renvoie le document de base du document
    ''' </summary>
    ''' <param name="ocomp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Renvoie la quantité du document de base
    ''' </summary>
    ''' <param name="FileLineNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Renvoie le type de documents de la ligne
    ''' </summary>
    ''' <param name="i">Numéro de ligne à traiter</param>
    ''' <param name="oComp">Société</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Renvoie le numéro externe du document dans le cas d'un import
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetExtNum() As String
        ' Unlike the other import members, this one returns an empty string instead of throwing.
        Return ""
    End Function

    ''' <summary>
    ''' Renvoie le code article de la ligne sélectionnée
    ''' </summary>
    ''' <param name="FileLineNumber">Numéro de ligne à traiter</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Renvoie le nombre de lignes du document traité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetLinesCount() As Integer
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

    ''' <summary>
    ''' Renvoie la quantité de la ligne du fichier
    ''' </summary>
    ''' <param name="FileLineNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New ExceptionSysteme("Ce format n'est pas un format d'import")
    End Function

#End Region

#Region "FichiersClients"

    ''' <summary>
    ''' Génération des données de bases dans les fichiers fournis
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        ' Master data is not supported in either direction, matching isMasterDataEnabled = False.
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub


    ''' <summary>
    ''' Import des données de base arrivées 
    ''' </summary>
    ''' <param name="oComp"></param>
    ''' <param name="CptOk"></param>
    ''' <param name="cptErr"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New ExceptionSysteme("Ce format ne gère pas l'import/export de données de bases")
    End Sub

#End Region

End Class
