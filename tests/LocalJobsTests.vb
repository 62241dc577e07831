''' <summary>
''' Jobs that need no server: command line, setting file, local commands, set, help, quit and
''' the comparison of settings.
''' </summary>
Public Class LocalJobsTests

   ''' <summary>
   ''' The -h run gets no input and still ends with exit code 1; its output holds the title, the
   ''' option list and the command list together.
   ''' </summary>
   <Fact()> _
   Public Sub HelpOptionPrintsTitleUsageAndCommandsAndExits1()
      Dim r As Runner.Result = Runner.Run("-h", "")
      Assert.Equal(1, r.ExitCode)
      Assert.Contains("CarotDAVC - a command-line WebDAV client", r.Output)
      Assert.Contains("-noversioncheck", r.Output)
      Assert.Contains("quit, exit", r.Output)
   End Sub

   <Fact()> _
   Public Sub UnknownOptionOrMissingValueIsRefused()
      ' "-x" is an unknown option and "-o" lacks its value; each must give exit code 1, the error
      ' on the error stream and the usage on the output.
      For Each args As String In New String() {"-x", "-o"}
         Dim r As Runner.Result = Runner.Run(args, "quit" + vbLf)
         Assert.Equal(1, r.ExitCode)
         Assert.Contains("invalid commandline arguments", r.Error)
         Assert.Contains("Usage:", r.Output)
      Next
   End Sub

   <Fact()> _
   Public Sub ScriptLinesAreEchoedCommentsSkippedAndQuotesGroupWords()
      Dim work As String = Runner.NewFolder()
      Directory.CreateDirectory(Path.Combine(work, "my dir"))
      ' The first line starts with #, so it is echoed and skipped; the quotes make "my dir" one
      ' argument of lcd.
      File.WriteAllText(Path.Combine(work, "script.txt"), "# set prompt off" + vbLf + "lcd ""my dir""" + vbLf + "lpwd" + vbLf + "quit" + vbLf)
      ' The script is named relative to work, the folder the run is given as its third argument;
      ' stdin is empty, so the script's own quit ends the run.
      Dim r As Runner.Result = Runner.Run("-n -s script.txt", "", work)
      Assert.Equal(0, r.ExitCode)
      Assert.Contains("CarotDAV># set prompt off" + vbLf + "CarotDAV>lcd ""my dir""", r.Output)
      ' Set prints the value it switches to, so once the echoed comment is removed, a remaining
      ' "prompt off" would mean the skipped line ran.
      Assert.DoesNotContain("prompt off", r.Output.Replace("# set prompt off", ""))
      Assert.Contains(Path.Combine(work, "my dir") + vbLf, r.Output)
   End Sub

   <Fact()> _
   Public Sub OpenOptionWithUnknownNameExits1()
      Dim r As Runner.Result = Runner.Run("-n -o nosuch", "quit" + vbLf)
      Assert.Equal(1, r.ExitCode)
      Assert.Contains("no such setting or unsupported uri.", r.Output)
      ' No prompt appears, so the run ends before any command is read.
      Assert.DoesNotContain("CarotDAV>", r.Output)
   End Sub

   <Fact()> _
   Public Sub MissingSettingFileGivesDefaults()
      Dim r As Runner.Result = Runner.Run("-n", "settings" + vbLf + "quit" + vbLf)
      Assert.Equal(0, r.ExitCode)
      ' Exactly two prompts: settings lists no connection and quit prints nothing.
      Assert.Equal("CarotDAV>CarotDAV>", r.Output)
   End Sub

   <Fact()> _
   Public Sub UnreadableSettingFileExits1()
      Dim config As String = Runner.NewFolder()
      Runner.WriteSetting(config, "not xml")
      Dim r As Runner.Result = Runner.Run("-n", "quit" + vbLf, config:=config)
      Assert.Equal(1, r.ExitCode)
      ' "not xml" makes XmlDocument.Load in LoadSetting throw an XmlException, which LoadSetting
      ' does not catch; the run reports it and exits 1.
      Assert.Contains("unknown error during reading setting file.", r.Output)
   End Sub

   <Fact()> _
   Public Sub LocalDirectoryCommands()
      Dim work As String = Runner.NewFolder()
      Directory.CreateDirectory(Path.Combine(work, "sub"))
      File.WriteAllText(Path.Combine(work, "a.txt"), "abc")
      File.WriteAllText(Path.Combine(work, "b.log"), "x")
      Dim r As Runner.Result = Runner.Run("-n", "lpwd" + vbLf + "lcd nosuch" + vbLf + "llist" + vbLf + "lls *.txt" + vbLf + "lcd sub" + vbLf + "lpwd" + vbLf + "quit" + vbLf, work)
      Assert.Contains("no such directory.", r.Error)
      ' One piece per prompt: 1 lpwd, 2 lcd nosuch (its message goes to the error stream), 3
      ' llist, 4 lls, 5 lcd sub, 6 lpwd.
      Dim lines() As String = r.Output.Split(New String() {"CarotDAV>"}, StringSplitOptions.None)
      Assert.Equal(work + vbLf, lines(1))
      ' llist: files first, then directories.
      Assert.Matches("^(.*  B (a.txt|b.log)\n){2}.*<DIR> .* sub\n$", lines(3))
      ' Only a.txt matches *.txt; its three bytes "abc" show as 3 before the B.
      Assert.Matches("^.*     3  B a.txt\n$", lines(4))
      Assert.Equal(Path.Combine(work, "sub") + vbLf, lines(6))
   End Sub

   <Fact()> _
   Public Sub SetShowsAndSwitchesValues()
      Dim r As Runner.Result = Runner.Run("-n", "set" + vbLf + "set fullpath on" + vbLf + "set prompt" + vbLf + "set prompt maybe" + vbLf + "set color on" + vbLf + "quit" + vbLf)
      Assert.Contains("exception off" + vbLf + "fullpath off" + vbLf + "progress on" + vbLf + "prompt on" + vbLf, r.Output)
      ' set prompt with no value prints its current value, as a switch does after setting it.
      Assert.Contains("CarotDAV>fullpath on" + vbLf + "CarotDAV>prompt on" + vbLf, r.Output)
      ' The two errors come from "set prompt maybe" and "set color on"; the other set lines
      ' succeed.
      Assert.Equal("invalid command." + vbLf + "invalid command." + vbLf, r.Error)
   End Sub

   <Fact()> _
   Public Sub HelpCommandPrintsTitleAndCommands()
      For Each cmd As String In New String() {"help", "h", "?"}
         Dim r As Runner.Result = Runner.Run("-n", cmd + vbLf + "quit" + vbLf)
         Assert.Contains("CarotDAVC - a command-line WebDAV client", r.Output)
         Assert.Contains("mkdir PATH", r.Output)
         ' Unlike -h, the help command prints no usage.
         Assert.DoesNotContain("Usage:", r.Output)
      Next
   End Sub

   <Fact()> _
   Public Sub QuitExitAndEndOfInputEndWithCode0()
      For Each input As String In New String() {"quit" + vbLf, "exit" + vbLf, ""}
         Dim r As Runner.Result = Runner.Run("-n", input)
         Assert.Equal(0, r.ExitCode)
         ' Each ending gives exit code 0 and nothing after the first prompt.
         Assert.Equal("CarotDAV>", r.Output)
      Next
   End Sub

   <Fact()> _
   Public Sub IsSameContentsComparesFieldsAndCollections()
      Dim a As New WebDAVClientSetting, b As New WebDAVClientSetting
      Assert.True(SettingSupport.IsSameContents(a, b, False))
      Assert.False(SettingSupport.IsSameContents(a, "text", False))
      b.SortString = "Name"
      Assert.False(SettingSupport.IsSameContents(a, b, False))
      b.SortString = a.SortString
      a.ColumnIndexs = New Integer() {1, 2}
      b.ColumnIndexs = New Integer() {1, 2}
      ' Separate arrays with equal elements compare equal when the third argument is True.
      Assert.True(SettingSupport.IsSameContents(a, b, True))
      b.ColumnIndexs = New Integer() {1, 3}
      Assert.False(SettingSupport.IsSameContents(a, b, True))
      ' An element that differs makes the settings unequal with either third argument.
      Assert.False(SettingSupport.IsSameContents(a, b, False))
      b.ColumnIndexs = New Integer() {1}
      ' A different length does too.
      Assert.False(SettingSupport.IsSameContents(a, b, False))
   End Sub
End Class
