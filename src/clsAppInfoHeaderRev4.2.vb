''' <summary>
''' Application header for all Motor Controller products with 4. generation FLASH-/SW Release ID's.
''' </summary>
Public Class clsAppInfoHeaderRev4
    Inherits clsAppInfoHeaderRev3


#Region "Constructor"

    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        MyBase.New(oFlashData, oEndianess)

    End Sub ' New

    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, _
                   ByVal oTargetPlatform As enTargetPlatformType, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        MyBase.New(oFlashData, oTargetPlatform, oEndianess)

    End Sub ' New


#End Region


    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev4
        End Get
    End Property


    ''' <summary>
    ''' Unlike Rev3, this override does not reject little-endian images, so both byte orders
    ''' reach the shared parser.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean

        Dim bBigEndian As Boolean = (Endian = IAppInfoHeader.enEndian.BigEndian)

        'Currently applies to the Application in general
        Return parseAppHeaderInfo(bBigEndian, True)

    End Function ' public bool parseAppHeaderInfo()

End Class ' Public Class clsAppInfoHeaderRev4
