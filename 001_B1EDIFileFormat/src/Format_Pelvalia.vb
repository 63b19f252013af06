Imports SAPbobsCOM
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType


#Region "Private properties"
    ''' <summary>
    ''' Installs and describes a file format for exchanging stock, order preparation and parcel
    ''' tracking data, built on clsFileFormatType. The constructor sets the capability flags and
    ''' registers the parameters form once per instance, and both overridden properties return
    ''' False. CheckSQLInstall runs the base install, rewrites the export-tracking procedure and
    ''' rebuilds the item category view. It then creates the preparation, warehouse-stock and
    ''' system-stock views and the tracking function when they are absent. The system-stock view
    ''' reads the preparation view, and SQL Server checks a view's referenced objects when the view
    ''' is created, so the preparation view must come first. The Shared counter below holds one
    ''' value for every instance in the process, while the hashtable and the loaded-file string
    ''' belong to each instance.
    ''' </summary>
    Private Shared IXVINOR_EDI_Fenbetor As Int32 = 0
    ''' <summary>
    ''' Created empty with each instance. As a non-generic Hashtable it stores keys and values as
    ''' Object, so any reader has to cast what it takes out.
    ''' </summary>
    Private ColLines As New Hashtable
    ''' <summary>
    ''' Set once per instance at construction. Unlike the Shared counter above, it is not visible
    ''' across instances, so two format objects each keep their own value.
    ''' </summary>
    Private LoadedFile As String = ""

#End Region

#Region "Public properties"
    ''' <summary>
    ''' Overridable in the base but fixed here, so no instance state or parameter can change the
    ''' value this format reports.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Init"
    ''' <summary>
    ''' Declares the format as exportable, importable, concatenable and master-data enabled, and
    ''' registers the parameters form used for the warehouse exchange.
    ''' </summary>
    Sub New()
        ' Visual Basic requires this call to be the first statement. Every assignment below
        ' therefore runs after the base constructor and replaces any default it gave the same
        ' member.
        MyBase.New()
        formType.Add("IXVINOR_Fenbetor_Params", "IXVINOR_Fenbetor_Params", Nothing, Nothing)
        Me.isExportable = True
        Me.isMasterDataEnabled = True
        Me.isImportable = True
        Me.isConcatenable = True
        ' FormatID and FormatName are two separate strings: one is a plain code and the other a
        ' French label, so editing the label leaves the identifier untouched.
        Me.FormatID = "Pelvalia"
        Me.FormatName = "Echanges Pelvalia"
        ' These last two flags fall outside the capabilities named in the summary. Both are set to
        ' True for every instance, and nothing in the constructor turns them off.
        Me.ShowButtonTreatment = True
        Me.updateCloturedDocs = True
    End Sub
#End Region

#Region "Overiden properties"
    ''' <summary>
    ''' Like the compatibility flag, this is a literal, so the value is the same for every instance
    ''' and every file handled.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

