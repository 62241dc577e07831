Imports System.Diagnostics

''' <summary>
''' Runs the built program as the README starts it: mono src/bin/Debug/net48/CarotDAVC.exe with
''' MONO_IOMAP=all, its settings under a temporary XDG_CONFIG_HOME.
''' </summary>
Public Module Runner
   ''' <summary>
   ''' The path climbs four folders from the test output folder to reach the program's Debug build,
   ''' so it depends on how deep the test binaries are placed.
   ''' </summary>
   Public ReadOnly ExePath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48", "CarotDAVC.exe"))

   Public Class Result
      Public ExitCode As Integer
      Public Output As String
      Public [Error] As String
   End Class

   Public Function NewFolder() As String
      ' The GUID's "N" format gives 32 hex digits without hyphens, so each call makes a new, empty
      ' folder; nothing here deletes it.
      Dim d As String = Path.Combine(Path.GetTempPath(), "carotdavc-" + Guid.NewGuid.ToString("N"))
      Directory.CreateDirectory(d)
      Return d
   End Function

   ''' <summary>
   ''' Writes the setting file under config, as the program reads it.
   ''' </summary>
   Public Sub WriteSetting(ByVal config As String, ByVal xml As String)
      Directory.CreateDirectory(Path.Combine(config, "CarotDAVC"))
      File.WriteAllText(Path.Combine(config, "CarotDAVC", "Setting.xml"), xml)
   End Sub

   Public Function Run(ByVal args As String, ByVal input As String, Optional ByVal workdir As String = Nothing, Optional ByVal config As String = Nothing, Optional ByVal proxy As String = Nothing) As Result
      ' Only the executable path is quoted; args is passed on as it stands, so an argument
      ' containing spaces must bring its own quotes.
      Dim psi As New ProcessStartInfo("mono", """" + ExePath + """ " + args)
      psi.UseShellExecute = False
      psi.RedirectStandardInput = True
      psi.RedirectStandardOutput = True
      psi.RedirectStandardError = True
      ' Without a caller's folder, each run gets a fresh working folder and an empty config home,
      ' so no settings carry over between runs.
      psi.WorkingDirectory = If(workdir, NewFolder())
      psi.EnvironmentVariables("MONO_IOMAP") = "all"
      psi.EnvironmentVariables("XDG_CONFIG_HOME") = If(config, NewFolder())
      ' Inherited proxy variables are removed so that only the proxy argument can route the
      ' program's HTTP traffic, and then only through http_proxy.
      For Each name As String In New String() {"http_proxy", "HTTP_PROXY", "https_proxy", "HTTPS_PROXY", "no_proxy", "NO_PROXY"}
         psi.EnvironmentVariables.Remove(name)
      Next
      If proxy IsNot Nothing Then psi.EnvironmentVariables("http_proxy") = proxy
      Using p As Process = Process.Start(psi)
         ' Both streams start reading before input is written, so a program that fills a pipe
         ' while the test is still writing cannot block the run.
         Dim err As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
         Dim out As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
         p.StandardInput.Write(input)
         ' Closing stdin gives the program end of input once the scripted lines are read.
         p.StandardInput.Close()
         ' After 20 seconds the process is killed and waited for, so ExitCode and both reads can
         ' still complete.
         If Not p.WaitForExit(20000) Then p.Kill() : p.WaitForExit()
         Return New Result With {.ExitCode = p.ExitCode, .Output = out.Result, .Error = err.Result}
      End Using
   End Function
End Module
