' Loads a source file, either delimited text or one of three XML layouts, into an in-memory grid
' of numbered columns and rows. BKFileLoad copies that grid, and TranscoddedLoad copies a typed,
' transcoded version of it, into a timestamped temporary table on SAP HANA or SQL Server; each
' fills a caller-supplied container by selecting from that table and then drops it. LoadFile sends
' each file to a format loader, and every loader fills ListOfColdefinition and ListOfFileRow only
' through addColumn, colName, addRow and RowValue. GetValue computes a field value from one grid
' row using literals, column placeholders, cached SQL lookups or cached recoding tables, and
' GenereErrorFile exports the transcoded rows whose key is marked ERREUR in a preview container.
' The constructor overwrites the shared SBOTools.SBOcomp, which SQLCnx swaps only for the duration
' of one call.
Imports System.Xml
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.ADOTools

Partial Public MustInherit Class clsObjectForBaseRef
    ''Class de base Permettant l'import/Export des données de base

#Region "Formats et Import de fichiers"

    ''' <summary>
    ''' Selects the loader LoadFile calls: Separateur for delimited text, Xml_ByValues for one child
    ''' element per field, Xml_ByAttributes for one attribute per field, and Xml_ByXPath for row and
    ''' field paths read from SAP user tables.
    ''' </summary>
    Public Enum Ref_Format
        Separateur
        Xml_ByValues
        Xml_ByAttributes
        Xml_ByXPath
    End Enum

    ''' <summary>
    ''' Settings handed to LoadFile, where only the fields read by the chosen format matter:
    ''' Separateur, HasColName and startdata are used only for delimited text, and XPathParamName
    ''' only for Xml_ByXPath, where it is the Code of the XPath parameter rows.
    ''' </summary>
    Public Structure str_FileFormat
        Public format As Ref_Format
        Public Separateur As String
        Public HasColName As Boolean
        ''' <summary>
        ''' One-based number of the first physical line holding data; LoadFile_Separator turns it
        ''' into a zero-based index, so 0 and 1 behave the same.
        ''' </summary>
        Public startdata As Integer
        Public XPathParamName As String
    End Structure


