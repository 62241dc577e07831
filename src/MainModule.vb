' Runs an interactive console client for remote file systems: it loads saved connection settings,
' optionally opens one, then reads commands first from a script file and then from the console.
' Each command goes to a method that lists, transfers, copies, moves or deletes remote resources
' through the FsBase client obtained from a connection setting. The setting, its client and the
' current remote collection live in module fields that OpenConnection sets together and Disconnect
' clears together, and every remote command refuses to run while the current collection is
' Nothing. Remote paths are resolved against that current collection by ParseUri, and local paths
' against the process working directory. Long operations poll a shared cancel flag raised by
' Ctrl+C and share the yes/no and retry/ignore prompts, which the set command can switch off.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Rei.Fs

''' <summary>
''' All state is in module-level fields, so commands run one at a time on the main thread; only
''' OnConsoleCancelEvent touches state from another thread, and it does so under pSyncObject.
''' </summary>
Module MainModule
    ''' <summary>
    ''' Fetched by VersionCheck with a 500 ms timeout; unless the response body parses as a
    ''' System.Version the check is dropped without a message.
    ''' </summary>
    Private Const VersionCheckUri As String = "http://updates.example/carotdav.version.txt"
    Private Const DownloadUri As String = "http://updates.example/carotdav.html#download"
    ''' <summary>
    ''' Assigned as GroupName on each client that OpenConnection creates.
    ''' </summary>
    Private Const GroupNameMain As String = "CarotDAVC"

    ''' <summary>
    ''' Loaded once in Main before anything else reads it; settings and open use its
    ''' ConnectionSettings list, and it is never Nothing afterwards because a failed load exits the
    ''' process.
    ''' </summary>
    Friend pSetting As WebDAVClientSetting
    ''' <summary>
    ''' These three are assigned together in OpenConnection and cleared together in Disconnect.
    ''' pCurrentResourceInfo being Nothing is the test every remote command uses for "not
    ''' connected", and otherwise it is the current remote collection that ParseUri resolves
    ''' relative paths against.
    ''' </summary>
    Private pCurrentConnectionSetting As ConnectionSettingBase
    Private pCurrentResourceInfo As ResourceInfo
    Private pFs As FsBase

    ''' <summary>
    ''' Filled by ParseCommandlineArgs from -o, -p and -s, with Nothing meaning the option was
    ''' absent; pCmdPassword is also replaced by a password typed at the master-password prompt.
    ''' </summary>
    Private pCmdOpen As String = Nothing
    Private pCmdPassword As String = Nothing
    Private pCmdFile As String = Nothing
    ''' <summary>
    ''' Cleared by -n so that Main skips VersionCheck.
    ''' </summary>
    Private pCmdVersionCheck As Boolean = True

    ''' <summary>
    ''' Changed at run time by the set command: progress bars in InnerTransfer, full paths instead
    ''' of indented names in listings, confirmation prompts, and printing of caught exception
    ''' details to standard error.
    ''' </summary>
    Private pSet_ProgressBar As Boolean = True
    Private pSet_FullPath As Boolean = False
    Private pSet_Prompt As Boolean = True
    Private pSet_Exception As Boolean = False

    ''' <summary>
    ''' pCancel is raised by Ctrl+C and polled by transfers, listings, deletes and prompts; pRunning
    ''' tells the handler whether a command is executing, so Ctrl+C is only swallowed then. Both are
    ''' guarded by pSyncObject because the handler runs on a different thread.
    ''' </summary>
    Private pCancel As Boolean = False
    Private pRunning As Boolean = False
    Private ReadOnly pSyncObject As Object = New Object

    Private Enum conflictaction As Integer
        prompt
        skip
        newer
        bigger
        name
        delete
    End Enum

    Public Sub Main()
        ' Must come first: OpenConnection, FsManager.TryCreate and the modules command all depend
        ' on the loaded file-system types.
        FsManager.LoadFs()

        'コマンドライン引数のパース
        ParseCommandlineArgs()

        '設定読み込み
        Do
            ' Loops until the settings file loads; only a master-password failure loops again, and
            ' any other exception ends the process with code 1.
            Try
                pSetting = XmlSettingManager.LoadSetting(pCmdPassword)
                Exit Do
            Catch ex As MasterPasswordException
                If pCmdPassword Is Nothing Then
                    Console.Error.WriteLine("Cannot read setting file. Need master password.")
                Else
                    Console.Error.WriteLine("Cannot read setting file. Incorrect master password.")
                End If
                Console.Write("Enter master password:")
                Dim pw As String = Console.ReadLine
                ' Console.ReadLine returns Nothing at end of input, and a Nothing string equals ""
                ' in Visual Basic, so both an empty answer and closed input exit with code 1.
                If pw = "" Then Environment.Exit(1)
                pCmdPassword = pw
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("unknown error during reading setting file.")
                Environment.Exit(1)
            End Try
        Loop

        '変数初期化

        pCurrentConnectionSetting = Nothing
        ' Starts with no connection, so every remote command reports "not connected" until an open
        ' succeeds.
        pFs = Nothing
        pCurrentResourceInfo = Nothing

        'バージョン無事か
        If pCmdVersionCheck Then
            ' Runs before any connection is made; it cannot stop startup because VersionCheck
            ' swallows its own errors.
            VersionCheck()
        End If

        'ファイル初期値読み込み
        Dim filecontent As String = ""
        If pCmdOpen IsNot Nothing Then
            Try
                ' A -o argument that names no setting and is no usable URI, or whose root cannot
                ' be read, ends the process with code 1 instead of reaching the prompt.
                If OpenConnection(pCmdOpen) = False Then Environment.Exit(1)
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("cannot open.")
                Environment.Exit(1)
            End Try
        End If
        If pCmdFile IsNot Nothing Then
            Try
                ' The whole script is read into memory here, and its lines are fed to the command
                ' loop before any console input is read.
                Using fs As StreamReader = New StreamReader(pCmdFile)
                    filecontent = fs.ReadToEnd
                End Using
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("cannot read command file.")
                Environment.Exit(1)
            End Try
        End If

        'Ctrl+Cイベントセット
        AddHandler Console.CancelKeyPress, AddressOf OnConsoleCancelEvent

        'インタラプタ
        Dim lr As StringReader = New StringReader(filecontent)
        Dim line As String
        Dim words() As String
        Do
            ' The prompt is printed before every line, and script lines are echoed after it, so a
            ' scripted run reads like a typed session.
            Console.Write("CarotDAV>")
            line = lr.ReadLine
            If line Is Nothing Then
                'ファイルの終端にきたとき
                SyncLock pSyncObject
                    ' pRunning is False while the console is being read, so Ctrl+C at the prompt
                    ' is not swallowed and ends the process by default. pCancel is cleared here so
                    ' that a Ctrl+C from the previous command does not cancel the next one. While
                    ' script lines are still running, pRunning keeps its initial False.
                    pRunning = False
                    pCancel = False
                End SyncLock
                line = Console.ReadLine
                SyncLock pSyncObject
                    pRunning = True
                End SyncLock
                'The end of input ends the program as quit does
                If line Is Nothing Then Disconnect() : Exit Do
            Else
                'ファイルから読み込んだ場合は表示
                Console.WriteLine(line)
            End If
            ' Blank lines and lines starting with # are skipped; a line of only spaces or tabs
            ' passes these checks but splits into no words and is skipped below.
            If String.IsNullOrEmpty(line) Then Continue Do
            line = line.Trim
            If line.StartsWith("#"c) Then Continue Do 'コメント

            words = SplitWithQuote(line.Trim)
            If words.Length = 0 Then Continue Do
            ' After sorting, words(0) is the lower-cased command, words(1) is the string of all
            ' colon options and words(2) onward are plain arguments, so a bare command has Length
            ' 2. For example get :R a.txt local becomes get, ":r ", a.txt, local, with Length 4.
            words = InnerSortCommand(words)
            Try
                ' Each Case checks the argument count and the connection before acting, jumping to
                ' INVALID or NOTCONNECTED after the Try block. Options are tested with
                ' words(1).Contains(":r ") or ":o "; the space that InnerSortCommand appends keeps
                ' a longer option such as :rx from matching.
                Select Case words(0).ToLowerInvariant
                    '-------------------------------------------
                    'ローカルコマンド
                    '-------------------------------------------

                    Case "modules"
                        ' A Length above 2 means a plain argument was given; colon options are
                        ' accepted and ignored.
                        If words.Length > 2 Then GoTo INVALID

                        For Each namepair As FsManager.TypeNamePair In FsManager.GetFsNameAndType
                            Console.WriteLine(namepair.Name)
                        Next

                    Case "settings"
                        If words.Length > 2 Then GoTo INVALID

                        For i As Integer = 0 To pSetting.ConnectionSettings.Count - 1
                            Dim typename As String = "-"
                            ' Looks for a public static String property named TypeName with no
                            ' parameters on the setting's runtime type; settings without one show
                            ' "-".
                            Dim pi As Reflection.PropertyInfo = pSetting.ConnectionSettings(i).GetType().GetProperty("TypeName", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, GetType(String), New Type() {}, Nothing)
                            If pi IsNot Nothing Then
                                typename = CStr(pi.GetValue(Nothing, Nothing))
                            End If
                            ' One line per setting: the type name padded to 18 columns, a space, S
                            ' when AutoSplit is on and E when UseEncryption is on (a dash
                            ' otherwise), a tab, then the setting name. A setting with encryption
                            ' only therefore shows -E after the type.
                            Dim text As String = String.Format("{0,-18} {1}", typename, If(pSetting.ConnectionSettings(i).AutoSplit, "S", "-") + If(pSetting.ConnectionSettings(i).UseEncryption, "E", "-"))
                            text = text + vbTab + pSetting.ConnectionSettings(i).Name
                            Console.WriteLine(text)
                        Next


                    Case "open"
                        ' With no argument open prints the current setting's name. OpenConnection
                        ' prints its own message on failure: an unknown name keeps the existing
                        ' connection, while a root that cannot be read leaves none.
                        If words.Length = 2 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            Console.WriteLine(pCurrentConnectionSetting.Name)
                        ElseIf words.Length = 3 Then
                            If OpenConnection(words(2)) = False Then Continue Do
                        Else
                            GoTo INVALID
                        End If

                    Case "close"
                        If words.Length > 2 Then GoTo INVALID
                        ' Harmless without a connection, because Disconnect checks each field
                        ' before using it.
                        Disconnect()

                        '-------------------------------------------
                        'カレントフォルダ操作系
                        '-------------------------------------------
                    Case "pwd"
                        If words.Length > 2 Then GoTo INVALID
                        If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                        Console.WriteLine(pCurrentResourceInfo.Id.Uri)

                    Case "cd"
                        If words.Length > 3 Then GoTo INVALID
                        If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                        If words.Length = 2 Then
                            Console.WriteLine(pCurrentResourceInfo.Id.Uri)
                        Else
                            ' The path is resolved against the current collection, and only a
                            ' collection becomes the new current one. A missing resource raises
                            ' RemoteResourceNotFoundException, which is reported at the end of the
                            ' Try block.
                            Dim u As Uri = ParseUri(words(2))
                            Dim ri As ResourceInfo = pFs.GetInfo(u)
                            If ri.IsCollection Then
                                pCurrentResourceInfo = ri
                                Console.WriteLine(pCurrentResourceInfo.Id.Uri)
                            Else
                                Console.WriteLine("cannot change current directory to file.")
                            End If
                        End If

                    Case "list", "ls", "dir"
                        'ディレクトリの一覧取得
                        If words.Length > 3 Then GoTo INVALID
                        If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED

                        'プロパティ取得
                        If words.Length = 2 Then
                            ' Nothing lists the current collection, and :r adds the contents of
                            ' each listed collection recursively. prop calls the same routine with
                            ' detail on, which adds each resource's property name/value pairs.
                            List(Nothing, words(1).Contains(":r "), False)
                        Else
                            List(words(2), words(1).Contains(":r "), False)
                        End If
                    Case "prop"
                        If words.Length > 3 Then GoTo INVALID
                        If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED

                        If words.Length = 2 Then
                            List(Nothing, words(1).Contains(":r "), True)
                        Else
                            List(words(2), words(1).Contains(":r "), True)
                        End If

                    Case "get"
                        If words.Length = 3 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            ' The local destination is optional; Nothing makes [Get] download into
                            ' the working directory.
                            [Get](words(2), Nothing, words(1).Contains(":r "))
                        ElseIf words.Length = 4 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            [Get](words(2), words(3), words(1).Contains(":r "))
                        Else
                            GoTo INVALID
                        End If

                    Case "put"
                        If words.Length = 3 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            ' The remote destination is optional; Nothing resolves in ParseUri to
                            ' the current collection.
                            Put(words(2), Nothing, words(1).Contains(":r "))
                        ElseIf words.Length = 4 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            Put(words(2), words(3), words(1).Contains(":r "))
                        Else
                            GoTo INVALID
                        End If


                    Case "delete", "del"
                        If words.Length <> 3 Then GoTo INVALID
                        If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED

                        ' With :r, collections are emptied depth-first before they are removed;
                        ' see Del.
                        Del(words(2), words(1).Contains(":r "))

                    Case "mkdir"
                        If words.Length <> 3 Then GoTo INVALID
                        If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED

                        MkDir(words(2))

                    Case "copy"
                        If words.Length = 4 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            ' :o is passed to pFs.Copy as the overwrite flag; the accepted
                            ' destination forms are described at Move.
                            Copy(words(2), words(3), words(1).Contains(":o "))
                        Else
                            GoTo INVALID
                        End If
                    Case "move"
                        If words.Length = 4 Then
                            If pCurrentResourceInfo Is Nothing Then GoTo NOTCONNECTED
                            Move(words(2), words(3), words(1).Contains(":o "))
                        Else
                            GoTo INVALID
                        End If

                        '-------------------------------------------
                        'ローカル操作系
                        '-------------------------------------------
                    Case "lpwd"
                        If words.Length <> 2 Then GoTo INVALID
                        Console.WriteLine(Environment.CurrentDirectory)

                    Case "lcd"
                        If words.Length = 2 Then
                            Console.WriteLine(Environment.CurrentDirectory)
                        ElseIf words.Length = 3 Then
                            Try
                                ' Relative paths are taken from the current working directory,
                                ' which is also the base for every local path used by get, put and
                                ' llist.
                                Environment.CurrentDirectory = words(2)
                            Catch ex As DirectoryNotFoundException
                                Console.Error.WriteLine("no such directory.")
                                Continue Do
                            Catch ex As Exception
                                Console.Error.WriteLine(ex.ToString)
                                Console.WriteLine("cannot change local directory.")
                                Continue Do
                            End Try
                        Else
                            GoTo INVALID
                        End If

                    Case "llist", "ldir", "lls"
                        Dim pathspec As String
                        If words.Length = 2 Then
                            ' With no argument every entry in the working directory is listed. The
                            ' spec is split into a directory and a wildcard last segment, so
                            ' docs\*.txt gives directory docs and wildcard *.txt, and a spec with
                            ' no directory part uses .\ instead.
                            pathspec = ".\*"
                        ElseIf words.Length = 3 Then
                            pathspec = words(2)
                        Else
                            GoTo INVALID
                        End If

                        If String.IsNullOrEmpty(pathspec) Then pathspec = ".\*"
                        Dim wildcard As String = Path.GetFileName(pathspec)
                        If String.IsNullOrEmpty(wildcard) Then wildcard = "*"
                        Dim fullpath As String = Path.GetDirectoryName(pathspec)
                        If String.IsNullOrEmpty(fullpath) Then fullpath = ".\"
                        Dim di As New DirectoryInfo(fullpath)
                        ' A missing directory is reported here. A spec that names a directory
                        ' without a trailing separator becomes a wildcard inside its parent, so
                        ' llist docs shows only the docs entry itself.
                        If di.Exists = False Then
                            Console.WriteLine("no such file")
                            Continue Do
                        End If

                        ' Files are printed first and directories second, each group in the order
                        ' GetFileSystemInfos returns them.
                        Dim sis() As FileSystemInfo = di.GetFileSystemInfos(wildcard)
                        For i As Integer = 0 To sis.Length - 1
                            Dim fi As FileInfo = TryCast(sis(i), FileInfo)
                            If fi Is Nothing Then Continue For
                            InnerShowPropLocal(fi)
                        Next
                        For i As Integer = 0 To sis.Length - 1
                            Dim fi2 As FileInfo = TryCast(sis(i), FileInfo)
                            If fi2 IsNot Nothing Then Continue For
                            InnerShowPropLocal(sis(i))
                        Next

                    Case "set"
                        ' set alone prints all four switches, set name prints one, and set name
                        ' on|off changes it; any other name or value is invalid.
                        If words.Length = 2 Then
                            Console.WriteLine("exception " + If(pSet_Exception, "on", "off"))
                            Console.WriteLine("fullpath " + If(pSet_FullPath, "on", "off"))
                            Console.WriteLine("progress " + If(pSet_ProgressBar, "on", "off"))
                            Console.WriteLine("prompt " + If(pSet_Prompt, "on", "off"))
                        ElseIf words.Length = 3 OrElse words.Length = 4 Then

                            Select Case words(2).ToLowerInvariant
                                Case "exception"
                                    ' Length is 4 only when a value was given, so with Length 3
                                    ' the switch is only printed.
                                    If words.Length <> 3 Then
                                        If words(3).ToLowerInvariant = "on" Then
                                            pSet_Exception = True
                                        ElseIf words(3).ToLowerInvariant = "off" Then
                                            pSet_Exception = False
                                        Else
                                            GoTo INVALID
                                        End If
                                    End If
                                    Console.WriteLine("exception " + If(pSet_Exception, "on", "off"))

                                Case "progress"
                                    If words.Length <> 3 Then
                                        If words(3).ToLowerInvariant = "on" Then
                                            pSet_ProgressBar = True
                                        ElseIf words(3).ToLowerInvariant = "off" Then
                                            pSet_ProgressBar = False
                                        Else
                                            GoTo INVALID
                                        End If
                                    End If
                                    Console.WriteLine("progress " + If(pSet_ProgressBar, "on", "off"))
                                Case "fullpath"
                                    If words.Length <> 3 Then
                                        If words(3).ToLowerInvariant = "on" Then
                                            pSet_FullPath = True
                                        ElseIf words(3).ToLowerInvariant = "off" Then
                                            pSet_FullPath = False
                                        Else
                                            GoTo INVALID
                                        End If
                                    End If
                                    Console.WriteLine("fullpath " + If(pSet_FullPath, "on", "off"))
                                Case "prompt"
                                    If words.Length <> 3 Then
                                        If words(3).ToLowerInvariant = "on" Then
                                            pSet_Prompt = True
                                        ElseIf words(3).ToLowerInvariant = "off" Then
                                            pSet_Prompt = False
                                        Else
                                            GoTo INVALID
                                        End If
                                    End If
                                    Console.WriteLine("prompt " + If(pSet_Prompt, "on", "off"))
                                Case Else
                                    GoTo INVALID
                            End Select
                        Else
                            GoTo INVALID
                        End If

                    Case "h", "help", "?"
                        If words.Length <> 2 Then GoTo INVALID
                        ShowHelp(False)

                    Case "quit", "exit"
                        ' quit and exit drop the connection before leaving the loop, as end of
                        ' console input does.
                        Disconnect()
                        Exit Do

                    Case Else
                        GoTo INVALID

                End Select
            Catch ex As RemoteResourceNotFoundException
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("cannot find remote resource.")
                Continue Do
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("unexpected error.")
                Continue Do
            End Try
            ' Skips the error labels after a command that finished or was reported by a Catch.
            Continue Do

' Reached only by GoTo from inside the Select block; both labels report to standard error and move
' on to the next line.
NOTCONNECTED:
            Console.Error.WriteLine("not connected")
            Continue Do
INVALID:
            Console.Error.WriteLine("invalid command.")
            Continue Do
        Loop

        '終了時処理
        Environment.ExitCode = 0
    End Sub

    ''' <summary>
    ''' Index 0 of GetCommandLineArgs is the program itself, so scanning starts at 1. Options that
    ''' take a value consume two entries and fail when the value is missing. An unknown entry prints
    ''' the usage and exits with code 1, as an explicit help request also does. If an option
    ''' repeats, its last value is kept.
    ''' </summary>
    Public Sub ParseCommandlineArgs()
        Dim cmds() As String = System.Environment.GetCommandLineArgs

        Dim i As Integer = 1
        While i < cmds.Length
            Select Case cmds(i)
                Case "-o", "-open"
                    If i + 1 < cmds.Length Then
                        pCmdOpen = cmds(i + 1)
                        i += 2
                    Else
                        GoTo INVALIDCOMMANDLINE
                    End If
                Case "-p", "-password"
                    If i + 1 < cmds.Length Then
                        pCmdPassword = cmds(i + 1)
                        i += 2
                    Else
                        GoTo INVALIDCOMMANDLINE
                    End If
                Case "-s"
                    If i + 1 < cmds.Length Then
                        pCmdFile = cmds(i + 1)
                        i += 2
                    Else
                        GoTo INVALIDCOMMANDLINE
                    End If

                Case "-n", "-noversioncheck"
                    pCmdVersionCheck = False
                    i += 1

                Case "-h", "/h", "-help", "--help", "/?", "?", "-?"
                    ShowHelp(True)
                    System.Environment.Exit(1)

                Case Else : GoTo INVALIDCOMMANDLINE
            End Select
        End While

        Exit Sub

INVALIDCOMMANDLINE:
        Console.Error.WriteLine("invalid commandline arguments")
        ShowHelp(True)
        System.Environment.Exit(1)
    End Sub

    ''' <summary>
    ''' コマンドを並び替える
    ''' </summary>
    Private Function InnerSortCommand(ByVal cmds() As String) As String()
        ' Moves every word beginning with a colon into one lower-cased string placed ahead of the
        ' plain arguments, which keep their order. Each option is followed by a space, so ":R :o"
        ' gives ":r :o ". With no options the slot holds an empty string, so the result always has
        ' at least two elements. A file name starting with a colon is therefore always taken as an
        ' option, even when quoted.
        Dim prefix As String = ""
        Dim words As New List(Of String)
        For i As Integer = 1 To cmds.Length - 1
            If cmds(i).StartsWith(":"c) Then
                prefix += cmds(i).ToLowerInvariant + " "
            Else
                words.Add(cmds(i))
            End If
        Next
        words.Insert(0, prefix)
        words.Insert(0, cmds(0).ToLowerInvariant)
        Return words.ToArray
    End Function

    ''' <summary>
    ''' ヘルプの表示
    ''' </summary>
    Public Sub ShowHelp(ByVal withusage As Boolean)
        Dim ass As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim product As String
        Dim description As String
        Dim copyright As String
        Dim version As String
        product = DirectCast(ass.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
        description = DirectCast(ass.GetCustomAttributes(GetType(System.Reflection.AssemblyDescriptionAttribute), False)(0), System.Reflection.AssemblyDescriptionAttribute).Description
        copyright = DirectCast(ass.GetCustomAttributes(GetType(System.Reflection.AssemblyCopyrightAttribute), False)(0), System.Reflection.AssemblyCopyrightAttribute).Copyright
        version = ass.GetName.Version.ToString(3)
        Console.WriteLine()
        Console.WriteLine(product + " - " + description)
        Console.WriteLine(vbTab & "Ver." + version + " " + copyright)
        Console.WriteLine()

        If withusage Then
            Console.WriteLine(My.Resources.Usage)
            Console.WriteLine()
        End If

        Console.WriteLine(My.Resources.CommandHelp)

    End Sub


    ''' <summary>
    ''' クオートを考慮のスプリットを行う
    ''' </summary>
    Public Function SplitWithQuote(ByVal line As String) As String()
        ' Splits on spaces and tabs. A double quote starts a word that runs to the next quote, or
        ' to the end of the line when unclosed, and keeps any spaces inside. For example put "my
        ' file.txt" dir/ gives put, my file.txt and dir/. A quote in the middle of an unquoted
        ' word stays an ordinary character, and a closing quote ends its word even when text
        ' follows, so "a"b splits into a and b.
        Dim words As New List(Of String)
        Dim pos As Integer = 0
        While pos < line.Length
            If line.Chars(pos) = " "c OrElse line.Chars(pos) = vbTab Then
                pos += 1
            ElseIf line.Chars(pos) = """"c Then
                pos += 1
                ' A quote as the very last character yields an empty word.
                If pos >= line.Length Then
                    words.Add("")
                Else
                    Dim i As Integer = pos
                    While i < line.Length
                        If line.Chars(i) = """"c Then Exit While
                        i += 1
                    End While

                    words.Add(line.Substring(pos, i - pos))
                    ' Steps past the closing quote, or past the end of the line when it was
                    ' missing, which ends the loop.
                    pos = i + 1
                End If
            Else
                Dim i As Integer = pos + 1
                While i < line.Length
                    If line.Chars(i) = " "c OrElse line.Chars(i) = vbTab Then Exit While
                    i += 1
                End While
                words.Add(line.Substring(pos, i - pos))
                ' Steps over the separator that ended the word; any further spaces are skipped by
                ' the first branch.
                pos = i + 1
            End If

        End While
        Return words.ToArray
    End Function

    ''' <summary>
    ''' CTRL+Cが押されたときの動作を設定する
    ''' </summary>
    Private Sub OnConsoleCancelEvent(ByVal sender As Object, ByVal e As System.ConsoleCancelEventArgs)
        ' Runs on a separate thread when Ctrl+C is pressed. During a command it cancels process
        ' termination and raises pCancel, so polling loops stop early; otherwise the event is left
        ' alone and the process ends.
        SyncLock pSyncObject
            If pRunning Then
                e.Cancel = True
                pCancel = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Accepts either the name of a saved setting, taking the first match in list order, or an
    ''' absolute URI for which FsManager can build a new setting. The new client is tested by
    ''' reading its target root. On success that root becomes the current collection and its summary
    ''' line is printed; on failure everything is cleared and False is returned.
    ''' </summary>
    Private Function OpenConnection(ByVal arg As String) As Boolean
        Dim newaccount As Boolean = False
        Dim setting As ConnectionSettingBase = Nothing
        For i As Integer = 0 To pSetting.ConnectionSettings.Count - 1
            If pSetting.ConnectionSettings(i).Name = arg Then setting = pSetting.ConnectionSettings(i) : Exit For
        Next
        If setting Is Nothing Then
            'uriチェック
            Dim u As Uri = Nothing
            If Uri.TryCreate(arg, UriKind.Absolute, u) = False OrElse FsManager.TryCreate(u, setting) = False Then
                Console.WriteLine("no such setting or unsupported uri.")
                Return False
            End If
            newaccount = True
        End If

        ' Only reached once the argument has resolved, so an unknown name leaves the current
        ' connection in place.
        Disconnect()

        pCurrentConnectionSetting = setting
        pFs = pCurrentConnectionSetting.GetClient
        pFs.GroupName = GroupNameMain
        Dim ri As ResourceInfo
        Try
            ' Any exception from this first read, not only a missing resource, counts as a failed
            ' open.
            ri = pFs.GetInfo(pCurrentConnectionSetting.TargetUri)
        Catch ex As Exception
            Disconnect()
            If pSet_Exception Then
                Console.Error.WriteLine(ex.ToString)
            End If
            Console.WriteLine("cannot open.")
            Return False
        End Try

        pCurrentResourceInfo = ri
        InnerShowProp(ri, False)
        Return True
    End Function

    ''' <summary>
    ''' Safe to call with no connection; it runs before each open, on close and quit, and at end of
    ''' input. The client's connection and the setting are reset, then all three connection fields
    ''' return to Nothing.
    ''' </summary>
    Private Sub Disconnect()
        If pFs IsNot Nothing Then
            pFs.ResetConnection()
            pCurrentConnectionSetting.Reset()
        End If
        pFs = Nothing
        pCurrentResourceInfo = Nothing
        If pCurrentConnectionSetting IsNot Nothing Then
            pCurrentConnectionSetting.Reset()
        End If
        pCurrentConnectionSetting = Nothing
    End Sub

    ''' <summary>
    ''' remote uriを解析して返す
    ''' </summary>
    Private Function ParseUri(ByVal str As String) As Uri
        ' Nothing or an empty string means the current collection itself.
        If String.IsNullOrEmpty(str) Then Return pCurrentResourceInfo.Id.Uri

        ' Splits on both slash and backslash and percent-escapes each segment, so spaces and other
        ' reserved characters in names survive. A trailing slash survives as an empty last
        ' segment, which later code detects with UriUtil.EndWithSlash.
        Dim components() As String = str.Split(New Char() {"/"c, "\"c}, StringSplitOptions.None)
        Dim comp As String
        Dim addstr As New List(Of String)
        For Each comp In components
            addstr.Add(Uri.EscapeDataString(comp))
        Next
        ' Resolved with standard relative-URI rules, so a leading slash starts from the server
        ' root and . or .. segments move within the tree. For example, with the current collection
        ' at path /a/, the text b c\d becomes b%20c/d and resolves to /a/b%20c/d.
        Return New Uri(pCurrentResourceInfo.Id.Uri, String.Join("/", addstr.ToArray))
    End Function

    ''' <summary>
    ''' ダウンロード/アップロード処理
    ''' </summary>
    Private Sub InnerTransfer(ByVal rst As Stream, ByVal wst As Stream, ByVal totallength As Long, ByVal starttime As Date)
        ' Copies rst to wst until a read returns 0 or pCancel is raised, overlapping reads and
        ' writes with two 64 KiB buffers. n counts the bytes written and feeds both the gauge and
        ' the average speed since starttime. On cancel it returns at once without the closing
        ' newline and leaves the rest of the stream unread; both callers still close their
        ' streams.
        Dim n As Long = 0
        Dim buffer As Byte() = New Byte(65535) {}
        Dim buffer2 As Byte() = New Byte(65535) {}
        Dim lastdrawtime As Date = starttime

        Dim iar As IAsyncResult = rst.BeginRead(buffer, 0, buffer.Length, Nothing, Nothing)
        Do
            Dim readbyte As Integer = rst.EndRead(iar)
            If pSet_ProgressBar Then
                ' Redraws at most once every 20 ms, and always on the final zero-byte read so the
                ' bar ends complete.
                If readbyte = 0 OrElse DateTime.Now.Subtract(lastdrawtime).TotalMilliseconds > 20 Then
                    lastdrawtime = DateTime.Now
                    '読み込み、書き込み両用
                    Dim completelength As Integer
                    Dim restlength As Integer
                    ' Leaves room for the speed field and the bar's margins; an 80-column console
                    ' gives 80 - 11 = 69 characters.
                    Dim width As Integer = Console.WindowWidth - 1 - 4 - 5 - 1 '最後に1つ、速度に"1023.00xiB"5つ、進捗ゲージに" [" と "]"で4つ
                    ' Small totals draw one character per KiB: a 10 KiB file at 4 KiB shows 4
                    ' stars and 6 dashes, padded to 69 with 59 spaces. Larger totals scale to the
                    ' width: a 100 MiB file half done gives CInt(34.5) = 34 stars and 35 dashes.
                    ' An unknown size of -1 takes the first branch, and the clamps below keep both
                    ' counts between 0 and width.
                    If totallength < width * 1024 Then
                        'width * 1kBにみたない
                        completelength = CInt(n / 1024)
                        restlength = CInt(totallength / 1024) - completelength
                    Else
                        completelength = CInt(n * width / totallength)
                        restlength = width - completelength
                    End If
                    If restlength < 0 Then restlength = 0
                    If completelength > width Then completelength = width
                    ' The leading carriage return redraws the bar over the same console line.
                    Dim msg As String = vbCr + New String("*"c, completelength) + New String("-"c, restlength) + New String(" "c, width - restlength - completelength)
                    Dim secondscount As Double = DateTime.Now.Subtract(starttime).TotalSeconds
                    If secondscount = 0 Then
                        Console.WriteLine(msg + "---------")
                    Else
                        Dim speed As Double = n / secondscount
                        ' Speed is the average in bytes per second, scaled by powers of 1024 and
                        ' printed in four columns with two, one or no decimals. For example,
                        ' 5,242,880 bytes after 2 seconds is 2,621,440 B/s, which divides by
                        ' 1,048,576 to 2.5 and prints as 2.50MiB/s.
                        If speed >= 1125899906842624.0 Then
                            Console.WriteLine(msg + "---------")
                        Else
                            Dim headername As String = ""
                            If speed < 1024 Then
                                headername = "  B/s"
                            ElseIf speed < 1048576 Then
                                speed /= 1024
                                headername = "KiB/s"
                            ElseIf speed < 1073741824 Then
                                speed /= 1048576
                                headername = "MiB/s"
                            ElseIf speed < 1099511627776 Then
                                speed /= 1073741824
                                headername = "GiB/s"
                            ElseIf speed < 1125899906842624 Then
                                speed /= 1099511627776
                                headername = "TiB/s"
                            ElseIf speed < 1152921504606846976 Then
                                speed /= 1125899906842624
                                headername = "PiB/s"
                            Else
                                speed /= 1125899906842624
                                headername = "EiB/s"
                            End If

                            If speed < 10 Then
                                Console.Write("{0} {1,4:0.00}{2}", msg, speed, headername)
                            ElseIf speed < 100 Then
                                Console.Write("{0} {1,4:#0.0}{2}", msg, speed, headername)
                            Else
                                Console.Write("{0} {1,4:###0}{2}", msg, speed, headername)
                            End If
                        End If
                    End If
                End If
            End If

            If readbyte = 0 Then Exit Do
            If pCancel Then Exit Sub

            ' Swaps the buffers, starts the next read into the fresh buffer, and only then writes
            ' the filled one, so the write overlaps the read; readbyte still describes the block
            ' now in buffer2.
            Dim swap As Byte() = buffer
            buffer = buffer2
            buffer2 = swap
            iar = rst.BeginRead(buffer, 0, buffer.Length, Nothing, Nothing)
            wst.Write(buffer2, 0, readbyte)
            n += readbyte
        Loop

        If pSet_ProgressBar Then
            Console.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' リソース情報の表示
    ''' </summary>
    Private Sub InnerShowProp(ByVal ri As ResourceInfo, ByVal detail As Boolean, Optional ByVal tab As Integer = 0)
        ' Prints one listing line: modification time, a <DIR> marker or blanks, a seven-column
        ' size and the name. Names are indented two spaces per tab level to show nesting in
        ' recursive listings; with fullpath on, the absolute path is printed instead, without
        ' indent. With detail, each property name and value follows on its own line, then a blank
        ' line.
        Console.Write(ri.LastModifiedTime.ToString("yyyy/MM/dd HH:mm") + " ")
        If ri.IsCollection Then
            Console.Write("<DIR> ")
        Else
            Console.Write("      ")
        End If

        ' A negative size means unknown and prints blanks of the same width. Below 1024 the size
        ' prints in bytes; above that it is divided by the largest power of 1024 that keeps it
        ' under 1024, so 1,572,864 bytes shows as 1.50MiB.
        If ri.Size < 0 Then
            'サイズ不明なら飛ばす
            Console.Write("       ")
        ElseIf ri.Size < 1024 Then
            'B単位
            Console.Write("{0,4:###0}  B", ri.Size)
        ElseIf ri.Size >= 1152921504606846976 Then
            Console.WriteLine("-------")
        Else
            '1024から進数で表示
            Dim size As Double = ri.Size
            Dim header As String
            If size < 1048576 Then
                'kB
                size /= 1024
                header = "KiB"
            ElseIf size < 1073741824 Then
                'Mb
                size /= 1048576
                header = "MiB"
            ElseIf size < 1099511627776 Then
                'Gb
                size /= 1073741824
                header = "GiB"
            ElseIf size < 1125899906842624 Then
                'Tb
                size /= 1099511627776
                header = "TiB"
            Else
                'Pb
                size /= 1125899906842624
                header = "PiB"
            End If

            If size < 10 Then
                Console.Write("{0,4:0.00}{1}", size, header)
            ElseIf size < 100 Then
                Console.Write("{0,4:#0.0}{1}", size, header)
            Else
                Console.Write("{0,4:###0}{1}", size, header)
            End If

        End If

        Console.Write(" ")
        If pSet_FullPath Then
            Console.Write(ri.Id.Uri.AbsolutePath)
        Else
            Console.Write(New String(" "c, tab * 2) + UriUtil.GetLastName(ri.Id.Uri))
        End If
        Console.WriteLine()

        If detail Then
            For i As Integer = 0 To ri.Properties.Count - 1
                Console.WriteLine(ri.Properties(i).Name + vbTab + ri.Properties(i).Value)
            Next
            Console.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' ファイルシステムエントリ情報の表示（ローカル用）
    ''' </summary>
    Private Sub InnerShowPropLocal(ByVal fsi As FileSystemInfo)
        ' Local counterpart of InnerShowProp: files print the same size column, directories print
        ' <DIR> and blanks, and fullpath chooses between FullName and the bare name. There is no
        ' indentation level.
        Console.Write(fsi.LastWriteTime.ToString("yyyy/MM/dd HH:mm") + " ")
        Dim fi As FileInfo = TryCast(fsi, FileInfo)
        If fi IsNot Nothing Then
            Console.Write("      ")
            If fi.Length < 1024 Then
                'B単位
                Console.Write("{0,4:###0}  B", fi.Length)
            Else
                '1024から進数で表示
                Dim size As Double = fi.Length
                Dim header As String
                If size < 1048576 Then
                    'kB
                    size /= 1024
                    header = "KiB"
                ElseIf size < 1073741824 Then
                    'Mb
                    size /= 1048576
                    header = "MiB"
                ElseIf size < 1099511627776 Then
                    'Gb
                    size /= 1073741824
                    header = "GiB"
                ElseIf size < 1125899906842624 Then
                    'Tb
                    size /= 1099511627776
                    header = "TiB"
                ElseIf size < 1152921504606846976 Then
                    'Pb
                    size /= 1125899906842624
                    header = "PiB"
                Else
                    header = "EiB"
                End If

                If size < 10 Then
                    Console.Write("{0,4:0.00}{1}", size, header)
                ElseIf size < 100 Then
                    Console.Write("{0,4:#0.0}{1}", size, header)
                Else
                    Console.Write("{0,4:###0}{1}", size, header)
                End If
            End If
        Else
            Console.Write("<DIR> ")
            Console.Write("       ")
        End If

        Console.Write(" ")
        If pSet_FullPath Then
            Console.Write(fsi.FullName)
        Else
            Console.Write(fsi.Name)

        End If
        Console.WriteLine()
    End Sub


