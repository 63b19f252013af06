' Exports one SAP Business One document as an XML file, with the layout kept in user tables that
' CheckInstall creates if missing. The header table IXVINOR_EDI_XMLEXP holds one process per Code,
' and the detail table IXVINOR_EDI_XMLEXP1 holds its ordered extraction queries. A business
' partner field on OCRD assigns a process to each partner. GenereDoc finds the partner's process,
' runs the optional check and file-name queries, then calls DoExtractXML to build the tree and
' saves it under DirectoryName. The file also gives Format_EUROEDI a nested LotSSCC class, a
' number with a duplicate-free list of strings, and empty master data overrides.
Imports System.Text
Imports System.IO
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Partial Public Class Format_EUROEDI
    Inherits clsFileFormatType

#Region "Master Data"
    ''' <summary>
    ''' Left empty, so calling it leaves CptOk and cptErr unchanged.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub
#End Region

    ''' <summary>
    ''' Groups distinct strings under an integer number; Add is the only path shown that keeps
    ''' duplicates out.
    ''' </summary>
    Protected Class LotSSCC
        Public Numero As Integer
        Public Liste As List(Of String)

        Public Sub New(ByVal pNumero As Integer)
            Numero = pNumero
            Liste = New List(Of String)
        End Sub

        Public Sub Add(ByVal texte As String)
            ' Liste is a public field that callers can set to Nothing, so Add rebuilds it instead
            ' of failing.
            If Liste Is Nothing Then
                Liste = New List(Of String)
            End If
            ' Contains compares strings by exact, case-sensitive value, so "a" and "A" are both
            ' kept; each check scans the whole list.
            If Not Liste.Contains(texte) Then
                Liste.Add(texte)
            End If
        End Sub
    End Class

End Class

Public Class Format_Exports_XML
    Inherits clsFileFormatType

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    Sub New()
        MyBase.New()

        FormatID = "EXP_XML"
        FormatName = "Exports XML"

        ' Export only: no import, no concatenation and no master data, which matches the empty or
        ' throwing overrides at the end of the class.
        Me.isExportable = True
        Me.isImportable = False
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False

    End Sub