#Region "Variables"

    '***************************************************************************************
    'Type    : Propriété 
    'Name    : 
    'Aim     :Acces à la connextion objet SBo et aux fonctions DB
    '***************************************************************************************
    Friend AdocnSBO As ADODB.Connection
    Friend sbocomp As SAPbobsCOM.Company
    ''' <summary>
    ''' True when the company database server is SAP HANA; it chooses between HANA SQL (SYS.TABLES,
    ''' COLUMN tables, FROM DUMMY, prepared inserts) and SQL Server (sys.tables, SqlBulkCopy) in
    ''' every loading method.
    ''' </summary>
    Friend isB1HVersion As Boolean = False
    Friend AppName As String

    '***************************************************************************************
    'Type     : Propriété 
    'Name     : LastImportErrors
    'Aim      : Retour des erreurs importées dans SAP
    '--------------------------------------------------------------------------------------
    Public LastImportErrors As String

    '***************************************************************************************
    'Type    : Variable 
    'Name    : dbB1Name
    'Aim     : Nom de la base SAP
    '***************************************************************************************
    Protected dbB1Name As String

    '***************************************************************************************
    'Type    : Variable 
    'Name    : dbDVTCName
    'Aim     : dbB1Name & "_DVTC"
    '***************************************************************************************
    Protected dbDVTCName As String

    '***************************************************************************************
    'Type    : Variable 
    'Name    : _SQLCnx
    'Aim     : Connexion direct à la base SQL
    '***************************************************************************************
    Protected _SQLCnx As System.Data.SqlClient.SqlConnection = Nothing
#End Region

    ''' <summary>
    ''' Created on first read and reused afterwards. GetSQLDataConnexion is called while the shared
    ''' SBOTools.SBOcomp temporarily holds this instance's company, and the previous value is
    ''' restored at once, so other users of the shared field see no lasting change. Both uses of
    ''' this connection are in SQL Server branches.
    ''' </summary>
    Protected ReadOnly Property SQLCnx() As SqlClient.SqlConnection
        Get
            If _SQLCnx Is Nothing Then
                Dim Tmp As SAPbobsCOM.Company = SBOTools.SBOcomp
                SBOTools.SBOcomp = sbocomp
                _SQLCnx = SBOTools.GetSQLDataConnexion
                SBOTools.SBOcomp = Tmp
            End If
            Return _SQLCnx
        End Get
    End Property


    ''' <summary>
    ''' Keeps the company and the ADO connection used by every later query, and derives the HANA
    ''' flag and the database names from the company. It also overwrites the shared
    ''' SBOTools.SBOcomp, so the most recently constructed instance decides which company shared
    ''' SBOTools calls see, apart from the temporary swap in SQLCnx.
    ''' </summary>
    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As dlg_SetStatusBar)
        Me.sbocomp = pComp
        isB1HVersion = pComp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
        dbB1Name = Me.sbocomp.CompanyDB

        dbDVTCName = dbB1Name & "_DVTC"
        Me.AppName = pAppName
        Me.AdocnSBO = pAdocn
        Me.SetStatusBar = pSetStatusBar
        IXVINOR_SBOClass.SBOTools.SBOcomp = pComp
    End Sub

    '***************************************************************************************
    'Type    : Doc 
    'Name    : 
    'Aim     : Message strandard affiché dans la barre de status
    '          Le Message est en fait géré par l'application hote
    'Prm     : Le texte et la gravité du message
    '***************************************************************************************
    Public Delegate Sub dlg_SetStatusBar(ByVal pMessage As String, ByVal pIsError As Boolean)
    ''' <summary>
    ''' BKFileLoad, TranscoddedLoad and GetValue invoke this delegate without checking for Nothing,
    ''' so the host has to supply a handler.
    ''' </summary>
    Public SetStatusBar As dlg_SetStatusBar


#Region "Gestion de la collection des colones de fichier"
    '***********************************************************************************
    'Name    : addColumn
    'Aim     : Creation d'une nouvelle colonne dans le fichier cible
    '***********************************************************************************
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée :
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie : Retourne le numero de colonne
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------

    Protected ListOfColdefinition As New Hashtable  ' Libellé des colonnes du fichier Source 
    ''' <summary>
    ''' ListOfFileRow maps a row number to a Hashtable of column number to value, and
    ''' ListOfColdefinition maps a column number to its name. Both numbers come from the current
    ''' Count and nothing removes entries, so the keys run from 0 to Count-1 without gaps. The index
    ''' loops in GetColNum, BKFileLoad and GetFileValues rely on this. Empty values are never
    ''' stored, so a missing column key means an empty cell.
    ''' </summary>
    Protected ListOfFileRow As New Hashtable        ' Liste des lignes du fichier source de type Hashtable 

    ''' <summary>
    ''' Gives a new column the next number and a placeholder label: with three columns defined, the
    ''' call returns 3, labelled "Col no 3". Callers rename it through colName when the source
    ''' supplies a name; unnamed delimited files keep these labels, which then become database
    ''' column names in BKFileLoad.
    ''' </summary>
    Public Function addColumn() As Integer
        Dim NewColNum As Integer = ListOfColdefinition.Count
        ListOfColdefinition.Add(NewColNum, "Col no " & NewColNum.ToString())
        Return NewColNum
    End Function

    ''' <summary>
    ''' Scans the columns in order and returns the first one whose stored name equals the trimmed
    ''' argument, or -1 when none does. Because colName trims on store, " Code " and "Code" find the
    ''' same column. The XML loaders cache the results per load in colNums, so this scan is not
    ''' repeated for every cell.
    ''' </summary>
    Public Function GetColNum(ByVal colName As String) As Integer
        Dim i As Integer
        For i = 0 To ListOfColdefinition.Count - 1
            If ListOfColdefinition.Item(i) = colName.Trim Then Return i
        Next
        Return -1
    End Function

    Public ReadOnly Property ColCount() As Integer
        Get
            Return ListOfColdefinition.Count
        End Get
    End Property

    ''' <summary>
    ''' Reading an unknown column number returns Nothing. Writing to a number that addColumn never
    ''' created is silently ignored, so a column must exist before it can be named; the stored name
    ''' is trimmed.
    ''' </summary>
    Default Public Property colName(ByVal ColNum As Integer) As String
        Get
            Return ListOfColdefinition.Item(ColNum)
        End Get
        Set(ByVal value As String)
            If Not ListOfColdefinition.ContainsKey(ColNum) Then Exit Property
            ListOfColdefinition.Remove(ColNum)
            ListOfColdefinition.Add(ColNum, value.Trim)
        End Set
    End Property

    ''' <summary>
    ''' Adds an empty row with the next number and returns that number, which callers then pass to
    ''' RowValue.
    ''' </summary>
    Public Function addRow() As Integer
        Dim NumNewRow As Integer = ListOfFileRow.Count
        ListOfFileRow.Add(NumNewRow, New Hashtable())
        Return NumNewRow
    End Function

    ''' <summary>
    ''' Reading returns Nothing both for a missing row and for a column never set in that row.
    ''' </summary>
    Public Property RowValue(ByVal ColNum As Integer, ByVal RowNum As Integer) As Object
        Get
            If ListOfFileRow.ContainsKey(RowNum) Then
                Dim tmp As Hashtable = ListOfFileRow.Item(RowNum)
                Return tmp.Item(ColNum)
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' Empty text is dropped rather than stored, and in Visual Basic Nothing also compares
            ' equal to an empty string, so Nothing is dropped too; readers therefore treat an
            ' absent key as an empty cell. Setting a value on a row number that addRow did not
            ' create is ignored.
            If value = "" Then Exit Property
            If Not ListOfFileRow.ContainsKey(RowNum) Then Exit Property
            Dim Tmp As Hashtable = ListOfFileRow.Item(RowNum)
            ' The same Hashtable object is removed and added back under the same row number, so
            ' the only net change is the replaced cell.
            ListOfFileRow.Remove(RowNum)
            If Tmp.ContainsKey(ColNum) Then Tmp.Remove(ColNum)
            Tmp.Add(ColNum, value)
            ListOfFileRow.Add(RowNum, Tmp)
        End Set
    End Property

#End Region

    '***************************************************************************************
    'Type     : Méthode
    'Name     : LoadFile
    'Aim      : Chargement d'un fichier 
    'Retour   : "OK" si pas d'erreur
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée :pFileName = fichier à charger, pFileFormat = format du fichier (separateur uniquement parametré si fichier avec separateur)
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie :
    '***************************************************************************************
    Public Function LoadFile(ByVal pFileName As String, ByVal pFileFormat As str_FileFormat) As String

        Try
            ' Drops the cached clsMapps, so MappageDefinition builds a new one on its next read.
            ' Nothing here clears ListOfColdefinition or ListOfFileRow, so rows from this load are
            ' numbered after any rows already held.
            _MappageDefinition = Nothing
            Select Case pFileFormat.format
                Case Ref_Format.Separateur
                    Return LoadFile_Separator(pFileName, pFileFormat.Separateur, pFileFormat.HasColName, pFileFormat.startdata)
                Case Ref_Format.Xml_ByValues
                    Return LoadFile_XmlByValue(pFileName)
                Case Ref_Format.Xml_ByAttributes
                    Return LoadFile_XmlByAttribute(pFileName)
                Case Ref_Format.Xml_ByXPath
                    Return LoadFile_XmlByXPath(pFileName, pFileFormat.XPathParamName)
                Case Else
            End Select
            ' Reached only for a value outside the four enum members; the caller gets this text
            ' instead of "OK".
            Return "Format inconnu"
        Catch ex As Exception
            ' The loaders return their own exceptions as text, so this handler sees only other
            ' errors; it shows them in a message box and then rethrows the same exception.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            Throw
        End Try
    End Function

    '***************************************************************************************
    'Type     : Methode     
    'Name     : LoadFile_XmlByValue
    'Aim      : Chargement d'un fichier Xml
    'Retour   : "OK" si pas d'erreur
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée :
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie :
    '***************************************************************************************
    Private Function LoadFile_XmlByValue(ByVal pFileName As String) As String

        Dim xdoc As New XmlDocument
        ' With no resolver, Load does not fetch external resources the document refers to, such as
        ' an external DTD or external entities.
        xdoc.XmlResolver = Nothing
        Try
            xdoc.Load(pFileName)
            Dim colNums As New Dictionary(Of String, Integer)
            ' Each child node of the root element is one row, and each child element of that row
            ' is one field named by its tag. For example,
            ' <Items><Item><Code>A1</Code><Qty>5</Qty></Item></Items> gives row 0 with Code = A1
            ' and Qty = 5. Field order may differ between rows because columns are matched by
            ' name.
            For Each xlig As XmlNode In xdoc.DocumentElement.ChildNodes
                Dim numLig As Integer = addRow()
                For Each XChamp As XmlNode In xlig.ChildNodes
                    Dim numCol As Integer
                    ' colNums caches name-to-column lookups for this load. On a miss, GetColNum is
                    ' tried first, so a name already present, for example from an earlier load,
                    ' reuses its column; only an unknown name creates a new one.
                    If colNums.ContainsKey(XChamp.Name) Then
                        numCol = colNums(XChamp.Name)
                    Else
                        numCol = GetColNum(XChamp.Name)
                        If numCol = -1 Then
                            numCol = addColumn()
                            colName(numCol) = XChamp.Name
                        End If
                        colNums.Add(XChamp.Name, numCol)
                    End If
                    ' An empty element has an empty InnerText, which RowValue does not store.
                    RowValue(numCol, numLig) = XChamp.InnerText
                Next
            Next


        Catch ex As Exception
            ' Any failure, including malformed XML, is returned as message plus stack trace, and
            ' rows added before the failure stay in the grid.
            Return ex.Message & vbCrLf & ex.StackTrace
        End Try
        Return "OK"
    End Function


    ''' <summary>
    ''' Chargement d'un fichier en mémoire depuis un fichier XML
    ''' </summary>
    ''' <param name="pFileName"></param>
    '''<returns>OK si Ok et sinon message erreeur</returns>
    ''' <remarks></remarks>
    Private Function LoadFile_XmlByAttribute(ByVal pFileName As String) As String

        Dim xdoc As New XmlDocument
        xdoc.XmlResolver = Nothing
        Try
            xdoc.Load(pFileName)
            Dim colNums As New Dictionary(Of String, Integer)
            For Each xlig As XmlNode In xdoc.DocumentElement.ChildNodes
                Dim numLig As Integer = addRow()
                ' Same flow as LoadFile_XmlByValue, except that each attribute of a row node is a
                ' field: <Items><Item Code="A1" Qty="5"/></Items> gives Code = A1 and Qty = 5.
                For Each XChamp As XmlAttribute In xlig.Attributes
                    Dim numCol As Integer
                    If colNums.ContainsKey(XChamp.Name) Then
                        numCol = colNums(XChamp.Name)
                    Else
                        numCol = GetColNum(XChamp.Name)
                        If numCol = -1 Then
                            numCol = addColumn()
                            colName(numCol) = XChamp.Name
                        End If
                        colNums.Add(XChamp.Name, numCol)
                    End If
                    RowValue(numCol, numLig) = XChamp.InnerText
                Next
            Next


        Catch ex As Exception
            Return ex.Message & vbCrLf & ex.StackTrace
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Chargement d'un fichier en mémoire depuis un fichier XML
    ''' </summary>
    ''' <param name="pFileName"></param>
    '''<returns>OK si Ok et sinon message erreeur</returns>
    ''' <remarks></remarks>
    Private Function LoadFile_XmlByXPath(ByVal pFileName As String, ByVal pXPathParamName As String) As String

        Dim xdoc As New XmlDocument
        xdoc.XmlResolver = Nothing
        Try
            xdoc.Load(pFileName)
            ' No prefixes are registered in this manager, so the configured XPath expressions can
            ' use only unprefixed names.
            Dim namespaceMgr As XmlNamespaceManager = New XmlNamespaceManager(xdoc.NameTable)
            Dim colNums As New Dictionary(Of String, Integer)
            Dim sqlstr As String
            Dim dtColParams As DataTable
            Dim dtFieldParams As DataTable
            Dim XMLRows As XmlNodeList

            ' Reads the row XPath from @IXVINOR_DVT_XMLXPATH by Code, with the parameter name
            ' passed through StrClean before it goes into the quoted literal. A missing parameter,
            ' or a path matching no nodes, raises an exception that the outer Catch returns as the
            ' message.
            sqlstr = "SELECT ""U_XPathCollection"" FROM ""@IXVINOR_DVT_XMLXPATH"" WHERE ""Code"" = '" & StrClean(pXPathParamName, False) & "'"
            dtColParams = QueryToDataTable(AdocnSBO, sqlstr, "")
            If dtColParams.Rows.Count = 0 Then Throw New Exception("Le paramètre XML XPATH """ & pXPathParamName & """ n'existe pas dans SAP")

            ' Only the first column of the first returned row is used, and it is evaluated from
            ' the document node.
            XMLRows = xdoc.SelectNodes(dtColParams.Rows(0)(0), namespaceMgr)
            If XMLRows.Count = 0 Then Throw New Exception("Pas de données trouvé pour le paramétrage XPATH """ & pXPathParamName & """")

            ' Each row of @IXVINOR_DVT_XMLXPATHL with the same Code defines one output column:
            ' U_Field gives its name and U_XPath a path evaluated relative to each matched row
            ' node. With no such rows, grid rows are still added but stay empty.
            sqlstr = "SELECT ""U_Field"", ""U_XPath"" FROM ""@IXVINOR_DVT_XMLXPATHL"" WHERE ""Code"" = '" & StrClean(pXPathParamName, False) & "'"
            dtFieldParams = QueryToDataTable(AdocnSBO, sqlstr, "")

            ' For every matched node and every field definition, the field's column is found or
            ' created by name and the value stored; new columns follow the order in which the
            ' query returns the field rows.
            For Each Xmlr As XmlNode In XMLRows
                Dim numLig As Integer = addRow()
                For Each drCol As DataRow In dtFieldParams.Rows
                    Dim numCol As Integer
                    Dim colName As String = drCol("U_Field")
                    If colNums.ContainsKey(colName) Then
                        numCol = colNums(colName)
                    Else
                        numCol = GetColNum(colName)
                        If numCol = -1 Then
                            numCol = addColumn()
                            Me.colName(numCol) = colName
                        End If
                        colNums.Add(colName, numCol)
                    End If
                    Dim strvalue As String = ""
                    Try
                        ' XmlNode.Value is null for element nodes, so U_XPath must select an
                        ' attribute or text node, such as @code or name/text(), to yield a value.
                        ' An element match, no match or an XPath error leaves the cell empty
                        ' instead of stopping the load.
                        Dim Xmln As XmlNode = Xmlr.SelectSingleNode(drCol("U_XPath"), namespaceMgr)
                        If Xmln IsNot Nothing Then strvalue = Xmln.Value
                    Catch ex As Exception

                    End Try
                    RowValue(numCol, numLig) = strvalue

                Next

            Next


        Catch ex As Exception
            Return ex.Message & vbCrLf & ex.StackTrace
        End Try
        Return "OK"
    End Function

    '***************************************************************************************
    'Type     : Fonction/Methode
    'Name     : LoadFile_Separator
    'Aim      : Chargement d'un fichier depuis un fichier avec séparateur
    'Retour   : "OK" si pas d'erreur
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée :pFileName = fichier à charger, pSeparateur = separateur
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie :
    '***************************************************************************************
    Private Function LoadFile_Separator(ByVal pFileName As String, ByVal pSeparateur As String, ByVal pHasColName As Boolean, ByVal pStartdata As Integer) As String
        Dim docImportStream As System.IO.StreamReader = Nothing
        Dim docImport As String
        Dim ReadTimeouse, SplitTimeouse, SetValueTimeouse As Double

        Try

            Dim separatorName As String = pSeparateur
            Dim Starddata As Integer = pStartdata
            ' Turns the one-based start line into the zero-based index compared with currentlignum
            ' below; 0 and 1 both give 0. For example, pStartdata = 3 gives 2, so the first two
            ' physical lines are skipped.
            If Starddata > 0 Then Starddata -= 1
            ' The token {TAB} in the settings stands for a tab separator.
            If separatorName = "{TAB}" Then separatorName = vbTab


            '1. Charger le fichier en mémoire
            docImportStream = New System.IO.StreamReader(pFileName, System.Text.Encoding.GetEncoding("iso-8859-1"))

            ' The whole file is read at once as ISO-8859-1 and then parsed from the in-memory
            ' string.
            docImport = docImportStream.ReadToEnd
            docImportStream.Close()
            docImportStream = Nothing
            ' Runs only for files containing CRLF. Every CRLF is parked as ^cr, any lone LF left
            ' becomes ^lf, then ^cr turns back into CRLF. A bare LF inside a value therefore no
            ' longer splits the line for ReadLine, and it is restored to LF when the value is
            ' stored. Files using only LF skip this whole block, including the quote removal.
            If docImport.Contains(vbCrLf) Then
                docImport = docImport.Replace(vbCrLf, "^cr")
                docImport = docImport.Replace(vbLf, "^lf")
                docImport = docImport.Replace("^cr", vbCrLf)
                ' Removes a double quote placed directly after or before a separator, or before a
                ' line break, which strips the quotes around inner and last fields: with ";" as
                ' separator, A;"B x";C becomes A;B x;C. A quote before the first field of a line,
                ' or elsewhere in a value, is kept, and a separator inside a quoted value still
                ' splits it.
                docImport = docImport.Replace(separatorName & """", separatorName)
                docImport = docImport.Replace("""" & separatorName, separatorName)

                docImport = docImport.Replace("""" & vbCrLf, vbCrLf)
            End If

            Dim strReader As New System.IO.StringReader(docImport)
            Dim currentlignum As Integer = 0
            Dim currentline As String = strReader.ReadLine()
            'Creation des colonnes 
            If currentline = "" Then Return "Le fichier est vide"

            ' With a header, the first line names the columns, and Starddata is raised to at least
            ' 1 so the header is never loaded as data. Every header field is named after its text,
            ' with ^lf turned back into LF.
            If pHasColName Then
                Dim numcol, numColPrm As Integer
                If Starddata = 0 Then Starddata = 1


                For i As Integer = 0 To currentline.Split(separatorName).Length - 1
                    numcol = addColumn()
                    If Starddata >= 1 Then
                        Dim colName As String = currentline.Split(separatorName)(i).Replace("^lf", vbLf)
                        numColPrm = 2
                        Dim newColName As String = colName & _
                                                (Function() If(numColPrm = 2, "", "(" & (numColPrm - 1).ToString & ")"))()
                        ' Duplicate header names get a numeric suffix: the first "Price" keeps its
                        ' name, the second becomes "Price(2)" and a third "Price(3)". This keeps
                        ' every name distinct for GetColNum and for the temporary table columns
                        ' built from them.
                        While GetColNum(newColName) > -1
                            newColName = colName & "(" & numColPrm.ToString & ")"
                            numColPrm += 1
                        End While
                        Me.colName(numcol) = newColName
                    End If

                Next
            Else
                ' Without a header, the columns are counted from the first line and keep their
                ' "Col no N" labels; that first line is then also loaded as data, because
                ' currentline still holds it.
                For i As Integer = 0 To currentline.Split(separatorName).Length - 1
                    addColumn()
                Next
            End If
            Dim d As Date = Now

            ' A single column means the separator never occurred in the first line.
            If ColCount = 1 Then
                strReader.Close()
                Return "Le fichier ne semble pas utiliser le séparateur défini en paramètre."
            End If

            If pHasColName Then currentlignum += 1
            Dim vals() As String
            If pHasColName Then currentline = strReader.ReadLine()
            ReadTimeouse = 0
            SplitTimeouse = 0
            SetValueTimeouse = 0
            While Not currentline Is Nothing
                d = Now
                vals = currentline.Split(separatorName)
                ReadTimeouse += (Now - d).TotalMilliseconds
                If Starddata <= currentlignum Then
                    d = Now
                    Dim NumNewRow As Integer = addRow()
                    SplitTimeouse += (Now - d).TotalMilliseconds

                    ' Every data line must split into exactly ColCount values; the first mismatch
                    ' ends the load with this message, and the rows loaded so far stay in the
                    ' grid.
                    If vals.Length <> ColCount Then
                        strReader.Close()
                        Return "Le fichier ne semble pas cohérent. Le nombre de colonne entre les lignes est différents. Cela arrive souvent lorsque le séparateur utlisé pour séparer les colonnes est utilisé dans les valeurs"
                    End If
                    For sn As Integer = 0 To vals.Length - 1
                        d = Now
                        ' Each value is stored with ^lf turned back into LF; empty values are
                        ' dropped by RowValue.
                        RowValue(sn, NumNewRow) = vals(sn).Replace("^lf", vbLf)
                        SetValueTimeouse += (Now - d).TotalMilliseconds
                    Next
                End If
                d = Now
                currentline = strReader.ReadLine
                currentlignum += 1
                ReadTimeouse += (Now - d).TotalMilliseconds
            End While
            strReader.Close()
        Catch ex As Exception
            Return ex.Message & vbCrLf & ex.StackTrace
        End Try
        Return "OK"
    End Function

    '***************************************************************************************
    'Type     : Méthode
    'Name     : BKFileLoad
    'Aim      : Chargement du fichier en mémoire en le sauvegarde temporaire dans SAP
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie :Le recordSet contenant les données importées (Pour execuer une requete sur la sauvegarde temporaire et récupérer les données dans le recordset
    '***************************************************************************************
#Region "BKP"
    ''' <summary>
    ''' Copies the whole grid into a temporary table with one ntext column per grid column, named
    ''' after the column names. It then runs a select on that table into pContainer through
    ''' ContainerExecuteQuery, and Finally drops the table. Errors are shown on the status bar and
    ''' in a message box and are not rethrown, so the caller gets no exception on failure.
    ''' </summary>
    Public Sub BKFileLoad(ByRef pContainer As Object)

        Dim objInsertRecordSet As ADOTools.Statement

        'Création d une table temporaire si le recordset existe 
        Dim sql As New System.Text.StringBuilder("")
        Dim sqlInsert As String = ""
        Dim sqlselect As String = ""

        Dim sqlValues As String = ""
        Dim isEmpty As Boolean = True
        ' The name is a fixed prefix plus a timestamp to the second; the cleanup below drops every
        ' table carrying that prefix before this one is created.
        Dim TmpTable As String = "OPT1_DVTC_BASEREF_TMP_FILE_" & Format(Now, "yyyyMMddHHmmss")
        Dim NumPrmInsert As Integer = 0

        Dim dt As New DataTable
        Try
            Dim rs As ADODB.Recordset
            ' Leftover tables from earlier runs are found in the company schema, through
            ' SYS.TABLES on HANA or sys.tables on SQL Server, and dropped one by one.
            If isB1HVersion Then
                rs = AdocnSBO.Execute("SELECT ""TABLE_NAME"" FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & StrClean(Me.sbocomp.CompanyDB, False) & "' AND ""TABLE_NAME"" LIKE  'OPT1_DVTC_BASEREF_TMP_FILE_%'")
            Else
                rs = AdocnSBO.Execute("SELECT name FROM """ & StrClean(Me.sbocomp.CompanyDB, False) & """.""sys"".""tables"" WHERE ""name"" Like 'OPT1_DVTC_BASEREF_TMP_FILE_%'")
            End If
            Do Until rs.EOF
                AdocnSBO.Execute("DROP TABLE """ + rs.Fields(0).Value + """")
                rs.MoveNext()
            Loop
            rs.Close()
            ' HANA gets a COLUMN table; SQL Server gets a plain table.
            sql.Append("CREATE " + IIf(isB1HVersion, "COLUMN", "") + " TABLE " + TmpTable + " (")
            sqlInsert = "Insert Into " & TmpTable & " ("
            sqlselect = "SELECT "
            Dim t As Date = Now
            Dim FieldList As New Collection
            Dim FieldListCollum As New Dictionary(Of String, Integer)
            ' Traiter et charger chaque Ligne
            For i As Integer = 0 To ListOfFileRow.Count - 1
                For j As Integer = 0 To ListOfColdefinition.Count - 1
                    If j <> 0 Then
                        sql.Append(",")
                        sqlInsert &= ", "
                        sqlselect &= ", "
                        sqlValues &= ","
                    End If
                    dt.Columns.Add(ListOfColdefinition.Item(j).ToString, GetType(String))
                    ' FieldListCollum maps a column name to its parameter position, and FieldList
                    ' holds positions 0 to n-1 for the prepared statement. Both Dictionary.Add and
                    ' DataTable.Columns.Add throw on a repeated name, so column names must be
                    ' distinct.
                    FieldListCollum.Add(ListOfColdefinition.Item(j).ToString, FieldListCollum.Count)
                    FieldList.Add(FieldList.Count)
                    sql.Append("""" & StrClean(ListOfColdefinition.Item(j).ToString, False) & """" & " ntext")
                    sqlInsert &= """" & StrClean(ListOfColdefinition.Item(j).ToString, False) & """"
                    sqlselect &= "[""" & StrClean(ListOfColdefinition.Item(j).ToString, False) & """]"
                    sqlValues &= "?"

                Next
                sqlselect &= " from dummy "
                sqlInsert &= ")"

                AdocnSBO.Execute(sql.ToString & ")")
                isEmpty = False
                Exit For
            Next

            ' On HANA every row is inserted through a prepared statement registered as
            ' TMPLOADFILE, replacing any statement left under that name.
            If isB1HVersion Then
                If Statement.Exists("TMPLOADFILE") Then Statement.remove("TMPLOADFILE")
                objInsertRecordSet = ADOTools.Statement.Add("TMPLOADFILE", sqlInsert & " VALUES (" & sqlValues & ")", AdocnSBO, FieldList, 60)
            End If


            Dim sqlBulk As New System.Text.StringBuilder("")
            Dim ValueCount As Integer = 0
            For i As Integer = 0 To ListOfFileRow.Count - 1
                Dim SQLINS As New System.Text.StringBuilder(sqlselect)
                Dim NewRow As DataRow = dt.NewRow
                Dim Row As Hashtable = New Hashtable()
                'Contruction de la ligne
                If ListOfFileRow.ContainsKey(i) Then Row = ListOfFileRow.Item(i)
                For j As Integer = 0 To ListOfColdefinition.Count - 1

                    ' Row.Item(j) is Nothing for an empty cell because RowValue never stores empty
                    ' text. On HANA the parameter is bound as Nothing and the template marker
                    ' becomes null; on SQL Server the DataRow cell stays DBNull.
                    If Row.Item(j) = Nothing Then
                        If isB1HVersion Then
                            SQLINS.Replace("[""" & StrClean(ListOfColdefinition.Item(j).ToString, False) & """]", "null")
                            objInsertRecordSet.SetParams(FieldListCollum.Item(ListOfColdefinition.Item(j).ToString), Nothing)
                        End If
                    Else
                        If isB1HVersion Then
                            ' On HANA the value is bound as the parameter and is also written into
                            ' the template after StrClean.
                            SQLINS.Replace("[""" & StrClean(ListOfColdefinition.Item(j).ToString, False) & """]", " '" & StrClean(Row.Item(j), False) & "'")
                            objInsertRecordSet.SetParams(FieldListCollum.Item(ListOfColdefinition.Item(j).ToString), Row.Item(j))
                        Else
                            ' On SQL Server every value is cut to its first 4000 characters before
                            ' the bulk copy.
                            NewRow.Item(ListOfColdefinition.Item(j)) = Left(Row.Item(j), 4000)
                        End If
                    End If
                Next

                If isB1HVersion Then
                    sqlBulk.Append(IIf(ValueCount > 0, " UNION ALL " & vbCrLf, "") + SQLINS.ToString())
                End If
                ValueCount += 1
                Dim PacketInsert As Integer = 1
                ' PacketInsert is 1, so on HANA every row is executed at once through the prepared
                ' statement and sqlBulk is emptied again. When a host UI exists, every 100th row
                ' also clears pending bo_WM_TIMER messages through RemoveWindowsMessage.
                If isB1HVersion AndAlso ValueCount >= PacketInsert Then
                    ValueCount = 0
                    objInsertRecordSet.ExecuteNonQuery()
                    If SBOTools.SBOapp IsNot Nothing AndAlso (i + 1) Mod 100 = 0 Then SBOTools.SBOapp.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    sqlBulk.Clear()
                End If
                If Not isB1HVersion Then
                    dt.Rows.Add(NewRow)
                End If
            Next
            If Not isEmpty Then

                'SAP HANA Import du fihbier
                If isB1HVersion Then

                    ' Sends the rows still gathered in sqlBulk as one INSERT ... SELECT ... UNION
                    ' ALL statement, only when ValueCount is above zero after the loop.
                    If ValueCount > 0 Then
                        AdocnSBO.Execute(sqlInsert & sqlBulk.ToString)
                    End If
                Else
                    ' Without column mappings, SqlBulkCopy matches columns by position, which
                    ' holds here because dt columns were added in the same order as the CREATE
                    ' TABLE columns.
                    Dim bulkCopy As New Data.SqlClient.SqlBulkCopy(SQLCnx)
                    bulkCopy.DestinationTableName = TmpTable
                    bulkCopy.WriteToServer(dt)
                End If

                SetStatusBar(AppName & " : Chargement du fichier en mémoire effectué en " & (Now - t).TotalSeconds.ToString & " secondes", False)

                'Execution de la requete en chargement le recordset 
                t = Now
                ContainerAccessTools.ContainerExecuteQuery(pContainer, "Select * from " & TmpTable, AdocnSBO)
                SetStatusBar(AppName & " : Lecture des données effectuée en " & (Now - t).TotalSeconds.ToString & " secondes", False)

            End If

        Catch ex As Exception
            SetStatusBar("Chargement des données du fichier : " & ex.Message, True)
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
        Finally
            ' Runs after success or failure, but only once the table exists, since isEmpty turns
            ' False only after the CREATE TABLE has executed.
            If Not isEmpty Then AdocnSBO.Execute("DROP TABLE " & TmpTable)

        End Try

    End Sub
#End Region

#End Region

    '-------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------
    '----------------------------------------------------PHASE DE MAPPING------------------------
    '-------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------

#Region "Mapping : recodression des valeurs du fichier"

    Public MustOverride Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)

#Region "gestion des types d objets"
    Public Enum enImportObjectType
        Articles
        Prix_Speciaux
        Remise_Qte_Periodes
        Traduction
        Tables_Utlisateur
    End Enum
#End Region

#Region "Chargement des données traduites"
    ''' <summary>
    ''' TranscoddedLoad reads these three tables. ListOfTrancodedColumns maps a column key to the
    ''' output column name. ListOfTrancodedColumnTypes maps the same key to a .NET type name that
    ''' decides the SQL type. ListOfTrancodedRows is looked up by row numbers 0 to Count-1, each
    ''' holding a Hashtable keyed by column key.
    ''' </summary>
    Protected ListOfTrancodedColumns As New Hashtable
    Protected ListOfTrancodedColumnTypes As New Hashtable
    Protected ListOfTrancodedRows As New Hashtable

    ''' <summary>
    ''' RecodCache keeps recoding results per recoding name and key, and SQLConcatCache keeps the
    ''' result of each query text run by GetValue, so a repeated value costs one query until
    ''' ClearMapps empties them.
    ''' </summary>
    Private RecodCache As New Dictionary(Of String, Dictionary(Of String, String))
    Private SQLConcatCache As New Dictionary(Of String, String)

    Protected _MappageDefinition As clsMapps = Nothing
    Protected _ImportObjectType As enImportObjectType

    Public ReadOnly Property ImportObjectType() As enImportObjectType
        Get
            Return _ImportObjectType
        End Get
    End Property

    ''' <summary>
    ''' Builds a new clsMapps when none is cached or a different import type is requested, and
    ''' otherwise reuses the cached one; LoadFile resets it. The default argument is Articles, so a
    ''' read without an argument after another type was requested rebuilds the definition as
    ''' Articles.
    ''' </summary>
    Public Overridable ReadOnly Property MappageDefinition(Optional ByVal pTypeImportDefinition As enImportObjectType = enImportObjectType.Articles) As clsMapps
        Get
            If _MappageDefinition Is Nothing OrElse pTypeImportDefinition <> _ImportObjectType Then
                _ImportObjectType = pTypeImportDefinition
                _MappageDefinition = New clsMapps(Me, _ImportObjectType, Nothing)
            End If
            Return _MappageDefinition
        End Get
    End Property

    ''' <summary>
    '''Initialisation du cache des recodifications utilisées
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearMapps()
        ' Empties both lookup caches and the transcoded data, so later GetValue calls query the
        ' recoding and SQL sources again.
        RecodCache.Clear()
        SQLConcatCache.Clear()
        ListOfTrancodedColumnTypes.Clear()
        ListOfTrancodedColumns.Clear()
        ListOfTrancodedRows.Clear()
    End Sub
    ''' <summary>
    ''' Writes ListOfTrancodedRows into a typed temporary table led by a #RowNum column, fills
    ''' pContainer with a select ordered by #RowNum, and then drops the table. It returns True on
    ''' success; on any exception it stores the message in LastImportErrors and returns False.
    ''' pWithProceedInfo adds the "Statut Import" and "Détail" columns in front.
    ''' </summary>
    Public Overridable Function TranscoddedLoad(ByRef pContainer As Object, Optional ByVal pWithProceedInfo As Boolean = False) As Boolean
        Dim i As Integer
        Dim FoundMapp As Boolean

        'Création d une table temporaire si le recordset existe 
        Dim sql As New System.Text.StringBuilder("")
        FoundMapp = True
        Dim oBoB As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim TmpTable As String = "OPT1_DVTC_BASEREF_TMP_TRNSTD_" & Format(Now, "yyyyMMddHHmmss")
        Dim d As Date = Now
        Dim bulkCopy As Data.SqlClient.SqlBulkCopy
        Dim TmpTableCreated As Boolean = False
        Dim dt As New DataTable
        Try


            Dim rs As ADODB.Recordset
            If isB1HVersion Then
                rs = AdocnSBO.Execute("SELECT ""TABLE_NAME"" FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & StrClean(Me.sbocomp.CompanyDB, False) & "' AND ""TABLE_NAME"" LIKE  'OPT1_DVTC_BASEREF_TMP_TRNSTD_%'")
            Else
                rs = AdocnSBO.Execute("SELECT name FROM """ & StrClean(Me.sbocomp.CompanyDB, False) & """.""sys"".""tables"" WHERE ""name"" Like 'OPT1_DVTC_BASEREF_TMP_TRNSTD_%'")
            End If
            Do Until rs.EOF
                AdocnSBO.Execute("DROP TABLE """ + rs.Fields(0).Value + """")
                rs.MoveNext()
            Loop
            rs.Close()

            sql = New System.Text.StringBuilder("")
            sql.Append("CREATE " + IIf(isB1HVersion, "COLUMN", "") + " TABLE """ + TmpTable + """ (")
            sql.Append("""#RowNum"" integer  ")

            'Contruction des parametres d'insert 
            Dim sqlvalues As String = " cast( ? as Integer) "
            Dim FieldList As New Collection
            Dim FieldListCollum As New Dictionary(Of String, Integer)

            dt.Columns.Add("#RowNum", GetType(Integer))
            ' Template markers use the column key, while the table and DataTable columns use the
            ' mapped name from ListOfTrancodedColumns.
            Dim sqlSelect As String = " [""#RowNum""] "
            FieldListCollum.Add("#RowNum", FieldListCollum.Count)
            FieldList.Add(FieldList.Count)
            Dim sqlInsert As New System.Text.StringBuilder("Insert Into " & TmpTable & " (""#RowNum""")
            For Each col As String In ListOfTrancodedColumns.Keys
                sqlSelect &= ",[""" & col & """]"
                sqlInsert.Append(",""" & StrClean(ListOfTrancodedColumns(col).ToString, False) & """")
                FieldListCollum.Add(col, FieldListCollum.Count)
                FieldList.Add(FieldList.Count)
                ' Type names map as follows: System.Int32 to Integer, System.Double to
                ' Numeric(19,6), System.String to ntext, and System.DateTime to DateTime. Any
                ' other name, such as an SAP enum type, becomes nvarchar(100) holding text.
                Select Case ListOfTrancodedColumnTypes(col)
                    Case "System.Int32"
                        dt.Columns.Add(ListOfTrancodedColumns(col).ToString, GetType(Integer))
                        sql.Append(" , """ & StrClean(ListOfTrancodedColumns(col).ToString, False) & """ Integer")
                        sqlvalues &= ", CAST( ? as Integer) "

                    Case "System.Double"
                        dt.Columns.Add(ListOfTrancodedColumns(col).ToString, GetType(Double))
                        sql.Append(" , """ & StrClean(ListOfTrancodedColumns(col).ToString, False) & """ Numeric(19,6)")
                        sqlvalues &= ", CAST( ? as Numeric(19,6)) "

                    Case "System.String"
                        dt.Columns.Add(ListOfTrancodedColumns(col).ToString, GetType(String))
                        sql.Append(" , """ & StrClean(ListOfTrancodedColumns(col).ToString, False) & """ ntext")
                        sqlvalues &= ", ?  "

                    Case "System.DateTime"
                        dt.Columns.Add(ListOfTrancodedColumns(col).ToString, GetType(Date))
                        sql.Append(" , """ & StrClean(ListOfTrancodedColumns(col).ToString, False) & """ DateTime")
                        sqlvalues &= ", CAST( ? as datetime) "
                    Case Else
                        dt.Columns.Add(ListOfTrancodedColumns(col).ToString, GetType(String))
                        sql.Append(" , """ & StrClean(ListOfTrancodedColumns(col).ToString, False) & """ nvarchar(100)")
                        sqlvalues &= ", ?  "
                End Select
            Next
            sqlInsert.Append(")")
            AdocnSBO.Execute(sql.ToString & ")")
            TmpTableCreated = True

            sql.Clear()

            Dim sqlBulk As New System.Text.StringBuilder("")
            Dim ValueCount As Integer = 0
            Dim objInsertRecordSet As ADOTools.Statement
            If isB1HVersion Then

                ' On HANA the rows go through a prepared statement registered as TMPINSERTSTD,
                ' replacing any earlier statement under that name.
                If Statement.Exists("TMPINSERTSTD") Then Statement.remove("TMPINSERTSTD")
                objInsertRecordSet = Statement.Add("TMPINSERTSTD", sqlInsert.ToString & " VALUES (" & sqlvalues & ")", AdocnSBO, FieldList, 60)
            End If

            For i = 0 To ListOfTrancodedRows.Count - 1
                Dim NewRow As DataRow = Nothing

                Dim SQLINS As New System.Text.StringBuilder("SELECT " & sqlSelect & " FROM DUMMY")

                Dim Row As Hashtable = New Hashtable()
                'Contruction de la ligne

                If ListOfTrancodedRows.ContainsKey(i) Then Row = ListOfTrancodedRows.Item(i)
                ' On SQL Server each row becomes a DataRow tagged with its index in #RowNum,
                ' copied later by SqlBulkCopy.
                If Not isB1HVersion Then
                    NewRow = dt.NewRow
                    NewRow("#RowNum") = i
                Else
                    sql.Append(vbCrLf & "Union all " & vbCrLf)
                End If
                For Each col As String In ListOfTrancodedColumns.Keys
                    ' Only columns present in the row get values; absent ones stay DBNull on SQL
                    ' Server and are bound as Nothing on HANA.
                    If Row.ContainsKey(col) Then
                        Select Case ListOfTrancodedColumnTypes(col)
                            Case "System.Int32"
                                If Not isB1HVersion Then
                                    NewRow.Item(ListOfTrancodedColumns(col)) = Row.Item(col)
                                Else
                                    SQLINS.Replace("[""" & col & """]", (Row.Item(col)).ToString)
                                    objInsertRecordSet.SetParams(FieldListCollum(col), CInt(Row.Item(col)))
                                End If

                            Case "System.Double"
                                If Not isB1HVersion Then
                                    NewRow.Item(ListOfTrancodedColumns(col)) = Row.Item(col)
                                Else
                                    ' On HANA a double is bound through Double2SQL and written
                                    ' into the template through ValClean; on SQL Server the raw
                                    ' value goes into the Double column.
                                    SQLINS.Replace("[""" & col & """]", ValClean(Row.Item(col), False, True))
                                    objInsertRecordSet.SetParams(FieldListCollum(col), Double2SQL(CDbl(Row.Item(col))))
                                End If

                            Case "System.String"
                                If Not isB1HVersion Then
                                    NewRow.Item(ListOfTrancodedColumns(col)) = Row.Item(col)
                                Else
                                    SQLINS.Replace("[""" & col & """]", "'" & StrClean(Row.Item(col), False) & "'")
                                    objInsertRecordSet.SetParams(FieldListCollum(col), Row.Item(col))
                                End If


                            Case "System.DateTime"
                                If Not isB1HVersion Then
                                    NewRow.Item(ListOfTrancodedColumns(col)) = Row.Item(col)
                                Else
                                    ' On HANA a date is bound as text from Date2SQL and converted
                                    ' by the CAST( ? as datetime) in the VALUES list.
                                    SQLINS.Replace("[""" & col & """]", "'" & Date2SQL(CDate(Row.Item(col)), False, False) & "'")
                                    objInsertRecordSet.SetParams(FieldListCollum(col), Date2SQL(CDate(Row.Item(col)), False, False))
                                End If

                            Case Else
                                Try
                                    ' Any other type name is taken as an enum in the
                                    ' Interop.SAPbobsCOM assembly, looked up without throwing and
                                    ' ignoring case. The cell text is parsed into that enum, also
                                    ' ignoring case, and the member name is stored. If the type is
                                    ' not found, or the text matches no member, Parse throws and
                                    ' the cell becomes null on HANA and stays DBNull on SQL
                                    ' Server.
                                    Dim EnumType As Type = Type.GetType(ListOfTrancodedColumnTypes(col).ToString & ",Interop.SAPbobsCOM", False, True)
                                    Dim EnumValue As Object = [Enum].Parse(EnumType, Row.Item(col), True)
                                    If Not isB1HVersion Then
                                        NewRow.Item(ListOfTrancodedColumns(col)) = EnumValue.ToString
                                    Else
                                        'Et Union ejoute les valeur sdan sl eplan d execution donc l utilise de bind variable peut être rentable au dela de 1000 lignes. On le mettra à la prochaine version si audela de 1000 lignes en recod....
                                        SQLINS.Replace("[""" & col & """]", "'" & StrClean(EnumValue.ToString, False) & "'")
                                        objInsertRecordSet.SetParams(FieldListCollum(col), EnumValue.ToString)
                                    End If

                                Catch ex As Exception
                                    If isB1HVersion Then
                                        SQLINS.Replace("[""" & col & """]", "null")
                                        objInsertRecordSet.SetParams(FieldListCollum(col), Nothing)
                                    End If
                                End Try
                        End Select
                    ElseIf isB1HVersion Then
                        SQLINS.Replace("[""" & col & """]", "null")
                        objInsertRecordSet.SetParams(FieldListCollum(col), Nothing)
                    End If
                Next
                If isB1HVersion Then
                    ' #RowNum receives the row index as text, converted by the CAST in the VALUES
                    ' list, so the final ORDER BY returns rows in index order.
                    SQLINS.Replace("[""#RowNum""]", i.ToString)
                    objInsertRecordSet.SetParams(FieldListCollum("#RowNum"), i.ToString)
                    sqlBulk.Append(IIf(ValueCount > 0, " UNION ALL " & vbCrLf, "") + SQLINS.ToString())

                    ValueCount += 1
                    Dim PacketInsert As Integer = 1
                    ' PacketInsert is 1, so every row is executed at once and the union text is
                    ' discarded; every 100th row also clears pending timer messages when a host UI
                    ' exists.
                    If ValueCount >= PacketInsert Then
                        ValueCount = 0
                        objInsertRecordSet.ExecuteNonQuery()
                        If SBOTools.SBOapp IsNot Nothing AndAlso (i + 1) Mod 100 = 0 Then SBOTools.SBOapp.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                        sqlBulk.Clear()
                    End If
                Else
                    dt.Rows.Add(NewRow)
                End If
                FoundMapp = True

            Next
            If isB1HVersion AndAlso ValueCount > 0 Then
                AdocnSBO.Execute(sqlInsert.ToString & sqlBulk.ToString)
            End If
            sql = New System.Text.StringBuilder("Select ")
            ' The extra columns start every row as "Non Traité" with an empty "Détail";
            ' GenereErrorFile later reads "Statut Import" from a preview container to pick the
            ' rows it exports.
            If pWithProceedInfo Then
                sql.Append("cast('" & "Non Traité" & "' as varchar(20)) ""Statut Import"", cast('' as varchar(8000)) ""Détail"",")
            End If
            sql.Append(" * from " & TmpTable & " ORDER BY ""#RowNum""")

            If FoundMapp Then

                If Not isB1HVersion Then
                    bulkCopy = New Data.SqlClient.SqlBulkCopy(SQLCnx)
                    bulkCopy.DestinationTableName = TmpTable
                    bulkCopy.WriteToServer(dt)
                End If
                SetStatusBar(AppName & " : Chargement des données recodifiées en mémoire effectuée " & (Now - d).TotalSeconds.ToString & " secondes", False)
                d = Now
                'verification si fichier ok 
                ContainerAccessTools.ContainerExecuteQuery(pContainer, sql.ToString, AdocnSBO)
                SetStatusBar(AppName & " : Lecture des données effectuée mémoire en " & (Now - d).TotalSeconds.ToString & " secondes", False)
                Return True
            Else
                LastImportErrors = "No Data Found"
                Return False
            End If
        Catch ex As Exception
            LastImportErrors = ex.Message
            Return False
        Finally
            ' The table is dropped whenever it was created, after success or after an exception.
            If FoundMapp AndAlso TmpTableCreated Then
                AdocnSBO.Execute("DROP TABLE " & TmpTable)
            End If
        End Try
    End Function

#End Region

#End Region

    '-------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------
    '----------------------------------------------------PHASE DE CONTROLE------------------------
    '-------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------


#Region "Generation d'un fichier d'erreur"
    '***************************************************************************************
    'Type     : Methode
    'Name     : GenereErrorFile
    'Aim      : Génerer un fichier depuis une preview pour tous les articles en erreur
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée :pFileName = fichier à générer, pPreviewContainer le container contenant la preview
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie :
    '***************************************************************************************

    Public MustOverride Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
    ''' <summary>
    ''' Reloads the transcoded rows into an SAP recordset and collects the keys of preview rows
    ''' whose "Statut Import" is "ERREUR". It then writes every record holding one of those keys,
    ''' without the key column, either as XML when the file name ends in .XML in any case, or as
    ''' semicolon-separated ISO-8859-1 text with a header line. A TranscoddedLoad failure is raised
    ''' as an exception carrying LastImportErrors.
    ''' </summary>
    Protected Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object, ByVal pKeyFieldName As String, ByVal pObjectName As String)

        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim GridAccess As New ContainerAccessTools(pPreviewContainer)
        If Not TranscoddedLoad(rs) Then
            Throw New Exception(Me.LastImportErrors)
        End If

        Dim xmlFile As New XmlDocument
        Dim RowNode As XmlNode
        Dim sb As New Text.StringBuilder
        If Not rs.EoF Then
            'Creation des colonnes B1 dans le fichier source
            Dim Start As Boolean = True

            ' The header lists the recordset field names in order, skipping the key field by
            ' case-insensitive name; it is written only when the recordset has records.
            For Each fld As SAPbobsCOM.Field In rs.Fields
                If fld.Name.ToUpper <> pKeyFieldName.ToUpper Then
                    If Not Start Then
                        sb.Append(";")
                    End If
                    sb.Append(fld.Name)
                    Start = False
                End If

            Next
            sb.Append(vbCrLf)
        End If

        Dim TabCode As New Collection
        For i As Integer = 0 To pPreviewContainer.Rows.Count - 1
            ' Distinct keys of rows flagged "ERREUR" go into a Collection keyed by the key text,
            ' so Contains tests membership and a key repeated on several preview rows is added
            ' once.
            If GridAccess.ContainerReadValue("Statut Import", i) = "ERREUR" AndAlso Not TabCode.Contains(CStr(GridAccess.ContainerReadValue(pKeyFieldName, i))) Then
                TabCode.Add(GridAccess.ContainerReadValue(pKeyFieldName, i).ToString, GridAccess.ContainerReadValue(pKeyFieldName, i).ToString)
            End If

        Next


        rs.MoveFirst()

        ' XML layout: a root element named pObjectName, with one pObjectName & "Rows" element per
        ' exported record and one child element per field.
        RowNode = xmlFile.CreateElement(pObjectName)
        xmlFile.AppendChild(RowNode)
        While Not rs.EoF
            If TabCode.Contains(rs.Fields.Item(pKeyFieldName).Value.ToString) Then

                Dim StartB As Boolean = True
                Dim rw As XmlNode = RowNode.AppendChild(xmlFile.CreateElement(pObjectName & "Rows"))
                For Each fld As SAPbobsCOM.Field In rs.Fields
                    If fld.Name.ToUpper <> pKeyFieldName.ToUpper Then
                        ' Element names drop "#" and spaces, which XML names cannot contain, so
                        ' "#RowNum" becomes "RowNum".
                        Dim fldn As XmlNode = rw.AppendChild(xmlFile.CreateElement(fld.Name.Replace("#", "").Replace(" ", "")))
                        If Not StartB Then sb.Append(";")
                        Select Case fld.Type
                            Case SAPbobsCOM.BoFieldTypes.db_Date
                                ' Date fields are written through Date2SQL in both outputs, and
                                ' other fields as their raw value.
                                fldn.InnerText = Date2SQL(fld.Value, False, False)
                                sb.Append(Date2SQL(fld.Value, False, False))
                            Case Else
                                fldn.InnerText = (fld.Value)
                                sb.Append(fld.Value)

                        End Select
                        StartB = False
                    End If
                Next


                sb.Append(vbCrLf)
            End If
            rs.MoveNext()

        End While

        'Enregistrement du fichier XML
        If pFileName.ToUpper.EndsWith(".XML") Then
            xmlFile.Save(pFileName)
        Else
            FileWrite(pFileName, sb.ToString(), False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        End If

    End Sub

#End Region


    '-------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------
    '------------------------------------------------PHASE D IMPORT------------------------
    '-------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------
#Region "Execution des calculs et interpretation des formules"

    '***************************************************************************************
    'Type     : Fonction     
    'Name     : GetValue 
    'Aim      : Retourne la valeur (calculée) d'un champs de la ligne en cours. 
    '- Par defaut la valeur de la colonne donnée en paramètre 
    '- Remplacement des valeurs litérales suivantes :
    '    - Now  et getdate() doivent déjà être traité dans le fichier contenant des string YYYYMMDD
    '    - Choix de la première valeur d'une liste contenant | {opmandatory}
    '    - Recodification Recod{Name, value, DefaultValue} {opmandatory}
    '    - Concatenation de Plusieurs valeurs ( ou non ) : Concat{[colNum(NumColonne),SQl:]Value + [colNum(NumColonne),,SQl:]Value}
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée :
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie : 
    '***************************************************************************************
    Protected Function GetValue(ByVal SourceField As String, ByVal SourceValue As String, ByVal pRow As Hashtable) As String
        Dim Valeur As String
        ' SourceField picks the mode. "UDV" returns SourceValue as a literal, "Concat" fills
        ' $[column] placeholders, and "Recod" looks up a recoding table. Any other value is read
        ' as a column number whose cell is returned, giving Nothing for an empty cell; a
        ' non-numeric value makes CInt throw.
        If SourceField = "UDV" Then
            Select Case SourceValue.ToUpper
                ' GETDATE(), NOW() and CURRENT_DATE, in any case, give today's date as eight
                ' digits, year first.
                Case "GETDATE()", "NOW()", "CURRENT_DATE"
                    Valeur = Format(Now, "yyyyMMdd")
                Case Else
                    Valeur = SourceValue
            End Select
        ElseIf SourceField = "Concat" Then
            Dim isSQL As Boolean = False
            ' A leading "SQL:" marks the filled text as a query: values pass through StrClean
            ' before insertion, the query runs through SBOTools.GetSelect, and its result replaces
            ' the text.
            If SourceValue.StartsWith("SQL:") Then
                isSQL = True
                SourceValue = SourceValue.Substring(4)
            End If
            Valeur = SourceValue
            ' Each $[name] placeholder is replaced by that column's cell in the row, or by nothing
            ' when the cell is empty. For example, "$[Code]-$[Size]" with Code = A1 and Size = M
            ' gives "A1-M". A placeholder that names no column stays as written.
            For i As Integer = 0 To Me.ColCount - 1
                If pRow.ContainsKey(i) Then
                    Valeur = Valeur.Replace("$[" & Me.colName(i) & "]", IIf(isSQL, StrClean(pRow.Item(i).ToString, False), pRow.Item(i).ToString))
                Else
                    Valeur = Valeur.Replace("$[" & Me.colName(i) & "]", "")
                End If
            Next
            If isSQL Then
                ' Results are cached per final query text, so identical queries from different
                ' rows run once; a failing query is shown on the status bar and rethrown.
                If Not SQLConcatCache.ContainsKey(Valeur) Then
                    Try
                        SQLConcatCache.Add(Valeur, SBOTools.GetSelect(Valeur))
                    Catch ex As Exception
                        SetStatusBar("Err SQL : " & Valeur & " : " & ex.Message, True)
                        Throw
                    End Try
                End If
                Valeur = SQLConcatCache.Item(Valeur)
            End If

        ElseIf SourceField = "Recod" Then
            Dim key, NomRecod, Target As String
            ' SourceValue must read Name{expression}: the name is the text before the first "{",
            ' and the expression is what follows it minus its last character. For example,
            ' "COLOR{$[Col]}" with Col = Red gives name COLOR and, after the Concat pass, key Red.
            ' Without "{", IndexOf returns -1 and Substring throws.
            NomRecod = SourceValue.Substring(0, SourceValue.IndexOf("{"))
            key = SourceValue.Substring(SourceValue.IndexOf("{") + 1)
            key = Left(key, key.Length - 1)

            'On rappelle get value avec un concat pour traiter les cas de la gestion de la concatenation pour recod
            key = GetValue("Concat", key, pRow)

            ' Lookups are cached per recoding name and key, empty results included.
            If Not RecodCache.ContainsKey(NomRecod) Then RecodCache.Add(NomRecod, New Dictionary(Of String, String))
            If Not RecodCache.Item(NomRecod).ContainsKey(key) Then

                'Verification de la valeur recodée
                Target = ""
                ' Up to three lookups in @IXVINOR_DVT_RECOD_REF, each tried only while Target is
                ' still empty. First comes an exact U_Source match among non-default rows with
                ' U_UseLike "N". Next is a case-insensitive LIKE match among non-default rows with
                ' U_UseLike "Y", where "*" in U_Source acts as "%". Last is the row with U_IsDflt
                ' "Y".
                Target = SBOTools.GetSelect("Select ""U_Target"" from ""@IXVINOR_DVT_RECOD_REF"" where ""U_Name""='" & StrClean(NomRecod, False) & "' and ""U_Source""='" & StrClean(key, False) & "' and ""U_IsDflt""='N'  and ""U_UseLike""='N'")
                If Target = "" Then Target = SBOTools.GetSelect("Select ""U_Target"" from ""@IXVINOR_DVT_RECOD_REF"" where ""U_Name""='" & StrClean(NomRecod, False) & "' and UPPER('" & StrClean(key, False) & "') LIKE UPPER(REPLACE(""U_Source"",'*','%'))  and ""U_IsDflt""='N'  and ""U_UseLike""='Y'")
                If Target = "" Then Target = SBOTools.GetSelect("Select ""U_Target"" from ""@IXVINOR_DVT_RECOD_REF"" where ""U_Name""='" & StrClean(NomRecod, False) & "' and ""U_IsDflt""='Y'")

                'Selection de la valeur par défaut 
                'Selection de la valeur recodée si existante
                RecodCache.Item(NomRecod).Add(key, Target)
            End If
            Valeur = RecodCache.Item(NomRecod).Item(key)
        Else
            Valeur = pRow(CInt(SourceField))
        End If
        Return Valeur
    End Function

#End Region

    '***************************************************************************************
    'Type     : Méthode
    'Name     : Import
    'Aim      : Imortation dans SAP des donnees de references
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En entrée : 
    ''"TEST" - Appelle de la fonction sans import dans all sauvegarde temporaire des données données à importer ()
    '--------------xxxxxx------------------------------------xxxxxxxxx---------------
    'En sortie :
    '***************************************************************************************
    Public MustOverride Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
    Public Delegate Sub dlg_ImportToSAP_NotifyAvancement(ByVal pCurrentrecord As Integer, ByVal pTotalRecord As Integer, ByVal pCurrentItem As String)
    ''' <summary>
    ''' With Add = 1, Update = 2 and Add_Update = 3, Add_Update equals Add Or Update when the values
    ''' are read as bit flags.
    ''' </summary>
    Public Enum enImportMode
        Add = 1
        Update = 2
        Add_Update = 3
    End Enum
    Public ImportToSAP_StopCurrentImport As Boolean = False
    Public ImportToSAP_IsTest As Boolean = False
    Public ImportToSAP_ImportMode As enImportMode
    Public ImportToSAP_WithSimulation As Boolean = False


#Region "Classe d'acces au container (Datatable ou recordset)"
    Partial Public Class ContainerAccessTools
        Private Container As Object
        Private ContainerType As enContainerType
        Private Enum enContainerType
            Sap_DataTable
            Sap_RecordSet
            NET_DataTable
        End Enum
        ''' <summary>
        ''' Records which of three container kinds was given: an SAP DI Recordset, an SAP UI
        ''' DataTable or a .NET DataTable. Any other object leaves ContainerType at its default, the
        ''' first member Sap_DataTable.
        ''' </summary>
        Public Sub New(ByRef pContainer As Object)
            Container = pContainer
            If TypeOf pContainer Is SAPbobsCOM.Recordset Then
                ContainerType = enContainerType.Sap_RecordSet
            ElseIf TypeOf pContainer Is SAPbouiCOM.DataTable Then
                ContainerType = enContainerType.Sap_DataTable
            ElseIf TypeOf pContainer Is DataTable Then
                ContainerType = enContainerType.NET_DataTable
            End If
        End Sub

    End Class
#End Region

#Region "Utils"

    ''' <summary>
    ''' Computes GetValue for every loaded file row with the given mode and returns the distinct
    ''' results, sorted by the dictionary's default string order. Recod and SQL Concat modes run
    ''' their lookups here too and fill the caches used by later calls.
    ''' </summary>
    Public Function GetFileValues(ByVal SourceField As String, ByVal SourceValue As String) As SortedDictionary(Of String, String)
        Dim ll As New SortedDictionary(Of String, String)
        For j As Integer = 0 To ListOfFileRow.Count - 1
            ' Turns a Nothing result into an empty string, so empty cells add a single "" entry
            ' instead of failing as a null key in the SortedDictionary.
            Dim ValFile As String = If(GetValue(SourceField, SourceValue, ListOfFileRow.Item(j)), "")
            If Not ll.ContainsKey(ValFile) Then ll.Add(ValFile, ValFile)
        Next
        Return ll
    End Function

#End Region
End Class
