Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

''' <summary>
''' Classe gérant l'intégration des prix spéciaux (prix par article et partenaire, remises par période et
''' quantité) dans la base de référence et dans SAP.
''' Base de référence : @IXVINOR_DVT_OSPP (article/partenaire), @IXVINOR_DVT_SPP1 (périodes, U_OSPP_ID) et
''' @IXVINOR_DVT_SPP2 (quantités, U_SPP1_ID). SAP : objet SpecialPrices de la DI API, pour les articles et
''' partenaires présents dans SAP.
''' </summary>
Public Class clsSPPriceForBaseRef
    Inherits clsObjectForBaseRef

    'Suppression des anciennes périodes (SPP1) / quantités (SPP2) de la base de référence avant l'import
    Public ImportToSAP_RemoveOldPer As Boolean = False
    Public ImportToSAP_RemoveOldQte As Boolean = False

    'Champs cibles du mapping et leur type
    Private Shared ReadOnly ListOfTargetFields As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
        {"ItemCode", GetType(String)}, {"CardCode", GetType(String)}, {"PriceList", GetType(Integer)},
        {"Price", GetType(Double)}, {"Currency", GetType(String)}, {"Discount", GetType(Double)},
        {"FromDate", GetType(Date)}, {"ToDate", GetType(Date)}, {"Quantity", GetType(Double)}}

    'En-têtes / périodes déja purgées pendant l'import en cours
    Private CleanedOSPP As New List(Of String)
    Private CleanedSPP1 As New List(Of String)
    'Partenaires présents dans SAP
    Private SAPCardCodes As List(Of String) = Nothing

    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As clsObjectForBaseRef.dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
        _ImportObjectType = enImportObjectType.Prix_Speciaux
    End Sub

    ''' <summary>
    ''' Mappe une zone source sur un champ de prix spécial : ItemCode, CardCode, PriceList, Price, Currency,
    ''' Discount, et pour les remises FromDate, ToDate, Quantity
    ''' </summary>
    Public Overrides Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)
        MapTargetField(ListOfTargetFields, "de prix spécial", TargetZU, TargetField, SourceField, SourceValue)
    End Sub

    ''' <summary>
    ''' Importe une ligne recodifiée dans la base de référence puis dans SAP (si l'article et le partenaire y sont)
    ''' </summary>
    Public Function ImportRowNumber(ByVal pRow As Integer, ByVal pTest As Boolean) As String()
        Dim OSPPCode As String = Nothing
        Return ImportTrancodedRow(pRow, pTest, Function(ThisRow As Hashtable, RetunStatut() As String)
            Dim ItemCode As String = ThisRow("ItemCode")
            Dim CardCode As String = ThisRow("CardCode")
            If ItemCode Is Nothing OrElse ItemCode = "" OrElse CardCode Is Nothing OrElse CardCode = "" Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = "Code article ou code partenaire non défini"
                Return False
            End If
            Dim IsPeriod As Boolean = ImportObjectType = enImportObjectType.Remise_Qte_Periodes
            If IsPeriod AndAlso ThisRow("FromDate") Is Nothing Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = "Date de début de période non définie"
                Return False
            End If

            sbocomp.StartTransaction()

            'En-tête article / partenaire
            OSPPCode = Nothing
            For Each r As Hashtable In SelectRows("SELECT ""Code"", ""U_ItemCode"", ""U_CardCode"" FROM ""@IXVINOR_DVT_OSPP""")
                If RowText(r, "U_ItemCode").ToUpper = ItemCode.ToUpper AndAlso RowText(r, "U_CardCode").ToUpper = CardCode.ToUpper Then OSPPCode = RowText(r, "Code")
            Next
            If OSPPCode IsNot Nothing Then RetunStatut(1) = "UPD"
            Dim Values As New Hashtable
            Values("U_ItemCode") = ItemCode
            Values("U_CardCode") = CardCode
            If Not IsPeriod Then
                Values("U_PriceList") = ThisRow("PriceList")
                Values("U_Price") = ThisRow("Price")
                Values("U_Currency") = ThisRow("Currency")
                Values("U_Discount") = ThisRow("Discount")
            End If
            OSPPCode = SaveUserTableRow("IXVINOR_DVT_OSPP", OSPPCode, Values)

            If IsPeriod Then
                'Période (et quantité) de l'en-tête
                Dim SPP1Rows As List(Of Hashtable) = SelectRows("SELECT ""Code"", ""U_OSPP_ID"", ""U_FromDate"" FROM ""@IXVINOR_DVT_SPP1""")
                If ImportToSAP_RemoveOldPer AndAlso Not CleanedOSPP.Contains(OSPPCode) Then
                    For Each r As Hashtable In SPP1Rows
                        If RowText(r, "U_OSPP_ID") = OSPPCode Then RemovePeriod(RowText(r, "Code"))
                    Next
                    SPP1Rows = SelectRows("SELECT ""Code"", ""U_OSPP_ID"", ""U_FromDate"" FROM ""@IXVINOR_DVT_SPP1""")
                End If
                Dim SPP1Code As String = Nothing
                For Each r As Hashtable In SPP1Rows
                    If RowText(r, "U_OSPP_ID") = OSPPCode AndAlso r("U_FromDate") IsNot Nothing AndAlso Not IsDBNull(r("U_FromDate")) AndAlso CDate(r("U_FromDate")).Date = CDate(ThisRow("FromDate")).Date Then SPP1Code = RowText(r, "Code")
                Next
                Values = New Hashtable
                Values("U_OSPP_ID") = OSPPCode
                Values("U_FromDate") = ThisRow("FromDate")
                Values("U_ToDate") = ThisRow("ToDate")
                If ThisRow("Quantity") Is Nothing Then
                    Values("U_Price") = ThisRow("Price")
                    Values("U_Currency") = ThisRow("Currency")
                    Values("U_Discount") = ThisRow("Discount")
                End If
                SPP1Code = SaveUserTableRow("IXVINOR_DVT_SPP1", SPP1Code, Values)

                If ThisRow("Quantity") IsNot Nothing Then
                    Dim SPP2Rows As List(Of Hashtable) = SelectRows("SELECT ""Code"", ""U_SPP1_ID"", ""U_Quantity"" FROM ""@IXVINOR_DVT_SPP2""")
                    If ImportToSAP_RemoveOldQte AndAlso Not CleanedSPP1.Contains(SPP1Code) Then
                        For Each r As Hashtable In SPP2Rows
                            If RowText(r, "U_SPP1_ID") = SPP1Code Then RemoveUserTableRow("IXVINOR_DVT_SPP2", RowText(r, "Code"))
                        Next
                        SPP2Rows = SelectRows("SELECT ""Code"", ""U_SPP1_ID"", ""U_Quantity"" FROM ""@IXVINOR_DVT_SPP2""")
                    End If
                    Dim SPP2Code As String = Nothing
                    For Each r As Hashtable In SPP2Rows
                        If RowText(r, "U_SPP1_ID") = SPP1Code AndAlso Objets.xVal(r("U_Quantity")) = CDbl(ThisRow("Quantity")) Then SPP2Code = RowText(r, "Code")
                    Next
                    Values = New Hashtable
                    Values("U_SPP1_ID") = SPP1Code
                    Values("U_Quantity") = ThisRow("Quantity")
                    Values("U_Price") = ThisRow("Price")
                    Values("U_Currency") = ThisRow("Currency")
                    Values("U_Discount") = ThisRow("Discount")
                    SaveUserTableRow("IXVINOR_DVT_SPP2", SPP2Code, Values)
                End If
                If ImportToSAP_RemoveOldQte AndAlso Not pTest AndAlso Not CleanedSPP1.Contains(SPP1Code) Then CleanedSPP1.Add(SPP1Code)
            End If

            'Report dans SAP
            Dim ErrCode As Integer = ExportToSAP(OSPPCode)
            If ErrCode <> 0 Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = LastImportErrors
                Return False
            End If
            If GetSAPItemCode(ItemCode) Is Nothing Then RetunStatut(2) = "Article absent de SAP : prix enregistré dans la base de référence"
            Return True
        End Function, Sub()
            If ImportToSAP_RemoveOldPer AndAlso Not CleanedOSPP.Contains(OSPPCode) Then CleanedOSPP.Add(OSPPCode)
        End Sub)
    End Function

    ''' <summary>
    ''' Supprime une période de la base de référence et ses quantités
    ''' </summary>
    Private Sub RemovePeriod(ByVal pSPP1Code As String)
        For Each r As Hashtable In SelectRows("SELECT ""Code"", ""U_SPP1_ID"" FROM ""@IXVINOR_DVT_SPP2""")
            If RowText(r, "U_SPP1_ID") = pSPP1Code Then RemoveUserTableRow("IXVINOR_DVT_SPP2", RowText(r, "Code"))
        Next
        RemoveUserTableRow("IXVINOR_DVT_SPP1", pSPP1Code)
    End Sub

    ''' <summary>
    ''' Crée / met à jour dans SAP les prix spéciaux de la base de référence de l'article ItemCode (code de la base
    ''' de référence), pour les partenaires présents dans SAP. Rend 0 si OK, sinon le code d'erreur SAP
    ''' (LastImportErrors donne le message).
    ''' </summary>
    Public Function GetPricesFromBaseRef(ByVal ItemCode As String) As Integer
        Return TryExportToSAP(Function()
            For Each r As Hashtable In SelectRows("SELECT ""Code"", ""U_ItemCode"" FROM ""@IXVINOR_DVT_OSPP""")
                If RowText(r, "U_ItemCode").ToUpper <> ItemCode.ToUpper Then Continue For
                Dim ErrCode As Integer = ExportToSAP(RowText(r, "Code"))
                If ErrCode <> 0 Then Return ErrCode
            Next
            Return 0
        End Function)
    End Function

    ''' <summary>
    ''' Recopie l'en-tête pOSPPCode de la base de référence (et ses périodes/quantités, qui font foi) dans les prix
    ''' spéciaux SAP. Sans effet si l'article ou le partenaire n'est pas dans SAP. Rend 0 si OK.
    ''' </summary>
    Private Function ExportToSAP(ByVal pOSPPCode As String) As Integer
        Dim Header As Hashtable = Nothing
        For Each r As Hashtable In SelectRows("SELECT * FROM ""@IXVINOR_DVT_OSPP""")
            If RowText(r, "Code") = pOSPPCode Then Header = r
        Next
        If Header Is Nothing Then Return 0

        Dim SAPItemCode As String = GetSAPItemCode(RowText(Header, "U_ItemCode"))
        If SAPItemCode Is Nothing Then Return 0
        If SAPCardCodes Is Nothing Then
            SAPCardCodes = New List(Of String)
            For Each r As Hashtable In SelectRows("SELECT ""CardCode"" FROM OCRD")
                SAPCardCodes.Add(RowText(r, "CardCode").ToUpper)
            Next
        End If
        If Not SAPCardCodes.Contains(RowText(Header, "U_CardCode").ToUpper) Then Return 0

        Dim oSP As SAPbobsCOM.SpecialPrices = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices)
        Dim Exists As Boolean = oSP.GetByKey(SAPItemCode, RowText(Header, "U_CardCode"))
        If Not Exists Then
            oSP.ItemCode = SAPItemCode
            oSP.CardCode = RowText(Header, "U_CardCode")
        End If
        If RowText(Header, "U_PriceList") <> "" Then oSP.PriceListNum = CInt(Header("U_PriceList"))
        If RowText(Header, "U_Price") <> "" Then oSP.Price = CDbl(Header("U_Price"))
        If RowText(Header, "U_Currency") <> "" Then oSP.Currency = RowText(Header, "U_Currency")
        If RowText(Header, "U_Discount") <> "" Then oSP.DiscountPercent = CDbl(Header("U_Discount"))

        'Les périodes de SAP sont remplacées par celles de la base de référence
        Dim Periods As SAPbobsCOM.SpecialPricesDataAreas = oSP.SpecialPricesDataAreas
        If Exists Then
            Do While Periods.Count > 0
                Periods.SetCurrentLine(Periods.Count - 1)
                Periods.Delete()
            Loop
        End If
        Dim SPP2Rows As List(Of Hashtable) = SelectRows("SELECT * FROM ""@IXVINOR_DVT_SPP2""")
        Dim PeriodIndex As Integer = 0
        For Each Period As Hashtable In SelectRows("SELECT * FROM ""@IXVINOR_DVT_SPP1"" ORDER BY ""U_FromDate""")
            If RowText(Period, "U_OSPP_ID") <> pOSPPCode Then Continue For
            NewDILine(Periods, Not Exists, PeriodIndex)
            PeriodIndex += 1
            Periods.DateFrom = CDate(Period("U_FromDate"))
            If RowText(Period, "U_ToDate") <> "" Then Periods.Dateto = CDate(Period("U_ToDate"))
            If RowText(Period, "U_Price") <> "" Then Periods.SpecialPrice = CDbl(Period("U_Price"))
            If RowText(Period, "U_Currency") <> "" Then Periods.PriceCurrency = RowText(Period, "U_Currency")
            If RowText(Period, "U_Discount") <> "" Then Periods.Discount = CDbl(Period("U_Discount"))

            Dim QuantityIndex As Integer = 0
            For Each Qty As Hashtable In SPP2Rows
                If RowText(Qty, "U_SPP1_ID") <> RowText(Period, "Code") Then Continue For
                Dim Quantities As SAPbobsCOM.SpecialPricesQuantityAreas = Periods.SpecialPricesQuantityAreas
                NewDILine(Quantities, True, QuantityIndex)
                QuantityIndex += 1
                Quantities.Quantity = CDbl(Qty("U_Quantity"))
                If RowText(Qty, "U_Price") <> "" Then Quantities.SpecialPrice = CDbl(Qty("U_Price"))
                If RowText(Qty, "U_Currency") <> "" Then Quantities.PriceCurrency = RowText(Qty, "U_Currency")
                If RowText(Qty, "U_Discount") <> "" Then Quantities.Discountin = CDbl(Qty("U_Discount"))
            Next
        Next

        Dim ErrCode As Integer = If(Exists, oSP.Update(), oSP.Add())
        If ErrCode <> 0 Then LastImportErrors = sbocomp.GetLastErrorDescription
        Return ErrCode
    End Function

    ''' <summary>
    ''' Intégrer les prix spéciaux du container non encore intégrés
    ''' </summary>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        CleanedOSPP.Clear()
        CleanedSPP1.Clear()
        Return ImportContainerRows(pContainer, NotifyAvancement, "Prix spécial", "ItemCode", Function(pRow As Integer) ImportRowNumber(pRow, ImportToSAP_IsTest))
    End Function

    ''' <summary>
    ''' Générer le fichier de log d'erreur d'integration
    ''' </summary>
    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        MyBase.GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", "SpecialPrice")
    End Sub
End Class