#Region "プロンプト"

    ''' <summary>
    ''' (yes/no/cancel)
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    Private Function InnerPromptYNC(ByVal message As String) As Boolean
        ' With prompts off the answer is yes, so deletes, overwrites and merges go ahead unasked.
        ' Only y, n or c end the loop, in any case and with surrounding spaces ignored; anything
        ' else asks again. c and end of input raise pCancel, which returns False here and also
        ' stops the enclosing operation. If pCancel is already raised, False is returned without
        ' asking.
        If pSet_Prompt = False Then Return True
        Do Until pCancel
            Console.Write(message + "(Yes/No/Cancel)")
            Dim x As String = Console.ReadLine
            If x Is Nothing Then pCancel = True 'The end of input cancels
            If String.IsNullOrEmpty(x) Then Continue Do
            x = x.Trim.ToLowerInvariant
            If x = "y" Then
                Return True
            ElseIf x = "n" Then
                Return False
            ElseIf x = "c" Then
                pCancel = True
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' (retry/ignore/cancel)
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    Private Function InnerPromptRIC(ByVal message As String) As Boolean
        ' True means retry and False means ignore. With prompts off the answer is ignore, so a
        ' failing step is skipped rather than retried forever; c and end of input raise pCancel
        ' and return False.
        If pSet_Prompt = False Then Return False
        Do Until pCancel
            Console.Write(message + "(Retry/Ignore/Cancel)")
            Dim s As String = Console.ReadLine
            If s Is Nothing Then pCancel = True 'The end of input cancels
            If String.IsNullOrEmpty(s) Then Continue Do
            s = s.Trim.ToLowerInvariant
            If s = "r" Then
                Return True
            ElseIf s = "i" Then
                Return False
            ElseIf s = "c" Then
                pCancel = True
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' (yes/no)
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    Private Function InnerPromptYN(ByVal message As String) As Boolean
        ' Same rules as InnerPromptYNC but without a cancel choice; only end of input raises
        ' pCancel here.
        If pSet_Prompt = False Then Return True
        Do Until pCancel
            Console.Write(message + "(Yes/No)")
            Dim x As String = Console.ReadLine
            If x Is Nothing Then pCancel = True 'The end of input cancels
            If String.IsNullOrEmpty(x) Then Continue Do
            x = x.Trim.ToLowerInvariant
            If x = "y" Then
                Return True
            ElseIf x = "n" Then
                Return False
            End If
        Loop
        Return False
    End Function

