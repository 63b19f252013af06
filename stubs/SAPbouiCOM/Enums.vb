' Stand-in for the UI API of the SAP Business One client (SAPbouiCOM): the enumerations the callers use, with
' SAP's numbers, since the code stores and compares them (and the form layouts in .srf files carry them).

Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_COMBO_SELECT = 5
    et_CLICK = 6
    et_DOUBLE_CLICK = 7
    et_MATRIX_LINK_PRESSED = 8
    et_FORM_LOAD = 16
    et_FORM_CLOSE = 20
    et_MENU_CLICK = 32
    et_FORM_DATA_ADD = 33
    et_FORM_DATA_UPDATE = 34
    et_FORM_DATA_DELETE = 35
    et_FORM_DATA_LOAD = 36
End Enum

Public Enum BoFormMode
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_UPDATE_MODE = 2
    fm_ADD_MODE = 3
    fm_VIEW_MODE = 4
    fm_PRINT_MODE = 5
End Enum

Public Enum BoAutoFormMode
    afm_All = -1
    afm_None = 0
    afm_Ok = 1
    afm_Add = 2
    afm_Find = 4
    afm_View = 8
End Enum

Public Enum BoMessageTime
    bmt_Short = 0
    bmt_Medium = 1
    bmt_Long = 2
End Enum

Public Enum BoStatusBarMessageType
    smt_None = 0
    smt_Warning = 1
    smt_Error = 2
    smt_Success = 3
End Enum

Public Enum BoFormStateEnum
    fs_Maximized = 0
    fs_Minimized = 1
    fs_Restore = 2
End Enum

Public Enum BoFormBorderStyle
    fbs_Fixed = 0
    fbs_Floating = 3
    fbs_Sizable = 4
End Enum

Public Enum BoMenuType
    mt_SEPERATOR = 0
    mt_STRING = 1
    mt_POPUP = 2
End Enum

Public Enum BoExpandType
    et_ValueOnly = 0
    et_DescriptionOnly = 1
    et_ValueDescription = 2
End Enum

Public Enum BoOrderType
    ot_SelectionOrder = 0
    ot_RowOrder = 1
End Enum

Public Enum BoSearchKey
    psk_Index = 0
    psk_ByValue = 1
    psk_ByDescription = 2
End Enum

' Types of the columns of a DataTable.
Public Enum BoFieldsType
    ft_NotDefined = 0
    ft_AlphaNumeric = 1
    ft_Integer = 2
    ft_Text = 3
    ft_Date = 4
    ft_Float = 5
    ft_ShortNumber = 6
    ft_Quantity = 7
    ft_Price = 8
    ft_Rate = 9
    ft_Measure = 10
    ft_Sum = 11
    ft_Percent = 12
End Enum

Public Enum BoGridColumnType
    gct_EditText = 0
    gct_ComboBox = 1
    gct_CheckBox = 2
    gct_Picture = 3
End Enum

Public Enum BoComboDisplayType
    cdt_Value = 0
    cdt_Description = 1
    cdt_both = 2
End Enum

Public Enum BoColumnDisplayType
    cdt_Text = 0
    cdt_Image = 1
End Enum

Public Enum BoColumnSumType
    bst_None = 0
    bst_Auto = 1
    bst_Manual = 2
End Enum

Public Enum BoMatrixSelect
    ms_None = 0
    ms_Single = 1
    ms_Auto = 2
End Enum

Public Enum BoWindowsMessageType
    bo_WM_TIMER = 0
End Enum

' The "type" of an item in a form layout.
Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_FOLDER = 99
    it_RECTANGLE = 100
    it_COMBO_BOX = 113
    it_LINKED_BUTTON = 116
    it_PICTURE = 117
    it_EXTEDIT = 118
    it_CHECK_BOX = 121
    it_OPTION_BUTTON = 122
    it_MATRIX = 127
    it_GRID = 128
End Enum

' The business object whose system form OpenForm opens: SAP's object type numbers.
Public Enum BoFormObjectEnum
    fo_BusinessPartner = 2
    fo_Items = 4
    fo_Invoice = 13
    fo_Order = 17
    fo_JournalPosting = 30
End Enum
