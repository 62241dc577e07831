' Stand-in for the maker's Rei.Fs library, which can't be had: the saved settings of one
' connection, serialized by XmlSerializer inside WebDAVClientSetting.ConnectionSettings.

Public MustInherit Class ConnectionSettingBase
   Public Name As String
   Public AutoSplit As Boolean
   Public UseEncryption As Boolean

   <System.Xml.Serialization.XmlIgnore()> _
   Public TargetUri As Uri

   ''' <summary>
   ''' System.Uri has no parameterless constructor, so the saved form is its text.
   ''' </summary>
   <System.Xml.Serialization.XmlElement("TargetUri")> _
   Public Property TargetUriText() As String
      Get
         If TargetUri Is Nothing Then Return Nothing
         Return TargetUri.OriginalString
      End Get
      Set(ByVal value As String)
         If value Is Nothing Then TargetUri = Nothing Else TargetUri = New Uri(value)
      End Set
   End Property

   Public MustOverride Function GetClient() As FsBase

   ''' <summary>
   ''' Drops what a module keeps of a connection between clients; the base keeps nothing.
   ''' </summary>
   Public Overridable Sub Reset()
   End Sub
End Class
