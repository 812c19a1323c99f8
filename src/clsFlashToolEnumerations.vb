Option Strict On
Public Enum enLDPType
    UNKNOWN = 0
    RS232 = 1
    HSBUS = 2
    RF = 3
End Enum

Public Enum enFirmwareType
    UNKNOWN = 0
    OFFICE_PLATFORM = 1  'equals Motor Controlbox only and Office CAS (Motor Controlbox RS485 only)
    ''' <summary>
    ''' Platform codes are a base in the top two bits plus 1: &amp;H40 + 1 = 65, &amp;H80 + 1 = 129,
    ''' &amp;HC0 + 1 = 193.
    ''' </summary>
    HOME_CARE_PLATFORM = &H41 '= &h40 + 1   'equals Comapct Unit for Protea (RS232)
    HANDSET_PLATFORM = &H81 ' = 0x80 + 1 -> equals Narubo- LDP (RF)
    PWRSUPPLY_PLATFORM = &HC1 '= &HC0 + 1 -> equals Power Control Interface (HS) AND Electronic Rollator finally FINBUS AND LUCIA
End Enum

Public Enum enMCUType
    UNKNOWN = 0
    'Setup Mulitplier for MCU Types to avoid enum conflict with Firmware Type:
    'first hex value: Firmware Platform (eg. Office = 0x1)
    'second hex value: Vendor/Maker
    'third hex value: MCU Group
    'fourth hex value: single device of MCU group

    'independent of firmware platform and usually unique 
    RENESAS_R8C_TINY = 1 'Miniature products from Renesas (are standalone in flash tool/base class derived)
    RENESAS_RL78 = 2

    STM32F10X = &H21
    SPANSION_CYPRESS_FM3 = &H22
    SPANSION_CYPRESS_FM4 = &H23
    NRF51 = &H24
    INFINEON_TLE = &H25
    CYPRESS_PSOC4 = &H26
    GIGADEVICE32 = &H27

    PIC18 = &H41
    STM8 = &H42
End Enum

''' <summary>
''' Group codes are not contiguous. The RENESAS blocks start at &amp;H10, &amp;H30 and &amp;H50, and
''' the other groups step by &amp;H10 from &amp;H60.
''' </summary>
Public Enum enMCUGroup
    UNKNOWN = 0
    RENESAS_R8C_TINY_LOW_VAL = 1 'independent of firmware platform and usually unique 

    RENESAS2110 = &H10 'low val is 20 (TorbetroControlbox)
    RENESAS2111 = &H11
    RENESAS2112 = &H12
    RENESAS2113 = &H13
    RENESAS2114 = &H14
    RENESAS2115 = &H15
    RENESAS2116 = &H16
    RENESAS2117 = &H17
    RENESAS2118 = &H18
    RENESAS2119 = &H19
    RENESAS211A = &H1A 'low val is 30 (ControlBoxSerialRS485)
    RENESAS211B = &H1B

    RENESAS2120 = &H30 'low val is 48 (LogicDrive BLDC Motor Controller)
    RENESAS2121 = &H31
    RENESAS2122 = &H32
    RENESAS2123 = &H33
    RENESAS2124 = &H34
    RENESAS2125 = &H35
    RENESAS2126 = &H36
    RENESAS2127 = &H37
    RENESAS2128 = &H38
    RENESAS2129 = &H39
    RENESAS212A = &H3A
    RENESAS212B = &H3B
    RENESAS212C = &H3C
    RENESAS212D = &H3D
    RENESAS212E = &H3E 'low val is 62 (LogicDrive BLDC Motor Controller)
    RENESAS212F = &H3F
    RENESAS212G = &H40
    RENESAS212H = &H41
    RENESAS212I = &H42
    RENESAS212J = &H43
    RENESAS212K = &H44
    RENESAS212L = &H45

    RENESAS2133C = &H50 'low val is 80 (AcuCountDevice)
    RENESAS2L35M = &H51


    STM32F100 = &H60 'Protea Discovery

    PIC18F2xK22_PIC18F4xK22 = &H70

    FM4_MB9B160R = &H80 'low for MB9BF16x
    FM3_MB9B520M = &H90 'low for MB9BF52x

    STM8S003 = &HA0
    NRF51822 = &HB0
End Enum

''' <summary>
''' Model codes are the group code shifted left one hex digit, plus an index: group STM32F100
''' &amp;H60 gives &amp;H600 to &amp;H603. clsFlashImageDevice compares LowVal against these for
''' STM32 parts.
''' </summary>
Public Enum enMCUModel
    UNKNOWN = 0
    RENESAS2125_LOW_VAL_OR_RENESAS21254 = &H350 '848upcomming
    RENESAS21256 = &H351
    RENESAS21257 = &H352
    RENESAS21258 = &H353

    RENESAS212B_LOW_VAL_OR_RENESAS212B7 = &H3b0 '944: upcoming
    RENESAS212B8 = &H3b1
    RENESAS212BA = &H3b2
    RENESAS212BC = &H3b3

    RENESAS212D_LOW_VAL_OR_RENESAS212D7 = &H3d0 '976
    RENESAS212D8 = &H3d1
    RENESAS212DA = &H3d2
    RENESAS212DC = &H3d3

    STM32F100_LOW_VAL_OR_STM32F100RB = &H600 '1536
    STM32F100VC = &H601
    STM32F101VC = &H602
    STM32F103VC = &H603

    PIC18LFK22_LOW_VAL_OR_PIC18F44K22 = &H700 '1792
    PIC18F45K22 = &H701
    PIC18F46K22 = &H702

    MB9BF166NPMC = &H800 '2048
    MB9BF167NPMC = &H801 '2049
    MB9BF168NPMC = &H802 '2050

    MB9BF521K = &H900 '2304
    MB9BF522K = &H901 '2305
    MB9BF524K = &H902 '2306

    STM8S003F3 = &HA00 '2560

    NRF51822_XXAA = &HB00 '2816
    NRF51822_XXAB = &HB01 '2817
    NRF51822_XXAC = &HB02 '2818
End Enum
