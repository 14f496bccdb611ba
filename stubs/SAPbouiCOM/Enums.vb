' Stand-in for SAP Business One UI API (SAPbouiCOM): the enumerations the code uses.
' Item type numbers follow the .srf form files.
Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_COMBO_BOX = 113
    it_PICTURE = 117
    it_CHECK_BOX = 121
    it_OPTION_BUTTON = 122
    it_MATRIX = 127
    it_GRID = 128
End Enum
Public Enum BoEventTypes
    et_ALL_EVENTS = -1
    et_ITEM_PRESSED = 1
    ''' <summary>
    ''' From here the values run 2 to 9 in order. In the UI API et_CLICK is 6 and the form events
    ''' are higher, so numeric event codes differ.
    ''' </summary>
    et_CLICK
    et_FORM_CLOSE
    et_FORM_UNLOAD
    et_FORM_ACTIVATE
    et_PICKER_CLICKED
    et_CHOOSE_FROM_LIST
    et_FORM_DATA_LOAD
    et_RIGHT_CLICK
End Enum
Public Enum BoMessageTime
    bmt_Short
    bmt_Medium
    bmt_Long
End Enum
Public Enum BoStatusBarMessageType
    smt_Warning = 1
    smt_Error
    smt_Success
End Enum
Public Enum BoFormMode
    fm_FIND_MODE
    fm_OK_MODE
    fm_UPDATE_MODE
    fm_ADD_MODE
    fm_VIEW_MODE
    fm_EDIT_MODE
End Enum
Public Enum BoFormStateEnum
    fs_Maximized
    fs_Minimized
    fs_Restore
End Enum
Public Enum BoFormBorderStyle
    fbs_Fixed
End Enum
Public Enum BoFormTypes
    ft_Fixed
End Enum
Public Enum BoDataType
    dt_SHORT_TEXT
    dt_LONG_TEXT
    dt_DATE
    dt_SHORT_NUMBER
    dt_LONG_NUMBER
    dt_SUM
    dt_PRICE
    dt_RATE
    dt_QUANTITY
    dt_PERCENT
    dt_MEASURE
End Enum
Public Enum BoFieldsType
    ft_AlphaNumeric = 1
    ft_Text
    ft_Date
    ft_ShortNumber
    ft_Integer
    ft_Float
    ft_Sum
    ft_Price
    ft_Rate
    ft_Quantity
    ft_Percent
    ft_Measure
End Enum
Public Enum BoMatrixSelect
    ms_Single = 1
    ms_Auto
End Enum
Public Enum BoOrderType
    ot_RowOrder
    ot_SelectionOrder
End Enum
Public Enum BoModifiersEnum
    mt_None
End Enum
Public Enum BoSearchKey
    psk_Index
End Enum
Public Enum BoMenuType
    mt_STRING
    mt_POPUP
End Enum
Public Enum BoCreatableObjectType
    cot_MenuCreationParams
End Enum
Public Enum BoDataTableXmlSelect
    dxs_All
    dt_ALL = dxs_All
End Enum
