' Defines the WELTARIX EDI file format on top of clsFileFormatType, with installation hooks that
' prepare the SAP Business One company and database and an entry point that writes outgoing
' documents as text files. CheckInstall loads user-field definitions from a .o1umd file in the
' application directory and adds a Y/N field on business partners. CheckSQLInstall creates two
' table functions, in HANA SQLScript or SQL Server syntax depending on IsB1HVersion, that relate
' one purchase order's lines for one item to goods receipts. GenereDoc routes the document type's
' short code to the DESADV, ORDRSP or INVOIC builder of this partial class and writes the result
' in ISO-8859-15.
Imports System.IO
Imports B1_EDI_FileFormat.clsTools
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports IXVINOR_ZIP.clsWinRar
Imports IXVINOR_ClassLib.ExcelTools

Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

    ''' <summary>
    ''' Takes DocType.bParam1 of the latest "LC" document generated through GenereDoc and keeps that
    ''' value on the instance afterwards; it is False until such a call.
    ''' </summary>
    Public DESADVTX2BOM_Ignore_Ingredient As Boolean = False

    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True 'Format prévu pour être exécuté avec les versions HANA et MSSQL de SAP-B1
        End Get
    End Property

#Region "Declaration"
    Public Sub New()
        MyBase.New()

        Me.FormatID = "WELTARIX"
        Me.FormatName = "WELTARIX"
        Me.isExportable = True
        Me.isImportable = True
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False

    End Sub