#End Region

    ''' <summary>
    ''' ワイルドカードで検索する
    ''' </summary>
    Private Function MatchWildCard(ByVal expression As String, ByVal target As String) As Boolean
        ' Builds an anchored regex: the whole pattern is escaped, then each escaped * becomes .*,
        ' so * matches any run of characters and every other character, including ? and ., matches
        ' only itself. For example *.txt becomes ^.*\.txt$, which matches a.txt but not a.txt.bak.
        ' Matching is case-sensitive.
        Dim regexstring As String = "^" & Regex.Escape(expression).Replace("\*", ".*") & "$"
        Return System.Text.RegularExpressions.Regex.Match(target, regexstring).Success
    End Function

#Region "情報取得"

    ''' <summary>
    ''' リソースの表示
    ''' </summary>
    ''' <param name="detail">プロパティの詳細を表示するかどうか</param>
    Private Sub List(ByVal src As String, ByVal recursive As Boolean, ByVal detail As Boolean)
        ' When the last segment contains *, the parent is listed, filtered by that pattern. The
        ' code treats index 0 of GetInfoAndEntries as the target and the rest as its children, so
        ' the loop starts at 1. A file target is printed alone, and a wildcard whose parent is not
        ' a collection is rejected.
        Dim u As Uri = ParseUri(src)
        Dim wildcard As String = Nothing
        If UriUtil.GetLastName(u).Contains("*") Then
            wildcard = UriUtil.GetLastName(u)
            u = UriUtil.GetParent(u)
        End If

        Dim ris() As ResourceInfo = pFs.GetInfoAndEntries(u)
        If ris(0).IsCollection = False Then
            If wildcard IsNot Nothing Then Console.WriteLine("no such resource") : Exit Sub
            InnerShowProp(ris(0), detail, 0)
        Else
            Dim name As String
            For i As Integer = 1 To ris.Length - 1
                ' pCancel stops the listing between entries.
                If pCancel Then Exit Sub
                name = UriUtil.GetLastName(ris(i).Id.Uri)
                If wildcard IsNot Nothing AndAlso MatchWildCard(wildcard, name) = False Then Continue For
                InnerShowProp(ris(i), detail)

                If recursive Then
                    If ris(i).IsCollection Then
                        InnerListCollection(ris(i), detail, 1)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' コレクション再帰処理用関数
    ''' </summary>
    Private Sub InnerListCollection(ByVal ri As ResourceInfo, ByVal detail As Boolean, ByVal tab As Integer)
