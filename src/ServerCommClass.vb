Imports System.Net.Sockets
Imports System.IO
Imports System.Text

Namespace ChatServer
Partial Public Class ServerCommClass
  Dim ClsSocket As Socket
  Dim MainForm As Form1
  Dim ClsStream As NetworkStream
  Dim ClsReader As StreamReader
  Dim ClsWriter As StreamWriter
  Dim ClientName As String

  Public Sub New(ByVal ComSocket As Socket, ByVal MForm As Form1)
    ClsSocket = ComSocket
    MainForm = MForm
    ClsStream = New NetworkStream(ClsSocket)
    ClsReader = New StreamReader(ClsStream, Encoding.UTF8)
    ClsWriter = New StreamWriter(ClsStream, Encoding.UTF8)
    'IMPORTANTE!!! When auto flush is true, every write operation to stream
    'will complete it, making it ready to be read for clients
    ClsWriter.AutoFlush = True
    'IMPORTANTE!!! NewLine MUST be set to "\r\n", so the WPF client StreamReader
    'ReadLine() method waits for the "\r\n" string to mark end of line and return
    'the string
    ClsWriter.NewLine = vbCrLf

    Dim NewThread As System.Threading.Thread

    SyncLock ClientList.SyncRoot
      ClientList.Add(Me)
    End SyncLock

    ' The number is the list size after adding, so the third client gets "addr:3"; names can
    ' repeat once a client leaves.
    ClientName = String.Format("{0}:{1}", CType(ClsSocket.RemoteEndPoint, System.Net.IPEndPoint).Address, ClientList.Count)

    NewThread = New System.Threading.Thread(AddressOf ReceiveThread)
    ' Background, so this receive thread never keeps the process alive on exit.
    NewThread.IsBackground = True
    NewThread.Start()
  End Sub

  Public Sub Send(ByVal s As String)
    ClsWriter.WriteLine(s)
  End Sub

  Private Sub CloseClient()
    SyncLock ClientList.SyncRoot
      ClientList.Remove(Me)
    End SyncLock
    ' Shutting down sending first lets the client's reader reach end of stream.
    ClsSocket.Shutdown(SocketShutdown.Send)
    ClsSocket.Close()
  End Sub
End Class

End Namespace
