' Prepares the EDI companion database next to the SBO company database, which includes connecting
' to it or creating it. It creates the header and line import tables and their _INITIAL copies,
' and on SQL Server converts VARCHAR columns to NVARCHAR. It then synchronizes user fields from
' ORDR/RDR1 and installs any missing procedures, functions and triggers. Every SQL body comes from
' a HANA or MSSQL resource, chosen by IsB1HVersion. CheckSQLInstall drives the whole sequence and
' calls SQLCreateProceduresTNFormat, which creates the per-format procedures before the Docs
' procedure that calls each of them.
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Créer les bases SQL"

    ''' <summary>
    ''' Creates missing transaction-notification procedures only and never alters an existing one,
    ''' so a changed resource template does not reach an already installed database.
    ''' </summary>
    Private Sub SQLCreateProceduresTNFormat(ByRef pADOCn As ADODB.Connection, ByVal pDBEDI As String)
        Dim cpt As String
        Dim sPrefix As String

        'Création des procédures TN pour la sélection de la config du format
        sPrefix = "OPT1_B1EDI_spTransactionNotification_"

        'Remplir une collection avec les noms des formats à prendre en compte
        Dim cFormatName As New Collection
        ' Each name here gets its own procedure, and it is called from the Docs procedure only if
        ' Docs does not exist yet.
        cFormatName.Add("BaseATGPOO")
        cFormatName.Add("BaseTX2")

        For Each cpt In cFormatName
            ' The full name checked is the prefix plus the format, e.g.
            ' OPT1_B1EDI_spTransactionNotification_BaseTX2.
            If Not ADOTools.ProcedureExists(pADOCn, pDBEDI, sPrefix & cpt, SBOTools.SBOcomp.DbServerType) Then

                Dim sSQL As String = ""

                If IsB1HVersion Then
                    sSQL = My.Resources.resBaseEDI_HANA.CreateProcedure_TNFormat

                Else
                    sSQL = My.Resources.resBaseEDI_MSSQL.CreateProcedure_TNFormat

                End If
                pADOCn.Execute(sSQL.Replace("$[FormatName]", cpt))
            End If
        Next

        ' This check is independent of the loop above, so a format added after Docs exists is
        ' never called from Docs.
        If Not ADOTools.ProcedureExists(pADOCn, pDBEDI, sPrefix & "Docs", SBOTools.SBOcomp.DbServerType) Then
            Dim sSQL As String = ""

            Dim OneUNION As String = ""

            For Each cpt In cFormatName
                ' For BaseTX2 on HANA this appends CALL
                ' "OPT1_B1EDI_spTransactionNotification_BaseTX2" (:EDIEntry); and on MSSQL EXEC
                ' "OPT1_B1EDI_spTransactionNotification_BaseTX2" @EDIEntry, each followed by CRLF
                ' and a tab.
                OneUNION &= IIf(IsB1HVersion, "CALL", "EXEC") & " """ & sPrefix & cpt & """ " & IIf(IsB1HVersion, "(:", "@") & "EDIEntry" & IIf(IsB1HVersion, ");", "") & vbCrLf & vbTab
            Next

            If IsB1HVersion Then
                sSQL = My.Resources.resBaseEDI_HANA.CreateProcedure_TNDocs

            Else
                sSQL = My.Resources.resBaseEDI_MSSQL.CreateProcedure_TNDocs

            End If
            ' The accumulated call list replaces the $[ProcFormatName] placeholder to form the
            ' body of the Docs procedure.
            pADOCn.Execute(sSQL.Replace("$[ProcFormatName]", OneUNION))

        End If

    End Sub

    ''' <summary>
    ''' The base class check runs first. After that the order matters: the database and tables, the
    ''' column fixes, the user-field sync, the procedures, the compatibility check, the functions
    ''' and finally the triggers.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)

        Dim cnEDI As ADODB.Connection
        Dim cnSBO As ADODB.Connection

        Dim sDBSBO As String
        Dim sDBEDI As String

        Dim rs As ADODB.Recordset

        Dim bUpdateEntete As Boolean
        Dim bUpdateLigne As Boolean

        Dim sSQL As String
        Dim sSQL2 As String

        sDBSBO = SBOTools.SBOcomp.CompanyDB
        ' The EDI database name is the company database name followed by suffixDB.
        sDBEDI = sDBSBO & suffixDB

        cnEDI = Nothing
        rs = Nothing

        Try
        ' Any connection failure is treated as a missing EDI database, so the Catch tries to
        ' create it and then builds the tables.
        Try
            cnEDI = ADOTools.CreateADOCnx(SBOTools.SBOcomp.Server, SBOTools.SBOcomp.DbServerType, _
                                       SBOTools.SBOcomp.DbUserName, GetPasswordSQL, _
                                       SBOTools.SBOcomp.UseTrusted, sDBEDI)
        Catch ex As Exception

            'Créer la base et initialiser l'objet de connexion
            ADOTools.CreateDataBase(cn, sDBEDI, SBOTools.SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, IIf(SBOTools.SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, "", "SQL_Latin1_General_CP850_CI_AS"))

            ' The database was created with the SQL_Latin1_General_CP850_CI_AS collation on MSSQL
            ' and no collation on HANA; the connection is then opened again on the new database.
            cnEDI = ADOTools.CreateADOCnx(SBOTools.SBOcomp.Server, SBOTools.SBOcomp.DbServerType, _
                                           SBOTools.SBOcomp.DbUserName, GetPasswordSQL, _
                                           SBOTools.SBOcomp.UseTrusted, sDBEDI)
            ' On HANA each table is created separately. The header _INITIAL copy drops identity
            ' generation so that it can hold the same EntryB1EDI values as Import_Entete.
            If Me.IsB1HVersion Then
                sSQL = My.Resources.resBaseEDI_HANA.CreateTable_Entete
                sSQL = sSQL.Replace("[$DataBaseEDI]", """" & sDBEDI & """")
                cnEDI.Execute(sSQL)

                sSQL = My.Resources.resBaseEDI_HANA.CreateTable_Lignes
                sSQL = sSQL.Replace("[$DataBaseEDI]", """" & sDBEDI & """")
                cnEDI.Execute(sSQL)

                sSQL = My.Resources.resBaseEDI_HANA.CreateTable_Entete
                sSQL = sSQL.Replace(" GENERATED BY DEFAULT AS IDENTITY", "")
                sSQL = sSQL.Replace(My.Resources.resBaseEDI.TableEntete, My.Resources.resBaseEDI.TableEntete & "_INITIAL")
                ' This removes the last character of the script, expected to be the closing
                ' parenthesis, then appends a cascading foreign key to Import_Entete and a new
                ' closing parenthesis.
                sSQL = sSQL.Substring(0, sSQL.Length - 1) & ", FOREIGN KEY (""EntryB1EDI"") REFERENCES  [$DataBaseEDI].""Import_Entete""(""EntryB1EDI"") ON DELETE CASCADE)"
                ' The replace runs after the append so that the placeholder inside the foreign key
                ' clause is resolved too.
                sSQL = sSQL.Replace("[$DataBaseEDI]", """" & sDBEDI & """")
                cnEDI.Execute(sSQL)

                sSQL = My.Resources.resBaseEDI_HANA.CreateTable_Lignes
                ' The line _INITIAL table keeps the template's identity clause and gets no foreign
                ' key.
                sSQL = sSQL.Replace("[$DataBaseEDI]", """" & sDBEDI & """").Replace(My.Resources.resBaseEDI.TableLigne, My.Resources.resBaseEDI.TableLigne & "_INITIAL")
                cnEDI.Execute(sSQL)
            Else
                ' On MSSQL a single script creates all tables, with the database name in square
                ' brackets.
                sSQL2 = My.Resources.resBaseEDI_MSSQL.CreateTables
                sSQL2 = sSQL2.Replace("[$DataBaseEDI]", "[" & sDBEDI & "]")
                cnEDI.Execute(sSQL2)
            End If
        End Try

        cnSBO = SBOTools.GetADOcnx()

        ' Only the header _INITIAL table is tested; when it is missing both _INITIAL tables are
        ' copied from the live tables' structure.
        If Not ADOTools.TableExists(cnEDI, "Import_Entete_INITIAL") Then
            If Not ADOTools.CopyTable(cnEDI, cnEDI, "Import_Entete", "Import_Entete_INITIAL", "MSSQL", Nothing, "", False, Nothing, False, False, True, """", """", """", """", IsB1HVersion) Then
                Throw New Exception("Erreur lors de la duplication de la structure de la table d'entête")
            End If
            If Not ADOTools.CopyTable(cnEDI, cnEDI, "Import_Ligne", "Import_Ligne_INITIAL", "MSSQL", Nothing, "", False, Nothing, False, False, True, """", """", """", """", IsB1HVersion) Then
                Throw New Exception("Erreur lors de la duplication de la structure de la table d'entête")
            End If
        End If
        'Correction des tables Import_Entete et Import_Ligne
        bUpdateEntete = MAJDB_ForEntete(cnEDI, sDBEDI)
        ' Both flags mean that a table structure changed, and they later decide whether the insert
        ' triggers are rebuilt.
        bUpdateLigne = MAJDB_ForLigne(cnEDI, sDBEDI)

        Dim sSQLIndex As String
        sSQLIndex = ""

        ' This runs on SQL Server only. The query lists every VARCHAR column in the EDI database
        ' with its key constraint, if any, and caps the length at 4000, the NVARCHAR maximum. For
        ' example VARCHAR(50) becomes NVARCHAR(50) and VARCHAR(8000) becomes NVARCHAR(4000).
        If Not Me.IsB1HVersion Then
            'Supprimer les indexes sur les colonnes pour les remplacer par des colonnes NVARCHAR
            rs = cnEDI.Execute("SELECT ta.name AS 'TableName', " & _
                               "c.name AS 'ColumnName', " & _
                               "CASE WHEN c.max_length > 4000 THEN 4000 " & _
                               "ELSE c.max_length " & _
                               "END AS 'max_length', " & _
                               "ISNULL(kc.name, '') AS 'KeyName', " & _
                               "CASE WHEN c.is_nullable = 0 THEN 'NOT NULL' " & _
                               "ELSE 'NULL' " & _
                               "END AS 'Nullable' " & _
                               "FROM [" & sDBEDI & "].sys.columns c" & _
                               " INNER JOIN [" & sDBEDI & "].sys.tables ta ON ta.object_id = c.object_id" & _
                               " INNER JOIN [" & sDBEDI & "].sys.types ty ON ty.system_type_id = c.system_type_id AND ty.name = 'VARCHAR'" & _
                                " LEFT JOIN ([" & sDBEDI & "].sys.index_columns ic INNER JOIN [" & sDBEDI & "].sys.key_constraints kc ON kc.parent_object_id = ic.object_id AND kc.unique_index_id = ic.index_id) ON ic.object_id = c.object_id AND ic.column_id = c.column_id" & _
                               "")
            ' Converted columns no longer match the VARCHAR type, so later runs find only columns
            ' that are still VARCHAR.
            While Not rs.EOF
                ' SQL Server refuses to alter a column used by a key constraint, so the constraint
                ' is dropped first and rebuilt afterwards.
                If rs.Fields.Item("KeyName").Value.ToString <> "" Then
                    cnEDI.Execute("ALTER TABLE " & rs.Fields.Item("TableName").Value.ToString & _
                                  " DROP CONSTRAINT " & rs.Fields.Item("KeyName").Value.ToString & ";")
                End If

                ' The current NULL or NOT NULL setting is repeated so that the alter keeps the
                ' column's nullability.
                cnEDI.Execute("ALTER TABLE " & rs.Fields.Item("TableName").Value.ToString & _
                             " ALTER COLUMN " & rs.Fields.Item("ColumnName").Value.ToString & _
                             " NVARCHAR(" & rs.Fields.Item("max_length").Value.ToString & ") " & _
                              rs.Fields("Nullable").Value.ToString)
                If rs.Fields.Item("KeyName").Value.ToString <> "" Then
                    ' Constraint names starting with UQ are rebuilt as UNIQUE and all others as
                    ' PRIMARY KEY, each on the single column of the current row.
                    If rs.Fields.Item("KeyName").Value.ToString.StartsWith("UQ") Then
                        sSQLIndex = "ALTER TABLE " & rs.Fields.Item("TableName").Value.ToString & _
                                                 " ADD CONSTRAINT " & rs.Fields.Item("KeyName").Value.ToString & _
                                                 " UNIQUE(" & rs.Fields.Item("ColumnName").Value.ToString & ");"

                    Else
                        sSQLIndex = "ALTER TABLE " & rs.Fields.Item("TableName").Value.ToString & _
                                                 " ADD CONSTRAINT " & rs.Fields.Item("KeyName").Value.ToString & _
                                                    " PRIMARY KEY (" & rs.Fields.Item("ColumnName").Value.ToString & ");"

                    End If

                    cnEDI.Execute(sSQLIndex)
                End If
                rs.MoveNext()
            End While

        End If

        'Correction des données de la table Import_Entete et Import_Ligne
        bUpdateEntete = bUpdateEntete Or MAJDB_SynchroZU(cnEDI, sDBSBO, sDBEDI, "ORDR", My.Resources.resBaseEDI.TableEntete)
        ' The _INITIAL tables receive the same user-field sync, but their results do not affect
        ' the trigger flags.
        MAJDB_SynchroZU(cnEDI, sDBSBO, sDBEDI, "ORDR", My.Resources.resBaseEDI.TableEntete & "_INITIAL")
        bUpdateLigne = bUpdateLigne Or MAJDB_SynchroZU(cnEDI, sDBSBO, sDBEDI, "RDR1", My.Resources.resBaseEDI.TableLigne)
        MAJDB_SynchroZU(cnEDI, sDBSBO, sDBEDI, "RDR1", My.Resources.resBaseEDI.TableLigne & "_INITIAL")

        'Faire les mises à jour des différents components
        SQLCreateProcedureTNBaseEDI(cnEDI, sDBEDI, sDBSBO)
        ' The per-format notification procedures are created after the base notification
        ' procedure.
        SQLCreateProceduresTNFormat(cnEDI, sDBEDI)

        Dim sProcName As String
        sProcName = "OPT1_B1EDI_spCheckData_BaseEDI"

        'Création de la procédure de contrôle des données importées
        If Not ADOTools.ProcedureExists(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType) Then
            sSQL = ""
            If Me.IsB1HVersion Then
                sSQL = My.Resources.resBaseEDI_HANA.CreateProcedure_CheckData

            Else
                sSQL = My.Resources.resBaseEDI_MSSQL.CreateProcedure_CheckData

            End If
            cnEDI.Execute(sSQL)
        End If

        sProcName = "OPT1_B1EDI_spPreCheckPrice_BaseEDI"

        'Création de la procédure de contrôle des données importées
        If Not ADOTools.ProcedureExists(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType) Then
            sSQL = ""
            ' PreCheckPrice is created on HANA only; on MSSQL nothing is executed.
            If Me.IsB1HVersion Then
                sSQL = My.Resources.resBaseEDI_HANA.CreateProcedure_PreCheckPrice

                cnEDI.Execute(sSQL)
            End If
        End If


        Dim sMsg As String
        Dim sMsgFin As String
        Dim sSQLConfigProcPrice As String

        sProcName = "OPT1_B1EDI_spCheckData_BaseEDI"
        ' This message starts the instructions given when the possibly customized check procedure
        ' does not match the expected signature.
        sMsg = "La procédure stockée """ & sProcName & """ n'est pas compatible avec la version actuelle de B1-EDI. Voici ce qu'il faut effectuer pour la rendre compatible : " & vbCrLf & vbCrLf

        'Récupération des paramètres de la procedure
        Dim sOneParam As String = ADOTools.GetParametersOfProcedure(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType)

        sMsgFin = ""
        'Vérification des paramètres de la procedure
        If sOneParam.Contains("EDILineNum".ToUpper) Then
            sMsgFin = sMsg

            sMsgFin &= vbTab & "- Enlever le paramètre ""EDILineNum"" de la procédure" & vbCrLf
            sMsgFin &= vbTab & "- Ajouter la colonne ""LineNum"" dans le retour de la procédure"
        Else
            'Vérification des colonnes
            sSQLConfigProcPrice = IIf(Me.IsB1HVersion, "CALL", "EXEC") & """OPT1_B1EDI_spCheckData_BaseEDI"""
            If Me.IsB1HVersion Then
                sSQLConfigProcPrice &= "("
            End If
            sSQLConfigProcPrice &= "1"
            If Me.IsB1HVersion Then
                sSQLConfigProcPrice &= ")"
            End If


            Dim dttConfigProc As DataTable = ADOTools.QueryToDataTable(cnEDI, sSQLConfigProcPrice, "")

            If Not dttConfigProc.Columns.Contains("LineNum") Then
                ' In this branch sMsgFin is still empty, so this starts the message with its
                ' heading.
                If sMsgFin = "" Then
                    sMsgFin = sMsg
                End If

                sMsgFin &= vbTab & "- Ajouter la colonne ""LineNum"" dans le retour de la procédure"
            End If
        End If

        If sMsgFin <> "" Then
            ' Thrown after the tables and procedures are installed but before the functions and
            ' triggers, so those stay uncreated until the procedure is adapted and the check runs
            ' again.
            Throw New ExceptionSysteme(sMsgFin)
        End If


        If Not ADOTools.FunctionExists(cnEDI, sDBEDI, "OPT1_fn_GetDocsEDI", SBOTools.SBOcomp.DbServerType) Then
            sSQL = ""
            If Me.IsB1HVersion Then
                sSQL = My.Resources.resBaseEDI_HANA.CreateFunction_GetDocsEDI
            Else
                sSQL = My.Resources.resBaseEDI_MSSQL.CreateFunction_GetDocsEDI

            End If
            ' The quoted company database name replaces @[DBNAMESBO] so that the EDI function can
            ' reach the SBO tables.
            cnEDI.Execute(sSQL.Replace("@[DBNAMESBO]", """" & sDBSBO & """"))
        End If
        'Fonctions de la base SBO
        If Not ADOTools.FunctionExists(cnSBO, sDBSBO, "OPT1_fnGetItemCodeByBarCode", SBOTools.SBOcomp.DbServerType) Then
            sSQL2 = ""
            If Me.IsB1HVersion Then
                sSQL2 = My.Resources.resBaseEDI_HANA.CreateFunction_GetItemCodeByBarsCode
            Else
                sSQL2 = My.Resources.resBaseEDI_MSSQL.CreateFunction_GetItemCodeByBarsCode

            End If
            cnSBO.Execute(sSQL2)
        End If

        If Not ADOTools.FunctionExists(cnSBO, sDBSBO, "OPT1_fnGetItemCode", SBOTools.SBOcomp.DbServerType) Then
            sSQL2 = ""
            If Me.IsB1HVersion Then
                sSQL2 = My.Resources.resBaseEDI_HANA.CreateFunction_GetItemCode
            Else
                sSQL2 = My.Resources.resBaseEDI_MSSQL.CreateFunction_GetItemCode

            End If
            cnSBO.Execute(sSQL2)
        End If


        'Création du Trigger InsertDocEDI
        sProcName = "InsertDocEDI"
        ' The trigger is dropped only when the header structure changed, and the next block then
        ' recreates it. The same next block also creates a trigger that was simply missing.
        If bUpdateEntete AndAlso ADOTools.TriggerExists(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType) Then
            If bUpdateEntete Then
                ADOTools.DropTrigger(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType)
            End If
        End If

        If Not ADOTools.TriggerExists(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType) Then
            If IsB1HVersion Then
                cnEDI.Execute(My.Resources.resBaseEDI_HANA.CreateTrigger_InsertDocEDI)
            Else
                cnEDI.Execute(My.Resources.resBaseEDI_MSSQL.CreateTrigger_InsertDocEDI)
            End If
        End If


        'Création du Trigger InsertDocLineEDI
        sProcName = "InsertDocLineEDI"
        ' Same rule for the line trigger, driven by the line structure flag.
        If bUpdateLigne AndAlso ADOTools.TriggerExists(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType) Then
            If bUpdateLigne Then
                ADOTools.DropTrigger(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType)
            End If
        End If

        If Not ADOTools.TriggerExists(cnEDI, sDBEDI, sProcName, SBOTools.SBOcomp.DbServerType) Then
            If IsB1HVersion Then
                cnEDI.Execute(My.Resources.resBaseEDI_HANA.CreateTrigger_InsertDocLineEDI)
            Else
                cnEDI.Execute(My.Resources.resBaseEDI_MSSQL.CreateTrigger_InsertDocLineEDI)
            End If
        End If

        Finally
            ' Runs on every exit, including the compatibility exception, and closes only objects
            ' that are still open.
            If rs IsNot Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            If cnEDI IsNot Nothing AndAlso cnEDI.State = ADODB.ObjectStateEnum.adStateOpen Then
                cnEDI.Close()
            End If
        End Try

    End Sub


#End Region
End Class
