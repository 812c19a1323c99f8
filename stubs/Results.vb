' Stand-in for the maker's GarroVik.Communication library (not available): result codes, product
' variant names and the settings reader. Simulated devices; no real hardware.
Imports System.Configuration

Namespace GarroVik.Communication

   ''' <summary>Result of a device call: 0 means no error, negative values are errors.</summary>
   Public Enum ECommunicationError As Integer
      OK = 0 : NoError = 0 : None = 0
      GeneralError = -1 : NoDevice = -2 : Refused = -3 : OutOfRange = -4 : VerifyFailed = -5
   End Enum

   Public Structure SCommunicationError
      Public ReadOnly Code As ECommunicationError

      Public Sub New(eCode As ECommunicationError)
         Code = eCode
      End Sub

      Public ReadOnly Property IsError As Boolean
         Get
            Return Code < 0
         End Get
      End Property

      Public Shared Operator <(oResult As SCommunicationError, iValue As Integer) As Boolean
         Return CInt(oResult.Code) < iValue
      End Operator

      Public Shared Operator >(oResult As SCommunicationError, iValue As Integer) As Boolean
         Return CInt(oResult.Code) > iValue
      End Operator

      Public Shared Widening Operator CType(oResult As SCommunicationError) As Integer
         Return CInt(oResult.Code)
      End Operator

      Public Overrides Function ToString() As String
         Return Code.ToString()
      End Function
   End Structure

   ''' <summary>Product variant number as kept in image headers.</summary>
   Public Enum enInternalProductVariant As Integer
      Standard = 0
   End Enum

   Public Class clsProductVariant
      ''' <summary>Name of a product variant: product number in hex and the variant's name or number,
      ''' e.g. "0x0407-Standard" or "0x0407-V3".</summary>
      Public Shared Function GetProductVariantAsString(iProductType As Integer, eVariant As enInternalProductVariant) As String
         Dim strVariant As String = If([Enum].IsDefined(GetType(enInternalProductVariant), eVariant), eVariant.ToString(), "V" & CInt(eVariant).ToString())
         Return "0x" & iProductType.ToString("X4") & "-" & strVariant
      End Function
   End Class

   Namespace Utilities
      Public Class clsSettings
         Public Enum ESettingsSectionGroup
            applicationSettings
         End Enum

         ''' <summary>The named setting of the settings object given, or the default when it is
         ''' missing or empty. bCreateIfMissing is accepted and not used (the stand-in writes no
         ''' configuration).</summary>
         Public Shared Function getConfigBoolean(oSettings As ApplicationSettingsBase, eGroup As ESettingsSectionGroup, strKey As String, bDefault As Boolean, bCreateIfMissing As Boolean) As Boolean
            If oSettings Is Nothing Then Return bDefault
            Try
               Dim oValue As Object = oSettings(strKey)
               If oValue Is Nothing OrElse TypeOf oValue Is String AndAlso CStr(oValue) = "" Then Return bDefault
               Return CBool(oValue)
            Catch ex As SettingsPropertyNotFoundException
               Return bDefault
            Catch ex As InvalidCastException
               Return bDefault
            End Try
         End Function
      End Class
   End Namespace

End Namespace
