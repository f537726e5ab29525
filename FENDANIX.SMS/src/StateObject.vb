Imports System.Net.Sockets
Imports System.IO


''' <summary>
''' This class defines the state information while receiving data from the network.
''' </summary>
Friend Class StateObject
	''' <summary>
	''' The socket associated with the state.
	''' </summary>
	Public workSocket As Socket = Nothing

	''' <summary>
	''' Size of the receive buffer.
	''' </summary>
	Public Const BUFFER_SIZE As Integer = 1024
	''' <summary>
	''' The receive buffer.
	''' </summary>
       Public buffer(BUFFER_SIZE - 1) As Byte

	''' <summary>
	''' Stream associated with the <see cref="workSocket"/> socket.
	''' </summary>
	Public networkStream As Stream

	''' <summary>
	''' The memory stream that is filled while receiving fragments from a network.
	''' </summary>
	Public stream As New MemoryStream()
End Class ' StateObject
