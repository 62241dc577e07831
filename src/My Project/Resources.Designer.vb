Namespace My.Resources

   ''' <summary>
   ''' The strings of Resources.resx.
   ''' </summary>
   <Global.Microsoft.VisualBasic.HideModuleName()> _
   Friend Module Resources

      Private resourceMan As Global.System.Resources.ResourceManager

      Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
         Get
            If resourceMan Is Nothing Then
               resourceMan = New Global.System.Resources.ResourceManager("CarotDAVC.Resources", GetType(Resources).Assembly)
            End If
            Return resourceMan
         End Get
      End Property

      ''' <summary>
      ''' The options of the command line.
      ''' </summary>
      Friend ReadOnly Property Usage() As String
         Get
            Return ResourceManager.GetString("Usage")
         End Get
      End Property

      ''' <summary>
      ''' The commands of the prompt.
      ''' </summary>
      Friend ReadOnly Property CommandHelp() As String
         Get
            Return ResourceManager.GetString("CommandHelp")
         End Get
      End Property
   End Module
End Namespace
