' Stand-in for the maker's Rei.Fs library, which can't be had: the base of a file-system module,
' with only the members that CarotDAVC calls. A module such as Rei.Fs.WebDAV does the work.
Imports System.IO

<Flags()> _
Public Enum FsAbility
   None = 0
   CanSetLastModifiedTime = 1
   CanSetCreationTime = 2
   CanSetLastAccessTime = 4
   CanSetAttributes = 8
End Enum

Public MustInherit Class FsBase
   ''' <summary>
   ''' Connection group of the module's requests; ResetConnection closes it.
   ''' </summary>
   Public GroupName As String

   Public MustOverride ReadOnly Property Ability() As FsAbility
   Public MustOverride Sub ResetConnection()

   Public MustOverride Function GetInfo(ByVal target As Uri) As ResourceInfo
   Public Function GetInfo(ByVal parent As ResourceId, ByVal name As String) As ResourceInfo
      Return GetInfo(New Uri(parent.Uri, Uri.EscapeDataString(name)))
   End Function

   ''' <summary>
   ''' Element 0 is the target itself, its entries follow.
   ''' </summary>
   Public MustOverride Function GetInfoAndEntries(ByVal target As Uri) As ResourceInfo()

   ''' <summary>
   ''' The entries of a collection only.
   ''' </summary>
   Public Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
      Dim ris() As ResourceInfo = GetInfoAndEntries(id.Uri)
      Dim entries(ris.Length - 2) As ResourceInfo
      Array.Copy(ris, 1, entries, 0, ris.Length - 1)
      Return entries
   End Function

   Public MustOverride Sub Delete(ByVal id As ResourceId)
   Public MustOverride Function CreateCollection(ByVal parent As ResourceId, ByVal name As String) As ReturnedInfo

   ''' <summary>
   ''' A destination of Nothing means the source's own collection, a name of Nothing the source's name.
   ''' </summary>
   Public MustOverride Sub Move(ByVal source As ResourceId, ByVal destination As ResourceId, ByVal name As String, ByVal overwrite As Boolean)
   Public MustOverride Sub Copy(ByVal source As ResourceId, ByVal destination As ResourceId, ByVal name As String, ByVal overwrite As Boolean)

   ''' <summary>
   ''' A length of -1 reads to the end.
   ''' </summary>
   Public MustOverride Function OpenRead(ByVal id As ResourceId, ByVal offset As Long, ByVal length As Long) As Stream
   Public MustOverride Function OpenWrite(ByVal parent As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As Stream

   ''' <summary>
   ''' Called with a stream of OpenWrite after it is closed; returns the new file.
   ''' </summary>
   Public MustOverride Function CloseWrite(ByVal st As Stream) As ReturnedInfo
   Public MustOverride Sub SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties)
End Class

Public Class RemoteResourceNotFoundException : Inherits Exception
   Public Sub New(ByVal target As Uri)
      MyBase.New("Remote resource not found: " + target.ToString)
   End Sub
End Class
