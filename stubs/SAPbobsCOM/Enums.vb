' Stand-in for SAP Business One's DI API (SAPbobsCOM): the enumerations the code names, with SAP's own numbers
' (the code stores object type numbers in tables and compares them).

Public Enum BoObjectTypes
    oBusinessPartners = 2
    oItems = 4
    oSpecialPrices = 7
    oInvoices = 13
    oDeliveryNotes = 15
    oOrders = 17
    oPurchaseInvoices = 18
    oPurchaseDeliveryNotes = 20
    oPurchaseOrders = 22
    oQuotations = 23
    oIncomingPayments = 24
    oJournalEntries = 30
    oInventoryGenExit = 60
    oStockTransfer = 67
    oDrafts = 112
    oQueryCategories = 134
    oUserFields = 152
    oUserTables = 153
    oPickLists = 156
    oUserQueries = 160
    oFormattedSearches = 170
    oMultiLanguageTranslations = 171
    oInventoryTransferRequest = 1250000001
    BoRecordset = 300
    oRecordSet = 300
    BoBridge = 305
End Enum

''' <summary>
''' Only the SAP HANA server type is defined here, while SAP's enumeration also has the Microsoft
''' SQL Server types.
''' </summary>
Public Enum BoDataServerTypes
    dst_HANADB = 9
End Enum

Public Enum BoYesNoEnum
    tNO = 0
    tYES = 1
End Enum

Public Enum BoFieldTypes
    db_Alpha = 0
    db_Memo = 1
    db_Numeric = 2
    db_Date = 3
    db_Float = 4
End Enum

Public Enum BoFldSubTypes
    st_None = 0
    st_Phone = 35
    st_Percentage = 37
    st_Measurement = 77
    st_Price = 80
    st_Quantity = 81
    st_Sum = 83
    st_Time = 84
End Enum

Public Enum BoUTBTableType
    bott_NoObject = 0
End Enum

Public Enum BoWfTransOpt
    wf_Commit = 0
    wf_RollBack = 1
End Enum

Public Enum BoStatus
    bost_Open = 0
    bost_Close = 1
End Enum

Public Enum BoItemTreeTypes
    iNotATree = 0
    iAssemblyTree = 1
    iSalesTree = 2
    iProductionTree = 3
    iTemplateTree = 4
    iIngredient = 5
End Enum

Public Enum BoDocSpecialLineType
    dslt_Text = 0
    dslt_Subtotal = 1
End Enum

Public Enum BoDocumentTypes
    dDocument_Items = 0
End Enum

Public Enum BoCardTypes
    cCustomer = 0
End Enum

Public Enum BoAddressType
    bo_ShipTo = 0
    bo_BillTo = 1
End Enum

Public Enum BoRcptTypes
    rCustomer = 0
End Enum

Public Enum BoRcptInvTypes
    it_Invoice = 13
End Enum

Public Enum InvBaseDocTypeEnum
    [Default] = -1
End Enum

Public Enum CompanyServiceDataInterfaces
    csdiItemPriceParams
    csdiItemPriceReturnParams
End Enum

Public Enum BinActionTypeEnum
    batFromWarehouse = 1
    batToWarehouse = 2
End Enum
