''' <summary>
''' One per connection; buffer(1024) holds 1025 bytes, since VB declares upper bounds.
''' </summary>
Public Class StateObject
    ' Client  socket.
    Public workSocket As System.Net.Sockets.Socket = Nothing
    ' Size of receive buffer.
    Public buffer(1024) As Byte
    ' Received data string.
    Public sb As New System.Text.StringBuilder


End Class 'StateObject

Public Class WaitFlgObject
    Public Flg As Integer = 0
End Class
