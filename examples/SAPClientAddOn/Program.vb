' Example: the SAP Business One client's part for the formats' add-on (B1_EDI_FileFormat.clsAddOn), played
' with the stand-ins (SAPbobsCOM, SAPbouiCOM) on a stand-in company. It connects to the company, makes the
' client's Application, starts the add-on, then raises what a user's clicks raise and prints what the add-on
' showed after each of them: the forms it opened, its message boxes (each answered with its first button,
' "Oui" / "Ok" ...) and its status bar.
'   mono SAPClientAddOn.exe <company folder> <company database> [NATIXIS export number]
Imports B1_EDI_FileFormat
Imports SAPbouiCOM.BoEventTypes

Module Program

    Private App As SAPbouiCOM.Application
    Private FormsSeen, BoxesSeen, StatusSeen As Integer

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then Console.WriteLine("usage: SAPClientAddOn <company folder> <company database> [NATIXIS export number]") : Return 1
        Dim comp As New SAPbobsCOM.Company With {.Server = args(0), .CompanyDB = args(1)}
        If comp.Connect() <> 0 Then Console.WriteLine("company " & args(1) & ": " & comp.GetLastErrorDescription) : Return 1
        App = New SAPbouiCOM.Application(comp) With {.MessageBoxResponder = Function(text, buttons) 1}
        Dim addOn As New clsAddOn
        addOn.Start(App, comp)

        ' NATIXIS: the export screen from its menu; the user types the export's number and validates it.
        Clicks("menu Exports EDI Natixis", Sub() App.ActivateMenuItem("MG2S_NATIXIS_EXP"))
        Dim natixis As SAPbouiCOM.Form = FormOf("MG2S_Natixis_Params")
        If natixis IsNot Nothing Then
            CType(natixis.Items.Item("tExpNum").Specific, SAPbouiCOM.EditText).String = If(args.Length > 2, args(2), "1")
            Clicks("button Valider l'export", Sub() Press(natixis.UniqueID, "bValide", et_ITEM_PRESSED))
        End If

        ' BaseEDI: the EDI orders' list from its menu; a double click on its first row opens that entry.
        Clicks("menu Intégrations commandes EDI", Sub() App.ActivateMenuItem("MG2S_B_EDIERR"))
        Dim list As SAPbouiCOM.Form = FormOf("IXVINOR_EDI_B")
        If list IsNot Nothing Then Clicks("double click on the list's first row", Sub() Press(list.UniqueID, "gList", et_DOUBLE_CLICK, 0))

        ' A sales order saved in the client's own form (type 139: item 8 its number, item 92 its delivery
        ' address): the checks before the save, the client's adding of the order, then the actions after it.
        App.LoadBatchActions("<Application><forms><action type=""add""><form uid=""ORDR"" FormType=""139"" title=""Commande client""><items><action type=""add"">" &
                             "<item uid=""8"" type=""16""/><item uid=""92"" type=""118""/></action></items></form></action></forms></Application>")
        CType(App.Forms.Item("ORDR").Items.Item("92").Specific, SAPbouiCOM.EditText).String = "12 rue des Lilas, résidence des Tilleuls" & vbCr & "75001 PARIS" & vbCr & "FRANCE"
        Clicks("save of a sales order", Sub() SaveOrder(comp))

        ' The saved order shown in its form: Fenbetor's "Outils EDI" screen lists its lines; its OK checks the order and closes it.
        CType(App.Forms.Item("ORDR").Items.Item("8").Specific, SAPbouiCOM.EditText).String = comp.GetNewObjectKey
        Clicks("loading of the saved order", Sub() App.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR", .FormTypeEx = "139", .Type = "17", .EventType = et_FORM_DATA_LOAD, .ActionSuccess = True}))
        Dim tools As SAPbouiCOM.Form = FormOf("IXVINOR_Fenbetor_Params")
        If tools IsNot Nothing Then
            Dim grid As SAPbouiCOM.Grid = tools.Items.Item("ZeGrid").Specific
            For i As Integer = 0 To grid.Rows.Count - 1
                Console.WriteLine("  line    " & grid.DataTable.GetValue("Article", i) & ", en cours " & grid.DataTable.GetValue("Qte En Cours", i))
            Next
            Clicks("OK of Outils EDI", Sub() Press(tools.UniqueID, "1", et_ITEM_PRESSED))
        End If
        comp.Disconnect()
        Return 0
    End Function

    ''' <summary>The client's part of a save: the event before it, the order added, the event after it.</summary>
    Private Sub SaveOrder(ByVal comp As SAPbobsCOM.Company)
        Dim save As New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR", .FormTypeEx = "139", .Type = "17", .EventType = et_FORM_DATA_ADD, .BeforeAction = True}
        If Not App.RaiseFormDataEvent(save) Then Console.WriteLine("  (the save is refused)") : Return
        Dim order As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
        order.CardCode = "C100"
        order.DocDueDate = Today
        order.Lines.ItemCode = "ART1"
        order.Lines.Quantity = 1
        order.Lines.WarehouseCode = "01"
        If order.Add() <> 0 Then Console.WriteLine("  (the client could not add the order: " & comp.GetLastErrorDescription & ")") : Return
        App.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR", .FormTypeEx = "139", .Type = "17", .EventType = et_FORM_DATA_ADD,
                               .ActionSuccess = True, .ObjectKey = "<DocumentParams><DocEntry>" & comp.GetNewObjectKey & "</DocEntry></DocumentParams>"})
    End Sub

    ''' <summary>A user's click on an item: the event before it, then after it unless a handler stopped it.</summary>
    Private Sub Press(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pType As SAPbouiCOM.BoEventTypes, Optional ByVal pRow As Integer = -1)
        If App.RaiseItemEvent(pFormUID, pItemUID, pType, True, "", pRow) Then App.RaiseItemEvent(pFormUID, pItemUID, pType, False, "", pRow)
    End Sub

    Private Function FormOf(ByVal pTypeEx As String) As SAPbouiCOM.Form
        For Each f As SAPbouiCOM.Form In App.Forms
            If f.TypeEx = pTypeEx Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>Does the user's clicks, then prints what the add-on showed since the last ones.</summary>
    Private Sub Clicks(ByVal pWhat As String, ByVal pClicks As Action)
        Console.WriteLine("== " & pWhat)
        pClicks()
        For i As Integer = FormsSeen To App.Forms.Count - 1
            Console.WriteLine("  form    " & App.Forms.Item(i).UniqueID & " (" & App.Forms.Item(i).TypeEx & ") """ & App.Forms.Item(i).Title & """")
        Next
        For i As Integer = BoxesSeen To App.MessageBoxLog.Count - 1
            Console.WriteLine("  message " & App.MessageBoxLog(i).Replace(vbCrLf, " ").Replace(vbCr, " "))
        Next
        For i As Integer = StatusSeen To App.StatusBarLog.Count - 1
            Console.WriteLine("  status  " & App.StatusBarLog(i))
        Next
        FormsSeen = App.Forms.Count : BoxesSeen = App.MessageBoxLog.Count : StatusSeen = App.StatusBarLog.Count
    End Sub

End Module
