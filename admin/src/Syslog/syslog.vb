' Holds one syslog message and a UDP client wrapper. Message carries a facility, a severity level
' and text, filled either through its properties or through the three-argument constructor. Helper
' is a UdpClient that exposes the protected Active flag and closes itself on finalization if it is
' still open.
Namespace Syslog

    Public Class Message
        Private _facility As Integer
        Public Property Facility() As Int32
            Get
                Return _facility
            End Get
            Set(ByVal value As Int32)
                _facility = value
            End Set
        End Property
        Private _level As Integer
        Public Property Level() As Int32
            Get
                Return _level
            End Get
            Set(ByVal value As Int32)
                _level = value
            End Set
        End Property
        Private _text As String
        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
            End Set
        End Property
        Public Sub New()
        End Sub
        Public Sub New(ByVal facility As Integer, ByVal level As Integer, ByVal text As String)
            Me._facility = facility
            Me._level = level
            Me._text = text
        End Sub
    End Class

    Public Class Helper
        Inherits System.Net.Sockets.UdpClient
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal ipe As System.Net.IPEndPoint)
            MyBase.New(ipe)
        End Sub
        ''' <summary>
        ''' Closes a socket that is still active when the object is collected without Close; base
        ''' finalization sits in Finally, so it runs even if Close throws.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Try
                If Me.Active Then
                    Me.Close()
                End If
            Finally
                MyBase.Finalize()
            End Try
        End Sub
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return Me.Active
            End Get
        End Property
    End Class
End Namespace
