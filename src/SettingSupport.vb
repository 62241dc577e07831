' Compares settings objects by their field values through reflection, so code can tell whether two
' instances hold the same data. IsSameContents relies on IsSameType and calls itself on the items
' of collection fields.
Imports System.Reflection

Public NotInheritable Class SettingSupport
   ''' <summary>
   ''' True for two nulls, False when only one is null; otherwise the exact runtime types must
   ''' match, so a subclass never equals its base.
   ''' </summary>
   Public Shared Function IsSameType(ByVal object1 As Object, ByVal object2 As Object) As Boolean
      If object1 Is Nothing Then Return object2 Is Nothing
      If object2 Is Nothing Then Return False
      Return object1.GetType Is object2.GetType
   End Function

   ''' <summary>
   ''' Only fields are read, so a property counts only through its backing field. includenonpublic
   ''' adds non-public instance fields at every recursion level.
   ''' </summary>
   Public Shared Function IsSameContents(ByVal object1 As Object, ByVal object2 As Object, ByVal includenonpublic As Boolean) As Boolean
      If Object.ReferenceEquals(object1, object2) Then Return True
      If Not IsSameType(object1, object2) Then Return False
      ' Numbers and strings, such as collection items, hold no public fields, so they compare by value.
      If object1.GetType.IsPrimitive OrElse TypeOf object1 Is String Then Return object1.Equals(object2)
      Dim bfs As BindingFlags
      bfs = BindingFlags.Instance Or BindingFlags.Public
      If includenonpublic Then bfs = bfs Or BindingFlags.NonPublic
      Dim fis() As FieldInfo = object1.GetType.GetFields(bfs)

      ' The first pass does the cheap checks, nulls and primitive or enum values, before any
      ' collection is walked.
      For Each fi As FieldInfo In fis
         Dim v As Object = fi.GetValue(object1)
         If v Is Nothing Then
            If fi.GetValue(object2) IsNot Nothing Then Return False
         Else
            If fi.FieldType.IsPrimitive OrElse fi.FieldType.IsEnum Then
               If Not v.Equals(fi.GetValue(object2)) Then Return False
            End If
         End If
      Next

      For Each fi As FieldInfo In fis
         Dim ov1 As Object = fi.GetValue(object1)
         Dim ov2 As Object = fi.GetValue(object2)
         ' A null here was already matched against object2 in the first pass.
         If ov1 Is Nothing Then Continue For
         If fi.FieldType.IsPrimitive Then Continue For
         If fi.FieldType.IsEnum Then Continue For

         ' A shared reference needs no further comparison.
         If Not fi.FieldType.IsValueType AndAlso Object.ReferenceEquals(ov1, ov2) Then Continue For
         If TypeOf ov1 Is System.Collections.ICollection Then
            If ov2 Is Nothing Then Return False
            Dim col1 As System.Collections.ICollection = DirectCast(ov1, System.Collections.ICollection)
            Dim col2 As System.Collections.ICollection = DirectCast(ov2, System.Collections.ICollection)

            ' e.g. lists {1,2} and {1,3}: the counts match, then items pair up in order and 2
            ' against 3 fails through the primitive Equals.
            If col1.Count <> col2.Count Then Return False
            Dim e1 As System.Collections.IEnumerator = col1.GetEnumerator, e2 As System.Collections.IEnumerator = col2.GetEnumerator

            Do While e1.MoveNext AndAlso e2.MoveNext
               If Not IsSameContents(e1.Current, e2.Current, includenonpublic) Then Return False
            Loop
         Else
            ' Other values use their own Equals, which for a class without an override means the
            ' same instance.
            If Not ov1.Equals(ov2) Then Return False
         End If
      Next

      Return True
   End Function

   Private Sub New()
   End Sub
End Class
