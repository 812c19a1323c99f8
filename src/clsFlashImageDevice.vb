''' <summary>
''' Holds the identity of a flash image's target MCU and maps it to an XML element name through
''' AsString. The identity is platform, MCU type and group, LowVal, HighVal, address, item count and
''' supported products. The constructor and clear both go through setDefaults, so a cleared object
''' matches a new one, with every field UNKNOWN or zero. AsString chooses first by MCUType and, for
''' R8C Tiny and STM32F10X, narrows by MCUGroup and LowVal. For example, STM32F10X with LowVal
''' &amp;H601 (1537) gives "STM32F100VC", and group RENESAS211A with LowVal 30 gives
''' "InMotionControlBox_ControlBoxSerialRS485". Combinations that match no branch return "NOTFOUND".
''' </summary>
Public Class clsFlashImageDevice

    Public Sub New()
        setDefaults()

    End Sub

    Private Sub setDefaults()
        TargetPlatform = enTargetPlatformType.UNKNOWN
        MCUType = enMCUType.UNKNOWN
        MCUGroup = enMCUGroup.UNKNOWN
        LowVal = 0
        HighVal = 0
        Address = 0
        ItemCount = 0
        _SupportedProducts = 0
    End Sub

    Friend Sub clear()
        setDefaults()
    End Sub


    Public Property TargetPlatform As enTargetPlatformType
    Public Property MCUType As enMCUType
    Public Property MCUGroup As enMCUGroup
    Public Property LowVal As Integer
    Public Property HighVal As Integer
    Public Property Address As Integer
    Public Property ItemCount As Integer
    Public ReadOnly Property SupportedProducts As enProductType
    Public ReadOnly Property AsString As String
        Get
            Dim strXmlElement As String = "NOTFOUND"
            Select Case MCUType
                Case enMCUType.UNKNOWN

                Case enMCUType.PIC18
                    strXmlElement = My.Resources.STR_XML_PIC18_ELEMENT
                Case enMCUType.RENESAS_R8C_TINY

                    Select Case MCUGroup
                        Case enMCUGroup.UNKNOWN
                        Case enMCUGroup.RENESAS_R8C_TINY_LOW_VAL

                            If LowVal = 80 Then  'AcuCount DeviceS
                                strXmlElement = "AcuCountDevices"
                            ElseIf LowVal = 88 Then  '8A 136 E Prototype
                                strXmlElement = "Kel136EDVT"   'prototype is only informational - so just "ignore" it here
                            End If
                        Case enMCUGroup.RENESAS2110
                        Case enMCUGroup.RENESAS2111
                        Case enMCUGroup.RENESAS2112
                        Case enMCUGroup.RENESAS2113
                        Case enMCUGroup.RENESAS2114
                        Case enMCUGroup.RENESAS2115
                        Case enMCUGroup.RENESAS2116
                        Case enMCUGroup.RENESAS2117
                        Case enMCUGroup.RENESAS2118
                        Case enMCUGroup.RENESAS2119
                        Case enMCUGroup.RENESAS211A

                            If LowVal = 30 Then  'ControlBox RS485
                                strXmlElement = "InMotionControlBox_ControlBoxSerialRS485"
                            ElseIf LowVal = 41 Then   'Base Station (Propeller + R8C)
                                strXmlElement = "TorbetroBaseStation"
                            End If

                        Case enMCUGroup.RENESAS211B

                        Case enMCUGroup.RENESAS212C
                            'is in Spaul Motor Controller

                        Case enMCUGroup.RENESAS212E

                            strXmlElement = "SWANNMC"

                        Case enMCUGroup.RENESAS2133C
                            If LowVal = 7 Then  'ControlBox RS485
                                strXmlElement = "OptiGait_AuditionBox"
                            Else 'AcuCount includes A,C,D,F variant
                            End If
                        Case enMCUGroup.RENESAS2L35M
                            strXmlElement = "AcuCountDevices_NewProto"
                    End Select
                Case enMCUType.STM32F10X
                    If LowVal = enMCUModel.STM32F100_LOW_VAL_OR_STM32F100RB Then
                        strXmlElement = "STM32F100"
                    ElseIf LowVal = enMCUModel.STM32F100VC Then
                        strXmlElement = "STM32F100VC"
                    ElseIf LowVal = enMCUModel.STM32F101VC Then
                        strXmlElement = "STM32F101VC"
                    ElseIf LowVal = enMCUModel.STM32F103VC Then
                        strXmlElement = "STM32F103VC"
                    End If
                Case enMCUType.SPANSION_CYPRESS_FM3
                    strXmlElement = My.Resources.STR_XML_FM3_ELEMENT
                Case enMCUType.SPANSION_CYPRESS_FM4
                    strXmlElement = My.Resources.STR_XML_FM4_ELEMENT
                Case enMCUType.NRF51
                    strXmlElement = My.Resources.STR_XML_BLE_ELEMENT
            End Select

            Return strXmlElement

        End Get

    End Property

End Class
