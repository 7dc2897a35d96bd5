' One packet as a client, operator or web operator program sends it: its own connection to the
' server, kept open for what the server pushes back to it.
Public Class Peer
    Inherits TcpClient

    Private pending As String = ""

    Public Sub New(ByVal packet As String)
        MyBase.New("127.0.0.1", 9012)
        ReceiveTimeout = 10000
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(packet)
        GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ' The next packet pushed to this connection; with a key, the next one with that Key.
    Public Function Reply(Optional ByVal key As String = Nothing) As XElement
        Dim buffer(65535) As Byte
        Do
            Dim size As Integer = pending.IndexOf("</Msg>") + 6
            If size > 5 Then
                Reply = XElement.Parse(pending.Substring(0, size))
                pending = pending.Substring(size)
                If key Is Nothing OrElse Reply.<Key>.Value = key Then Return Reply
            Else
                Dim count As Integer = GetStream().Read(buffer, 0, buffer.Length)
                If count = 0 Then Throw New IOException("The server closed the connection.")
                pending &= Encoding.UTF8.GetString(buffer, 0, count)
            End If
        Loop
    End Function

    ' Whether a packet with this Key comes within a short while.
    Public Function Gets(ByVal key As String) As Boolean
        ReceiveTimeout = 500
        Try
            Reply(key)
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function
End Class
