''' <summary>
''' Jobs against rclone's WebDAV server: each test opens a served folder of its own with -o.
''' </summary>
Public Class RemoteJobsTests : Implements IClassFixture(Of WebDAVServer)
   Private ReadOnly pServer As WebDAVServer
   ''' <summary>
   ''' Assigned only by the NewCollection call in the constructor, which takes it as an argument;
   ''' the local folder behind this test's collection.
   ''' </summary>
   Private ReadOnly pServed As String
   Private ReadOnly pUri As String
   Private ReadOnly pWork As String = Runner.NewFolder()

   ''' <summary>
   ''' xUnit builds a new instance for each test, so each gets its own served collection and work
   ''' folder while the server fixture is shared.
   ''' </summary>
   Public Sub New(ByVal server As WebDAVServer)
      pServer = server
      pUri = server.NewCollection(pServed)
      ' Written straight into the served folder; the sizes 3, 2, 1, 2 and 3 bytes are what the ls
      ' and prop checks expect.
      File.WriteAllText(Served("a.txt"), "aaa")
      File.WriteAllText(Served("b.txt"), "bb")
      File.WriteAllText(Served("c.log"), "c")
      Directory.CreateDirectory(Served("dir", "sub"))
      File.WriteAllText(Served("dir", "d.txt"), "dd")
      File.WriteAllText(Served("dir", "sub", "e.txt"), "eee")
   End Sub

   Private Function Served(ByVal ParamArray names() As String) As String
      Return Path.Combine(pServed, Path.Combine(names))
   End Function

   Private Function Local(ByVal ParamArray names() As String) As String
      Return Path.Combine(pWork, Path.Combine(names))
   End Function

   ''' <summary>
   ''' Runs the lines after opening the test's folder, then quits.
   ''' </summary>
   Private Function Remote(ByVal ParamArray lines() As String) As Runner.Result
      ' set progress off keeps progress lines out of the output; it takes the first prompt, so
      ' piece 2 of a split holds the first given line's output.
      Return Runner.Run("-n -o " + pUri, "set progress off" + vbLf + String.Join(vbLf, lines) + vbLf + "quit" + vbLf, pWork)
   End Function

   Private Function SavedConnections() As String
      Dim config As String = Runner.NewFolder()
      ' Two saved connections: home, with AutoSplit true and this test's URI, and other at port 1
      ' of the loopback address; xsi:type picks the subclass and TargetUri is read through
      ' TargetUriText.
      Runner.WriteSetting(config, "<WebDAVClientSetting xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><ConnectionSettings>" +
         "<ConnectionSettingBase xsi:type=""WebDAVConnectionSetting""><Name>home</Name><AutoSplit>true</AutoSplit><TargetUri>" + pUri + "</TargetUri></ConnectionSettingBase>" +
         "<ConnectionSettingBase xsi:type=""WebDAVConnectionSetting""><Name>other</Name><TargetUri>http://127.0.0.1:1/</TargetUri></ConnectionSettingBase>" +
         "</ConnectionSettings></WebDAVClientSetting>")
      Return config
   End Function

   <Fact()> _
   Public Sub ModulesListsTheWebDAVModule()
      Dim r As Runner.Result = Runner.Run("-n", "modules" + vbLf + "quit" + vbLf)
      Assert.Equal("CarotDAV>WebDAV" + vbLf + "CarotDAV>", r.Output)
   End Sub

   <Fact()> _
   Public Sub SettingsListsSavedConnections()
      Dim r As Runner.Result = Runner.Run("-n", "settings" + vbLf + "quit" + vbLf, config:=SavedConnections())
      ' home, the only one with AutoSplit true, shows S- and other --; UseEncryption is false in
      ' both.
      Assert.Equal("CarotDAV>WebDAV             S-" + vbTab + "home" + vbLf + "WebDAV             --" + vbTab + "other" + vbLf + "CarotDAV>", r.Output)
   End Sub

   <Fact()> _
   Public Sub OpenAndClose()
      ' Segments(0) is "/", so Segments(1) is the collection's first segment, such as "x/",
      ' trimmed to "x".
      Dim name As String = New Uri(pUri).Segments(1).TrimEnd("/"c)
      Dim dead As String = "http://127.0.0.1:" + WebDAVServer.FreePort().ToString + "/"
      Dim r As Runner.Result = Runner.Run("-n", "open home" + vbLf + "open" + vbLf + "close" + vbLf + "pwd" + vbLf + "open ftp://127.0.0.1/" + vbLf +
         "open " + dead + vbLf + "open " + pUri + "dir/" + vbLf + "pwd" + vbLf + "quit" + vbLf, config:=SavedConnections())
      ' Pieces: 1 open home, 2 bare open (the open setting's name), 3 close, 4 pwd (its "not
      ' connected" goes to the error stream), 5 ftp, 6 dead address, 7 open of dir/, 8 pwd.
      Dim lines() As String = r.Output.Split(New String() {"CarotDAV>"}, StringSplitOptions.None)
      Assert.Matches("<DIR> +" + name + vbLf + "$", lines(1))
      Assert.Equal("home" + vbLf, lines(2))
      Assert.Equal("not connected" + vbLf, r.Error)
      ' WebDAVConnectionSetting.TryCreate takes only http and https.
      Assert.Equal("no such setting or unsupported uri." + vbLf, lines(5))
      Assert.Equal("cannot open." + vbLf, lines(6))
      Assert.Matches("<DIR> +dir" + vbLf + "$", lines(7))
      Assert.Equal(pUri + "dir/" + vbLf, lines(8))

      ' With -o, an address that cannot be opened ends the run with exit code 1.
      r = Runner.Run("-n -o " + dead, "quit" + vbLf)
      Assert.Equal(1, r.ExitCode)
      Assert.Contains("cannot open.", r.Output)
   End Sub

   <Fact()> _
   Public Sub PwdAndCd()
      ' From dir/sub/, ../../a.txt names the top file, which cd refuses; nosuch gets a 404, which
      ' GetResponse turns into RemoteResourceNotFoundException; a bare cd prints the unchanged
      ' directory.
      Dim r As Runner.Result = Remote("pwd", "cd dir", "cd sub", "cd ../../a.txt", "cd nosuch", "cd")
      Dim lines() As String = r.Output.Split(New String() {"CarotDAV>"}, StringSplitOptions.None)
      Assert.Equal(pUri + vbLf, lines(2))
      Assert.Equal(pUri + "dir/" + vbLf, lines(3))
      Assert.Equal(pUri + "dir/sub/" + vbLf, lines(4))
      Assert.Equal("cannot change current directory to file." + vbLf, lines(5))
      Assert.Equal("cannot find remote resource." + vbLf, lines(6))
      Assert.Equal(pUri + "dir/sub/" + vbLf, lines(7))
   End Sub

   <Fact()> _
   Public Sub ListAndProp()
      Dim r As Runner.Result = Remote("ls :r", "ls *.txt", "prop dir/d.txt")
      Dim lines() As String = r.Output.Split(New String() {"CarotDAV>"}, StringSplitOptions.None)
      ' ls :r gives seven lines, for a.txt, b.txt, c.log, dir, d.txt, sub and e.txt; splitting on
      ' the line feed gives one piece more.
      Assert.Equal(7, lines(2).Split(CChar(vbLf)).Length - 1)
      Assert.Matches("<DIR> +dir\n(.*\n)*.*  B   d.txt\n", lines(2))
      ' Each level down adds two spaces before the name: d.txt and sub two, e.txt four.
      Assert.Matches("<DIR> +  sub\n.*  B     e.txt\n", lines(2))
      Assert.Matches("^.*   3  B a.txt\n.*   2  B b.txt\n$", lines(3))
      ' Names are namespace URI plus local name, as PropFind builds them; d.txt has two bytes.
      Assert.Contains("DAV:getcontentlength" + vbTab + "2" + vbLf, lines(4))
   End Sub

   <Fact()> _
   Public Sub GetFilesAndCollections()
      Dim time As New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)
      File.SetLastWriteTimeUtc(Served("a.txt"), time)
      Directory.CreateDirectory(Local("out"))
      ' a.txt goes to work and into out/; dir with :r to the new name got; dir without :r to
      ' out/new takes only its files.
      Remote("get a.txt", "get a.txt out/", "get dir got :r", "get dir out/new")
      Assert.Equal("aaa", File.ReadAllText(Local("a.txt")))
      ' The server's last-modified time is carried onto the local file.
      Assert.Equal(time, File.GetLastWriteTimeUtc(Local("a.txt")))
      Assert.Equal("aaa", File.ReadAllText(Local("out", "a.txt")))
      Assert.Equal("eee", File.ReadAllText(Local("got", "sub", "e.txt")))
      Assert.Equal("dd", File.ReadAllText(Local("out", "new", "d.txt")))
      Assert.False(Directory.Exists(Local("out", "new", "sub")))
   End Sub

   <Fact()> _
   Public Sub PutFilesAndDirectories()
      Directory.CreateDirectory(Local("up", "inner"))
      File.WriteAllText(Local("local.txt"), "L")
      File.WriteAllText(Local("up", "inner", "u.txt"), "U")
      File.WriteAllText(Local("p1.dat"), "1")
      File.WriteAllText(Local("p2.dat"), "2")
      ' Puts to the current collection, to a new name, a folder with :r, and both files p?.dat
      ' matches into dir/.
      Remote("put local.txt", "put local.txt dir/renamed.txt", "put up :r", "put p?.dat dir/")
      Assert.Equal("L", File.ReadAllText(Served("local.txt")))
      Assert.Equal("L", File.ReadAllText(Served("dir", "renamed.txt")))
      Assert.Equal("U", File.ReadAllText(Served("up", "inner", "u.txt")))
      Assert.Equal("2", File.ReadAllText(Served("dir", "p2.dat")))
      ' The put under a new name leaves no copy under the old one.
      Assert.False(File.Exists(Served("dir", "local.txt")))
   End Sub

   <Fact()> _
   Public Sub DeleteAsksForEach()
      Dim r As Runner.Result = Remote("del a.txt", "y", "del b.txt", "n", "del dir :r", "y", "y", "y", "y")
      Assert.False(File.Exists(Served("a.txt")))
      Assert.True(File.Exists(Served("b.txt")))
      Assert.False(Directory.Exists(Served("dir")))
      ' Six prompts: one each for a.txt and b.txt, and four for dir :r (d.txt, sub, e.txt and dir
      ' itself).
      Assert.Equal(6, r.Output.Split(New String() {"Delete?(Yes/No/Cancel)"}, StringSplitOptions.None).Length - 1)
   End Sub

   <Fact()> _
   Public Sub DeleteWithPatternTakesOnlyMatchingNames()
      ' Only a.txt and b.txt match, so two answers suffice.
      Remote("del *.txt", "y", "y")
      Assert.False(File.Exists(Served("a.txt")))
      Assert.False(File.Exists(Served("b.txt")))
      Assert.True(File.Exists(Served("c.log")))
      Assert.True(Directory.Exists(Served("dir")))
   End Sub

   <Fact()> _
   Public Sub DeleteManyInARowLeavesNoneBehind()
      ' a collection is deleted only after each of its children, so one failed DELETE keeps it
      Directory.CreateDirectory(Served("many"))
      For i As Integer = 1 To 40
         File.WriteAllText(Served("many", i.ToString + ".txt"), "m")
      Next
      Remote("set prompt off", "del many :r")
      Assert.False(Directory.Exists(Served("many")))
   End Sub

   <Fact()> _
   Public Sub MkdirInCurrentAndGivenCollection()
      Remote("mkdir new1", "mkdir dir/new2")
      Assert.True(Directory.Exists(Served("new1")))
      Assert.True(Directory.Exists(Served("dir", "new2")))
   End Sub

   <Fact()> _
   Public Sub CopyAndMoveToEachDestinationForm()
      ' A destination without a slash is a name in the source's own collection: a3.txt a4.txt
      ' stays at the top, dir/sub/ sub2 becomes dir/sub2. copy dir/d.txt a.txt meets the first
      ' copy's dir/a.txt; with no :o, Overwrite is F and the server refuses, GetResponse passes
      ' that on unmapped and it shows as "unexpected error."; :o then replaces it with dd.
      Dim r As Runner.Result = Remote("copy a.txt dir/", "copy a.txt dir/a2.txt", "copy a.txt a3.txt", "move b.txt dir/", "move c.log dir/sub/c2.log", "move a3.txt a4.txt",
                                      "copy dir/d.txt a.txt", "copy dir/d.txt a.txt :o", "move dir/sub/ sub2")
      Assert.Equal("aaa", File.ReadAllText(Served("dir", "a2.txt")))
      Assert.Equal("aaa", File.ReadAllText(Served("a4.txt")))
      Assert.False(File.Exists(Served("a3.txt")))
      Assert.False(File.Exists(Served("b.txt")))
      Assert.Equal("bb", File.ReadAllText(Served("dir", "b.txt")))
      Assert.Equal("c", File.ReadAllText(Served("dir", "sub2", "c2.log")))
      Assert.Contains("unexpected error.", r.Output)
      Assert.Equal("dd", File.ReadAllText(Served("dir", "a.txt")))
   End Sub

   <Fact()> _
   Public Sub PromptsAnswerNoCancelOrOffAsYes()
      File.WriteAllText(Local("a.txt"), "local")
      File.WriteAllText(Local("b.txt"), "local")
      ' n keeps the local a.txt, c at the first Delete prompt cancels the rest of del, n keeps the
      ' served b.txt; with prompt off the last get and put overwrite unasked.
      Dim r As Runner.Result = Remote("get a.txt", "n", "del *.txt", "c", "put b.txt", "n", "set prompt off", "get a.txt", "put b.txt")
      Assert.Contains("File already exists. Overwrite?(Yes/No/Cancel)", r.Output)
      ' Two pieces means Delete? was asked once, so Cancel stopped del before b.txt.
      Assert.Equal(2, r.Output.Split(New String() {"Delete?"}, StringSplitOptions.None).Length)
      Assert.True(File.Exists(Served("b.txt")))
      Assert.Equal("aaa", File.ReadAllText(Local("a.txt")))
      Assert.Equal("local", File.ReadAllText(Served("b.txt")))
      ' the end of input at a prompt cancels the command and ends the program
      r = Runner.Run("-n -o " + pUri, "del dir :r" + vbLf, pWork)
      Assert.Equal(0, r.ExitCode)
      ' d.txt is still there, so nothing was deleted.
      Assert.True(File.Exists(Served("dir", "d.txt")))
   End Sub
End Class