' GetEntries returns only the children, unlike GetInfoAndEntries, so this loop starts at 0. Retry
' jumps back to eEntries and lists again.
eEntries:
        Dim ris() As ResourceInfo
        Try
            ris = pFs.GetEntries(ri.Id)
        Catch ex As Exception
            If pSet_Exception Then
                Console.Error.WriteLine(ex.ToString)
            End If
            ' Ignoring a failure skips this collection's subtree but the caller goes on listing
            ' its siblings.
            If InnerPromptRIC("cannot get property.") Then GoTo eEntries
            Exit Sub
        End Try

        For i As Integer = 0 To ris.Length - 1
            If pCancel Then Exit Sub
            ' Depth-first: each entry is printed before the contents of a child collection, one
            ' indent level deeper.
            InnerShowProp(ris(i), detail, tab)

            If ris(i).IsCollection Then
                InnerListCollection(ris(i), detail, tab + 1)
            End If
        Next
    End Sub


#End Region

#Region "削除"

    ''' <summary>
    ''' Deletes the resource named by src, or with a * in its last segment the matching children of
    ''' its parent. Every removal goes through InnerDel, which shows the resource and asks first.
    ''' Without recursive a collection is handed to pFs.Delete in one request; with recursive its
    ''' contents go first, depth-first, and the collection itself only if every descendant went. b
    ''' uses And, not AndAlso, so later children are still tried after one fails.
    ''' </summary>
    Private Sub Del(ByVal src As String, ByVal recursive As Boolean)
        Dim u As Uri = ParseUri(src)
        Dim wildcard As String = Nothing
        If UriUtil.GetLastName(u).Contains("*") Then
            wildcard = UriUtil.GetLastName(u)
            u = UriUtil.GetParent(u)
        End If

        Dim ris() As ResourceInfo = pFs.GetInfoAndEntries(u)
        ' A file target is deleted alone; with a wildcard the target was the parent, which has to
        ' be a collection.
        If ris(0).IsCollection = False Then
            If wildcard IsNot Nothing Then Console.WriteLine("no such resource") : Exit Sub
            InnerDel(ris(0))
        Else
            Dim name As String
            If wildcard IsNot Nothing Then
                For i As Integer = 1 To ris.Length - 1
                    If pCancel Then Exit Sub
                    name = UriUtil.GetLastName(ris(i).Id.Uri)
                    If wildcard IsNot Nothing AndAlso MatchWildCard(wildcard, name) = False Then Continue For
                    ' With recursive, a matching collection is emptied first and removed only if
                    ' InnerDelCollection reports that all its contents went.
                    If recursive AndAlso ris(i).IsCollection Then
                        If InnerDelCollection(ris(i)) Then
                            InnerDel(ris(i))
                        End If
                    Else
                        InnerDel(ris(i))
                    End If
                Next
            Else
                Dim b As Boolean = True
                If recursive Then
                    For i As Integer = 1 To ris.Length - 1
                        If pCancel Then Exit Sub
                        If ris(i).IsCollection Then
                            If InnerDelCollection(ris(i)) Then
                                b = b And InnerDel(ris(i))
                            Else
                                b = False
                            End If
                        Else
                            b = b And InnerDel(ris(i))
                        End If
                    Next
                End If
                ' Without recursive b stays True and the collection is deleted directly; a cancel
                ' returns before this line, so the parent is kept.
                If b Then InnerDel(ris(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' 一つのリソースを削除する
    ''' </summary>
    Private Function InnerDel(ByVal ri As ResourceInfo) As Boolean
        ' Shows the resource, asks Delete?, then repeats the delete for as long as the user picks
        ' Retry. Returns True only when the delete succeeded, so callers keep a parent whose child
        ' was declined, failed or cancelled.
        InnerShowProp(ri, False)
        If InnerPromptYNC("Delete?") = False Then Return False

        Do
            Try
                pFs.Delete(ri.Id)
                Return True
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                If InnerPromptRIC("cannot delete resource.") Then
                    Continue Do
                Else
                    Return False
                End If
            End Try
        Loop

    End Function

    ''' <summary>
    ''' コレクションを削除する
    ''' </summary>
    Private Function InnerDelCollection(ByVal ri As ResourceInfo, Optional ByVal tab As Integer = 0) As Boolean
        ' Removes everything inside ri, children before parents, but not ri itself. Returns False
        ' when the entries cannot be read and the user ignores, when any descendant is declined or
        ' fails, or on cancel, so the caller keeps ri.
        Dim ris() As ResourceInfo
        Do
            Try
                ris = pFs.GetEntries(ri.Id)
                Exit Do
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                If InnerPromptRIC("cannot get property.") Then
                    Continue Do
                Else
                    Return False
                End If
            End Try
        Loop

        Dim b As Boolean = True
        For i As Integer = 0 To ris.Length - 1
            If pCancel Then Return False
            ' A sub-collection is deleted only after all of its own contents were removed.
            If ris(i).IsCollection Then
                If InnerDelCollection(ris(i), tab + 1) Then
                    b = b And InnerDel(ris(i))
                Else
                    b = False
                End If
            Else
                b = b And InnerDel(ris(i))
            End If
        Next
        Return b
    End Function

#End Region

#Region "ディレクトリ作成"

    ''' <summary>
    ''' リモートディレクトリの作成
    ''' </summary>
    Private Sub MkDir(ByVal target As String)
        Dim name As String
        Dim parent As ResourceInfo
        ' A target containing a slash is resolved with ParseUri and created under its resolved
        ' parent, which has to exist; a bare name is created directly in the current collection.
        If target.Contains("/"c) Then
            Dim u As Uri = ParseUri(target)
            parent = pFs.GetInfo(UriUtil.GetParent(u))
            name = UriUtil.GetLastName(u)
        Else
            parent = pCurrentResourceInfo
            name = target
        End If
        pFs.CreateCollection(parent.Id, name)
    End Sub

