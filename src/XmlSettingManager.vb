Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Reads the setting file, Setting.xml in a folder named after the product in the user's
''' application-data folder.
''' </summary>
Public NotInheritable Class XmlSettingManager

   ''' <summary>
   ''' No file gives a new setting. Saved connections of every loaded module read back, because
   ''' the serializer is handed FsManager.FsTypes.
   ''' </summary>
   Public Shared Function LoadSetting(ByVal password As String) As WebDAVClientSetting
      Dim product As String = DirectCast(System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
      Dim settingpath As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), product), "Setting.xml")
      If Not File.Exists(settingpath) Then Return New WebDAVClientSetting

      Dim serializer As New XmlSerializer(GetType(WebDAVClientSetting), FsManager.FsTypes)
      Using sr As New StreamReader(settingpath)
         Return DirectCast(serializer.Deserialize(sr), WebDAVClientSetting)
      End Using
   End Function

   Private Sub New()
   End Sub
End Class
