Namespace MPLicense
Partial Public Class Config

#Region "Enumerations"
  ''' <summary>
  ''' Whether or not to include certain items when syncing Google Calendar
  ''' </summary>
  ''' <remarks>
  ''' This can probably be expanded quite a bit in the future.
  ''' </remarks>
  <Flags>
  Public Enum GoogleSyncIncludes
    None = 0
    Phones = 1
    Email = 2
    ApptNotes = 4
    ConsultType = 8
    ReferralQty = 16
  End Enum

  ''' <summary>
  ''' Metadata class used to get short descriptions for enumeration values.
  ''' </summary>
  Public Class GoogleSyncIncludesMetaData
    Public Shared Descriptions As String()
    Public Shared Values As Config.GoogleSyncIncludes()

    ''' <summary>
    ''' Gets the description of the value passed to this function.
    ''' </summary>
    Public Shared Function GetDescription(ByVal enumValue As Config.GoogleSyncIncludes) As String
      Return Descriptions(Array.IndexOf(Values, enumValue))
    End Function

    Shared Sub New()
      ReDim Values(5)
      Values(0) = GoogleSyncIncludes.None
      Values(1) = GoogleSyncIncludes.Phones
      Values(2) = GoogleSyncIncludes.Email
      Values(3) = GoogleSyncIncludes.ApptNotes
      Values(4) = GoogleSyncIncludes.ConsultType
      Values(5) = GoogleSyncIncludes.ReferralQty


      ReDim Descriptions(5)
      Descriptions(0) = "None"
      Descriptions(1) = "Phone Numbers"
      Descriptions(2) = "Email"
      Descriptions(3) = "Appointment Notes"
      Descriptions(4) = "Consult Type (Surgery/Clinic)"
      Descriptions(5) = "Referral Qty"
    End Sub

    Public Sub New()
    End Sub

  End Class

#End Region 'Enumerations

End Class 'Config
End Namespace