#End Region

#Region "操作"

    ''' <summary>
    ''' remote <=> remote 移動
    ''' </summary>
    Private Sub Move(ByVal src As String, ByVal dst As String, ByVal overwrite As Boolean)
        ' Moves one remote resource, with three destination forms. Ending in /, dst must be an
        ' existing collection and the resource keeps its name. Containing / elsewhere, its parent
        ' must be an existing collection and the last segment is the new name. With no slash, the
        ' text is passed as a bare name with Nothing as the destination id, leaving pFs.Move to
        ' interpret it. So move a.txt sub/ keeps the name, and move a.txt sub/b.txt also renames.
        Dim srcuri As Uri = ParseUri(src)
        Dim targetname As String = Nothing
        Dim sri As ResourceInfo
        ' Only a missing source is reported here; any other error reaches the handler in Main.
        Try
            sri = pFs.GetInfo(srcuri)
        Catch ex As RemoteResourceNotFoundException
            If pSet_Exception Then
                Console.Error.WriteLine(ex.ToString)
            End If
            Console.WriteLine("no source resource")
            Exit Sub
        End Try

        Dim dstid As ResourceId
        If dst.EndsWith("/") Then
            '"/"で終わるならコレクションを指していると仮定する
            Dim dsturi As Uri = ParseUri(dst)
            Dim dri As ResourceInfo
            Try
                dri = pFs.GetInfo(dsturi)
            Catch ex As RemoteResourceNotFoundException
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("no destination collection")
                Exit Sub
            End Try
            If dri.IsCollection = False Then
                Console.WriteLine("cannot move files in to the file")
                Exit Sub
            End If
            dstid = dri.Id
            targetname = Nothing
        ElseIf dst.Contains("/") Then
            Dim dsturi As Uri = ParseUri(dst)
            Dim dri As ResourceInfo
            Try
                dri = pFs.GetInfo(UriUtil.GetParent(dsturi))
            Catch ex As RemoteResourceNotFoundException
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("no destination collection")
                Exit Sub
            End Try
            If dri.IsCollection = False Then
                Console.WriteLine("cannot move files in to the file")
                Exit Sub
            End If
            dstid = dri.Id
            targetname = UriUtil.GetLastName(dsturi)
        Else
            dstid = Nothing
            targetname = dst
        End If
        pFs.Move(sri.Id, dstid, targetname, overwrite)
    End Sub

    ''' <summary>
    ''' remote <=> remote コピー
    ''' </summary>
    Private Sub Copy(ByVal src As String, ByVal dst As String, ByVal overwrite As Boolean)
        ' Same destination forms and checks as Move, ending in pFs.Copy.
        Dim srcuri As Uri = ParseUri(src)
        Dim targetname As String = Nothing
        Dim sri As ResourceInfo
        Try
            sri = pFs.GetInfo(srcuri)
        Catch ex As RemoteResourceNotFoundException
            If pSet_Exception Then
                Console.Error.WriteLine(ex.ToString)
            End If
            Console.WriteLine("no source resource")
            Exit Sub
        End Try

        Dim dstid As ResourceId
        If dst.EndsWith("/") Then
            '"/"で終わるならコレクションを指していると仮定する
            Dim dsturi As Uri = ParseUri(dst)
            Dim dri As ResourceInfo
            Try
                dri = pFs.GetInfo(dsturi)
            Catch ex As RemoteResourceNotFoundException
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("no destination collection")
                Exit Sub
            End Try
            If dri.IsCollection = False Then
                Console.WriteLine("cannot copy files in to the file")
                Exit Sub
            End If
            dstid = dri.Id
            targetname = Nothing
        ElseIf dst.Contains("/") Then
            Dim dsturi As Uri = ParseUri(dst)
            Dim dri As ResourceInfo
            Try
                dri = pFs.GetInfo(UriUtil.GetParent(dsturi))
            Catch ex As RemoteResourceNotFoundException
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                Console.WriteLine("no destination collection")
                Exit Sub
            End Try
            If dri.IsCollection = False Then
                Console.WriteLine("cannot copy files in to the file")
                Exit Sub
            End If
            dstid = dri.Id
            targetname = UriUtil.GetLastName(dsturi)
        Else
            dstid = Nothing
            targetname = dst
        End If
        pFs.Copy(sri.Id, dstid, targetname, overwrite)
    End Sub

