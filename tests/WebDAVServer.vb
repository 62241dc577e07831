Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' rclone serve webdav over a temporary folder, at 127.0.0.1 on a free port, for the tests of
''' one class.
''' </summary>
Public Class WebDAVServer : Implements IDisposable
   Public ReadOnly Root As String = Runner.NewFolder()
   Public ReadOnly Port As Integer = FreePort()
   Private ReadOnly pProcess As Process

   Public Shared Function FreePort() As Integer
      Dim l As New TcpListener(IPAddress.Loopback, 0)
      l.Start()
      Dim port As Integer = DirectCast(l.LocalEndpoint, IPEndPoint).Port
      l.Stop()
      Return port
   End Function

   Public Sub New()
      Dim psi As New ProcessStartInfo("rclone", String.Format("serve webdav ""{0}"" --addr 127.0.0.1:{1} --dir-cache-time 0s", Root, Port))
      psi.UseShellExecute = False
      psi.RedirectStandardError = True
      pProcess = Process.Start(psi)
      pProcess.BeginErrorReadLine()
      For i As Integer = 1 To 100
         Try
            Using c As New TcpClient("127.0.0.1", Port)
               Exit Sub
            End Using
         Catch ex As SocketException
            Threading.Thread.Sleep(100)
         End Try
      Next
      Throw New Exception("rclone serve webdav did not start")
   End Sub

   ''' <summary>
   ''' A new served folder of the test's own, and its URI.
   ''' </summary>
   Public Function NewCollection(ByRef folder As String) As String
      Dim name As String = Guid.NewGuid.ToString("N")
      folder = Path.Combine(Root, name)
      Directory.CreateDirectory(folder)
      Return String.Format("http://127.0.0.1:{0}/{1}/", Port, name)
   End Function

   Public Sub Dispose() Implements IDisposable.Dispose
      pProcess.Kill()
      pProcess.WaitForExit()
   End Sub
End Class
