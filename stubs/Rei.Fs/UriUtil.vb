' Stand-in for the maker's Rei.Fs library, which can't be had: helpers over remote URIs, and
' the setting of a local file's times.

Public NotInheritable Class UriUtil
   ''' <summary>
   ''' The unescaped last name, without a trailing '/'.
   ''' </summary>
   Public Shared Function GetLastName(ByVal u As Uri) As String
      Dim p As String = u.AbsolutePath.TrimEnd("/"c)
      Return Uri.UnescapeDataString(p.Substring(p.LastIndexOf("/"c) + 1))
   End Function

   ''' <summary>
   ''' The parent collection, ending in '/'.
   ''' </summary>
   Public Shared Function GetParent(ByVal u As Uri) As Uri
      Return New Uri(u, If(EndWithSlash(u), "..", "."))
   End Function

   Public Shared Function EndWithSlash(ByVal u As Uri) As Boolean
      Return u.AbsolutePath.EndsWith("/")
   End Function

   Private Sub New()
   End Sub
End Class

Namespace IO
   Public NotInheritable Class FileSystem
      ''' <summary>
      ''' Sets the times of a local file or directory; a time that is Nothing stays as it is.
      ''' </summary>
      Public Shared Sub SetFileTime(ByVal path As String, ByVal creationtime As Date, ByVal lastaccesstime As Date, ByVal lastwritetime As Date)
         If System.IO.Directory.Exists(path) Then
            If creationtime <> Nothing Then System.IO.Directory.SetCreationTime(path, creationtime)
            If lastaccesstime <> Nothing Then System.IO.Directory.SetLastAccessTime(path, lastaccesstime)
            If lastwritetime <> Nothing Then System.IO.Directory.SetLastWriteTime(path, lastwritetime)
         Else
            If creationtime <> Nothing Then System.IO.File.SetCreationTime(path, creationtime)
            If lastaccesstime <> Nothing Then System.IO.File.SetLastAccessTime(path, lastaccesstime)
            If lastwritetime <> Nothing Then System.IO.File.SetLastWriteTime(path, lastwritetime)
         End If
      End Sub

      Private Sub New()
      End Sub
   End Class
End Namespace
