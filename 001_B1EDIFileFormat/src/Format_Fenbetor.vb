Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType

    Private ColLines As New Hashtable
    Private LoadedFile As String = ""

#Region "B1 Connexion" ' Faire les éventuels Install ou Check

    ''' <summary>
    ''' The result is a constant and depends on no field or parameter, so every instance of this
    ''' format reports False.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get

    End Property

    ''' <summary>
    ''' Being Shared, this one value is common to every instance of the class rather than held per
    ''' object.
    ''' </summary>
    Private Shared IXVINOR_EDI_Fenbetor As Int32 = 0 'IDH Form accessible par default

    ''' <summary>
    ''' Registers the format under ID "Fenbetor" as exportable, importable and concatenable, with
    ''' master data enabled and the treatment button shown.
    ''' </summary>
    Public Sub New()
        formType.Add("IXVINOR_Fenbetor_Params", "IXVINOR_Fenbetor_Params", Nothing, Nothing)
        Me.isExportable = True
        Me.isMasterDataEnabled = True
        Me.isImportable = True
        Me.isConcatenable = True
        ' FormatID is a separate string from the FormatName set next. The view, column and
        ' procedure names in CheckSQLInstall contain the same word only as literal text and are
        ' not built from FormatID, so changing this ID leaves the SQL untouched.
        Me.FormatID = "Fenbetor"
        Me.FormatName = "Echanges Fenbetor +"
        Me.ShowButtonTreatment = True
    End Sub

    ''' <summary>
    ''' Like IsB1HCompatible, this is a constant False that no instance state can change.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' ALTER PROC fails if IXVINOR_EDI_spCheckZU does not exist yet, so the procedure has to be
    ''' present in the database by the time this runs after the base check.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        ' The base check runs first, so whatever it installs is in place before the ALTER. An
        ' exception from it, or from any Execute below, ends the method and leaves the later views
        ' uncreated. In the procedure, the first pair of updates fires only when the stored
        ' ENTRY/TYPE differ from the row's own DocEntry/ObjType, as on a new document whose fields
        ' are empty. It stamps them and sets ISEXP to 'N', so the second pair then always clears
        ' that document's export fields on that same pass.
        MyBase.CheckSQLInstall(cn)

        ' The procedure handles SBO object types 13 (invoice, OINV) and 17 (sales order, ORDR) on
        ' add or update, and 15 (delivery) on add only. The key list is cast straight to INT as
        ' the DocEntry, so it relies on these objects having a single numeric key.
        cn.Execute("Alter proc [dbo].[IXVINOR_EDI_spCheckZU] " & vbCrLf & _
                   "@object_type nvarchar(20), 				-- SBO Object Type " & vbCrLf & _
                   "@transaction_type nchar(1),			-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose " & vbCrLf & _
                   "@list_of_cols_val_tab_del nvarchar(255) " & vbCrLf & _
                   "AS " & vbCrLf & _
                   "begin " & vbCrLf & _
                   "IF ((@object_type in ('13','17')) AND ((@transaction_type='A') OR (@transaction_type='U')))  " & vbCrLf & _
                   "     BEGIN " & vbCrLf & _
                   "		DECLARE @docentry INT " & vbCrLf & _
                   "		DECLARE @doctype INT " & vbCrLf & _
                   "		DECLARE @Default char(1) " & vbCrLf & _
                   "		SELECT @doctype=CAST(@object_type AS INT) " & vbCrLf & _
                   "		SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf & _
                   "		Select @Default=Dflt from CUFD where TableID='OINV' and AliasID='IXVINOR_B1E_TOEXP'; " & vbCrLf & _
                   "		--Remise à zero des valeurs si clé systeme différent de clé de controle " & vbCrLf & _
                   "		IF (@DocType=13) UPDATE OINV SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE DocEntry= @docentry and (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf & _
                   "		IF (@DocType=17) UPDATE ORDR SET U_IXVINOR_B1E_TOEXP=@Default, U_IXVINOR_B1E_ISEXP='N', U_IXVINOR_B1E_ENTRY=cast(DocEntry as nvarchar(20)),U_IXVINOR_B1E_TYPE = cast(ObjType as nvarchar(20)) WHERE DocEntry= @docentry and  (cast(DocEntry as nvarchar(20))<>isnull(U_IXVINOR_B1E_ENTRY,'') or cast(ObjType as nvarchar(20))<>isnull(U_IXVINOR_B1E_TYPE,'')) " & vbCrLf & _
                   "		--Remise à zéro des valeur si on ne souhaite pas exporté le document " & vbCrLf & _
                   "		IF (@DocType=13) UPDATE OINV SET U_IXVINOR_NoOrdre='', U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE DocEntry= @docentry and (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf & _
                   "		IF (@DocType=17) UPDATE ORDR SET U_IXVINOR_NoOrdre='', U_IXVINOR_B1E_ISEXP='N',U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_STEXP='',U_IXVINOR_B1E_IDEXP=null  WHERE DocEntry= @docentry and (U_IXVINOR_B1E_TOEXP='N' or U_IXVINOR_B1E_ISEXP='N') " & vbCrLf & _
                   "		--Cohérence DB Date et ID Export vide si Export <> Succés " & vbCrLf & _
                   "		IF (@DocType=13) UPDATE OINV SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE DocEntry= @docentry and U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf & _
                   "		IF (@DocType=17) UPDATE ORDR SET U_IXVINOR_B1E_DAEXP=null,U_IXVINOR_B1E_IDEXP=null WHERE DocEntry= @docentry and U_IXVINOR_B1E_ISEXP<>'O' " & vbCrLf & _
                   "     End " & vbCrLf & _
                   "IF (@object_type in ('15') AND (@transaction_type='A'))" & vbCrLf & _
                   "     BEGIN " & vbCrLf & _
                   "     SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf & _
                   "     UPDATE RDR1 SET U_IXVINOR_Fenbetor_Line=null ,U_IXVINOR_Fenbetor_Colis=null ,U_IXVINOR_Fenbetor_Lots=null , U_IXVINOR_Fenbetor_Prep =0,U_IXVINOR_Fenbetor_Qte =0 Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='17') " & vbCrLf & _
                   "     UPDATE INV1 SET U_IXVINOR_Fenbetor_Line=null ,U_IXVINOR_Fenbetor_Colis=null ,U_IXVINOR_Fenbetor_Lots=null , U_IXVINOR_Fenbetor_Prep =0,U_IXVINOR_Fenbetor_Qte =0 Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='13') " & vbCrLf & _
                   "     UPDATE ORDR SET U_IXVINOR_B1E_DAEXP =null,U_IXVINOR_Dte_Expe ='',U_IXVINOR_Dte_Prepare ='',U_IXVINOR_Dte_Recu ='',U_IXVINOR_Info  ='',U_IXVINOR_NoOrdre  ='' Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='17') " & vbCrLf & _
                   "     UPDATE OINV SET U_IXVINOR_B1E_DAEXP =null,U_IXVINOR_Dte_Expe ='',U_IXVINOR_Dte_Prepare ='',U_IXVINOR_Dte_Recu ='',U_IXVINOR_Info  ='',U_IXVINOR_NoOrdre  ='' Where DocEntry in (Select BaseEntry from DLN1 where DocEntry=@docentry and BaseType='13') " & vbCrLf & _
                   "     End " & vbCrLf & _
                   "End " _
                   )

        ' This view is dropped and rebuilt on every check, so changes to its SQL always reach
        ' existing databases. The three views below are created only when missing, so an edit to
        ' their SQL reaches only databases where the view does not exist yet.
        cn.Execute("  IF  EXISTS (Select 1 from sys.views where name='IXVINOR_vwItems_Categories') DROP view IXVINOR_vwItems_Categories;")
        ' The view gives one row per item for each property 1 to 64 set to 'Y', named from the
        ' OITG row with the same code. For example, an item flagged on properties 3 and 7 gives
        ' two rows, with CATCODE 3 and 7. The inner join drops a flag whose code has no OITG row,
        ' and UNION removes duplicate rows.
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

        ' IsMissing reads whether the SELECT found no row, so the view is missing, and closes
        ' the recordset that Execute returns.
        If IsMissing(cn, "  (Select 1 from sys.views where name='IXVINOR_vwFenbetor_Prepa')") Then
            ' The view sums, per item and batch, the quantities prepared on open order lines and
            ' on open reserve invoices (isIns 'Y'). Only inventory items are included, marked to
            ' export ('Y') and exported ('O') with a non-empty order number.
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


        ' The view works per item and lot from the stock table. U_Magasin codes D, E, R and P are
        ' split into Logistique, Ecart, Retour and Pilon, while total sums every row, so any other
        ' code appears only in total. For example, D 100, E -2 and one other code with 5 give
        ' Logistique 100, Ecart -2 and total 103.
        If IsMissing(cn, "  (Select 1 from sys.views where name='IXVINOR_vwFenbetor_Stock')") Then
            ' SUM skips rows whose U_Qte is null. A row whose U_Magasin is null falls to the ELSE
            ' 0 of every CASE, yet still adds to total. U_ID and U_Lot come out as ItemCode and
            ' BatchNum, the same column names IXVINOR_vwSAP_Stock exposes.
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

        ' This view reads IXVINOR_vwFenbetor_Prepa, so that view must be created first, and the
        ' order of these blocks matters.
        If IsMissing(cn, "  (Select 1 from sys.views where name='IXVINOR_vwSAP_Stock')") Then
            ' Batch items (ManBtchNum 'Y') sum ITL1 quantities per item, lot and status over
            ' warehouses flagged U_IXVINOR_AXE_SYNC 'Y'. Their lot is U_IXVINOR_AXE_LOT when
            ' non-empty and DistNumber otherwise, and status 0, 1 and 2 get labels while any other
            ' gets an empty string. Other items give one row with empty lot and status, summing
            ' OnHand over synced warehouses only, or 0 when there are none. Both halves require
            ' OITM.U_IXVINOR_AXE_SYNC 'Y'. A prepa row with a null lot joins every lot of its
            ' item, and because Preparations is grouped on, a lot matching two prepa rows appears
            ' twice.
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

    End Sub

#End Region

End Class
