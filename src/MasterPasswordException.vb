''' <summary>
''' Signals that a master password is needed or was wrong; PasswordInvalid is True only when built
''' with True, and the message tells which case, while the parameterless form leaves it False.
''' </summary>
<Serializable()> _
Public Class MasterPasswordException : Inherits Exception

   Public ReadOnly Property PasswordInvalid() As Boolean
      Get
         Return pPasswordInvalid
      End Get
   End Property
   Private pPasswordInvalid As Boolean

   Public Sub New()
      MyBase.New("Needs Master Password or Given Master Password invalid")
   End Sub

   Public Sub New(ByVal passwordinvalid As Boolean)
      MyBase.New(CStr(IIf(passwordinvalid, "Password invalid", "Needs Master Password")))
      pPasswordInvalid = passwordinvalid
   End Sub

End Class
