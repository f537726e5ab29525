' Event data pairing an error description with the exception behind it; the constructor sets both
' without checks, so either may be Nothing.
Imports System



Public Class SmppClientErrorEventArgs
    Inherits EventArgs

    Public Property Comment() As String
        Get
            Return m_Comment
        End Get
        Set
            m_Comment = Value
        End Set
    End Property
    Private m_Comment As String

    Public Property Exception() As Exception
        Get
            Return m_Exception
        End Get
        Set
            m_Exception = Value
        End Set
    End Property
    Private m_Exception As Exception


    Public Sub New(ByVal comment As String, ByVal ex As Exception)
        Me.Comment = comment
        ' Inside this class, Exception names the property, not the System type.
        Exception = ex
    End Sub

End Class
