''' <summary>
''' One watch found in the device folders by FITFillWatches, keyed in gfWatches by its folder name.
''' </summary>
Public Class clsWatch

    Public DisplayName As String
    Public Key As String
    Public DevicePath As String
    Public LastTransferTime As Date
    Public ProfileSummary As String
    ''' <summary>The active user the watch is assigned to, "" when none.</summary>
    Public UserName As String
    ''' <summary>-1 when no active user has the watch.</summary>
    Public UserID As Long
    ''' <summary>The user's own name for the watch; FITWatchName prefers it to DisplayName.</summary>
    Public UserWatchName As String
    Public RecordsSummary As String

    Public Sub New(ByVal theDisplayName As String, ByVal theKey As String, ByVal theDevicePath As String, ByVal theLastTransferTime As Date, _
                   ByVal theProfileSummary As String, ByVal theUserName As String, ByVal theUserID As Long, ByVal theUserWatchName As String, _
                   ByVal theRecordsSummary As String)
        DisplayName = theDisplayName
        Key = theKey
        DevicePath = theDevicePath
        LastTransferTime = theLastTransferTime
        ProfileSummary = theProfileSummary
        UserName = theUserName
        UserID = theUserID
        UserWatchName = theUserWatchName
        RecordsSummary = theRecordsSummary
    End Sub

End Class
