Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Reads the setting file, Setting.xml in a folder named after the product in the user's
''' application-data folder.
''' </summary>
Public NotInheritable Class XmlSettingManager

   ''' <summary>
   ''' Encrypted parts are EncryptedData elements (W3C XML Encryption, AES-256-CBC) whose key is
   ''' derived from the master password by Rfc2898DeriveBytes with this salt and iteration count.
   ''' </summary>
   Private Shared ReadOnly pSalt As Byte() = System.Text.Encoding.ASCII.GetBytes("CarotDAVC")
   Private Const pIterations As Integer = 10000

   ''' <summary>
   ''' No file gives a new setting. Saved connections of every loaded module read back, because
   ''' the serializer is handed FsManager.FsTypes.
   ''' </summary>
   Public Shared Function LoadSetting(ByVal password As String) As WebDAVClientSetting
      Dim settingpath As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), My.Application.Info.ProductName), "Setting.xml")
      If Not File.Exists(settingpath) Then Return New WebDAVClientSetting

      Dim doc As New XmlDocument
      doc.Load(settingpath)
      ' Each encrypted part is decrypted in place; a password that does not decrypt them is
      ' invalid.
      Dim encrypted() As XmlElement = doc.GetElementsByTagName("EncryptedData", EncryptedXml.XmlEncNamespaceUrl).Cast(Of XmlElement).ToArray
      If encrypted.Length > 0 Then
         If password Is Nothing Then Throw New MasterPasswordException(False)
         Dim exml As New EncryptedXml(doc)
         Using aes As Aes = Aes.Create
            aes.Key = New Rfc2898DeriveBytes(password, pSalt, pIterations).GetBytes(32)
            For Each el As XmlElement In encrypted
               Dim ed As New EncryptedData
               ed.LoadXml(el)
               Try
                  exml.ReplaceData(el, exml.DecryptData(ed, aes))
               Catch ex As Exception When TypeOf ex Is CryptographicException OrElse TypeOf ex Is XmlException
                  Throw New MasterPasswordException(True)
               End Try
            Next
         End Using
      End If

      Dim serializer As New XmlSerializer(GetType(WebDAVClientSetting), FsManager.FsTypes)
      Dim setting As WebDAVClientSetting = DirectCast(serializer.Deserialize(New XmlNodeReader(doc)), WebDAVClientSetting)
      setting.MasterPassword = password
      Return setting
   End Function

   Private Sub New()
   End Sub
End Class
