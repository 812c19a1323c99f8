Imports GarroVik.Communication


''' <summary>
''' Revision 4 header. It uses the same layout and parsing code as revision 3; only the MCU
''' model is read high byte first regardless of header byte order.
''' </summary>
Public Class clsAppInfoHeaderRev4
    Inherits clsAppInfoHeaderRev3

#Region "Constructor"
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, _
                   oEndianess As IAppInfoHeader.enEndian)
        MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
    End Sub
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, _
                   oTargetPlatform As enTargetPlatformType, _
                   oEndianess As IAppInfoHeader.enEndian)
        MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
    End Sub
#End Region ' Constructor

#Region "Abstract properties"
    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev4
        End Get
    End Property
#End Region ' Abstract properties

#Region "Methods to be implemented by derived classes"

    ''' <summary>
    ''' Unlike revision 3, a big-endian header is not rejected here.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean
        Dim bBigEndian As Boolean = ((Me.Endian = IAppInfoHeader.enEndian.BigEndian))
        Dim bMCUModelEndianIndependend As Boolean = True ' The one of the last revision has it's own code

        Return parseAppHeaderInfo(bBigEndian, bMCUModelEndianIndependend)
    End Function

#End Region ' Methods to be implemented by derived classes

End Class
