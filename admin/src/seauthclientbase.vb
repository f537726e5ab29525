''' <summary>
''' Abstract base holding connection, debug and reply fields for subclasses, each of which
''' implements Send to return a string result.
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
    ''' Starts as an empty array rather than Nothing.
    ''' </summary>
    Public bytRadiusAttOther() As Byte = {}
    Public MustOverride Function Send(sUserID As String, sPassword As String) As String
End Class
