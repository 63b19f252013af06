Partial Public Class clsImportBaseRefSolriTix

    ''' <summary>
    ''' The base-reference importer of type pType, on the company pComp and its ADO connection; the
    ''' user-table importer works on table pTableName.
    ''' </summary>
    Private Shared Function GetInstanceObjectForBaseRef(ByVal pType As en_Types, _
                                                        ByRef pComp As SAPbobsCOM.Company, _
                                                        ByRef pADOCnx As ADODB.Connection, _
                                                        ByVal pAddLog As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.dlg_SetStatusBar, _
                                                        Optional ByVal pTableName As String = "") As B1_SolriTix_BaseRefLib.clsObjectForBaseRef
        ' Each handled en_Types value gets its own importer class, and all of them get AppName,
        ' the company, the ADO connection and the status-bar delegate, so callers can work through
        ' the common clsObjectForBaseRef base.
        Select Case pType
            Case en_Types.Items
                Return New B1_SolriTix_BaseRefLib.clsArticleForBaseRef(AppName, pComp, pADOCnx, pAddLog)
            Case en_Types.SpecificPrices
                Return New B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef(AppName, pComp, pADOCnx, pAddLog)
            Case en_Types.Traductions
                Return New B1_SolriTix_BaseRefLib.clsTraductionForBaseRef(AppName, pComp, pADOCnx, pAddLog)
            Case en_Types.UserTables
                ' Only the user-table importer takes pTableName. The other types ignore it, and if
                ' pTableName is left at its default, this importer gets an empty table name.
                Return New B1_SolriTix_BaseRefLib.clsUserTableForBaseRef(AppName, pComp, pADOCnx, pAddLog, pTableName)
            ' An en_Types value with no case here fails at once with its name in the message,
            ' instead of returning Nothing.
            Case Else
                Throw New Exception("GetInstanceObjectForBaseRef : Le type d'import '" & pType.ToString & "' n'est pas géré")
        End Select
    End Function

End Class