#End Region

#Region "ダウンロード"

    ''' <summary>
    ''' リモートに接続してダウンロード
    ''' </summary>
    ''' <param name="recursive">再帰的にダウンロードするかどうか</param>
    Private Sub [Get](ByVal src As String, ByVal dst As String, ByVal recursive As Boolean)
        ' A * in the last segment selects matching children of the parent, but only when src does
        ' not end with /. A missing dst becomes the working directory with a trailing separator,
        ' which means "into it". The branches below check the local destination before any
        ' transfer starts.
        Dim u As Uri = ParseUri(src)
        Dim wildcard As String = Nothing
        Dim name As String = UriUtil.GetLastName(u)
        If UriUtil.EndWithSlash(u) = False AndAlso name.Contains("*"c) Then
            wildcard = UriUtil.GetLastName(u)
            u = UriUtil.GetParent(u)
        End If

        ' Local destinations follow one rule: a trailing separator means "into this existing
        ' directory", and without it the path names the target itself. The alternative separator
        ' ('/' on Windows) is accepted as the separator.
        If String.IsNullOrEmpty(dst) Then dst = "." + Path.DirectorySeparatorChar
        dst = dst.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar)
        Dim ris() As ResourceInfo = pFs.GetInfoAndEntries(u)
        If ris(0).IsCollection = False Then
            '単体ファイルの場合
            If wildcard IsNot Nothing Then Console.WriteLine("no such resource.") : Exit Sub

            ' For one file: an existing directory needs the trailing separator and then receives
            ' the file under its remote name; an existing file is overwritten after InnerGetFile
            ' asks; a new path names the file and must not end with a separator. So get a.txt dl\
            ' writes dl\a.txt, while get a.txt dl is refused when dl is a directory.
            If Directory.Exists(dst) Then
                'コレクションへのダウンロードの場合
                '区切り文字で終わらないパスを指定した場合
                If dst.EndsWith(Path.DirectorySeparatorChar) = False Then Console.WriteLine("cannot put file on a collection.") : Exit Sub
                '同名のコレクションに置き換える
                dst = InnerCombineLocalPath(dst, UriUtil.GetLastName(ris(0).Id.Uri))
                If dst Is Nothing Then Console.WriteLine("invalid resource name.") : Exit Sub
            ElseIf File.Exists(dst) Then
                'ファイルへのダウンロードの場合
                '区切り文字を指定した場合
                If dst.EndsWith(Path.DirectorySeparatorChar) Then Console.WriteLine("no such directory") : Exit Sub
            Else
                'リソースの無いパス
                If dst.EndsWith(Path.DirectorySeparatorChar) Then Console.WriteLine("no such directory") : Exit Sub
            End If

            'ダウンロード
            InnerGetFile(ris(0), dst)

        Else
            'コレクションの場合

            If wildcard IsNot Nothing Then
                'ワイルドカードつきのコレクション指定

                'ディレクトリでない場合はファイルが作れない
                If Directory.Exists(dst) = False Then Console.WriteLine("no such directory") : Exit Sub
                ' Wildcard downloads need an existing directory given with a trailing separator.
                ' Matching files come first, then with recursive each matching sub-collection goes
                ' into a same-named local directory; without recursive, matching collections are
                ' skipped.
                If dst.EndsWith(Path.DirectorySeparatorChar) = False Then Console.WriteLine("cannot get files on a director.('\' may be forgot)") : Exit Sub

                For i As Integer = 1 To ris.Length - 1
                    If pCancel Then Exit Sub
                    If ris(i).IsCollection Then Continue For
                    name = UriUtil.GetLastName(ris(i).Id.Uri)
                    If MatchWildCard(wildcard, name) = False Then Continue For
                    ' Rejects any remote name that would place a file outside dst; such entries
                    ' are skipped with a message.
                    Dim filepath As String = InnerCombineLocalPath(dst, name)
                    If filepath Is Nothing Then Console.WriteLine("invalid resource name.") : Continue For
                    InnerGetFile(ris(i), filepath)
                Next
                If recursive Then
                    For i As Integer = 1 To ris.Length - 1
                        If pCancel Then Exit Sub
                        If ris(i).IsCollection = False Then Continue For
                        name = UriUtil.GetLastName(ris(i).Id.Uri)
                        If MatchWildCard(wildcard, name) = False Then Continue For
                        Dim dirpath As String = InnerCombineLocalPath(dst, name)
                        If dirpath Is Nothing Then Console.WriteLine("invalid resource name.") : Continue For
                        InnerGetCollection(ris(i), Nothing, dirpath, recursive)
                    Next
                End If

            Else
                'ディレクトリの場合

                If File.Exists(dst) Then Console.WriteLine("cannot get files into a file.") : Exit Sub

                ' An existing directory given with a trailing separator receives a new sub-folder
                ' named after the collection. Without it the collection is merged into that
                ' directory after the Integrate prompt.
                If Directory.Exists(dst) Then
                    '区切り文字を指定した場合
                    If dst.EndsWith(Path.DirectorySeparatorChar) Then
                        dst = InnerCombineLocalPath(dst, UriUtil.GetLastName(ris(0).Id.Uri))
                        If dst Is Nothing Then Console.WriteLine("invalid resource name.") : Exit Sub
                    End If
                ElseIf dst.EndsWith(Path.DirectorySeparatorChar) Then
                    Console.WriteLine("no such directory")
                    Exit Sub
                End If

                ' Reuses the children already returned by GetInfoAndEntries so they are not
                ' fetched again. destris has ris.Length - 1 elements: a collection with 3 children
                ' gives ris of 4 and destris of 3, and an empty collection gives an empty array.
                Dim destris(ris.Length - 2) As ResourceInfo
                Array.Copy(ris, 1, destris, 0, ris.Length - 1)
                InnerGetCollection(ris(0), destris, dst, recursive)
            End If

        End If
    End Sub

    ''' <summary>
    ''' リモートコレクションのダウンロード処理
    ''' </summary>
    Private Sub InnerGetCollection(ByVal ri As ResourceInfo, ByVal ris() As ResourceInfo, ByVal destpath As String, ByVal recursive As Boolean)
' Shows the collection, then creates destpath or asks to merge into the existing one. It downloads
' the files, then with recursive the sub-collections into same-named subdirectories, and finally
' copies the remote times onto the directory. Entries are fetched only when ris is Nothing. Errors
' here are always printed, and a retry restarts at eDirectory, which finds the directory now
' exists and asks the merge question again.
eDirectory:
        Try
            InnerShowProp(ri, False)

            'コレクション発見
            'Directoryを作成する
            If Directory.Exists(destpath) Then
                ' Declining the merge skips this collection and everything below it.
                If InnerPromptYNC("Directory already exists. Integrate?") Then
                    '既存ディレクトリに統合する場合
                Else
                    Exit Sub
                End If
            Else
                Directory.CreateDirectory(destpath)
            End If

            If ris Is Nothing Then
                Do
                    Try
                        ris = pFs.GetEntries(ri.Id)
                        Exit Do
                    Catch ex As Exception
                        If pSet_Exception Then
                            Console.Error.WriteLine(ex.ToString)
                        End If
                        If InnerPromptRIC("cannot get collection entries.") Then
                            Continue Do
                        Else
                            Exit Do
                        End If
                    End Try
                Loop
                ' Ignoring a listing failure leaves ris Nothing and skips this collection's
                ' contents and times.
                If ris Is Nothing Then Exit Sub
            End If

            'すべてのファイルをコピー
            For i As Integer = 0 To ris.Length - 1
                If pCancel Then Exit Sub
                If ris(i).IsCollection Then Continue For
                Dim name As String = UriUtil.GetLastName(ris(i).Id.Uri)
                Dim filepath As String = InnerCombineLocalPath(destpath, name)
                If filepath Is Nothing Then Console.WriteLine("invalid resource name.") : Continue For
                InnerGetFile(ris(i), filepath)
            Next
            '再帰的な場合はコレクションも
            If recursive Then
                For i As Integer = 0 To ris.Length - 1
                    If pCancel Then Exit Sub
                    If ris(i).IsCollection = False Then Continue For
                    Dim name As String = UriUtil.GetLastName(ris(i).Id.Uri)
                    Dim dirpath As String = InnerCombineLocalPath(destpath, name)
                    If dirpath Is Nothing Then Console.WriteLine("invalid resource name.") : Continue For
                    InnerGetCollection(ris(i), Nothing, dirpath, recursive)
                Next
            End If
            ' Times are set after all contents are written, because creating entries changes a
            ' directory's last write time.
            InnerSetTimesLocal(destpath, ri.LastModifiedTime, ri.CreationTime, ri.LastAccessTime)

        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
            If InnerPromptRIC("error occurred during downloading collection.") Then
                GoTo eDirectory
            End If
        End Try
    End Sub

    ''' <summary>
    ''' リモートファイルのダウンロード処理
    ''' </summary>
    Private Sub InnerGetFile(ByVal ri As ResourceInfo, ByVal destpath As String)