#Region "Variables globales"
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Creates each table and field only when it is missing, so it can run repeatedly. On any DI
    ''' API failure the metadata COM object is released and ExceptionSysteme carries the company's
    ''' last error text. Objects created before the failure stay in place, and a rerun continues
    ''' from there.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)

        MyBase.CheckInstall(oCompany)
        ' Assigned before the existence checks, which are shared SBOTools calls that are not given
        ' the company in any other way here.
        SBOTools.SBOcomp = oCompany
        'Création de table
        If Not SBOTools.UDTExists("IXVINOR_EDI_XMLEXP") Then
            ' Header table: one row per export process. Its Code is what partners and detail rows
            ' point to.
            Dim oTable As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            oTable.TableName = "IXVINOR_EDI_XMLEXP"
            oTable.TableDescription = "B1-EDI : Exports XML"
            oTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            ' Add returns nonzero on failure. The object is released before throwing so the COM
            ' reference is not left open.
            If oTable.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oTable)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If

            modFileFormatTools.ReleaseComObject(oTable)
        End If

        ' Holds the slash-separated chain of root element names that DoExtractXML nests, for
        ' example "Root/Docs".
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP", "Main_Balise") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP"
            oUserFieldsMD.Name = "Main_Balise"
            oUserFieldsMD.Description = "Balise Pricipale"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If
        ' Optional query. The first column of its first row becomes the output file name.
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP", "SQL_FileName") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP"
            oUserFieldsMD.Name = "SQL_FileName"
            oUserFieldsMD.Description = "Requete de nommage fichier"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If
        ' Optional query. If it returns any row the export stops, and the first column is used as
        ' the error message.
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP", "SQL_Check") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP"
            oUserFieldsMD.Name = "SQL_Check"
            oUserFieldsMD.Description = "Requete de vérification"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Detail table: each row names one element and the query that fills it.
        If Not SBOTools.UDTExists("IXVINOR_EDI_XMLEXP1") Then
            Dim oTable As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            oTable.TableName = "IXVINOR_EDI_XMLEXP1"
            oTable.TableDescription = "B1-EDI : Paramétres export XML"
            oTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            If oTable.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oTable)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If

            modFileFormatTools.ReleaseComObject(oTable)
        End If

        ' Linked to IXVINOR_EDI_XMLEXP, so that table has to be created before this field.
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP1", "Export") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP1"
            oUserFieldsMD.Name = "Export"
            oUserFieldsMD.Description = "Export"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.LinkedTable = "IXVINOR_EDI_XMLEXP"


            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If
        ' Sorts the detail rows, and so sets the order of the element groups in the output.
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP1", "Ordre") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP1"
            oUserFieldsMD.Name = "Ordre"
            oUserFieldsMD.Description = "Ordre"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 5

            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Element name created once per row returned by that detail row's query.
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP1", "Name") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP1"
            oUserFieldsMD.Name = "Name"
            oUserFieldsMD.Description = "Nom de balise"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 250

            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Each returned row becomes one element, and each nonempty column becomes a child element
        ' named after the column.
        If Not SBOTools.UDFExists("IXVINOR_EDI_XMLEXP1", "SQL_Extract") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "IXVINOR_EDI_XMLEXP1"
            oUserFieldsMD.Name = "SQL_Extract"
            oUserFieldsMD.Description = "Requete d'extraction"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Partner field holding a header Code. GenereDoc joins on it to find which process applies
        ' to the document.
        If Not SBOTools.UDFExists("OCRD", "IXVINOR_B1E_XMLEXP") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldsMD.TableName = "OCRD"
            oUserFieldsMD.Name = "IXVINOR_B1E_XMLEXP"
            oUserFieldsMD.Description = "B1-EDI : Proc. Export XML"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.LinkedTable = "IXVINOR_EDI_XMLEXP"

            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription())
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

    End Sub
    ''' <summary>
    ''' Catches every exception: File is cleared and the message goes to LastErrorString. Callers
    ''' must check LastErrorString, because nothing is thrown out of this method.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        Try
            SBOTools.SBOcomp = oComp

            Using oBOM As New SBOTools.DI.BusinessObjectManager(Nothing)
                'Recherche du processus Export XML assigner au partenaire

                Dim ExtractCode As String
                Dim FileNameSQL As String

                Dim oReco As SAPbobsCOM.Recordset = oBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The document header table is "O" plus DocType.TableName, so a TableName of INV
                ' joins OINV. DocEntry is concatenated without quotes, so it must be numeric text.
                oReco.DoQuery("Select T0.""Code"", T0.""U_SQL_Check"", T0.""U_SQL_FileName"" from ""@IXVINOR_EDI_XMLEXP"" T0 inner join OCRD T1 on T1.""U_IXVINOR_B1E_XMLEXP""=T0.""Code"" inner join O" + DocType.TableName + " T2 on T2.""CardCode""= T1.""CardCode"" where T2.""DocEntry""=" + StrClean(DocEntry, False))
                ' No row means either the partner has no process assigned or the document was not
                ' found.
                If oReco.EoF Then Throw New ExceptionSBO("Le partenaire n'a pas de processus d'extraction défini")

                ' Code and the file-name query are copied out now, because each later DoQuery on
                ' oReco replaces this result set.
                ExtractCode = oReco.Fields.Item(0).Value
                FileNameSQL = oReco.Fields.Item(2).Value.ToString

                'Vérification des conditions d'extraction
                If oReco.Fields.Item(1).Value.ToString <> "" Then
                    ' Placeholders are replaced as plain text: with DocEntry 125, "where
                    ' T0.DocEntry=$[DocEntry]" becomes "where T0.DocEntry=125". The argument is
                    ' read before DoQuery runs, so reusing oReco is fine.
                    oReco.DoQuery(oReco.Fields.Item(1).Value.ToString.Replace("$[ObjType]", DocType.ObjType).Replace("$[DocEntry]", DocEntry))
                    If Not oReco.EoF Then Throw New ExceptionSBO("Erreur lors de la vérification : " + oReco.Fields.Item(0).Value.ToString)
                End If

                'Nommage du fichier
                If FileNameSQL = "" Then
                    ' Default name, for example DocEntry 125 gives TypeCourt followed by
                    ' "_125.xml".
                    Me.Item(0) = DocType.TypeCourt + "_" + DocEntry + ".xml"
                Else
                    oReco.DoQuery(FileNameSQL.Replace("$[ObjType]", DocType.ObjType).Replace("$[DocEntry]", DocEntry))
                    If oReco.EoF Then Throw New ExceptionSBO("La requete de détermination du nom de fichier n'a pas renvoyer de valeur")

                    ' The query value is used as returned. No extension is added, so the query
                    ' must supply ".xml" itself.
                    Me.Item(0) = oReco.Fields.Item(0).Value
                End If

                Dim xmlResultat As Xml.XmlDocument = Me.DoExtractXML(ExtractCode, DocEntry, DocType.ObjType, oComp)
                ' The path is joined with "/", and Save writes the text in the encoding given by
                ' the declaration.
                xmlResultat.Save(Me.DirectoryName + "/" + Me.Item(0))

            End Using
        Catch ex As Exception
            File.Clear()
            Me.LastErrorString = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Builds the XML tree for one document from the header row pExtractCode and its detail rows.
    ''' It throws if either is not configured, and GenereDoc's handler turns that into
    ''' LastErrorString.
    ''' </summary>
    Private Function DoExtractXML(ByVal pExtractCode As String, pDocEntry As String, pObjType As String, pComp As SAPbobsCOM.Company) As Xml.XmlDocument
        Dim xmlResultat As New Xml.XmlDocument
        Dim xmlDeclaration As Xml.XmlDeclaration = xmlResultat.CreateXmlDeclaration("1.0", "ISO-8859-1", "")
        ' DocumentElement is still Nothing here, so InsertBefore appends, and the declaration
        ' becomes the first node.
        xmlResultat.InsertBefore(xmlDeclaration, xmlResultat.DocumentElement)
        Using oBOM As New SBOTools.DI.BusinessObjectManager(Nothing)
            Dim oRecoParam As SAPbobsCOM.Recordset = oBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecoParam.DoQuery("Select ""U_Main_Balise"" from ""@IXVINOR_EDI_XMLEXP"" T0 Where T0.""Code"" ='" + StrClean(pExtractCode, False) + "'")

            Dim xmlMain As Xml.XmlElement = Nothing
            If Not oRecoParam.EoF Then
                Dim Main_Balise As String = oRecoParam.Fields.Item(0).Value.ToString
                ' Each "/" segment is nested inside the previous one: "Root/Docs" gives Root
                ' containing Docs, and xmlMain ends on Docs, where all detail elements attach. An
                ' empty segment, such as one from a trailing slash, makes CreateElement throw.
                For iBalise As Integer = 0 To Main_Balise.Split("/"c).Length - 1
                    Dim xmlBalise As Xml.XmlElement = xmlResultat.CreateElement(Main_Balise.Split("/"c)(iBalise))
                    If xmlMain Is Nothing Then
                        xmlMain = xmlResultat.AppendChild(xmlBalise)
                    Else
                        xmlMain = xmlMain.AppendChild(xmlBalise)
                    End If
                Next
            Else

                Throw New Exception("Paramétrage de l'export incorrect : aucune balise pricipale définie")
            End If

            Dim oRecoDet As SAPbobsCOM.Recordset = oBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' oRecoParam is reused for the detail rows, since the Main_Balise value has already
            ' been read. Rows are ordered by U_Ordre.
            oRecoParam.DoQuery("Select * from ""@IXVINOR_EDI_XMLEXP1"" where ""U_Export"" = '" + StrClean(pExtractCode, False) + "' order by ""U_Ordre""")
            If oRecoParam.EoF Then Throw New Exception("Paramétrage de l'export incorrect : aucune extraction définie")
            While Not oRecoParam.EoF
                ' Each detail query runs once, with the same placeholder substitution as the check
                ' and file-name queries.
                Dim SQL_BASE As String = oRecoParam.Fields.Item("U_SQL_Extract").Value.ToString
                SQL_BASE = SQL_BASE.Replace("$[ObjType]", pObjType).Replace("$[DocEntry]", pDocEntry)
                oRecoDet.DoQuery(SQL_BASE)

                While Not oRecoDet.EoF
                    ' Insertion des balises
                    Dim xmlBalise As Xml.XmlElement = xmlResultat.CreateElement(oRecoParam.Fields.Item("U_Name").Value.ToString)
                    ' Every row of one query becomes a separate sibling under xmlMain, all sharing
                    ' the name in U_Name.
                    xmlMain.AppendChild(xmlBalise)

                    ' Empty values produce no child at all, while "#" produces a child with no
                    ' text. For example ItemCode "A1", Comment "" and Ref "#" give children
                    ' ItemCode with text A1 and an empty Ref. Column names must be valid XML
                    ' names, otherwise CreateElement throws.
                    For i As Integer = 0 To oRecoDet.Fields.Count - 1
                        If oRecoDet.Fields.Item(i).Value.ToString <> "" Then

                            Dim xmlElementAttribute As Xml.XmlElement = xmlBalise.AppendChild(xmlResultat.CreateElement(oRecoDet.Fields.Item(i).Name))
                            If oRecoDet.Fields.Item(i).Value.ToString <> "#" Then
                                xmlElementAttribute.InnerText = oRecoDet.Fields.Item(i).Value.ToString
                            Else
                                xmlElementAttribute.InnerText = ""
                            End If
                        End If
                    Next

                    oRecoDet.MoveNext()
                End While


                ' Moves to the next detail row only after all result rows of the current query are
                ' written.
                oRecoParam.MoveNext()
            End While
        End Using
        Return xmlResultat


    End Function
#Region "Masterdata"
    ''' <summary>
    ''' The overrides from here on are import-side members with no behaviour for this format.
    ''' Functions with empty bodies return their type's default value, 0 for the counts and
    ''' quantities.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub
    Public Overrides Function DocCount() As Integer
    End Function
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As Encoding = Nothing)
    End Sub
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
    End Function
    ''' <summary>
    ''' Throws rather than returning a value, so import code that reaches this format fails
    ''' immediately.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New Exception("La fonction GetDocType n'est pas implémentée par ce format")
    End Function
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
    End Function

    Public Overrides Function GetLinesCount() As Integer
    End Function
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New Exception("La fonction GetItemCode n'est pas implémentée par ce format")
    End Function
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
    End Function
    ''' <summary>
    ''' Returns an empty string where the other getters return 0 or throw.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New Exception("La fonction GetBaseNum n'est pas implémentée par ce format")
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub
#End Region

End Class
