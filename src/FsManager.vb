' Discovers connection-setting types at run time and builds the shared registry the rest of the
' program queries. LoadFs first walks referenced assemblies whose names start with "Rei.Fs.", then
' every DLL beside the entry executable. From them it records each public concrete
' ConnectionSettingBase subclass that exposes a non-null static TypeName, plus that type's static
' TryCreate method when one matches. FsTypes, GetFsNameAndType and TryCreate only read these
' lists, so they give empty results or False until LoadFs has run.
Imports System.Reflection
Imports Rei.Fs

Public NotInheritable Class FsManager

#Region "プロパティ"
   ''' <summary>
   ''' Returns a new array on each call, so callers cannot alter the registry through it.
   ''' </summary>
   Public Shared ReadOnly Property FsTypes() As Type()
      Get
         Return pFsTypeList.ToArray
      End Get
   End Property
#End Region

#Region "Loadメソッド"
   Private Shared pFsBaseDllPath As String

   ''' <summary>
   ''' An error from one assembly, whether loading it or reading its types, is caught and the scan
   ''' moves on to the next; types already recorded from that assembly stay recorded.
   ''' </summary>
   Public Shared Sub LoadFs()
      Dim dllfolder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
      Dim dlls() As String = System.IO.Directory.GetFiles(dllfolder, "*.dll")
      Dim baset As Type = GetType(ConnectionSettingBase)

      Dim selfasm As Assembly = System.Reflection.Assembly.GetExecutingAssembly
      ' A zero-length array, so only a TypeName property without index parameters matches.
      Dim oempty(-1) As Type

      Dim pi As System.Reflection.PropertyInfo
      ' MakeByRefType lets the second parameter match a ByRef ConnectionSettingBase argument, as
      ' in the TryCreate dispatcher below.
      Dim trycreatetypes() As Type = New Type() {GetType(System.Uri), GetType(ConnectionSettingBase).MakeByRefType}

      pFsBaseDllPath = GetType(Rei.Fs.FsBase).Assembly.Location

      For Each a As System.Reflection.AssemblyName In selfasm.GetReferencedAssemblies
         Try
            ' Only referenced assemblies with this name prefix are searched; others are skipped
            ' without being loaded.
            If Not a.FullName.StartsWith("Rei.Fs.") Then Continue For
            Dim refasm As Assembly = System.Reflection.Assembly.Load(a)
            For Each ty As Type In refasm.GetTypes
               If Not ty.IsClass Then Continue For
               If Not ty.IsPublic Then Continue For
               If ty.IsAbstract Then Continue For
               If Not ty.IsSubclassOf(baset) Then Continue For
               pi = ty.GetProperty("TypeName", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, GetType(String), oempty, Nothing)
               If pi Is Nothing Then Continue For
               Dim tn As String = DirectCast(pi.GetValue(Nothing, Nothing), String)
               ' A null TypeName drops the type, so a subclass can keep itself out of the
               ' registry.
               If tn Is Nothing Then Continue For

               ' A type reached both through a reference and as a DLL in the folder is kept once,
               ' with the location of the first find.
               If pFsTypeList.Contains(ty) Then Continue For
               pFsTypeList.Add(ty)
               pFsTypeDllNameDic.Add(ty, refasm.Location)
               Dim pair As TypeNamePair
               pair.Type = ty
               pair.Name = tn
               pFsNameTypeList.Add(pair)

               Dim mi As Reflection.MethodInfo = ty.GetMethod("TryCreate", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, trycreatetypes, Nothing)
               ' A TryCreate with matching parameters but another return type is ignored, since
               ' the dispatcher casts each result to Boolean.
               If mi IsNot Nothing AndAlso mi.ReturnType Is GetType(Boolean) Then
                  pTryCreateMethodInfos.Add(mi)
               End If
            Next
         Catch ex As Exception
         End Try
      Next

      ' Same filter as the first loop; LoadFrom can reach assemblies the first loop already
      ' scanned, and the Contains check then skips their types.
      For Each dll As String In dlls
         Try
            Dim loadedasm As Assembly = Reflection.Assembly.LoadFrom(dll)
            For Each ty As Type In loadedasm.GetTypes
               If Not ty.IsClass Then Continue For
               If Not ty.IsPublic Then Continue For
               If ty.IsAbstract Then Continue For
               If Not ty.IsSubclassOf(baset) Then Continue For
               pi = ty.GetProperty("TypeName", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, GetType(String), oempty, Nothing)
               If pi Is Nothing Then Continue For
               Dim tn As String = DirectCast(pi.GetValue(Nothing, Nothing), String)
               If tn Is Nothing Then Continue For

               If pFsTypeList.Contains(ty) Then Continue For
               pFsTypeList.Add(ty)
               pFsTypeDllNameDic.Add(ty, loadedasm.Location)
               Dim pair As TypeNamePair
               pair.Type = ty
               pair.Name = tn
               pFsNameTypeList.Add(pair)

               Dim mi As Reflection.MethodInfo = ty.GetMethod("TryCreate", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, trycreatetypes, Nothing)
               If mi IsNot Nothing AndAlso mi.ReturnType Is GetType(Boolean) Then
                  pTryCreateMethodInfos.Add(mi)
               End If
            Next
         Catch ex As Exception
         End Try
      Next
   End Sub
#End Region

#Region "でーたいれくたり"
   ''' <summary>
   ''' LoadFs appends to these in step, so pFsTypeList and pFsNameTypeList hold types in discovery
   ''' order.
   ''' </summary>
   Private Shared pFsTypeList As New List(Of System.Type)
   Private Shared pFsNameTypeList As New List(Of TypeNamePair)
   Private Shared pFsTypeDllNameDic As New Dictionary(Of Type, String)
   Private Shared pTryCreateMethodInfos As New List(Of System.Reflection.MethodInfo)
   Private Shared pGetDefaultFaviconMethodInfos As New Dictionary(Of Type, Reflection.MethodInfo)
#End Region

#Region "メソッド"
   Public Shared Function GetFsNameAndType() As TypeNamePair()
      Return pFsNameTypeList.ToArray
   End Function

   ''' <summary>
   ''' Asks each registered TryCreate in discovery order and returns at the first success; e.g. with
   ''' two providers where the first returns False, the second's output is stored in c. If none
   ''' accepts target, c keeps its prior value and False is returned.
   ''' </summary>
   Public Shared Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
      Dim ret() As Object
      Dim i As Integer
      For i = 0 To pTryCreateMethodInfos.Count - 1
         ' A fresh argument array each time, because Invoke writes the ByRef output back into slot
         ' 1 and a stale value must not reach the next call.
         ret = New Object() {target, Nothing}
         If DirectCast(pTryCreateMethodInfos(i).Invoke(Nothing, ret), Boolean) Then
            c = DirectCast(ret(1), ConnectionSettingBase)
            Return True
         End If
      Next

      Return False
   End Function
#End Region

#Region "相対型"
   Public Structure TypeNamePair
      Dim Type As Type
      Dim Name As String
   End Structure
#End Region

   ''' <summary>
   ''' Private so the class is never instantiated; every member is Shared.
   ''' </summary>
   Private Sub New()
   End Sub
End Class
