' Stand-in for the maker's Rei.Fs library, which can't be had: what a module returns of a
' remote resource, and the properties that the program hands to it.

Public Class ReturnedInfo
End Class

Public Class ResourceId : Inherits ReturnedInfo
   ''' <summary>
   ''' A collection's ends in '/'.
   ''' </summary>
   Public ReadOnly Uri As Uri

   Public Sub New(ByVal u As Uri)
      Uri = u
   End Sub
End Class

Public Class ResourceInfo : Inherits ReturnedInfo
   Public Id As ResourceId
   Public IsCollection As Boolean
   ''' <summary>
   ''' -1 when unknown.
   ''' </summary>
   Public Size As Long = -1
   ''' <summary>
   ''' Nothing when unknown.
   ''' </summary>
   Public LastModifiedTime As Date
   Public CreationTime As Date
   Public LastAccessTime As Date
   Public Properties As New List(Of ResourceProperty)
End Class

Public Class ResourceProperty
   Public Name As String
   Public Value As String
End Class

''' <summary>
''' A time of Nothing or attributes of -1 leave that value as it is.
''' </summary>
Public Class ResourceProperties
   Public LastModifiedTime As Date
   Public CreationTime As Date
   Public LastAccessTime As Date
   Public Attributes As Integer

   Public Sub New(ByVal lastmodifiedtime As Date, ByVal creationtime As Date, ByVal lastaccesstime As Date, ByVal attributes As Integer)
      Me.LastModifiedTime = lastmodifiedtime
      Me.CreationTime = creationtime
      Me.LastAccessTime = lastaccesstime
      Me.Attributes = attributes
   End Sub

   Public ReadOnly Property NeedUpdate() As Boolean
      Get
         Return LastModifiedTime <> Nothing OrElse CreationTime <> Nothing OrElse LastAccessTime <> Nothing OrElse Attributes <> -1
      End Get
   End Property
End Class
