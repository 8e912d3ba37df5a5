''' <summary>
''' One row that the job reads: an app config row, a notification joined with its recipient, or a
''' company member's device ID. Each property is filled from the column of its name.
''' </summary>
Public Class GetMobileNotificationMessageResultDTO
    Public Property CAPP_TYPE As String
    Public Property CAPP_ID As String
    Public Property CTOKEN_ID As String
    Public Property CMESSAGE_ID As String
    Public Property CRECIPIENT_TYPE As String
    Public Property CFCM_ID As String
    Public Property CTITLE As String
    Public Property CMESSAGE As String
    Public Property CMESSAGE_GROUP As String
    Public Property CMESSAGE_REF_ID As String
End Class