' Has two retry levels. A failure while opening or transferring repeats only the transfer from
' eFile; a failure before that restarts at eStart and asks the overwrite question again.
' FileMode.Create truncates, so each attempt writes the file from byte 0.
eStart:
        Try
            InnerShowProp(ri, False)

            'ファイルの確認
            If File.Exists(destpath) Then
                If InnerPromptYNC("File already exists. Overwrite?") = False Then Exit Sub
            End If

eFile:
            Try
                'ダウンロード
                Dim n As Long = ri.Size
                Dim starttime As Date = DateTime.Now
                Using lfs As Stream = File.Open(destpath, FileMode.Create, FileAccess.Write)
                    Dim rfs As Stream = pFs.OpenRead(ri.Id, 0, -1)
                    ' bCatched stays True unless the transfer finished. A Close failure after a
                    ' failed transfer is swallowed so the transfer's own exception reaches the
                    ' retry prompt, while a Close failure after a good transfer is raised and
                    ' handled there.
                    Dim bCatched As Boolean = True
                    Try
                        InnerTransfer(rfs, lfs, n, starttime)
                        bCatched = False
                    Finally
                        Try
                            rfs.Close()
                        Catch When bCatched
                        End Try
                    End Try
                End Using
                ' Times are applied after the Using block has closed the local file. After a
                ' cancel, InnerSetTimesLocal returns without touching the partial file.
                InnerSetTimesLocal(destpath, ri.LastModifiedTime, ri.CreationTime, ri.LastAccessTime)
                Exit Sub
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                If InnerPromptRIC("error occurred during downloading file.") Then
                    GoTo eFile
                Else
                    Exit Sub
                End If
            End Try

        Catch ex As Exception
            If pSet_Exception Then
                Console.Error.WriteLine(ex.ToString)
            End If
            If InnerPromptRIC("error occurred during downloading file.") Then
                GoTo eStart
            Else
                Exit Sub
            End If
        End Try
    End Sub

    ''' <summary>
    ''' ローカルフォルダ内のパスを組み立てる（フォルダ外を指す場合はNothing）
    ''' </summary>
    Private Function InnerCombineLocalPath(ByVal basepath As String, ByVal name As String) As String
        ' Returns basepath combined with name only when the full result lies strictly inside
        ' basepath, otherwise Nothing. The base gets a trailing separator before the prefix test,
        ' so dl does not admit dlx. A name ..\x resolves outside dl and fails; a rooted name
        ' replaces the base in Path.Combine and fails; an empty name resolves to the base itself
        ' and fails the length test. The comparison ignores case, and the combined path, not its
        ' full form, is returned.
        Dim basefull As String = Path.GetFullPath(basepath)
        If basefull.EndsWith(Path.DirectorySeparatorChar) = False Then basefull += Path.DirectorySeparatorChar
        Dim combined As String = Path.Combine(basepath, name)
        Dim combinedfull As String = Path.GetFullPath(combined)
        If combinedfull.Length <= basefull.Length OrElse combinedfull.StartsWith(basefull, StringComparison.OrdinalIgnoreCase) = False Then Return Nothing
        Return combined
    End Function

    ''' <summary>
    ''' Copies creation, access and modification times onto a local file or directory, passing them
    ''' in that order, and retries on failure. A raised pCancel skips it entirely, and with prompts
    ''' off a failure is ignored after one try.
    ''' </summary>
    Private Sub InnerSetTimesLocal(ByVal path As String, ByVal lastmodifiedtime As Date, ByVal creationtime As Date, ByVal lastaccesstime As Date)
        If pCancel Then Exit Sub
        Do
            Try
                Rei.Fs.IO.FileSystem.SetFileTime(path, creationtime, lastaccesstime, lastmodifiedtime)
                Exit Do
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                If InnerPromptRIC("error occurred during setting time.") = False Then
                    Exit Do
                Else
                    Continue Do
                End If
            End Try
        Loop
    End Sub

#End Region

#Region "アップロード"

    ''' <summary>
    ''' リモートに接続してアップロードする
    ''' </summary>
    ''' <param name="recursive">再帰的にアップロードするかどうか</param>
    Private Sub Put(ByVal src As String, ByVal dst As String, ByVal recursive As Boolean)
        ' Uploads a local file, a directory, or the entries matching a * or ? pattern in the last
        ' path segment; an empty directory part means the working directory. The local path is
        ' tried as a file first, then as a directory. On the remote side a trailing / means "into
        ' that collection", and otherwise the last segment is the name to create or overwrite.
        Dim localpathname As String = src
        Dim localwildcard As String = Nothing
        Dim lastpart As String = Path.GetFileName(src)
        If lastpart.Contains("*") OrElse lastpart.Contains("?") Then
            localwildcard = lastpart
            localpathname = Path.GetDirectoryName(src)
        End If
        If String.IsNullOrEmpty(localpathname) Then localpathname = ".\"
        Dim localfi As FileInfo = New FileInfo(localpathname)
        Dim localdi As DirectoryInfo = New DirectoryInfo(localpathname)

        If localfi.Exists Then
            'ファイルの場合
            If localwildcard IsNot Nothing Then Console.Error.WriteLine("no such file") : Exit Sub

            ' Handles three cases for dst. If missing, it names a new file in its parent and must
            ' not end with /. If an existing collection, it must end with / and the file keeps its
            ' local name. If an existing file, it is overwritten in its parent. So put a.txt sub/
            ' uploads sub/a.txt, and put a.txt sub/b.txt uploads b.txt into sub.
            Dim dsturi As Uri = ParseUri(dst)
            Dim dstname As String
            Dim remotedpi As ResourceInfo = Nothing
            Try
                ' Only RemoteResourceNotFoundException counts as absent; other errors reach the
                ' handler in Main.
                remotedpi = pFs.GetInfo(dsturi)
            Catch ex As RemoteResourceNotFoundException
            End Try

            If remotedpi Is Nothing Then
                If UriUtil.EndWithSlash(dsturi) Then Console.WriteLine("no such collection") : Exit Sub
                dstname = UriUtil.GetLastName(dsturi)
                Try
                    remotedpi = pFs.GetInfo(UriUtil.GetParent(dsturi))
                Catch ex As RemoteResourceNotFoundException
                    Console.WriteLine("no such collection") : Exit Sub
                End Try
            ElseIf remotedpi.IsCollection Then
                'コレクションが存在する場合
                If UriUtil.EndWithSlash(dsturi) = False Then Console.WriteLine("cannot put file on a collection.") : Exit Sub
                dstname = localfi.Name
            Else
                'ファイルが存在する場合
                If UriUtil.EndWithSlash(dsturi) Then Console.WriteLine("no such collection") : Exit Sub
                dstname = UriUtil.GetLastName(dsturi)
                Try
                    remotedpi = pFs.GetInfo(UriUtil.GetParent(dsturi))
                Catch ex As RemoteResourceNotFoundException
                    Console.WriteLine("no such collection") : Exit Sub
                End Try
            End If

            InnerPutFile(localfi, remotedpi.Id, dstname)

        ElseIf localdi.Exists Then
            'ディレクトリの場合

            If localwildcard IsNot Nothing Then
                'コレクション内ファイル指定
                Dim dsturi As Uri = ParseUri(dst)
                ' A wildcard upload needs dst to end with / and name an existing collection. Files
                ' go first, then with recursive each matching directory becomes a same-named
                ' sub-collection.
                If UriUtil.EndWithSlash(dsturi) = False Then Console.WriteLine("cannot put files on a single file.('/' may be forgot)") : Exit Sub

                Dim remotedi As ResourceInfo = Nothing
                Try
                    remotedi = pFs.GetInfo(dsturi)
                Catch ex As RemoteResourceNotFoundException
                    Console.WriteLine("no such collection") : Exit Sub
                End Try
                If remotedi.IsCollection = False Then Console.WriteLine("cannot put files on a file.") : Exit Sub

                'ローカルファイル情報列挙
                Dim fsis() As FileSystemInfo = localdi.GetFileSystemInfos(localwildcard)
                'すべてのファイルをコピー
                For i As Integer = 0 To fsis.Length - 1
                    Dim currentlocalfi As FileInfo = TryCast(fsis(i), FileInfo)
                    If currentlocalfi Is Nothing Then Continue For
                    InnerPutFile(currentlocalfi, remotedi.Id, currentlocalfi.Name)
                Next
                '再帰的な場合はコレクションも
                If recursive Then
                    For i As Integer = 0 To fsis.Length - 1
                        Dim currentlocaldi As DirectoryInfo = TryCast(fsis(i), DirectoryInfo)
                        If currentlocaldi Is Nothing Then Continue For
                        InnerPutCollection(currentlocaldi, remotedi.Id, currentlocaldi.Name, recursive)
                    Next
                End If

            Else
                '個別指定の場合
                Dim dsturi As Uri = ParseUri(dst)
                Dim remoteri As ResourceInfo = Nothing
                Try
                    remoteri = pFs.GetInfo(dsturi)
                Catch ex As RemoteResourceNotFoundException
                End Try

                Dim targetname As String = Nothing
                ' Handles four cases for a whole directory. A missing dst names the new collection
                ' in its parent. An existing collection given with / receives a sub-collection
                ' named after the local directory. One given without / is itself the target,
                ' looked up through its parent so InnerPutCollection finds it by name and asks to
                ' merge. A file as dst is refused.
                If remoteri Is Nothing Then
                    If UriUtil.EndWithSlash(dsturi) Then Console.WriteLine("no such collection") : Exit Sub
                    targetname = UriUtil.GetLastName(dsturi)
                    Try
                        remoteri = pFs.GetInfo(UriUtil.GetParent(dsturi))
                    Catch ex As RemoteResourceNotFoundException
                        Console.WriteLine("no such collection") : Exit Sub
                    End Try

                ElseIf remoteri.IsCollection Then
                    'コレクションの場合
                    If UriUtil.EndWithSlash(dsturi) Then
                        targetname = localdi.Name
                    Else
                        targetname = UriUtil.GetLastName(dsturi)
                        Try
                            remoteri = pFs.GetInfo(UriUtil.GetParent(dsturi))
                        Catch ex As RemoteResourceNotFoundException
                            Console.WriteLine("no such collection") : Exit Sub
                        End Try
                    End If
                Else
                    'ファイルの場合
                    Console.WriteLine("cannot put files into a file.") : Exit Sub
                End If

                InnerPutCollection(localdi, remoteri.Id, targetname, recursive)
            End If

        Else
            Console.WriteLine("no such file or directory.")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' コレクションをアップロードする
    ''' </summary>
    ''' <param name="srcdi">アップロード対象コレクション</param>
    ''' <param name="destpid">アップロード先コレクションID</param>
    ''' <param name="name">コレクション名</param>
    ''' <param name="recursive">再帰的にアップロードするかどうか</param>
    Private Sub InnerPutCollection(ByVal srcdi As DirectoryInfo, ByVal destpid As ResourceId, ByVal name As String, ByVal recursive As Boolean)
' Creates or reuses the collection name under destpid, uploads the directory's files, then with
' recursive its subdirectories, and finally copies the local times onto the collection. A name of
' Nothing uploads straight into destpid. Any failure is printed and offers a retry that restarts
' at eDirectory, repeating the existence check.
eDirectory:
        Try
            InnerShowPropLocal(srcdi)

            'コレクションの作成
            Dim currentCollectionId As ResourceId = Nothing
            If name Is Nothing Then
                currentCollectionId = destpid
            Else
                '既に存在するコレクションか確認
                If pSet_Prompt Then
                    Dim ri As ResourceInfo = Nothing
                    Try
                        ri = pFs.GetInfo(destpid, name)
                        If InnerPromptYNC("Collection already exists. Integrate?") Then
                            currentCollectionId = ri.Id
                        Else
                            Exit Sub
                        End If
                    Catch ex As RemoteResourceNotFoundException
                    End Try
                    If currentCollectionId Is Nothing Then
                        Dim ret As ReturnedInfo = pFs.CreateCollection(destpid, name)
                        ' CreateCollection returns either a ResourceInfo or a bare ResourceId, and
                        ' both forms are reduced to the id.
                        ri = TryCast(ret, ResourceInfo)
                        If ri Is Nothing Then
                            currentCollectionId = CType(ret, ResourceId)
                        Else
                            currentCollectionId = ri.Id
                        End If
                    End If
                Else
                    Try
                        '既にコレクションが存在しても上書きとみなす
                        Dim ret As ReturnedInfo = pFs.CreateCollection(destpid, name)
                        Dim ri As ResourceInfo = TryCast(ret, ResourceInfo)
                        If ri Is Nothing Then
                            currentCollectionId = CType(ret, ResourceId)
                        Else
                            currentCollectionId = ri.Id
                        End If
                    Catch ex As Exception
                        Try
                            Dim ri As ResourceInfo = pFs.GetInfo(destpid, name)
                            currentCollectionId = ri.Id
                        Catch ex2 As Exception
                        End Try
                        If currentCollectionId Is Nothing Then
                            'コレクション作成失敗
                            Throw
                        End If
                    End Try
                End If
            End If

            'すべてのエントリを取得
            Dim localentris() As FileSystemInfo = srcdi.GetFileSystemInfos()
            ' Entries are read with retry; ignoring skips this directory's contents and times,
            ' although the collection has already been created.
            Do
                Try
                    localentris = srcdi.GetFileSystemInfos()
                    Exit Do
                Catch ex As Exception
                    If pSet_Exception Then
                        Console.Error.WriteLine(ex.ToString)
                    End If
                    If InnerPromptRIC("cannot get property.") Then
                        Continue Do
                    Else
                        Exit Sub
                    End If
                End Try
            Loop

            'すべてのファイルをコピー
            For i As Integer = 0 To localentris.Length - 1
                If pCancel Then Exit Sub
                Dim currentlocalfi As FileInfo = TryCast(localentris(i), FileInfo)
                If currentlocalfi Is Nothing Then Continue For
                InnerPutFile(currentlocalfi, currentCollectionId, currentlocalfi.Name)
            Next
            '再帰的な場合はコレクションも
            If recursive Then
                For i As Integer = 0 To localentris.Length - 1
                    If pCancel Then Exit Sub
                    Dim localdi As DirectoryInfo = TryCast(localentris(i), DirectoryInfo)
                    If localdi Is Nothing Then Continue For
                    InnerPutCollection(localdi, currentCollectionId, localdi.Name, recursive)
                Next
            End If

            ' Times are set last, after all contents are uploaded, so adding entries does not
            ' disturb them.
            InnerSetProperties(currentCollectionId, New ResourceProperties(srcdi.LastWriteTime, srcdi.CreationTime, srcdi.LastAccessTime, -1))

        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
            If InnerPromptRIC("error occurred during uploading collection.") Then
                GoTo eDirectory
            End If
        End Try
    End Sub

    ''' <summary>
    ''' リモートファイルのアップロード処理
    ''' </summary>
    ''' <param name="srcfi">対象ローカルファイル情報</param>
    ''' <param name="destpid">転送先コレクションID</param>
    Private Sub InnerPutFile(ByVal srcfi As FileInfo, ByVal destpid As ResourceId, ByVal dstname As String)
