Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml

''' <summary>
''' The master password of the setting file, and the version check.
''' </summary>
Public Class StartTests

   ''' <summary>
   ''' A setting file whose ConnectionSettings element is encrypted by the README's scheme.
   ''' </summary>
   Private Shared Function EncryptedSetting(ByVal password As String) As String
      ' The ConnectionSettings element is encrypted whole and swapped in place for an
      ' EncryptedData element of element type, so only the correct password restores the
      ' connection named secret.
      Dim doc As New XmlDocument
      doc.LoadXml("<WebDAVClientSetting xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><ConnectionSettings>" +
         "<ConnectionSettingBase xsi:type=""WebDAVConnectionSetting""><Name>secret</Name><TargetUri>http://127.0.0.1:1/</TargetUri></ConnectionSettingBase>" +
         "</ConnectionSettings></WebDAVClientSetting>")
      Dim el As XmlElement = DirectCast(doc.GetElementsByTagName("ConnectionSettings")(0), XmlElement)
      Using aes As Aes = Aes.Create
         ' The AES-256 key is 32 bytes from Rfc2898DeriveBytes: the password, the ASCII salt
         ' "CarotDAVC" and 10000 iterations.
         aes.Key = New Rfc2898DeriveBytes(password, Text.Encoding.ASCII.GetBytes("CarotDAVC"), 10000).GetBytes(32)
         Dim ed As New EncryptedData With {.Type = EncryptedXml.XmlEncElementUrl, .EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncAES256Url)}
         ed.CipherData.CipherValue = New EncryptedXml().EncryptData(el, aes, False)
         EncryptedXml.ReplaceElement(el, ed, False)
      End Using
      Dim config As String = Runner.NewFolder()
      Runner.WriteSetting(config, doc.OuterXml)
      Return config
   End Function

   <Fact()> _
   Public Sub MasterPasswordFromOptionLoadsEncryptedConnections()
      ' -p supplies the password up front; the settings command then lists the decrypted
      ' connection as a tab-prefixed line.
      Dim r As Runner.Result = Runner.Run("-n -p pass1", "settings" + vbLf + "quit" + vbLf, config:=EncryptedSetting("pass1"))
      Assert.Equal(0, r.ExitCode)
      Assert.Contains(vbTab + "secret" + vbLf, r.Output)
   End Sub

   <Fact()> _
   Public Sub MasterPasswordIsAskedAgainUntilRightOrEmpty()
      Dim config As String = EncryptedSetting("pass1")
      ' The first answer is wrong and the second right; each prompt has no newline, so two prompts
      ' run straight into the CarotDAV> prompt.
      Dim r As Runner.Result = Runner.Run("-n", "wrong" + vbLf + "pass1" + vbLf + "settings" + vbLf + "quit" + vbLf, config:=config)
      Assert.Equal("Cannot read setting file. Need master password." + vbLf + "Cannot read setting file. Incorrect master password." + vbLf, r.Error)
      Assert.StartsWith("Enter master password:Enter master password:CarotDAV>", r.Output)
      Assert.Contains(vbTab + "secret" + vbLf, r.Output)
      Assert.Equal(0, r.ExitCode)

      ' An empty password line makes the program give up with exit code 1 after a single prompt,
      ' before quit is read.
      r = Runner.Run("-n", vbLf + "quit" + vbLf, config:=config)
      Assert.Equal(1, r.ExitCode)
      Assert.Equal("Enter master password:", r.Output)
   End Sub

   ''' <summary>
   ''' Runs the program without -n, its http_proxy pointing at a listener that answers version.
   ''' </summary>
   Private Shared Function RunWithVersionFile(ByVal version As String) As Runner.Result
      ' Port 0 lets the system pick a free port, and this listener serves exactly one connection.
      Dim listener As New TcpListener(IPAddress.Loopback, 0)
      listener.Start()
      Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
      Dim requested As String = Nothing
      Dim server As Threading.Tasks.Task = Threading.Tasks.Task.Run(
         Sub()
            Using c As TcpClient = listener.AcceptTcpClient(), st As NetworkStream = c.GetStream()
               Dim reader As New StreamReader(st)
               requested = reader.ReadLine()
               ' Header lines are skipped up to the blank line; in VB a Nothing string compares
               ' equal to "", so the loop also ends at end of stream.
               Do While reader.ReadLine() <> ""
               Loop
               Dim answer() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" + vbCrLf + "Content-Length: " + version.Length.ToString + vbCrLf + "Connection: close" + vbCrLf + vbCrLf + version)
               st.Write(answer, 0, answer.Length)
            End Using
         End Sub)
      ' Empty args omit -n, so the version check runs; going through the proxy, the request line
      ' carries the absolute URI asserted below.
      Dim r As Runner.Result = Runner.Run("", "quit" + vbLf, proxy:="http://127.0.0.1:" + port.ToString + "/")
      server.Wait(10000)
      listener.Stop()
      Assert.StartsWith("GET http://updates.example/carotdav.version.txt ", requested)
      Return r
   End Function

   <Fact()> _
   Public Sub VersionCheckReportsOnlyANewerVersion()
      Assert.Equal("****** Version 99.0.0 Available ******" + vbLf, RunWithVersionFile("99.0.0").Error)
      ' A lower version such as 0.9.0 leaves stderr empty.
      Assert.Equal("", RunWithVersionFile("0.9.0").Error)
   End Sub
End Class
