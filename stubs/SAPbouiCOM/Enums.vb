' Stand-in for the SAP Business One UI API (SAPbouiCOM): the enumerations the add-on names.
' The members the add-on names; where the real value is not known, a distinct number.

Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_KEY_DOWN = 2
    et_GOT_FOCUS = 3
    et_LOST_FOCUS = 4
    et_COMBO_SELECT = 5
    et_CLICK = 6
    et_DOUBLE_CLICK = 7
    et_MATRIX_LINK_PRESSED = 8
    et_MATRIX_COLLAPSE_PRESSED = 9
    et_VALIDATE = 10
    et_FORM_LOAD = 16
    et_FORM_UNLOAD = 17
    ''' <summary>
    ''' From here on the numbers are this stub's own and differ from SAPbouiCOM's values for these
    ''' events, so only the member names carry over.
    ''' </summary>
    et_FORM_ACTIVATE = 101
    et_FORM_CLOSE = 102
    et_FORM_RESIZE = 103
    et_FORM_DATA_LOAD = 104
    et_FORM_DATA_ADD = 105
    et_FORM_DATA_UPDATE = 106
    et_CHOOSE_FROM_LIST = 107
    et_RIGHT_CLICK = 108
    et_MENU_CLICK = 109
    et_GRID_SORT = 110
    et_CHARACTER_PRESSED = 111
End Enum

Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_RECTANGLE = 100
    it_COMBO_BOX = 113
    it_EXTEDIT = 118
    it_CHECK_BOX = 121
    it_OPTION_BUTTON = 122
    it_GRID = 128
End Enum

Public Enum BoMessageTime
    bmt_Short = 5
    bmt_Medium = 20
    bmt_Long = 50
End Enum

Public Enum BoDataType
    dt_SHORT_NUMBER = 1
    dt_LONG_TEXT = 8
    dt_SHORT_TEXT = 9
    dt_DATE = 10
    dt_ALPHANUMERIC = 201
End Enum

Public Enum BoFieldsType
    ft_AlphaNumeric = 1
    ft_Text = 3
    ft_Date = 4
End Enum

Public Enum BoGridColumnType
    gct_EditText = 16
    gct_ComboBox = 113
    gct_CheckBox = 121
End Enum

Public Enum BoFormMode
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_ADD_MODE = 3
    fm_PRINT_MODE = 5
End Enum

Public Enum BoFormBorderStyle
    fbs_Sizable = 0
    fbs_FixedNoTitle = 3
    fbs_Fixed = 4
    fbs_Floating = 6
    fbs_Modal = 201
    fbs_Dialog = 202
End Enum

Public Enum BoFormStateEnum
    fs_Minimized = 1
    fs_Maximized = 2
    fs_Restore = 3
End Enum

Public Enum BoCellClickType
    ct_Regular = 0
End Enum

Public Enum BoMatrixSelect
    ms_None = 0
    ms_Auto = 1
    ms_Single = 2
End Enum

Public Enum BoMenuType
    mt_STRING = 1
    mt_POPUP = 2
End Enum

Public Enum BoSearchKey
    psk_ByValue = 0
    psk_ByDescription = 1
    psk_Index = 2
End Enum

Public Enum BoButtonTypes
    bt_Caption = 0
    bt_Image = 1
End Enum

Public Enum BoCreatableObjectType
    cot_MenuCreationParams = 0
    cot_FormCreationParams = 1
    cot_ChooseFromListCreationParams = 3
End Enum

Public Enum BoConditionOperation
    co_EQUAL = 1
    co_NOT_EQUAL = 2
End Enum

Public Enum BoComboDisplayType
    cdt_Value = 0
End Enum

Public Enum BoLinkedObject
    lf_None = -1
End Enum

Public Enum BoTextStyle
    ts_BOLD = 1
End Enum

Public Enum BoAppEventTypes
    aet_ShutDown = 64
    aet_ServerTerminition = 201
End Enum

Public Enum BoLanguages
    ln_Hebrew = 1
    ln_Spanish_Ar = 2
    ln_English = 3
    ln_Polish = 5
    ln_English_Sg = 6
    ln_Spanish_Pa = 7
    ln_English_Gb = 8
    ln_German = 9
    ln_Serbian = 10
    ln_Danish = 11
    ln_Norwegian = 12
    ln_Italian = 13
    ln_Hungarian = 14
    ln_Chinese = 15
    ln_Dutch = 16
    ln_Finnish = 17
    ln_Greek = 18
    ln_Portuguese = 19
    ln_Swedish = 20
    ln_English_Cy = 21
    ln_French = 22
    ln_Spanish = 23
    ln_Russian = 24
    ln_Spanish_La = 25
    ln_Czech_Cz = 26
    ln_Slovak_Sk = 27
    ln_Korean_Kr = 28
    ln_Portuguese_Br = 29
    ln_Japanese_Jp = 30
    ln_Turkish_Tr = 31
    ln_Ukrainian = 33
    ln_TrdtnlChinese_Hk = 35
End Enum
