''' <summary>
''' Abstract base whose public fields hold server, timeout, debug and reply settings; derived
''' classes implement Send to authenticate a user ID and password, returning a string.
''' </summary>
Public MustInherit Class seauthclientbase
    Public sServerAddress As String
    Public iPort As Integer
    Public iTimeout As Integer
    Public sPassState As String
    Public bDebug As Boolean
    Public sDebugFile As String
    Public sState As String
    Public sReplyMessage As String
    Public bHideEntryBox As Boolean
    ''' <summary>
    ''' New Byte(-1) makes a zero-length array, so the field starts empty rather than Nothing.
    ''' </summary>
    Public bytRadiusAttOther As Byte() = New Byte(-1) {}

    Public MustOverride Function Send(sUserID As String, sPassword As String) As String
End Class