#Region "SQL install"
    ''' <summary>
    ''' The connection is passed ByRef, so the base call works on the caller's own variable, and the
    ''' statements after it use whatever connection that variable holds on return. This method has
    ''' no error handling: an error from any Execute leaves the method at that point, keeping the
    ''' changes already made and skipping the later steps. The procedure and the categories view are
    ''' replaced on every run. Repeating the method on an installed database therefore rewrites only
    ''' those two and re-checks the rest.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        ' The procedure written next handles an added or updated order or invoice in three steps.
        ' Its first UPDATE restamps a row whose stored entry or type differs from the real one.
        ' For example, a row with DocEntry 120 whose U_IXVINOR_B1E_ENTRY holds '57' gets
        ' U_IXVINOR_B1E_TOEXP reset to the default defined for the OINV field (used for orders
        ' too), U_IXVINOR_B1E_ISEXP 'N' and entry '120'. That 'N' then matches the second UPDATE,
        ' which clears the order number, export date, status and id. For an added delivery, every
        ' line and header of the orders and invoices it was based on loses its preparation data.
        MyBase.CheckSQLInstall(cn)
        ' Runs after the base install, then rewrites the export-tracking procedure with ALTER, so
        ' this only succeeds if a procedure of that name already exists in the database. For
        ' orders (17) and invoices (13) being added or updated, it casts the key list to INT, so
        ' it relies on a single integer DocEntry as the whole key.
        cn.Execute("Alter proc [dbo].[IXVINOR_EDI_spCheckZU] " & vbCrLf & _
                    "@object_type nvarchar(20), " & vbTab & vbTab & vbTab & vbTab & "-- SBO Object Type " & vbCrLf & _
                    "@transaction_type nchar(1)," & vbTab & vbTab & vbTab & "-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose " & vbCrLf & _
                    "@list_of_cols_val_tab_del nvarchar(255) " & vbCrLf & _
                    "AS " & vbCrLf & _
                    "begin " & vbCrLf & _
                    "IF ((@object_type in ('13','17')) AND ((@transaction_type='A') OR (@transaction_type='U')))  " & vbCrLf & _
                    "     BEGIN " & vbCrLf & _
                    vbTab & vbTab & "DECLARE @docentry INT " & vbCrLf & _
                    vbTab & vbTab & "DECLARE @doctype INT " & vbCrLf & _
                    vbTab & vbTab & "DECLARE @Default char(1) " & vbCrLf & _
                    vbTab & vbTab & "SELECT @doctype=CAST(@object_type AS INT) " & vbCrLf & _
                    vbTab & vbTab & "SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf & _
                    vbTab & vbTab & "Select @Default=Dflt from CUFD where TableID='OINV' and AliasID='IXVINOR_B1E_TOEXP'; " & vbCrLf & _
                    vbTab & vbTab & "--Remise à zero des valeurs si clé systeme différent de clé de controle " & vbCrLf & _
                    vbTab & vbTab & "IF (@DocType=13) UPDATE OINV SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE DocEntry= @docentry and (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf & _
                    vbTab & vbTab & "IF (@DocType=17) UPDATE ORDR SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE DocEntry= @docentry and  (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf & _
                    vbTab & vbTab & "--Remise à zéro des valeur si on ne souhaite pas exporté le document " & vbCrLf & _
                    vbTab & vbTab & "IF (@DocType=13) UPDATE OINV SET U_IXVINOR_NoOrdre='', U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE DocEntry= @docentry and (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf & _
                    vbTab & vbTab & "IF (@DocType=17) UPDATE ORDR SET U_IXVINOR_NoOrdre='', U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE DocEntry= @docentry and (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf & _
                    vbTab & vbTab & "--Cohérence DB Date et ID Export vide si Export <> Succés " & vbCrLf & _
                    vbTab & vbTab & "IF (@DocType=13) UPDATE OINV SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE DocEntry= @docentry and U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf & _
                    vbTab & vbTab & "IF (@DocType=17) UPDATE ORDR SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE DocEntry= @docentry and U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf & _
                    "     End " & vbCrLf & _
                    "IF (@object_type in ('15') AND (@transaction_type='A'))" & vbCrLf & _
                    "     BEGIN " & vbCrLf & _
                    vbTab & vbTab & "SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf & _
                    "     UPDATE RDR1 SET U_IXVINOR_Fenbetor_Line=null ,U_IXVINOR_Fenbetor_Colis=null ,U_IXVINOR_Fenbetor_Lots=null , U_IXVINOR_Fenbetor_Prep =0,U_IXVINOR_Fenbetor_Qte =0 Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='17') " & vbCrLf & _
                    "     UPDATE INV1 SET U_IXVINOR_Fenbetor_Line=null ,U_IXVINOR_Fenbetor_Colis=null ,U_IXVINOR_Fenbetor_Lots=null , U_IXVINOR_Fenbetor_Prep =0,U_IXVINOR_Fenbetor_Qte =0 Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='13') " & vbCrLf & _
                    "     UPDATE ORDR SET U_IXVINOR_B1E_DAEXP =null,U_IXVINOR_Dte_Expe ='',U_IXVINOR_Dte_Prepare ='',U_IXVINOR_Dte_Recu ='',U_IXVINOR_Info  ='',U_IXVINOR_NoOrdre  ='' Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='17') " & vbCrLf & _
                    "     UPDATE OINV SET U_IXVINOR_B1E_DAEXP =null,U_IXVINOR_Dte_Expe ='',U_IXVINOR_Dte_Prepare ='',U_IXVINOR_Dte_Recu ='',U_IXVINOR_Info  ='',U_IXVINOR_NoOrdre  ='' Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='13') " & vbCrLf & _
                    "     End " & vbCrLf & _
                    "End ")

        ' Unlike the views below, this one is dropped and recreated on every install, so a change
        ' to its text always reaches the database. The other views and the function are created
        ' only when missing. An edit to their text is never applied to a database that already has
        ' them.
        cn.Execute("  IF  EXISTS (Select 1 from sys.views where name='IXVINOR_vwItems_Categories')" & _
                   " DROP view IXVINOR_vwItems_Categories;")

        ' Turns the 64 item property flags into rows, one per flag set to 'Y', each joined to the
        ' group whose type code equals the flag number. An item with QryGroup3 and QryGroup7 set
        ' yields two rows (codes 3 and 7). UNION, not UNION ALL, drops duplicate rows.
        cn.Execute("Create View IXVINOR_vwItems_Categories as " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod as CATCODE , OITG.ItmsGrpNam as CATNAME from OITM inner join OITG on OITG.ItmsTypCod =1 where QryGroup1='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =2 where QryGroup2='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =3 where QryGroup3='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =4 where QryGroup4='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =5 where QryGroup5='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =6 where QryGroup6='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =7 where QryGroup7='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =8 where QryGroup8='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =9 where QryGroup9='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =10 where QryGroup10='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =11 where QryGroup11='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =12 where QryGroup12='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =13 where QryGroup13='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =14 where QryGroup14='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =15 where QryGroup15='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =16 where QryGroup16='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =17 where QryGroup17='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =18 where QryGroup18='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =19 where QryGroup19='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =20 where QryGroup20='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =21 where QryGroup21='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =22 where QryGroup22='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =23 where QryGroup23='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =24 where QryGroup24='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =25 where QryGroup25='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =26 where QryGroup26='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =27 where QryGroup27='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =28 where QryGroup28='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =29 where QryGroup29='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =30 where QryGroup30='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =31 where QryGroup31='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =32 where QryGroup32='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =33 where QryGroup33='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =34 where QryGroup34='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =35 where QryGroup35='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =36 where QryGroup36='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =37 where QryGroup37='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =38 where QryGroup38='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =39 where QryGroup39='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =40 where QryGroup40='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =41 where QryGroup41='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =42 where QryGroup42='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =43 where QryGroup43='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =44 where QryGroup44='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =45 where QryGroup45='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =46 where QryGroup46='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =47 where QryGroup47='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =48 where QryGroup48='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =49 where QryGroup49='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =50 where QryGroup50='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =51 where QryGroup51='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =52 where QryGroup52='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =53 where QryGroup53='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =54 where QryGroup54='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =55 where QryGroup55='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =56 where QryGroup56='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =57 where QryGroup57='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =58 where QryGroup58='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =59 where QryGroup59='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =60 where QryGroup60='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =61 where QryGroup61='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =62 where QryGroup62='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =63 where QryGroup63='Y' union " & vbCrLf & _
                    "Select ItemCode, OITG.ItmsTypCod, OITG.ItmsGrpNam from OITM inner join OITG on OITG.ItmsTypCod =64 where QryGroup64='Y' ")

        ' EOF on the existence query means no row was returned, so the view is created only then.
        ' It totals pending preparation quantities per item and lot from two sources. The first is
        ' open order lines. The second is open reserve invoices (isIns='Y', InvntSttus='O'). Both
        ' must be marked to export ('Y'), exported ('O') and have a non-empty order number.
        If (IsMissing(cn, "  (Select 1 from sys.views where name='IXVINOR_vwFenbetor_Prepa')")) Then
            ' Prepa for a line is 0 unless the header export date is on or before the latest
            ' U_Date in the warehouse stock table. A null export date also gives 0, because the
            ' comparison is then unknown. When the line counts, a batch item takes the quantity
            ' allocated to each lot from V, one row per lot. If no allocation matches, it falls
            ' back to the line's own preparation quantity under a null lot. Other items take that
            ' quantity. For example, allocations of 3 on lot A and 5 on lot B give rows A=3 and
            ' B=5. Items whose total is 0 are dropped by HAVING.
            cn.Execute(" Create View IXVINOR_vwFenbetor_Prepa as " & vbCrLf & _
                       "Select ItemCode,DistNumber , SUM(Prepa) as Preparations from ( " & vbCrLf & _
                       "SELECT T1.ItemCode ,V.DistNumber , " & vbCrLf & _
                       "CASE when T0.U_IXVINOR_B1E_DAEXP <= (Select max(U_Date ) from [@IXVINOR_AXE_STOCK]  ) then case when T2.ManBtchNum ='Y' then  Isnull(V.Affected, ISNULL(T1.U_IXVINOR_Fenbetor_Prep,0)) else  ISNULL(T1.U_IXVINOR_Fenbetor_Prep,0) end else 0 end as 'Prepa'  " & vbCrLf & _
                       "FROM ORDR T0   " & vbCrLf & _
                       "INNER JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry  " & vbCrLf & _
                       "INNER JOIN OITM T2 ON T1.ItemCode = T2.ItemCode  " & vbCrLf & _
                       "Left Join (  " & vbCrLf & _
                       "--Premet de sélectionner les affectations de numéro de lots de la commande  " & vbCrLf & _
                       "Select Case When T1.[ApplyType] in ('15','13')  then T1.BaseEntry else T1.[ApplyEntry] end as BaseEntry,  " & vbCrLf & _
                       "Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end as baseLine,  " & vbCrLf & _
                       "T1.LocCode ,  " & vbCrLf & _
                       "case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end DistNumber,   " & vbCrLf & _
                       "SUM (T0.AllocQty ) as Affected  " & vbCrLf & _
                       "FROM ITL1 T0    " & vbCrLf & _
                       "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry    " & vbCrLf & _
                       "inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode   " & vbCrLf & _
                       "where T1.[ApplyType] in ('15','17','13')  " & vbCrLf & _
                       "group by  Case When T1.[ApplyType] in ('15','13')  then T1.BaseEntry else T1.[ApplyEntry] end,  " & vbCrLf & _
                       "Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end,  " & vbCrLf & _
                       "T1.LocCode ,  " & vbCrLf & _
                       "case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end  " & vbCrLf & _
                       ") V on T1.WhsCode = V.locCode and T1.DocEntry=V.BaseEntry and T1.LineNum=V.baseLine   " & vbCrLf & _
                       "WHERE T1.LineStatus ='O' and T2.[InvntItem] ='Y' and U_IXVINOR_B1E_TOEXP ='Y' and U_IXVINOR_B1E_ISEXP ='O' and isnull(T0.U_IXVINOR_NoOrdre,'') <>''   " & vbCrLf & _
                       "union all   " & vbCrLf & _
                       "SELECT T1.ItemCode  ,V.DistNumber ,   " & vbCrLf & _
                       "CASE when T0.U_IXVINOR_B1E_DAEXP <= (Select max(U_Date ) from [@IXVINOR_AXE_STOCK]  ) then case when T2.ManBtchNum ='Y' then  Isnull(V.Affected, ISNULL(T1.U_IXVINOR_Fenbetor_Prep,0)) else  ISNULL(T1.U_IXVINOR_Fenbetor_Prep,0) end else 0 end as 'Prepa'  " & vbCrLf & _
                       "FROM OINV T0     " & vbCrLf & _
                       "INNER JOIN INV1 T1 ON T0.DocEntry = T1.DocEntry    " & vbCrLf & _
                       "INNER JOIN OITM T2 ON T1.ItemCode = T2.ItemCode    " & vbCrLf & _
                       "Left Join (  " & vbCrLf & _
                       "--Premet de sélectionner les affectations de numéro de lots de la facture de prépaiement  " & vbCrLf & _
                       "Select  T1.[ApplyEntry] as BaseEntry,  " & vbCrLf & _
                       "T1.ApplyLine as baseLine,  " & vbCrLf & _
                       "T1.LocCode ,  " & vbCrLf & _
                       "case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end DistNumber,   " & vbCrLf & _
                       "SUM (T0.AllocQty ) as Affected  " & vbCrLf & _
                       "FROM ITL1 T0    " & vbCrLf & _
                       "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry    " & vbCrLf & _
                       "inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode   " & vbCrLf & _
                       "where T1.[ApplyType] in ('13')  " & vbCrLf & _
                       "group by  T1.[ApplyEntry] ,  " & vbCrLf & _
                       "T1.ApplyLine ,  " & vbCrLf & _
                       "T1.LocCode ,  " & vbCrLf & _
                       "case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end   " & vbCrLf & _
                       ") V on T1.WhsCode = V.locCode and T1.DocEntry=V.BaseEntry and T1.LineNum=V.baseLine   " & vbCrLf & _
                       "WHERE T0.[InvntSttus] ='O' and  T0.[isIns] ='Y' and T2.[InvntItem] ='Y' and U_IXVINOR_B1E_TOEXP ='Y' and U_IXVINOR_B1E_ISEXP ='O' and isnull(T0.U_IXVINOR_NoOrdre,'') <>''   " & vbCrLf & _
                       ") V Group by  ItemCode,DistNumber  " & vbCrLf & _
                       "having(SUM(Prepa) <> 0)  ")

        End If

        ' Pivots the warehouse stock table by item and lot into one column per U_Magasin code: D,
        ' E, R and P. Total sums every row, so quantities under any other code appear only in
        ' Total.
        If (IsMissing(cn, "  (Select 1 from sys.views where name='IXVINOR_vwFenbetor_Stock')")) Then
            ' The view reads the stock table with no filter on U_Date, so every row ever loaded
            ' counts toward the totals, and its key columns are renamed ItemCode and BatchNum to
            ' line up with the system-stock view. For example, rows D 10, E -2 and X 3 for one
            ' item and lot give Logistique 10, Ecart -2, Retour 0, Pilon 0 and total 11.
            cn.Execute(" Create view [dbo].[IXVINOR_vwFenbetor_Stock] as   " & vbCrLf & _
                "Select U_ID ItemCode, U_Lot BatchNum,  " & vbCrLf & _
                "Sum(Case When U_Magasin='D' then U_Qte else 0 end) as Logistique,  " & vbCrLf & _
                "Sum(Case When U_Magasin='E' then U_Qte else 0 end) as Ecart,  " & vbCrLf & _
                "Sum(Case When U_Magasin='R' then U_Qte else 0 end) as Retour,  " & vbCrLf & _
                "Sum(Case When U_Magasin='P' then U_Qte else 0 end) as Pilon,   " & vbCrLf & _
                "SUM(U_QTE) as total  " & vbCrLf & _
                "from [@IXVINOR_AXE_STOCK] T1  " & vbCrLf & _
                "group by U_ID,U_Lot  ")
        End If

        ' This view builds system stock in two parts. Batch items are summed from the inventory
        ' transaction log, limited to warehouses and items flagged U_IXVINOR_AXE_SYNC, with the
        ' same lot key as the preparation view. Non-batch items take OnHand from OITW under an
        ' empty lot and status.
        If (IsMissing(cn, "  (Select 1 from sys.views where name='IXVINOR_vwSAP_Stock')")) Then
            ' Status codes 0, 1 and 2 become labels, and any other code becomes an empty string. A
            ' batch row matches preparation rows of the same lot and also those with a null lot.
            ' Because Preparations is a grouping column, each matching preparation row produces
            ' its own output row. In the non-batch part the synced-warehouse test sits in the
            ' join, so stock in other warehouses counts as 0. For example, 10 in a synced and 5 in
            ' an unsynced warehouse give 10, and an item with no OITW row gives 0.
            cn.Execute("  CREATE view [dbo].[IXVINOR_vwSAP_Stock] as   " & vbCrLf & _
                "Select OITM.ItemCode,isnull(case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end ,'') as BatchNum, " & vbCrLf & _
                "case T2.Status    " & vbCrLf & _
                "When 0 then 'Validé'   " & vbCrLf & _
                "When 1 then 'Accés Impossible'   " & vbCrLf & _
                "When 2 then 'Clouré' else '' end as Status,   " & vbCrLf & _
                "SUM(T0.Quantity) as StockSAP,   " & vbCrLf & _
                "isnull(V1.Preparations,0) as 'Préparations EDI'   " & vbCrLf & _
                "from ITL1 T0     " & vbCrLf & _
                "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry     " & vbCrLf & _
                "inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode    " & vbCrLf & _
                "inner join OITM on OITM.ItemCode =T2.ItemCode  " & vbCrLf & _
                "Inner join OWHS on OWHS.WhsCode =T1.loccode and OWHS.U_IXVINOR_AXE_SYNC ='Y'   " & vbCrLf & _
                "Left join dbo.IXVINOR_vwFenbetor_Prepa V1  on V1.ItemCode=OITM.ItemCode and (V1.DistNumber=isnull(case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end ,'') or V1.DistNumber is null)    " & vbCrLf & _
                "where OITM.ManBtchNum ='Y' and OITM.U_IXVINOR_AXE_SYNC ='Y'  " & vbCrLf & _
                "Group by OITM.ItemCode,case when isnull(T2.U_IXVINOR_AXE_LOT,'')='' then T2.[DistNumber] else T2.U_IXVINOR_AXE_LOT end ,T2.Status , V1.Preparations    " & vbCrLf & _
                "union all   " & vbCrLf & _
                "Select OITM.ItemCode,'',   " & vbCrLf & _
                "'',   " & vbCrLf & _
                "SUM(case when OWHS.WhsCode is not null then isnull(OITW.OnHand,0) else 0 end) as Stock,   " & vbCrLf & _
                "isnull(V1.Preparations,0) as 'Préparations EDI'   " & vbCrLf & _
                "from OITM    " & vbCrLf & _
                "Left Join OITW on OITM.ItemCode =OITW.ItemCode    " & vbCrLf & _
                "Left join OWHS on OWHS.WhsCode =OITW.WhsCode and OWHS.U_IXVINOR_AXE_SYNC ='Y'   " & vbCrLf & _
                "Left join dbo.IXVINOR_vwFenbetor_Prepa V1 on V1.ItemCode=OITM.ItemCode    " & vbCrLf & _
                "where OITM.ManBtchNum ='N' and OITM.U_IXVINOR_AXE_SYNC ='Y'   " & vbCrLf & _
                "Group by OITM.ItemCode, V1.Preparations    ")

        End If

        ' Type 'IF' is an inline table-valued function, so the check looks only for that kind of
        ' object with this name.
        If (IsMissing(cn, "select * from sys.objects where name = 'IXVINOR_AXE_fnGetTracking' and Type = 'IF'")) Then
            ' Rows are numbered across the whole tracking table by U_Date, then U_DateIntegr.
            ' Style 126 formats that date in ISO 8601, so the text order is chronological. LastRow
            ' is the highest number within each (NoOL, NoTracking) pair. For example, one parcel
            ' with rows 4 and 9 has LastRow 9, so @OnlyLast='Y' keeps only row 9; any other value
            ' keeps all rows. An empty @NoOL returns every NoOL.
            cn.Execute("CREATE FUNCTION IXVINOR_AXE_fnGetTracking(@NoOL nvarchar(100), @OnlyLast Nchar(1)) " & vbCrLf & _
                        " returns table as return " & vbCrLf & _
                        " SELECT Row , U_NoOL , U_NoTracking,  " & vbCrLf & _
                        " CASE U_Status " & vbCrLf & _
                            vbTab & "WHEN '40' THEN 'expédié'  " & vbCrLf & _
                            vbTab & "WHEN '45' THEN 'en cours de livraison' " & vbCrLf & _
                            vbTab & "WHEN '50' THEN 'livré'  " & vbCrLf & _
                            vbTab & "WHEN '55' THEN 'en anomalie'  " & vbCrLf & _
                            vbTab & "ELSE 'Code Statut inconnu ('+COALESCE(U_Status, '')+')' " & vbCrLf & _
                        "END ""Statut"",  " & vbCrLf & _
                        "CASE WHEN U_Status in ('40', '45' ,'50') THEN 'N'  " & vbCrLf & _
                            vbTab & "ELSE 'Y' " & vbCrLf & _
                        "END ""IsError"", U_Date from  " & vbCrLf & _
                            vbTab & "( " & vbCrLf & _
                                vbTab & vbTab & "SELECT *, MAX(Row) OVER (PARTITION BY U_NoOL, U_NoTracking) LastRow " & vbCrLf & _
                                    vbTab & vbTab & "from ( " & vbCrLf & _
                                        vbTab & vbTab & vbTab & "select ROW_NUMBER () over (order by U_Date, CONVERT(nvarchar(30),U_DateIntegr, 126) ) Row, * " & vbCrLf & _
                                        vbTab & vbTab & vbTab & "from [@IXVINOR_AXE_TRACKING] " & vbCrLf & _
                                        vbTab & vbTab & vbTab & ") V  " & vbCrLf & _
                            vbTab & ")V2 " & vbCrLf & _
                        "Where (LastRow = Row or @OnlyLast <>'Y') " & vbCrLf & _
                        "AND (U_NoOL = @NoOL or @NoOL ='') ")
        End If

    End Sub

#End Region

End Class