#End Region

    ''' <summary>
    ''' The base installation runs first, then the definition file, then the business-partner field,
    ''' so the field check sees whatever the file has already created.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)


        ' The definition file is resolved against the application directory, so it has to be
        ' deployed next to the executable.
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\Format_WELTARIX.o1umd", True, False, False, False, Nothing, Nothing)

        ' The field is created only when absent, so repeated installs do not add it twice, and
        ' changed attributes below never reach companies that already have it.
        If SBOTools.UDFExists("OCRD", "IXVINOR_EDI_IgnDsc") = False Then
            'Mise à jour du 24/06/2012
            'p	Ajout d'un paramètre permettant de ne pas utiliser la désignation de la commande pour le fichier DESADV
            Dim oUDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OCRD"
            oUDF.Name = "IXVINOR_EDI_IgnDsc"
            oUDF.Description = "B1-EDI : Ignorer desc. art."
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.DefaultValue = "N"
            oUDF.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES

            ' The COM object is released on both the failure and success paths; on failure the
            ' exception carries the company's last error text.
            If oUDF.Add <> 0 Then modFileFormatTools.ReleaseComObject(oUDF) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oUDF)

        End If

    End Sub

#Region "Installation SQL"

    ''' <summary>
    ''' Each function is created only when it does not exist, so editing the SQL text here has no
    ''' effect on databases where it was already created; both dialect branches must return the same
    ''' columns.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        'FONCTION "OPT1_EDI_InfoReception"
        If ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_EDI_InfoReception", SBOTools.SBOcomp.DbServerType) = False Then
            Dim strSQL As String = ""
            'création de la fonction : OPT1_EDI_InfoReception
            If IsB1HVersion Then
                ' HANA form: SQLScript with colon-prefixed parameters and an explicit column list
                ' for the returned table.
                strSQL = "CREATE FUNCTION ""OPT1_EDI_InfoReception""(OPORDocNum integer , ItemCode nvarchar(50)) "
                strSQL &= "RETURNS TABLE (""DocNum"" INTEGER,""DocEntry"" INTEGER,""LineNum"" INTEGER,""ObjType"" INTEGER,""LineStatus"" nvarchar(1),""OpenCreQty"" INTEGER,""Price"" DECIMAL(19,6)) "
                strSQL &= "LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS "
                strSQL &= "BEGIN "
                strSQL &= "RETURN "
                ' First part: lines of the order with the given DocNum for the item, with receipt
                ' lines whose base is that order line (BaseType 22); the price comes from the
                ' order line, and the WHERE on cl.ItemCode drops orders without the item.
                strSQL &= "SELECT r.""DocNum"", rl.""DocEntry"", rl.""LineNum"", rl.""ObjType"", rl.""LineStatus"", rl.""OpenCreQty"", cl.""Price"" FROM OPOR c "
                strSQL &= "LEFT JOIN POR1 cl ON c.""DocEntry"" = cl.""DocEntry"" "
                strSQL &= "LEFT JOIN PDN1 rl ON rl.""BaseEntry"" = cl.""DocEntry"" AND rl.""BaseLine"" = cl.""LineNum"" AND rl.""BaseType"" = 22 "
                strSQL &= "LEFT JOIN OPDN r ON r.""DocEntry"" = rl.""DocEntry"" "
                ' The r2 and rl2 joins multiply rows without adding selected columns; UNION then
                ' folds those identical rows back into one.
                strSQL &= "LEFT JOIN OPDN r2 ON r2.""U_OPORDocNum"" = :OPORDocNum "
                strSQL &= "LEFT JOIN PDN1 rl2 ON r2.""DocEntry"" = rl2.""DocEntry"" AND rl2.""ItemCode"" = :ItemCode "
                strSQL &= "WHERE c.""DocNum"" = :OPORDocNum AND cl.""ItemCode"" = :ItemCode "
                strSQL &= "UNION "
                ' Second part: receipts tagged with the order number in U_OPORDocNum, priced from
                ' the receipt line; because ItemCode sits in the ON clause, a tagged receipt
                ' lacking the item still yields a row with DocNum set and line columns null.
                strSQL &= "SELECT r.""DocNum"", rl.""DocEntry"", rl.""LineNum"", rl.""ObjType"", rl.""LineStatus"", rl.""OpenCreQty"", rl.""Price"" FROM OPDN r "
                strSQL &= "LEFT JOIN PDN1 rl ON r.""DocEntry"" = rl.""DocEntry"" AND rl.""ItemCode"" = :ItemCode "
                strSQL &= "WHERE r.""U_OPORDocNum"" = :OPORDocNum; "
                strSQL &= "END;"
            Else
                ' SQL Server form: an inline table function with @-prefixed parameters and the
                ' same two-part UNION.
                strSQL = "CREATE Function [dbo].[OPT1_EDI_InfoReception] (@OPORDocNum int , @ItemCode nvarchar(50)) "
                strSQL &= "returns Table as Return "
                strSQL &= "SELECT r.""DocNum"", rl.""DocEntry"", rl.""LineNum"", rl.""ObjType"", rl.""LineStatus"", rl.""OpenCreQty"", cl.""Price"" FROM OPOR c "
                strSQL &= "LEFT JOIN POR1 cl ON c.""DocEntry"" = cl.""DocEntry"" "
                strSQL &= "LEFT JOIN PDN1 rl ON rl.""BaseEntry"" = cl.""DocEntry"" AND rl.""BaseLine"" = cl.""LineNum"" AND rl.""BaseType"" = 22 "
                strSQL &= "LEFT JOIN OPDN r ON r.""DocEntry"" = rl.""DocEntry"" "
                strSQL &= "LEFT JOIN OPDN r2 ON r2.""U_OPORDocNum"" = @OPORDocNum "
                strSQL &= "LEFT JOIN PDN1 rl2 ON r2.""DocEntry"" = rl2.""DocEntry"" AND rl2.""ItemCode"" = @ItemCode "
                strSQL &= "WHERE c.""DocNum"" = @OPORDocNum AND cl.""ItemCode"" = @ItemCode "
                strSQL &= "UNION "
                strSQL &= "SELECT r.""DocNum"", rl.""DocEntry"", rl.""LineNum"", rl.""ObjType"", rl.""LineStatus"", rl.""OpenCreQty"", rl.""Price"" FROM OPDN r "
                strSQL &= "LEFT JOIN PDN1 rl ON r.""DocEntry"" = rl.""DocEntry"" AND rl.""ItemCode"" = @ItemCode "
                strSQL &= "WHERE r.""U_OPORDocNum"" = @OPORDocNum"
            End If

            cn.Execute(strSQL)
        End If

        'FONCTION "OPT1_EDI_OpenCreQty"
        If ADOTools.FunctionExists(cn, SBOTools.SBOcomp.CompanyDB, "OPT1_EDI_OpenCreQty", SBOTools.SBOcomp.DbServerType) = False Then
            'création de la FUNCTION "OPT1_EDI_OpenCreQty"
            Dim strSQL As String = ""
            If IsB1HVersion Then
                strSQL = "CREATE FUNCTION ""OPT1_EDI_OpenCreQty""(OPORDocNum integer , ItemCode nvarchar(50)) "
                strSQL &= "RETURNS TABLE (""OPORItemCode"" nvarchar(50),""SumOpenQty"" INTEGER,""RecepOpenQty"" INTEGER,""NbRecep"" INTEGER,""U_OPORDocNum"" INTEGER) "
                strSQL &= "LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS "
                strSQL &= "BEGIN "
                strSQL &= "RETURN "
                ' Example: order line open quantity 10, based receipt lines open 3 and 2, one
                ' tagged receipt whose item lines are open 4, giving SumOpenQty = 4 + 5 + 10 = 19
                ' and RecepOpenQty = 9.
                strSQL &= "SELECT COALESCE(cl.""ItemCode"",'') AS ""OPORItemCode"", COALESCE(MAX(r2.""OpenCreQty""),0) + SUM(COALESCE(rl.""OpenCreQty"",0)) + COALESCE(cl.""OpenCreQty"",0) AS ""SumOpenQty"", "
                ' NbRecep counts distinct based receipts plus tagged receipts (2 + 1 = 3 in the
                ' example); with no tagged receipt the r2 columns are null, so its terms become 0
                ' and U_OPORDocNum becomes -1.
                strSQL &= "SUM(COALESCE(rl.""OpenCreQty"",0)) + COALESCE(MAX(r2.""OpenCreQty""),0) AS ""RecepOpenQty"", COUNT(DISTINCT r.""DocNum"") + COALESCE(MAX(r2.""NbRecep""),0) AS ""NbRecep"", COALESCE(r2.""U_OPORDocNum"",-1) AS ""U_OPORDocNum"" "
                strSQL &= "FROM OPOR c "
                strSQL &= "LEFT JOIN POR1 cl ON c.""DocEntry"" = cl.""DocEntry"" "
                strSQL &= "LEFT JOIN PDN1 rl ON rl.""BaseEntry"" = cl.""DocEntry"" AND rl.""BaseLine"" = cl.""LineNum"" AND rl.""BaseType"" = 22 "
                strSQL &= "LEFT JOIN OPDN r ON r.""DocEntry"" = rl.""DocEntry"" "
                ' The tagged receipts are summed in one row of their own, so that they and the
                ' based receipt lines do not repeat each other's rows in the sums.
                strSQL &= "LEFT JOIN (SELECT r2.""U_OPORDocNum"", COUNT(DISTINCT r2.""DocNum"") AS ""NbRecep"", SUM(COALESCE(rl2.""OpenCreQty"",0)) AS ""OpenCreQty"" FROM OPDN r2 LEFT JOIN PDN1 rl2 ON r2.""DocEntry"" = rl2.""DocEntry"" AND rl2.""ItemCode"" = :ItemCode WHERE r2.""U_OPORDocNum"" = :OPORDocNum GROUP BY r2.""U_OPORDocNum"") r2 ON 1 = 1 "
                strSQL &= "WHERE c.""DocNum"" = :OPORDocNum AND cl.""ItemCode"" = :ItemCode "
                ' Grouping by the order line's open quantity returns one row per distinct open
                ' quantity among the order's lines for the item, each carrying the same
                ' tagged-receipt totals.
                strSQL &= "GROUP BY COALESCE(cl.""ItemCode"",''), COALESCE(cl.""OpenCreQty"",0), COALESCE(r2.""U_OPORDocNum"",-1); "
                strSQL &= "END;"
            Else
                strSQL = "CREATE Function [dbo].[OPT1_EDI_OpenCreQty] (@OPORDocNum int , @ItemCode nvarchar(50)) "
                strSQL &= "returns Table as Return "
                strSQL &= "SELECT COALESCE(cl.""ItemCode"",'') AS ""OPORItemCode"", COALESCE(MAX(r2.""OpenCreQty""),0) + SUM(COALESCE(rl.""OpenCreQty"",0)) + COALESCE(cl.""OpenCreQty"",0) AS ""SumOpenQty"", "
                strSQL &= "SUM(COALESCE(rl.""OpenCreQty"",0)) + COALESCE(MAX(r2.""OpenCreQty""),0) AS ""RecepOpenQty"", COUNT(DISTINCT r.""DocNum"") + COALESCE(MAX(r2.""NbRecep""),0) AS ""NbRecep"", COALESCE(r2.""U_OPORDocNum"",-1) AS ""U_OPORDocNum"" "
                strSQL &= "FROM OPOR c "
                strSQL &= "LEFT JOIN POR1 cl ON c.""DocEntry"" = cl.""DocEntry"" "
                strSQL &= "LEFT JOIN PDN1 rl ON rl.""BaseEntry"" = cl.""DocEntry"" AND rl.""BaseLine"" = cl.""LineNum"" AND rl.""BaseType"" = 22 "
                strSQL &= "LEFT JOIN OPDN r ON r.""DocEntry"" = rl.""DocEntry"" "
                ' The derived table yields at most one row, and ON 1 = 1 attaches it to every
                ' order-line row; MAX then recovers its single value inside the outer grouping
                ' instead of summing it once per joined receipt line.
                strSQL &= "LEFT JOIN (SELECT r2.""U_OPORDocNum"", COUNT(DISTINCT r2.""DocNum"") AS ""NbRecep"", SUM(COALESCE(rl2.""OpenCreQty"",0)) AS ""OpenCreQty"" FROM OPDN r2 LEFT JOIN PDN1 rl2 ON r2.""DocEntry"" = rl2.""DocEntry"" AND rl2.""ItemCode"" = @ItemCode WHERE r2.""U_OPORDocNum"" = @OPORDocNum GROUP BY r2.""U_OPORDocNum"") r2 ON 1 = 1 "
                strSQL &= "WHERE c.""DocNum"" = @OPORDocNum AND cl.""ItemCode"" = @ItemCode "
                strSQL &= "GROUP BY COALESCE(cl.""ItemCode"",''), COALESCE(cl.""OpenCreQty"",0), COALESCE(r2.""U_OPORDocNum"",-1) "
            End If

            cn.Execute(strSQL)
        End If
        ' Runs after both functions have been checked, on the same connection.
        CheckSQLInstallDocsSAPEDIInitial(cn)
    End Sub

#End Region


    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Generation du fichier"

    ''' <summary>
    ''' Generation du document
    ''' </summary>
    ''' <param name="oComp"></param>
    ''' <param name="DocType">Type de document (sortant ou entrant)</param>
    ''' <param name="DocEntry">N° de pièce à générer</param>
    ''' <remarks></remarks>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        ' The file name is the short type code followed by the entry, e.g. "LC" and "1234" give
        ' "LC1234.txt".
        Dim strFileName As String = DocType.TypeCourt & DocEntry.ToString & ".txt"

        Dim DIObject As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager(oComp)

        Try
            Dim oSBOKCRD As SAPbobsCOM.Recordset = DIObject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordSet)
            Dim strCommande As String = ""

            Try
                Select Case DocType.TypeCourt

                    Case "LC"
                        ' The parameter is copied onto the instance right before GenereDESADV is
                        ' called, so the value in the field always matches the "LC" type currently
                        ' being generated.
                        DESADVTX2BOM_Ignore_Ingredient = DocType.bParam1
                        strCommande = GenereDESADV(DocEntry)
                    Case "CC"
                        strCommande = GenereORDRSP(DocEntry)

                    ' Invoices and credit notes share one builder, which receives the short code
                    ' to tell them apart.
                    Case "FC", "AC"
                        strCommande = GenereINVOIC(DocEntry, DocType.TypeCourt)
                    Case Else
                        ' Unknown types raise here and land in the catch below, so no file is
                        ' written for them.
                        Throw New Exception("Le document du type '" & DocType.TypeLong & "' n'est pas géré !")
                End Select

                ' The file is written to DirectoryName only after the builder has returned its
                ' text, and the name is stored at index 0 only after the write succeeds.
                Objets.FileWrite(DirectoryName & "\" & strFileName, strCommande, False, False, System.Text.Encoding.GetEncoding("iso_8859-15"))

                'Réponse du Sub
                Me(0) = strFileName
            Catch ex As System.Exception
                ' Errors are not rethrown: the caller learns of a failure through LastErrorString,
                ' which holds the message and stack trace separated by a carriage return and line
                ' feed.
                File.Clear()
                LastErrorString = ex.Message & Chr(13) & Chr(10) & ex.StackTrace
            End Try

        Finally
            ' The business-object manager is disposed in Finally, so its objects are released on
            ' success, on handled errors and on anything escaping the inner block.
            If Not DIObject Is Nothing Then
                DIObject.Dispose()
            End If
        End Try

    End Sub

#End Region
End Class
