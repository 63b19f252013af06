' Stand-in for the maker's eco-fee library (IXVINOR_SBOClass.clsEcotaxe), written from what B1-EDI asks of it.
' Two ways of charging eco-fees exist in a company (en_EcotaxeManagement):
'  - per item: the DEEE / SORECOP unit amounts kept on each item (see SBOTools.ParamsStdO1);
'  - the eco-fee tables of this library (up to three fees per item):
'      @OPT1_ECOTAXE  Code = fee code, Name = label, U_ExpnsCode = additional expense (freight) charged,
'                     U_Amount = unit amount, U_VatGroup = VAT group of the expense line,
'                     U_DateFrom / U_DateTo = validity, U_ObjTypes = document types it applies to ("13,15,17"; empty = all)
'      OITM.U_OPT1_Eco1..3 = the item's fee codes;  OCRD.U_OPT1_EcoExclu = 'Y' for an exempted customer,
'      U_OPT1_EcoExclu also on the sales documents (the exemption used).
'    The countries where fees apply are a setting per company database (Ecotaxe\<database>, ApplicationCountries,
'    codes separated by ";"; empty = every country), edited in ShowApplicationCountryParams.
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Drawing

Public NotInheritable Class clsEcotaxe

    Private Sub New()
    End Sub

    ''' <summary>How a company charges eco-fees. The names in each group are the same mode under the names the callers use.</summary>
    Public Enum en_EcotaxeManagement
        None = 0
        ' Per item (DEEE / SORECOP on the items).
        PerProduct = 1
        IXVINOR = 1
        EcotaxeUDT = 1
        UseUnderlyingItem = 1
        KStools = 1
        Standard = 1
        ' The eco-fee tables of this library.
        Dynamic = 2
        MG = 2
        EcotaxeUDO = 2
        UseEditor = 2
        UseMG2S = 2
        Advanced = 2
    End Enum

    Private Const TableFees As String = "OPT1_ECOTAXE"
    Private Const SettingSection As String = "Ecotaxe"

    Private Shared ReadOnly DocTables As String() = {"ORDR", "ODLN", "OINV", "ORIN", "ODRF"}

#Region "Mode of a company"
    ''' <summary>The mode a company uses: the fee tables when installed, else per item when the item fields exist,
    ''' else the choice saved for the database ("BaseEdi_EcotaxeManagement"), else None.</summary>
    Public Shared Function GetEcotaxeManagementInCompany(ByVal pComp As SAPbobsCOM.Company) As en_EcotaxeManagement
        Dim keep As SAPbobsCOM.Company = SBOTools.SBOcomp
        SBOTools.SBOcomp = pComp
        Try
            If SBOTools.UDTExists(TableFees) AndAlso SBOTools.UDFExists("OITM", "OPT1_Eco1") Then Return en_EcotaxeManagement.Dynamic
            If SBOTools.UDFExists("OITM", "OPT1_DEEE") OrElse SBOTools.UDFExists("OITM", "OPT1_SORECOP") Then Return en_EcotaxeManagement.PerProduct
            Dim saved As Integer = CInt(Val(IXVINOR_ClassLib.Objets.GlobalGetSetting(SBOTools.SettingsAppName(), "BaseEdi_EcotaxeManagement", pComp.CompanyDB, "-1", Nothing)))
            If saved = 1 OrElse saved = 2 Then Return CType(saved, en_EcotaxeManagement)
            Return en_EcotaxeManagement.None
        Finally
            SBOTools.SBOcomp = keep
        End Try
    End Function

    ''' <summary>Asks the user which mode the company database uses.</summary>
    Public Shared Function PromptEcotaxeManagement(ByVal pCompanyDB As String) As en_EcotaxeManagement
        Dim r As MsgBoxResult = MsgBox("Gestion des écotaxes de la base " & pCompanyDB & " :" & vbCrLf & vbCrLf &
                                       "Oui : montants DEEE / SORECOP portés par les articles" & vbCrLf &
                                       "Non : tables d'écotaxes (jusqu'à trois écotaxes par article)" & vbCrLf &
                                       "Annuler : pas d'écotaxe", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Ecotaxes")
        Select Case r
            Case MsgBoxResult.Yes : Return en_EcotaxeManagement.PerProduct
            Case MsgBoxResult.No : Return en_EcotaxeManagement.Dynamic
            Case Else : Return en_EcotaxeManagement.None
        End Select
    End Function
#End Region

#Region "Install"
    ''' <summary>Creates in SBOcomp what the fee tables need (table, item / customer / document fields) when missing.
    ''' pThrow: a refused creation throws (else it is logged).</summary>
    Public Shared Sub CheckInstall(Optional ByVal pThrow As Boolean = True)
        Try
            Dim c As SAPbobsCOM.Company = SBOTools.SBOcomp
            If c Is Nothing Then Throw New InvalidOperationException("clsEcotaxe.CheckInstall : SBOTools.SBOcomp n'est pas initialisé.")
            If Not SBOTools.UDTExists(TableFees) Then
                Dim oUdt As SAPbobsCOM.UserTablesMD = CType(c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
                oUdt.TableName = TableFees
                oUdt.TableDescription = "Ecotaxes"
                oUdt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If oUdt.Add() <> 0 Then Throw New Exception("Création de la table " & TableFees & " : " & c.GetLastErrorDescription())
                SBOTools.ReleaseCom(oUdt)
            End If
            AddField(TableFees, "ExpnsCode", "Frais additionnel", SAPbobsCOM.BoFieldTypes.db_Numeric, SAPbobsCOM.BoFldSubTypes.st_None, 11)
            AddField(TableFees, "Amount", "Montant unitaire", SAPbobsCOM.BoFieldTypes.db_Float, SAPbobsCOM.BoFldSubTypes.st_Price, 0)
            AddField(TableFees, "VatGroup", "Groupe de TVA", SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFldSubTypes.st_None, 8)
            AddField(TableFees, "DateFrom", "Valide du", SAPbobsCOM.BoFieldTypes.db_Date, SAPbobsCOM.BoFldSubTypes.st_None, 0)
            AddField(TableFees, "DateTo", "Valide au", SAPbobsCOM.BoFieldTypes.db_Date, SAPbobsCOM.BoFldSubTypes.st_None, 0)
            AddField(TableFees, "ObjTypes", "Types de documents", SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFldSubTypes.st_None, 100)
            For i As Integer = 1 To 3
                AddField("OITM", "OPT1_Eco" & i.ToString(), "Ecotaxe " & i.ToString(), SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFldSubTypes.st_None, 20)
            Next
            AddField("OCRD", "OPT1_EcoExclu", "Exonéré d'écotaxes", SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFldSubTypes.st_None, 1)
            For Each t In DocTables
                AddField(t, "OPT1_EcoExclu", "Exonéré d'écotaxes", SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFldSubTypes.st_None, 1)
            Next
        Catch ex As Exception
            SBOTools.AddLog("clsEcotaxe.CheckInstall : " & ex.Message, 1)
            If pThrow Then Throw
        End Try
    End Sub

    Private Shared Sub AddField(ByVal pTable As String, ByVal pName As String, ByVal pDescription As String, ByVal pType As SAPbobsCOM.BoFieldTypes, ByVal pSubType As SAPbobsCOM.BoFldSubTypes, ByVal pSize As Integer)
        If SBOTools.UDFExists(pTable, pName) Then Return
        Dim c As SAPbobsCOM.Company = SBOTools.SBOcomp
        Dim oFld As SAPbobsCOM.UserFieldsMD = CType(c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
        oFld.TableName = pTable
        oFld.Name = pName
        oFld.Description = pDescription
        oFld.Type = pType
        If pSubType <> SAPbobsCOM.BoFldSubTypes.st_None Then oFld.SubType = pSubType
        If pSize > 0 Then oFld.Size = pSize
        If pSize > 0 AndAlso pType = SAPbobsCOM.BoFieldTypes.db_Alpha Then oFld.EditSize = pSize
        If oFld.Add() <> 0 Then Throw New Exception("Création du champ " & pTable & "." & pName & " : " & c.GetLastErrorDescription())
        SBOTools.ReleaseCom(oFld)
    End Sub
#End Region

#Region "Fees"
    Private Class FeeRow
        Public Code As String
        Public ExpnsCode As Integer
        Public Amount As Double
        Public VatGroup As String
        Public DateFrom As Date
        Public DateTo As Date
        Public ObjTypes As String
    End Class

    ' The fee of slot pSlot (1 to 3) of an item, Nothing when it has none.
    Private Shared Function ItemFee(ByVal pItemCode As String, ByVal pSlot As Integer) As FeeRow
        If String.IsNullOrEmpty(pItemCode) OrElse pSlot < 1 OrElse pSlot > 3 Then Return Nothing
        Dim c As SAPbobsCOM.Company = SBOTools.SBOcomp
        If c Is Nothing Then Throw New InvalidOperationException("clsEcotaxe : SBOTools.SBOcomp n'est pas initialisé.")
        Dim feeCode As String
        Dim oItm As SAPbobsCOM.Items = CType(c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems), SAPbobsCOM.Items)
        Try
            If Not oItm.GetByKey(pItemCode) Then Return Nothing
            feeCode = SBOTools.ValueToString(oItm.UserFields.Fields.Item("U_OPT1_Eco" & pSlot.ToString()).Value).Trim()
        Finally
            SBOTools.ReleaseCom(oItm)
        End Try
        If feeCode = "" Then Return Nothing
        For Each r In SBOTools.QueryRows("SELECT ""Code"", ""U_ExpnsCode"", ""U_Amount"", ""U_VatGroup"", ""U_DateFrom"", ""U_DateTo"", ""U_ObjTypes"" FROM ""@" & TableFees & """")
            If String.Equals(SBOTools.ValueToString(r(0)).Trim(), feeCode, StringComparison.OrdinalIgnoreCase) Then
                Return New FeeRow With {.Code = feeCode, .ExpnsCode = CInt(Val(SBOTools.ValueToString(r(1)))),
                                        .Amount = Val(SBOTools.ValueToString(r(2))), .VatGroup = SBOTools.ValueToString(r(3)).Trim(),
                                        .DateFrom = ToDate(r(4)), .DateTo = ToDate(r(5)), .ObjTypes = SBOTools.ValueToString(r(6)).Trim()}
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ToDate(ByVal v As Object) As Date
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim d As Date
        If TypeOf v Is Date Then
            d = CDate(v)
        Else
            Dim s As String = CStr(v).Trim()
            If s = "" Then Return Nothing
            d = SBOTools.DStr2Date(s)
        End If
        ' The DI API shows an empty date as 30/12/1899.
        If d.Year <= 1900 Then Return Nothing
        Return d
    End Function

    ' The fee applies: not exempted, country among the application countries, document type among the fee's.
    Private Shared Function Applies(ByVal f As FeeRow, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pExcluded As Boolean, ByVal pDocType As Object) As Boolean
        If f Is Nothing OrElse pExcluded OrElse f.ExpnsCode <= 0 Then Return False
        Dim country As String = If(String.IsNullOrEmpty(pCountryS), If(pCountryB, ""), pCountryS).Trim().ToUpperInvariant()
        Dim countries As List(Of String) = ApplicationCountries(SBOTools.SBOcomp.CompanyDB)
        If countries.Count > 0 AndAlso Not countries.Contains(country) Then Return False
        If f.ObjTypes <> "" AndAlso pDocType IsNot Nothing Then
            Dim dt As String = CStr(If(TypeOf pDocType Is [Enum], CInt(pDocType).ToString(), pDocType)).Trim()
            Dim ok As Boolean = False
            For Each t In f.ObjTypes.Split(","c, ";"c)
                If String.Equals(t.Trim(), dt, StringComparison.OrdinalIgnoreCase) Then ok = True
            Next
            If Not ok Then Return False
        End If
        Return True
    End Function

    ''' <summary>Code of the additional expense charged for fee slot pSlot (1 to 3) of the item; 0 when no fee applies.</summary>
    Public Shared Function GetFretCode(ByVal pItemCode As String, ByVal pSlot As Integer, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pExcluded As Boolean, ByVal pDocType As Object) As Integer
        Dim f As FeeRow = ItemFee(pItemCode, pSlot)
        If Not Applies(f, pCountryS, pCountryB, pExcluded, pDocType) Then Return 0
        Return f.ExpnsCode
    End Function

    ''' <summary>Amount of fee slot pSlot for pQuantity of the item on pDate (0 when it does not apply or is not valid on that date).</summary>
    Public Shared Function GetAmount(ByVal pItemCode As String, ByVal pSlot As Integer, ByVal pDate As Date, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pExcluded As Boolean, Optional ByVal pQuantity As Double = 1, Optional ByVal pDocType As Object = Nothing) As Double
        Dim f As FeeRow = ItemFee(pItemCode, pSlot)
        If Not Applies(f, pCountryS, pCountryB, pExcluded, pDocType) Then Return 0
        If pDate <> Nothing Then
            If f.DateFrom <> Nothing AndAlso pDate.Date < f.DateFrom.Date Then Return 0
            If f.DateTo <> Nothing AndAlso pDate.Date > f.DateTo.Date Then Return 0
        End If
        Return Math.Round(f.Amount * pQuantity, 6)
    End Function

    ''' <summary>VAT group of the expense line of fee slot pSlot ("" when the fee does not apply or names none).</summary>
    Public Shared Function GetVatCode(ByVal pCardCode As String, ByVal pItemCode As String, ByVal pSlot As Integer, ByVal pCountryS As String, ByVal pCountryB As String, ByVal pDocType As Object) As String
        Dim f As FeeRow = ItemFee(pItemCode, pSlot)
        If Not Applies(f, pCountryS, pCountryB, CardCodeIsExclude(pCardCode), pDocType) Then Return ""
        Return f.VatGroup
    End Function

    ''' <summary>True when the customer is exempted from eco-fees (OCRD.U_OPT1_EcoExclu = 'Y').</summary>
    Public Shared Function CardCodeIsExclude(ByVal pCardCode As String) As Boolean
        If String.IsNullOrEmpty(pCardCode) Then Return False
        Dim c As SAPbobsCOM.Company = SBOTools.SBOcomp
        If c Is Nothing Then Throw New InvalidOperationException("clsEcotaxe : SBOTools.SBOcomp n'est pas initialisé.")
        If Not SBOTools.UDFExists("OCRD", "OPT1_EcoExclu") Then Return False
        Dim oBP As SAPbobsCOM.BusinessPartners = CType(c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners), SAPbobsCOM.BusinessPartners)
        Try
            If Not oBP.GetByKey(pCardCode) Then Return False
            Return SBOTools.ValueToString(oBP.UserFields.Fields.Item("U_OPT1_EcoExclu").Value).Trim().ToUpperInvariant() = "Y"
        Finally
            SBOTools.ReleaseCom(oBP)
        End Try
    End Function
#End Region

#Region "Application countries"
    ''' <summary>Countries where eco-fees apply for a company database (empty list = every country).</summary>
    Public Shared Function ApplicationCountries(ByVal pCompanyDB As String) As List(Of String)
        Dim s As String = CStr(IXVINOR_ClassLib.Objets.GlobalGetSetting(SBOTools.SettingsAppName(), SettingSection & "\" & pCompanyDB, "ApplicationCountries", "", Nothing))
        Dim l As New List(Of String)
        For Each c In If(s, "").Split(";"c)
            If c.Trim() <> "" Then l.Add(c.Trim().ToUpperInvariant())
        Next
        Return l
    End Function

    ''' <summary>A small window listing the countries of the company behind the ADO connection (OCRY), where the
    ''' countries eco-fees apply to are ticked; OK saves them for that database.</summary>
    Public Shared Sub ShowApplicationCountryParams(ByVal pCnx As ADODB.Connection)
        If pCnx Is Nothing Then Throw New ArgumentNullException("pCnx")
        Dim db As String = CStr(pCnx.DefaultDatabase)
        Dim chosen As List(Of String) = ApplicationCountries(db)
        Dim f As New Form With {.Text = "Ecotaxe : pays d'application (" & db & ")", .StartPosition = FormStartPosition.CenterScreen,
                                .ClientSize = New Size(360, 420), .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
        Dim lst As New CheckedListBox With {.CheckOnClick = True}
        lst.SetBounds(12, 12, 336, 356)
        Dim bOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        bOK.SetBounds(182, 380, 80, 28)
        Dim bCancel As New Button With {.Text = "Annuler", .DialogResult = DialogResult.Cancel}
        bCancel.SetBounds(268, 380, 80, 28)
        f.Controls.AddRange(New Control() {lst, bOK, bCancel})
        f.AcceptButton = bOK
        f.CancelButton = bCancel
        Dim codes As New List(Of String)
        Dim rs As ADODB.Recordset = pCnx.Execute("SELECT ""Code"", ""Name"" FROM ""OCRY"" ORDER BY ""Name""")
        While Not rs.EOF
            Dim code As String = CStr(rs.Fields(0).Value).Trim().ToUpperInvariant()
            codes.Add(code)
            lst.Items.Add(code & " - " & CStr(rs.Fields(1).Value), chosen.Contains(code))
            rs.MoveNext()
        End While
        rs.Close()
        Using f
            If f.ShowDialog() <> DialogResult.OK Then Return
            Dim sel As New List(Of String)
            For Each i As Integer In lst.CheckedIndices
                sel.Add(codes(i))
            Next
            IXVINOR_ClassLib.Objets.GlobalSaveSetting(SBOTools.SettingsAppName(), SettingSection & "\" & db, "ApplicationCountries", String.Join(";", sel), Nothing)
        End Using
    End Sub
#End Region

End Class
