' Stand-in for the maker's WebDAV module of Rei.Fs, which can't be had: a client that does the
' work with HttpWebRequest and the methods of RFC 4918.
Imports System.IO
Imports System.Net
Imports System.Xml

Public Class WebDAVClient : Inherits FsBase
   Private ReadOnly pTarget As Uri
   Private ReadOnly pWriting As New Dictionary(Of Stream, HttpWebRequest)

   Public Sub New(ByVal target As Uri)
      pTarget = target
   End Sub

   ''' <summary>
   ''' A plain WebDAV server takes no times or attributes from a client.
   ''' </summary>
   Public Overrides ReadOnly Property Ability() As FsAbility
      Get
         Return FsAbility.None
      End Get
   End Property

   Public Overrides Sub SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties)
   End Sub

   Public Overrides Sub ResetConnection()
      ServicePointManager.FindServicePoint(pTarget).CloseConnectionGroup(GroupName)
   End Sub

   Private Function CreateRequest(ByVal method As String, ByVal target As Uri) As HttpWebRequest
      Dim req As HttpWebRequest = DirectCast(WebRequest.Create(target), HttpWebRequest)
      req.Method = method
      req.ConnectionGroupName = GroupName
      Return req
   End Function

   ''' <summary>
   ''' 404 becomes RemoteResourceNotFoundException; other failures throw as they are.
   ''' </summary>
   Private Function GetResponse(ByVal req As HttpWebRequest) As HttpWebResponse
      Try
         Return DirectCast(req.GetResponse(), HttpWebResponse)
      Catch ex As WebException When ex.Response IsNot Nothing AndAlso DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
         ex.Response.Close()
         Throw New RemoteResourceNotFoundException(req.RequestUri)
      End Try
   End Function

   Private Sub Send(ByVal method As String, ByVal target As Uri, Optional ByVal destination As Uri = Nothing, Optional ByVal overwrite As Boolean = False)
      Dim req As HttpWebRequest = CreateRequest(method, target)
      If destination IsNot Nothing Then
         req.Headers("Destination") = destination.AbsoluteUri
         req.Headers("Overwrite") = If(overwrite, "T", "F")
      End If
      ' with no length set, Mono writes the headers late and an early 204 closes the connection under them
      req.ContentLength = 0
      GetResponse(req).Close()
   End Sub

   ''' <summary>
   ''' PROPFIND with the given depth; the target comes first.
   ''' </summary>
   Private Function PropFind(ByVal target As Uri, ByVal depth As String) As ResourceInfo()
      Dim req As HttpWebRequest = CreateRequest("PROPFIND", target)
      req.Headers("Depth") = depth
      req.ContentLength = 0
      Dim doc As New XmlDocument
      Using resp As HttpWebResponse = GetResponse(req)
         doc.Load(resp.GetResponseStream)
      End Using
      Dim ns As New XmlNamespaceManager(doc.NameTable)
      ns.AddNamespace("D", "DAV:")

      Dim ris As New List(Of ResourceInfo)
      For Each response As XmlElement In doc.SelectNodes("/D:multistatus/D:response", ns)
         Dim ri As New ResourceInfo
         Dim u As New Uri(target, response.SelectSingleNode("D:href", ns).InnerText)
         For Each prop As XmlElement In response.SelectNodes("D:propstat[contains(D:status, ' 200 ')]/D:prop/*", ns)
            ri.Properties.Add(New ResourceProperty With {.Name = prop.NamespaceURI + prop.LocalName, .Value = prop.InnerText})
            If prop.NamespaceURI <> "DAV:" Then Continue For
            Select Case prop.LocalName
               Case "resourcetype"
                  ri.IsCollection = prop.SelectSingleNode("D:collection", ns) IsNot Nothing
               Case "getcontentlength"
                  ri.Size = Long.Parse(prop.InnerText)
               Case "getlastmodified"
                  ri.LastModifiedTime = Date.Parse(prop.InnerText, Globalization.CultureInfo.InvariantCulture)
               Case "creationdate"
                  ri.CreationTime = Date.Parse(prop.InnerText, Globalization.CultureInfo.InvariantCulture)
            End Select
         Next
         If ri.IsCollection AndAlso Not UriUtil.EndWithSlash(u) Then u = New Uri(u.AbsoluteUri + "/")
         ri.Id = New ResourceId(u)
         ris.Add(ri)
      Next
      Return ris.ToArray
   End Function

   Public Overrides Function GetInfo(ByVal target As Uri) As ResourceInfo
      Return PropFind(target, "0")(0)
   End Function

   Public Overrides Function GetInfoAndEntries(ByVal target As Uri) As ResourceInfo()
      Return PropFind(target, "1")
   End Function

   Public Overrides Sub Delete(ByVal id As ResourceId)
      Send("DELETE", id.Uri)
   End Sub

   Public Overrides Function CreateCollection(ByVal parent As ResourceId, ByVal name As String) As ReturnedInfo
      Dim u As New Uri(parent.Uri, Uri.EscapeDataString(name) + "/")
      Send("MKCOL", u)
      Return New ResourceId(u)
   End Function

   Private Function DestinationUri(ByVal source As ResourceId, ByVal parent As ResourceId, ByVal name As String) As Uri
      Dim p As Uri = If(parent Is Nothing, UriUtil.GetParent(source.Uri), parent.Uri)
      Dim n As String = Uri.EscapeDataString(If(name, UriUtil.GetLastName(source.Uri)))
      Return New Uri(p, If(UriUtil.EndWithSlash(source.Uri), n + "/", n))
   End Function

   Public Overrides Sub Move(ByVal source As ResourceId, ByVal destination As ResourceId, ByVal name As String, ByVal overwrite As Boolean)
      Send("MOVE", source.Uri, DestinationUri(source, destination, name), overwrite)
   End Sub

   Public Overrides Sub Copy(ByVal source As ResourceId, ByVal destination As ResourceId, ByVal name As String, ByVal overwrite As Boolean)
      Send("COPY", source.Uri, DestinationUri(source, destination, name), overwrite)
   End Sub

   Public Overrides Function OpenRead(ByVal id As ResourceId, ByVal offset As Long, ByVal length As Long) As Stream
      Dim req As HttpWebRequest = CreateRequest("GET", id.Uri)
      If length >= 0 Then
         req.AddRange(offset, offset + length - 1)
      ElseIf offset > 0 Then
         req.AddRange(offset)
      End If
      Return GetResponse(req).GetResponseStream
   End Function

   ''' <summary>
   ''' The PUT is streamed; CloseWrite reads its answer.
   ''' </summary>
   Public Overrides Function OpenWrite(ByVal parent As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As Stream
      Dim req As HttpWebRequest = CreateRequest("PUT", New Uri(parent.Uri, Uri.EscapeDataString(name)))
      req.AllowWriteStreamBuffering = False
      If length >= 0 Then req.ContentLength = length Else req.SendChunked = True
      Dim st As Stream = req.GetRequestStream
      pWriting.Add(st, req)
      Return st
   End Function

   Public Overrides Function CloseWrite(ByVal st As Stream) As ReturnedInfo
      Dim req As HttpWebRequest = pWriting(st)
      pWriting.Remove(st)
      GetResponse(req).Close()
      Return New ResourceId(req.RequestUri)
   End Function
End Class
