' Stand-in for the maker's WebDAV module of Rei.Fs, which can't be had: the saved settings of a
' WebDAV connection, found by FsManager.LoadFs through TypeName and TryCreate.

Public Class WebDAVConnectionSetting : Inherits ConnectionSettingBase
   Public Shared ReadOnly Property TypeName() As String
      Get
         Return "WebDAV"
      End Get
   End Property

   ''' <summary>
   ''' Takes http and https URIs and refuses the rest.
   ''' </summary>
   Public Shared Function TryCreate(ByVal target As Uri, ByRef setting As ConnectionSettingBase) As Boolean
      If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps Then Return False
      setting = New WebDAVConnectionSetting With {.TargetUri = target, .Name = target.AbsoluteUri}
      Return True
   End Function

   Public Overrides Function GetClient() As FsBase
      Return New WebDAVClient(TargetUri)
   End Function
End Class
