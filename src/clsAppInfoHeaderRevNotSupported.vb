' Stands in for a header whose revision has no decoder, identifying itself as UNKNOWN and
' reporting only the revision number stored for display.
Imports Garrovik.FlashTool.IAppInfoHeader

Public Class clsAppInfoHeaderRevNotSupported
    Inherits clsAppInfoHeaderAbstract
    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, ByVal oEndianess As enEndian)
        MyBase.New(oFlashData, oEndianess)
    End Sub

    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As enEndian)
        MyBase.New(oFlashData, oTargetPlatform, oEndianess)
    End Sub

#Region "Implement Properties"

    Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.UNKNOWN
        End Get
    End Property
    ''' <summary>
    ''' Stays -1 until a caller sets it, so an unset instance reports "AppInfo Rev. -1".
    ''' </summary>
    Private intAppInfoRev As Integer = -1
    Public Property AppInfoRev As Integer 'Used for Display
        Get
            Return intAppInfoRev
        End Get
        Set(value As Integer)
            intAppInfoRev = value
        End Set
    End Property

#End Region

#Region "Implement Methods"

    ''' <summary>
    ''' The text carries only the stored revision number, since no header fields are decoded.
    ''' </summary>
    Public Overrides Function ToString() As String
        'Nothing to do...
        Return "AppInfo Rev. " & CStr(AppInfoRev)
    End Function

#End Region

End Class
