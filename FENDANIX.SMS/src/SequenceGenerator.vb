''' <summary>
''' Hands out sequence numbers under one shared lock. Counter starts from a random value on first
''' use, increments before it returns, and wraps from Int32.MaxValue back to 1, so it returns values
''' from 1 through Int32.MaxValue and never 0. ByteCounter works the same way over 1 through 255,
''' sharing both the lock and the Random instance.
''' </summary>
Friend Class SequenceGenerator
    Dim Shared locker As Object = New Object
    Dim Shared _counter As UInt32 = 0
    Dim Shared _byte_counter As Byte = 0
    Shared rnd As New Random

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Counter() As UInt32
        Get
            SyncLock locker
                If _counter = 0 Then
                    _counter = Convert.ToUInt32(rnd.Next(0, Int32.MaxValue))
                End If
                If _counter = Int32.MaxValue Then
                    _counter = 0
                End If
                _counter += CType(1, UInt32)
                Return _counter
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property ByteCounter() As Byte
        Get
            SyncLock locker
                If _byte_counter = 0 Then
                    _byte_counter = Convert.ToByte(rnd.Next(0, 255))
                End If
                If _byte_counter = 255 Then
                    _byte_counter = 0
                End If
                _byte_counter += CByte(1)
                Return _byte_counter
            End SyncLock
        End Get
    End Property

End Class
