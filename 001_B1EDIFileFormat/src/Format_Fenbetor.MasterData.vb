Imports System.Text
Imports System.IO
Imports IXVINOR_ClassLib.Objets


Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType


#Region "Génération du fichier des articles"

    'Génération d'un fichier AARjjjHHmm.TXT (jour de l'année, heure, minute)
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

        ' Builds the AAR item catalogue file from SAP Business One items and loads an APS stock
        ' file into the stock table, using the fixed-width line properties of this class for both.
        ' GenereMasterData picks only items whose current values differ from their last stored
        ' snapshot in @IXVINOR_AXE_ITEMS. It checks each value against its AAR field width, then
        ' writes valid rows as file lines and refreshes their snapshot. Each item gets a status
        ' text on OITM. ImportMasterData reads the opened file through the APS getters and
        ' replaces the whole stock table, unless that table already holds newer data.
        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oRs2 As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim ErrCode As String
        Dim mySql As String

        Try
            ' Clearing ColLines makes FileLineCount start at zero, so the lines added below are
            ' the only content of the file.
            ColLines.Clear()

            ' Every AAR setter checks the first three characters of Me(0), so this name must be
            ' set before any setter runs, or each assignment is silently dropped. Day 5 at 09:07
            ' gives "AAR0050907.TXT".
            Item(0) = "AAR" & DateAndTime.Now.DayOfYear.ToString.PadLeft(3, "0"c) & DateAndTime.Now.Hour.ToString.PadLeft(2, "0"c) & DateAndTime.Now.Minute.ToString.PadLeft(2, "0"c) & ".TXT"
            CptOk = 0 : cptErr = 0
            ' An item is selected only if it is flagged for sync, is held in at least one synced
            ' warehouse, and differs from its snapshot in at least one column. Items with no
            ' snapshot row compare against '' through isnull. U_LIGNE is the category with the
            ' lowest CATCODE. Carriage returns become spaces so a value cannot split a fixed-width
            ' line.
            mySql = "Select T1.ItemCode U_ID , " & vbCrLf & _
                    "t10.U_IXVINOR_AXE_Type U_TYPE, T11.FirmName U_GAMME, (Select TOP 1 CATNAME from IXVINOR_vwItems_Categories where ItemCode=T1.ItemCode order by CATCODE asc) as U_LIGNE, " & vbCrLf & _
                    "replace(T1.ItemName,Char(13),' ') U_FR_DESC,replace(T1.FrgnName ,Char(13),' ') U_EN_DESC,   " & vbCrLf & _
                    "replace(T1.U_IXVINOR_AXE_DESC  ,Char(13),' ') U_FR_SHORTDESC, " & vbCrLf & _
                    "T1.ManBtchNum U_isLot, T1.CodeBars U_EAN13   " & vbCrLf & _
                    "from OITM T1   " & vbCrLf & _
                    "inner Join OITB T10 on T1.ItmsGrpCod=T10.ItmsGrpCod   " & vbCrLf & _
                    "Left Join OMRC T11 on T1.FirmCode=T11.FirmCode   " & vbCrLf & _
                    "left join [@IXVINOR_AXE_ITEMS] T4 on T1.ItemCode=T4.U_ID   " & vbCrLf & _
                    "Where Exists(select 1 from OITW T2 Inner Join OWHS T3 on T3.WhsCode=T2.WHSCode and T3.U_IXVINOR_AXE_SYNC ='Y' where T2.ItemCode=T1.ItemCode) and T1.U_IXVINOR_AXE_SYNC ='Y'  " & vbCrLf & _
                    "and (isnull(T4.U_TYPE,'')<>t10.U_IXVINOR_AXE_Type    " & vbCrLf & _
                    "or isnull(T4.U_GAMME,'')<>isnull(T11.FirmName,'') " & vbCrLf & _
                    "or isnull(T4.U_FR_DESC,'')<>replace(T1.ItemName,Char(13),' ')    " & vbCrLf & _
                    "or isnull(T4.U_EN_DESC,'')<>replace(T1.FrgnName ,Char(13),' ')    " & vbCrLf & _
                    "or isnull(T4.U_FR_SHORTDESC,'')<>replace(T1.U_IXVINOR_AXE_DESC  ,Char(13),' ')    " & vbCrLf & _
                    "or isnull(T4.U_EAN13,'')<>T1.CodeBars   " & vbCrLf & _
                    "or isnull(T4.U_isLot,'')<>T1.ManBtchNum)"

            oRs.DoQuery(mySql)

            Do Until oRs.EoF
                ' The checks run in order and each failure overwrites ErrCode, so only the last
                ' failing check's message is kept. The limits match the AAR setter widths (20, 50,
                ' 50, 13, 10, 20, 25, 20). An EAN13 must be empty or exactly 13 characters, so
                ' "12345" fails.
                ErrCode = ""
                With oRs.Fields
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
                        ' The new line's index is FileLineCount - 1. Each setter's Remove throws
                        ' unless the line already reaches the end of that field.
                        AddFileLine(Nothing)
                        ItemCode(FileLineCount - 1) = .Item("U_ID").Value.ToString()
                        [Type](FileLineCount - 1) = .Item("U_TYPE").Value.ToString()
                        Gamme(FileLineCount - 1) = .Item("U_GAMME").Value.ToString()
                        Ligne(FileLineCount - 1) = .Item("U_LIGNE").Value.ToString()
                        DescFR(FileLineCount - 1) = .Item("U_FR_DESC").Value.ToString
                        DescEN(FileLineCount - 1) = .Item("U_EN_DESC").Value.ToString
                        ShortDescFR(FileLineCount - 1) = .Item("U_FR_SHORTDESC").Value.ToString
                        EAN13(FileLineCount - 1) = .Item("U_EAN13").Value.ToString
                        ReglesRetours(FileLineCount - 1) = "N"
                        ' A batch flag of "Y" is written as "O" and anything else as "N".
                        ' ReglesRetours is always "N".
                        GestionLot(FileLineCount - 1) = CStr(IIf(.Item("U_IsLot").Value.ToString = "Y", "O", "N"))
                        Montant(FileLineCount - 1) = 0

                        ' Replacing the snapshot with the current values stops the query from
                        ' selecting this item again until one of its values changes. The new Code
                        ' is the highest numeric Code plus one, or "0" on an empty table, and Name
                        ' gets the same value.
                        oRs2.DoQuery("Delete from [@IXVINOR_AXE_ITEMS] where U_ID='" & StrClean(.Item("U_ID").Value.ToString, False) & "'")
                        oRs2.DoQuery("Insert [@IXVINOR_AXE_ITEMS] (Code,Name,U_ID,U_TYPE,U_GAMME,U_LIGNE, U_FR_DESC, U_EN_DESC, U_FR_SHORTDESC,U_EAN13,U_IsLot) " &
                                     " Select cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) , cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) ," &
                                     " N'" & StrClean(.Item("U_ID").Value.ToString, False) & "',N'" & StrClean(.Item("U_TYPE").Value.ToString, False) & "',N'" & StrClean(.Item("U_GAMME").Value.ToString, False) & "',N'" & StrClean(.Item("U_LIGNE").Value.ToString, False) & "'" &
                                     ",N'" & StrClean(.Item("U_FR_DESC").Value.ToString, False) & "',N'" & StrClean(.Item("U_EN_DESC").Value.ToString, False) & "',N'" & StrClean(.Item("U_FR_SHORTDESC").Value.ToString, False) & "',N'" & StrClean(.Item("U_EAN13").Value.ToString, False) & "',N'" & StrClean(.Item("U_IsLot").Value.ToString, False) & "' from [@IXVINOR_AXE_ITEMS]")

                        oRs2.DoQuery("Update OITM Set U_IXVINOR_AXE_STATE=N'Synchronisation effectuée le " & StrClean(Format(Now, "dd/MM/yyyy à HH:mm"), False) & "' where ItemCode=N'" & StrClean(.Item("U_ID").Value.ToString, False) & "'")
                        CptOk += 1
                    Else
                        ' A rejected item gets only its error text and no snapshot update, so the
                        ' query selects it again on the next run.
                        oRs2.DoQuery("Update OITM Set U_IXVINOR_AXE_STATE=N'" & StrClean(ErrCode, False) & "' where ItemCode=N'" & StrClean(.Item("U_ID").Value.ToString, False) & "'")
                        cptErr += 1
                    End If
                End With
                oRs.MoveNext()
            Loop

            ' The file is written only when at least one item passed the checks. It overwrites any
            ' existing file of that name and is encoded in ISO-8859-1.
            If FileLineCount > 0 Then
                Call FileWrite(Dir & "\" & Item(0), FileLines, False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
            Else
                File.Clear()
            End If

            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRs2)
        Catch ex As Exception
            ' Database changes made for earlier rows stay in place, and the counters keep their
            ' partial values when the exception is rethrown.
            File.Clear()
            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRs2)
            Throw ex
        End Try

    End Sub

#End Region


#Region "Import du fichier de stock"


    'Import du Fichier des stock
    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

        Dim oRs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim i As Integer


        Try
            OpenFile()
            ' LastErrorString is reset on each call and, in the loop below, holds only the message
            ' of the last failed insert.
            LastErrorString = "" ' champ qui contient le message d erreur lie au dernier appel

            ' Files of any other layout are opened but import nothing.
            If Item(0).Substring(0, 3) = "APS" Then

                ' Dates are compared as yyyyMMdd text. If the table already holds a row dated
                ' after the file's first line, the file is counted as one success and skipped, so
                ' an older file never replaces newer stock.
                oRs.DoQuery("Select 1 from [@IXVINOR_AXE_STOCK] where U_Date>'" & Format(DateCommande(0), "yyyyMMdd") & "'")

                If Not oRs.EoF Then
                    CptOk += 1
                    modFileFormatTools.ReleaseComObject(oRs)
                    Exit Sub
                End If

                ' The whole table is emptied first. A failing line is counted and the loop goes
                ' on, so a partial import leaves only the lines that succeeded.
                oRs.DoQuery("Delete from [@IXVINOR_AXE_STOCK] ")
                For i = 0 To FileLineCount - 1
                    Try
                        ' QTE is already rounded to a whole number and is inserted unquoted as a
                        ' number. Magasin is a single character, and each row's Code is built the
                        ' same max-plus-one way as in the catalogue snapshot.
                        oRs.DoQuery("Insert [@IXVINOR_AXE_Stock] (Code, Name, U_ID, U_MAGASIN, U_LOT, U_QTE, U_DATE) " &
                                    " Select cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) , cast(coalesce(max(cast(code as integer)+1),'0') as nvarchar(10)) , '" & StrClean(ItemCode(i), False) & "'," &
                                    "'" & StrClean(Magasin(i), False) & "'," &
                                    "'" & StrClean(Lot(i), False) & "'," &
                                    StrClean(QTE(i).ToString.Replace(",", "."), False) & "," &
                                    "'" & StrClean(Format(DateCommande(i), "yyyyMMdd"), False) & "' from [@IXVINOR_AXE_Stock]")


                        CptOk += 1
                    Catch ex As Exception
                        LastErrorString = ex.Message
                        cptErr += 1
                    End Try
                Next

            End If

            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            Throw ex
        End Try


    End Sub
#End Region


End Class
