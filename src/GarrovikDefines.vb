''' <summary>
''' Values are grouped by their high byte, so a new model takes a free value in its own range.
''' The decimal in each trailing comment must match the hex, e.g. &amp;H105 is 261.
''' </summary>
Public Enum enProductType
    [UNKNOWN] = 0
    '1-256 old software products
    BASICS = 1
    CBCSUSPA = 2
    COMPACT_3 = 3 'alias CBCSU/PATE
    COMPACT_2 = 4 'alias CBCLIM/MOSS4
    CBCKB = 5
    SMART_2 = 6
    LOGICDRIVE = 7
    LOGICDRIVE_KB = 8
    SMART_NEO = 9
    SMART_NEO_PRO = 10
    SMART_NEO_V2 = 11
    SMART_NEO_PRO_V2 = 12
    LOGICDRIVE2_0 = 13
    NSG3000 = 14
    FLEXY = 15
    [REM] = 16
    REP = 17
    REW = 18
    ALL = 19

    '257-768 for hardware products
    Flex_C = &H101                                  '257
    Flex_LAZ = &H102                                '258
    Flex_B = &H103                                  '259
    CBCLIMOSS4 = &H104                              '260
    CBCTP = &H105                                   '261
    LIBERTY = &H106                                 '262 For PV Klimasystem KB OSS4 and SU/PA TDCompact
    SIMPLICITYframe = &H107                         '263 Liberty base on Logicdrive

    TDCBCSUSPA = &H201                              '513 Liberty
    TDCBCSUSPA_TE = &H202                           '514 Liberty
    TDCOMPACT = &H203                               '515 Liberty
    TDCBCKB = &H204                                 '516 Liberty
    USB2LOGICDRIVE = &H205                          '517 USB interface for kernel console on LogicDrive board
    TDHSCLAZ = &H301                                '769
    TDPROTOUCHRFB = &H302                           '770

    '1025-1280 allocated for new hardware models from hardware development
    'HSC normal working mode values
    HSC_TP_RF_10 = &H401                            '1025 for temperature RF control

    'HSC contactless working mode values
    HSC_TP_RF = &H402                               '1026 for temperature RF control

    'HSC Touch unit
    HSTOUCH = &H403                                 '1027 for touch unit OS extern update

    'HSC touch master
    HSC_LAZ_P010 = &H404                            '1028 for touch master control

    'HSC Module for display module
    HSC_OV_MDF_4M2 = &H405                          '1029 for display module control

    'SIMPLICITYFRAMECONTROL BLE module
    SIMPLICITYFRAMECONTROL_BLE_MODULE = &H406                 '1030 for bluetooth control

    'LIN actuator units (LSU) and hand switch units (HSU)
    AHB921110100AA = &H407                          '1031
    AHB931110100AA = &H408                          '1032
    AHB931110100AB = &H409                          '1033
    AHB931110100AC = &H40A                          '1034
    ALS951110101AC = &H40B                          '1035
    ALS961110101AC = &H40C                          '1036
    ALS1041110101AC = &H40D                         '1037
    AHB014110101AA_HSUFL = &H40E                    '1038
    AHB014110101AB_HSUFL = &H40F                    '1039
    AHB014110101AA_HSU4FL = &H410                   '1040
    PROD_TYPE_LOGICLINK = &H411                     '1041
    PROD_TYPE_BLE_HUB_NF = &H412                    '1042

    '1281-1536 allocated for KS(Kleinspannung)
    LOGICDRIVE_PWR_SUPPLY = &H501

    '3841-3856 not available under the product
    BOOTLOADER_R8C = &HF01
    ''' <summary>
    ''' Bootloaders share high byte &amp;HF. The 3841-3856 range leaves ten free values after
    ''' &amp;HF06.
    ''' </summary>
    BOOTLOADER_STM32 = &HF02
    BOOTLOADER_FM3 = &HF03
    BOOTLOADER_FM4 = &HF04
    BOOTLOADER_STM8 = &HF05
    BOOTLOADER_NRF51 = &HF06

End Enum

''' <summary>
''' No member is 0, so an unassigned variable of this type holds 0, which matches no platform.
''' Unknown is -1, so it comes last when the members are listed in value order.
''' </summary>
Public Enum enTargetPlatformType
    Unknown = -1
    '1-98 for hardware platform
    STM32 = 1
    FM4 = 2
    PIC = 3
    STM8 = 4
    FM3 = 5
    NRF51 = 6
    RL78 = 7
    TLE987 = 8
    CYPRESS = 9
    GIGADEVICE32 = 10
    RENESAS_RL78 = 11
    RENESAS_STM32 = 12
    '99-128 reserved for hardware platform
    '999 for uncertain platform data
    RENESAS = 999
End Enum

''' <summary>
''' UNKNOWN is 0, the value a new variable starts with, so an unset product line reads as
''' UNKNOWN.
''' </summary>
Public Enum enProductLine
    UNKNOWN = 0
    [OFFICE] = 1
    [HOME_CARE] = 2
    HANDSET = 3
    PWRSUPPLY = 4
End Enum


Public Enum enOSType
    UNKNOWN = 0
    ROK = 1
    FREERTOS = 2
    SIMPLEOS = 3
End Enum

Public Enum enParameterRuntimeLocation
    UNKNOWN = 0
    RAM = 1
    FLASH = 2
End Enum
