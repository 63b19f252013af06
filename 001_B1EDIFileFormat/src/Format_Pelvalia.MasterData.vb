' Exports changed item master data as a text file and imports a stock snapshot file into a user
' table. GenereMasterData selects items whose current values differ from their last stored copy in
' @IXVINOR_AXE_ITEMS and checks field lengths. For each valid item it fills one file line,
' replaces the stored copy and writes a status text on the item; invalid items get the error text.
' getpoids and getMesure convert weights to grams and sizes to millimetres for that export using
' unit tables loaded on first use. ImportMasterData opens an incoming file and, for APS files not
' older than the stored stock, replaces the stock table line by line.
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports IXVINOR_ClassLib

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType

    ''' <summary>
    ''' The counters are reset to zero below, so the caller only sees the successes and rejections
    ''' of this run.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        ' Two recordsets are needed: oRecordSet keeps the position of the select being read, while
        ' oRecordSetW runs the per-item delete, insert and update statements without moving that
        ' cursor.
        Dim oRecordSet As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oRecordSetW As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim SQLString As String
        Dim ErrCode As String
        Try
            ColLines.Clear()

            ' The output name is AAR, the day of year padded to three digits, then hour and minute
            ' padded to two each. For example, 5 February at 14:07 is day 36 and gives
            ' AAR0361407.TXT. Two runs in the same minute produce the same name. Item(0) is reused
            ' as the file name when writing.
            Item(0) = "AAR" & Now.DayOfYear.ToString.PadLeft(3, "0") & Now.Hour.ToString.PadLeft(2, "0") & Now.Minute.ToString.PadLeft(2, "0") & ".TXT"
            CptOk = 0
            cptErr = 0
            ' Picks items flagged for sync that have stock rows in at least one sync-flagged
            ' warehouse and differ from the last sent copy in @IXVINOR_AXE_ITEMS. Carriage
            ' returns become spaces both here and in the stored copy, so unchanged text
            ' compares equal. A missing stored row compares as empty text and zero sizes.
            SQLString = "Select T1.ItemCode U_ID , " & vbNewLine & _
                                          "t10.U_IXVINOR_AXE_Type U_TYPE, T11.FirmName U_GAMME, (Select TOP 1 CATNAME from IXVINOR_vwItems_Categories where ItemCode=T1.ItemCode order by CATCODE asc) as U_LIGNE, " & vbNewLine & _
                                          "replace(T1.ItemName,Char(13),' ') U_FR_DESC,replace(T1.FrgnName ,Char(13),' ') U_EN_DESC,   " & vbNewLine & _
                                          "replace(T1.U_IXVINOR_AXE_DESC  ,Char(13),' ') U_FR_SHORTDESC, " & vbNewLine & _
                                          "T1.ManBtchNum U_isLot, T1.CodeBars U_EAN13 ,  " & vbNewLine & _
                                          "SWidth1 Larg, SWdth1Unit LargUnit,  " & vbNewLine & _
                                          "SHeight1 Haut, SHght1Unit HautUnit,  " & vbNewLine & _
                                          "SLength1 Long, SLen1Unit LongUnit,  " & vbNewLine & _
                                          "SWeight1 Poids, SWght1Unit PoidsUnit  " & vbNewLine & _
                                          "from OITM T1   " & vbNewLine & _
                                          "inner Join OITB T10 on T1.ItmsGrpCod=T10.ItmsGrpCod   " & vbNewLine & _
                                          "Left Join OMRC T11 on T1.FirmCode=T11.FirmCode   " & vbNewLine & _
                                          "left join [@IXVINOR_AXE_ITEMS] T4 on T1.ItemCode=T4.U_ID   " & vbNewLine & _
                                          "Where Exists(select 1 from OITW T2 Inner Join OWHS T3 on T3.WhsCode=T2.WHSCode and T3.U_IXVINOR_AXE_SYNC ='Y' where T2.ItemCode=T1.ItemCode) and T1.U_IXVINOR_AXE_SYNC ='Y'  " & vbNewLine & _
                                          "and (isnull(T4.U_TYPE,'')<>t10.U_IXVINOR_AXE_Type    " & vbNewLine & _
                                          "or isnull(T4.U_GAMME,'')<>isnull(T11.FirmName,'') " & vbNewLine & _
                                          "or isnull(T4.U_FR_DESC,'')<>replace(T1.ItemName,Char(13),' ')    " & vbNewLine & _
                                          "or isnull(T4.U_EN_DESC,'')<>replace(T1.FrgnName ,Char(13),' ')    " & vbNewLine & _
                                          "or isnull(T4.U_FR_SHORTDESC,'')<>replace(T1.U_IXVINOR_AXE_DESC  ,Char(13),' ')    " & vbNewLine & _
                                          "or isnull(T4.U_EAN13,'')<>T1.CodeBars   " & vbNewLine & _
                                          "or isnull(T4.U_isLot,'')<>T1.ManBtchNum " & vbNewLine & _
                                          "or COALESCE(SWidth1, 0)<> COALESCE(T4.U_Larg, 0) or COALESCE(SWdth1Unit, 0)<> COALESCE(T4.U_LargUnit , 0) " & vbNewLine & _
                                          "or COALESCE(SHeight1, 0)<> COALESCE(T4.U_Haut, 0) or COALESCE(SHght1Unit, 0)<> COALESCE(T4.U_HautUnit, 0)  " & vbNewLine & _
                                          "or COALESCE(SLength1, 0)<> COALESCE(T4.U_Long , 0) or COALESCE(SLen1Unit, 0)<> COALESCE(T4.U_LongUnit, 0)  " & vbNewLine & _
                                          "or COALESCE(SWeight1, 0)<> COALESCE(T4.U_Poids, 0) or COALESCE(SWght1Unit, 0)<> COALESCE(T4.U_PoidsUnit, 0))"
            ' Each row returned is an item that needs sending because it is new or has changed
            ' since the last run.
            oRecordSet.DoQuery(SQLString)
            While Not oRecordSet.EoF

                ' An empty ErrCode means the row is valid. Each failing check overwrites it, so
                ' with several faults only the last failing check's message is kept.
                ErrCode = ""
                With oRecordSet.Fields
                    ' Length limits: code at most 20; French and English descriptions 1 to 50
                    ' non-blank; barcode empty or exactly 13; range 1 to 10 non-blank; line at
                    ' most 20; type 1 to 25; short description 1 to 20. A barcode of 5 characters
                    ' fails, while an empty one passes.
                    If .Item("U_ID").Value.ToString.Length > 20 Then
                        ErrCode = "Longueur de champs non valide : Code article"
                    End If
                    If .Item("U_FR_DESC").Value.ToString.Length > 50 Or .Item("U_FR_DESC").Value.ToString.Trim.Length = 0 Then
                        ErrCode = "Longueur de champs non valide : Désignation française"
                    End If
                    If .Item("U_EN_DESC").Value.ToString.Length > 50 Or .Item("U_EN_DESC").Value.ToString.Trim.Length = 0 Then
                        ErrCode = "Longueur de champs non valide : Désignation anglaise"
                    End If
                    If .Item("U_EAN13").Value.ToString.Length <> 0 AndAlso .Item("U_EAN13").Value.ToString.Length <> 13 Then
                        ErrCode = "Longueur de champs non valide : Code barre"
                    End If

                    If .Item("U_GAMME").Value.ToString.Length > 10 Or .Item("U_GAMME").Value.ToString.Trim.Length = 0 Then
                        ErrCode = "Longueur de champs non valide : Gamme article"
                    End If

                    ' Only an upper limit is checked here, so an item with no category row and a
                    ' blank line value is still accepted.
                    If .Item("U_LIGNE").Value.ToString.Length > 20 Then
                        ErrCode = "Longueur de champs non valide : Ligne article"
                    End If

                    If .Item("U_TYPE").Value.ToString.Length > 25 Or .Item("U_TYPE").Value.ToString.Trim.Length = 0 Then
                        ErrCode = "Longueur de champs non valide : Type article"
                    End If
                    If .Item("U_FR_SHORTDESC").Value.ToString.Length > 20 Or .Item("U_FR_SHORTDESC").Value.ToString.Trim.Length = 0 Then
                        ErrCode = "Longueur de champs non valide : Désignation courte"
                    End If
                    If ErrCode = "" Then
                        ' Each column below is written at index FileLineCount - 1, the line just
                        ' appended, so AddFileLine must run before any of these assignments.
                        AddFileLine(Nothing)
                        ItemCode(FileLineCount - 1) = .Item("U_ID").Value.ToString
                        Type(FileLineCount - 1) = .Item("U_TYPE").Value.ToString
                        Gamme(FileLineCount - 1) = .Item("U_GAMME").Value.ToString
                        Ligne(FileLineCount - 1) = .Item("U_LIGNE").Value.ToString
                        DescFR(FileLineCount - 1) = .Item("U_FR_DESC").Value.ToString
                        DescEN(FileLineCount - 1) = .Item("U_EN_DESC").Value.ToString
                        ShortDescFR(FileLineCount - 1) = .Item("U_FR_SHORTDESC").Value.ToString
                        EAN13(FileLineCount - 1) = .Item("U_EAN13").Value.ToString
                        ' Returns rules and amount are fixed values for every exported item, not
                        ' read from the item.
                        ReglesRetours(FileLineCount - 1) = "N"
                        ' The item's batch flag Y becomes O in the file. Any other value becomes
                        ' N.
                        GestionLot(FileLineCount - 1) = IIf(.Item("U_IsLot").Value.ToString = "Y", "O", "N")
                        ' Weight is converted to grams and the three dimensions to millimetres. A
                        ' zero value or zero unit gives 0.
                        Poids(FileLineCount - 1) = getpoids(.Item("Poids").Value, .Item("PoidsUnit").Value, "g")
                        Largeur(FileLineCount - 1) = getMesure(.Item("Larg").Value, .Item("LargUnit").Value, "mm")
                        Longueur(FileLineCount - 1) = getMesure(.Item("Long").Value, .Item("LongUnit").Value, "mm")
                        Hauteur(FileLineCount - 1) = getMesure(.Item("Haut").Value, .Item("HautUnit").Value, "mm")

                        Montant(FileLineCount - 1) = 0
                        ' The old stored copy is deleted and the current values inserted. The next
                        ' run's select then finds this item unchanged and skips it until a field
                        ' changes. Rejected items keep their old copy, so they are selected again
                        ' on every run.
                        oRecordSetW.DoQuery("Delete from [@IXVINOR_AXE_ITEMS] where U_ID='" & StrClean(.Item("U_ID").Value.ToString, False) & "'")

                        ' Code and Name both get one more than the highest numeric Code in the
                        ' table, or 0 when the table is empty. For example, if the highest code is
                        ' 41, the new row gets 42. Raw sizes and unit codes are stored, not the
                        ' converted values, so they compare directly with the item fields next
                        ' time.
                        oRecordSetW.DoQuery("Insert [@IXVINOR_AXE_ITEMS] (Code,Name,U_ID,U_TYPE,U_GAMME,U_LIGNE, U_FR_DESC, U_EN_DESC, U_FR_SHORTDESC,U_EAN13,U_IsLot" & _
                                            ",[U_Poids],[U_PoidsUnit],[U_Larg],[U_LargUnit],[U_Long],[U_LongUnit],[U_Haut],[U_HautUnit]) " & _
                                            " Select cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) " & _
                                            ", cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) " & _
                                            ", N'" & StrClean(.Item("U_ID").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_TYPE").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_GAMME").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_LIGNE").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_FR_DESC").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_EN_DESC").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_FR_SHORTDESC").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_EAN13").Value.ToString, False) & "'" & _
                                            ",N'" & StrClean(.Item("U_IsLot").Value.ToString, False) & "'" & _
                                             ", " & ValClean(.Item("Poids").Value, False, True) & _
                                             ", " & ValClean(.Item("PoidsUnit").Value, False, True) & _
                                             ", " & ValClean(.Item("Larg").Value, False, True) & _
                                             ", " & ValClean(.Item("LargUnit").Value, False, True) & _
                                             ", " & ValClean(.Item("Long").Value, False, True) & _
                                             ", " & ValClean(.Item("LongUnit").Value, False, True) & _
                                             ", " & ValClean(.Item("Haut").Value, False, True) & _
                                             ", " & ValClean(.Item("HautUnit").Value, False, True) & _
                                            " from [@IXVINOR_AXE_ITEMS]")


                        ' A successful item's state text records the sync time in dd/MM/yyyy à
                        ' HH:mm format.
                        oRecordSetW.DoQuery("Update OITM Set U_IXVINOR_AXE_STATE=N'Synchronisation effectuée le " & StrClean(Format(Now, "dd/MM/yyyy à HH:mm"), False) & "' where ItemCode=N'" & StrClean(.Item("U_ID").Value.ToString, False) & "'")
                        CptOk += 1
                    Else
                        ' A rejected item keeps only the last error message that was set, and it
                        ' counts toward cptErr.
                        oRecordSetW.DoQuery("Update OITM Set U_IXVINOR_AXE_STATE=N'" & StrClean(ErrCode, False) & "' where ItemCode=N'" & StrClean(.Item("U_ID").Value.ToString, False) & "'")
                        cptErr += 1
                    End If
                End With


                oRecordSet.MoveNext()
            End While

            ' The file is written only when at least one item passed. ISO-8859-1 stores accented
            ' French characters as single bytes.
            If FileLineCount > 0 Then
                FileWrite(Dir & "\" & Item(0), FileLines, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
            Else
                File.Clear()
            End If

            ' The COM recordsets are released on both the normal path and the exception path
            ' before the error is rethrown.
            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSetW)
        Catch ex As Exception
            File.Clear()
            modFileFormatTools.ReleaseComObject(oRecordSet)
            modFileFormatTools.ReleaseComObject(oRecordSetW)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Converts through milligrams: the value times the milligram factor of its unit, divided by
    ''' the factor of the unit displayed as retUnit. For example, if the source unit has WightInMG
    ''' 1000000 and g has 1000, then 2.5 gives 2500. Zero weight or unit 0 returns 0 without a
    ''' lookup. A retUnit or Unit missing from OWGT throws.
    ''' </summary>
    Private Function getpoids(ByVal Poids As Double, ByVal Unit As Integer, ByVal retUnit As String) As Double
        ' Static locals keep the OWGT mapping between calls, so the table is queried only while
        ' the dictionaries are still empty.
        Static SWGTUnitToInt As New Dictionary(Of String, Integer)
        Static SWGTInMGInt As New Dictionary(Of Integer, Double)

        If SWGTUnitToInt.Count = 0 Then
            ' The lookup recordset comes from a separate BusinessObjectManager, not from the
            ' company passed to GenereMasterData.
            Using B1Tools = New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager(Nothing)

                Dim Rst As SAPbobsCOM.Recordset
                Rst = B1Tools.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Rst.DoQuery("select * from OWGT")
                While Not Rst.EoF
                    SWGTUnitToInt.Add(Rst.Fields.Item("UnitDisply").Value.ToString, Rst.Fields.Item("UnitCode").Value)
                    SWGTInMGInt.Add(Rst.Fields.Item("UnitCode").Value.ToString, Rst.Fields.Item("WightInMG").Value)
                    Rst.MoveNext()
                End While
            End Using

        End If
        Dim OutPut As Double
        If Poids <> 0 And Unit <> 0 Then
            OutPut = Poids * SWGTInMGInt(Unit)
            Return (OutPut / SWGTInMGInt(SWGTUnitToInt(retUnit)))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same scheme as getpoids, using OLGT and SizeInMM. For example, 12 in a unit of size 10 mm,
    ''' returned in a unit of size 1 mm, gives 12 * 10 / 1 = 120. Zero size or unit 0 returns 0. An
    ''' unknown unit throws.
    ''' </summary>
    Private Function getMesure(ByVal Mesure As Double, ByVal Unit As Integer, ByVal retUnit As String) As Double
        Static SLGTUnitToInt As New Dictionary(Of String, Integer)
        Static SLGTInMMInt As New Dictionary(Of Integer, Double)
        ' The OLGT mapping is loaded once, when the static dictionaries are first found empty.
        If SLGTUnitToInt.Count = 0 Then
            Using B1Tools = New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager(Nothing)

                Dim Rst As SAPbobsCOM.Recordset
                Rst = B1Tools.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Rst.DoQuery("SELECT * from OLGT")
                While Not Rst.EoF
                    SLGTUnitToInt.Add(Rst.Fields.Item("UnitDisply").Value.ToString, Rst.Fields.Item("UnitCode").Value)
                    SLGTInMMInt.Add(Rst.Fields.Item("UnitCode").Value.ToString, Rst.Fields.Item("SizeInMM").Value)
                    Rst.MoveNext()
                End While
            End Using
        End If
        Dim OutPut As Double
        If Mesure <> 0 And Unit <> 0 Then
            OutPut = Mesure * SLGTInMMInt(Unit)
            Return (OutPut / SLGTInMMInt(SLGTUnitToInt(retUnit)))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Unlike GenereMasterData, the counters here are not reset. The counts of this call are added
    ''' to whatever the caller passes in.
    ''' </summary>
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Dim oRecordSet As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            'Ouverture du document
            OpenFile()
            LastErrorString = ""
            ' Me(0), DateCommande and the line columns are read after OpenFile. Only a file whose
            ' first element starts with APS is imported; any other file leaves the table and
            ' counters unchanged. A first element shorter than three characters throws.
            If Me(0).Substring(0, 3) = "APS" Then
                ' Dates are compared as yyyyMMdd text, which sorts like the dates themselves. If
                ' any stored row is later than the file's first date, the file is stale: it counts
                ' as one success and nothing is changed. A file with an equal date still replaces
                ' the table.
                oRecordSet.DoQuery("Select 1 from [@IXVINOR_AXE_STOCK] where U_Date>'" & Format(DateCommande(0), "yyyyMMdd") & "'")
                If Not oRecordSet.EoF Then
                    CptOk += 1
                    modFileFormatTools.ReleaseComObject(oRecordSet)
                    Exit Sub
                End If
                ' Every existing row is removed first, so the table holds only the latest
                ' snapshot. Lines that fail to insert below are not restored.
                oRecordSet.DoQuery("Delete from [@IXVINOR_AXE_STOCK] ")
                For i = 0 To FileLineCount - 1
                    Try
                        ' A quantity printed with a decimal comma, such as 12,5, becomes 12.5 for
                        ' the numeric SQL literal. Code and Name follow the same max + 1 numbering
                        ' as the item table.
                        oRecordSet.DoQuery("Insert [@IXVINOR_AXE_Stock] (Code, Name, U_ID, U_MAGASIN, U_LOT, U_QTE, U_DATE) " & _
                                           " Select cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) " & _
                                           ", cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) " & _
                                           ", '" & StrClean(ItemCode(i), False) & "','" & StrClean(Magasin(i), False) & "','" & StrClean(Lot(i), False) & "'," & StrClean(QTE(i).ToString.Replace(",", "."), False) & ",'" & StrClean(Format(DateCommande(i), "yyyyMMdd"), False) & "'" & _
                                           " from [@IXVINOR_AXE_Stock]")
                        CptOk += 1
                    Catch ex As Exception
                        ' A failing line does not stop the loop. LastErrorString keeps only the
                        ' message of the last failure.
                        LastErrorString = ex.Message
                        cptErr += 1
                    End Try
                Next
            End If
            modFileFormatTools.ReleaseComObject(oRecordSet)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRecordSet)
            Throw ex
        End Try
    End Sub

End Class