' With prompts on, an existing remote file triggers the overwrite question; with prompts off no
' check is made. The local times travel with OpenWrite in entryprop, and SetProperties follows
' only while entryprop.NeedUpdate is still True. Retries work as in InnerGetFile: eFile repeats
' the transfer and reprints the file line, and eStart repeats the existence check.
eStart:
        Try

            InnerShowPropLocal(srcfi)

            '既に存在するか確認
            If pSet_Prompt Then
                Try
                    Dim ri As ResourceInfo = pFs.GetInfo(destpid, dstname)
                    If InnerPromptYNC("File already exists. Overwrite?") = False Then
                        Exit Sub
                    End If
                Catch ex As RemoteResourceNotFoundException
                End Try
            End If

            Dim entryprop As New ResourceProperties(srcfi.LastWriteTime, srcfi.CreationTime, srcfi.LastAccessTime, -1)
eFile:
            Try
                Dim destid As ResourceId
                Dim n As Long = srcfi.Length
                Dim starttime As Date = DateTime.Now

                Using lfs As Stream = File.OpenRead(srcfi.FullName)
                    Dim rfs As Stream = pFs.OpenWrite(destpid, dstname, n, entryprop)
                    ' As in InnerGetFile, a Close failure is swallowed only when the transfer
                    ' itself failed.
                    Dim bCatched As Boolean = True
                    Try
                        InnerTransfer(lfs, rfs, n, starttime)
                        bCatched = False
                    Finally
                        Try
                            rfs.Close()
                        Catch When bCatched
                        End Try
                    End Try

                    ' Called after the stream is closed; it yields the uploaded resource as a
                    ' ResourceInfo or a bare ResourceId, and either gives destid for the property
                    ' update.
                    Dim closeret As ReturnedInfo = pFs.CloseWrite(rfs)
                    Dim ri As ResourceInfo = TryCast(closeret, ResourceInfo)
                    If ri Is Nothing Then
                        destid = TryCast(closeret, ResourceId)
                    Else
                        destid = ri.Id
                    End If
                End Using

                If entryprop.NeedUpdate Then
                    InnerSetProperties(destid, entryprop)
                End If

                Exit Sub
            Catch ex As Exception
                If pSet_Exception Then
                    Console.Error.WriteLine(ex.ToString)
                End If
                If InnerPromptRIC("error occurred during uploading file.") Then
                    InnerShowPropLocal(srcfi)
                    GoTo eFile
                Else
                    Exit Sub
                End If
            End Try
        Catch ex As Exception
            If pSet_Exception Then
                Console.Error.WriteLine(ex.ToString)
            End If
            If InnerPromptRIC("error occurred during uploading file.") Then
                GoTo eStart
            Else
                Exit Sub
            End If
        End Try
    End Sub

    ''' <summary>
    ''' プロパティの設定を行う
    ''' </summary>
    Private Sub InnerSetProperties(ByVal target As ResourceId, ByVal prop As ResourceProperties)
        ' Does nothing when cancelled or when the file system can set none of the four values.
        ' Otherwise the fields it cannot set are cleared first, attributes to -1 and times to
        ' Nothing, so one SetProperties call carries only supported values. Comparing a masked
        ' enum with Nothing tests it against zero.
        If pCancel Then Exit Sub
        If (pFs.Ability And (FsAbility.CanSetLastModifiedTime Or FsAbility.CanSetCreationTime Or FsAbility.CanSetLastAccessTime Or FsAbility.CanSetAttributes)) <> Nothing Then
            If (pFs.Ability And FsAbility.CanSetAttributes) = Nothing Then prop.Attributes = -1
            If (pFs.Ability And FsAbility.CanSetLastModifiedTime) = Nothing Then prop.LastModifiedTime = Nothing
            If (pFs.Ability And FsAbility.CanSetCreationTime) = Nothing Then prop.CreationTime = Nothing
            If (pFs.Ability And FsAbility.CanSetLastAccessTime) = Nothing Then prop.LastAccessTime = Nothing
            Do
                Try
                    pFs.SetProperties(target, prop)
                    Exit Do
                Catch ex As Exception
                    If pSet_Exception Then
                        Console.Error.WriteLine(ex.ToString)
                    End If
                    ' Retry repeats SetProperties; ignore, cancel or prompts off leave the
                    ' properties as they are.
                    If InnerPromptRIC("error occurred during setting time.") = False Then
                        Exit Do
                    Else
                        Continue Do
                    End If
                End Try
            Loop
        End If
    End Sub

#End Region


    ''' <summary>
    ''' アップデートがあるか調べる
    ''' </summary>
    Private Sub VersionCheck()
        'バージョン取得
        Dim ass As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' The request's User-Agent is the product name, a slash and the three-part version. The
        ' response body must parse as a System.Version; any network or parse error is ignored so
        ' that startup goes on. Only a newer version produces output, on standard error.
        Dim product As String = DirectCast(ass.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
        Dim version As String = ass.GetName.Version.ToString(3)

        'リクエストの生成
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(VersionCheckUri), HttpWebRequest)
        req.Method = "GET"
        req.UserAgent = product + "/" + version
        ' A separate connection group keeps this request's connection apart from the pooled
        ' connections used elsewhere in the process.
        req.ConnectionGroupName = "VersionChecker"
        req.Timeout = 500

        'リクエストの実行
        Dim av As System.Version = Nothing
        Try
            Using resp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
                Using rstream As StreamReader = New StreamReader(resp.GetResponseStream)
                    Dim ver As String = rstream.ReadToEnd
                    av = New System.Version(ver)
                End Using
            End Using
        Catch ex As Exception
        End Try

        'バージョンチェック
        If av Is Nothing Then Exit Sub
        ' Compares against the full four-part assembly version, while the User-Agent carries only
        ' three parts.
        If av > ass.GetName.Version Then
            'アップデートの必要あり
            Console.Error.WriteLine("****** Version " + av.ToString + " Available ******")
        End If
    End Sub

End Module
