' Starts the built program in a detached tmux session, answers its prompts as a user does and checks the archive.
Public Class ProgramTests
    Implements IDisposable

    'Where the stand-in archive holds its .MON entries: after the count, four 8-byte entries and a 16-byte file
    Const XeenOffset As Integer = 2 + 4 * 8 + 16
    ''' <summary>
    ''' XeenOffset comes to 2 + 32 + 16 = 50, the same place where Archive.Write puts XEEN.MON after
    ''' the 16-byte first file. DARK.MON follows its 5400 bytes, at 5450.
    ''' </summary>
    Const DarkOffset As Integer = XeenOffset + 5400

    ''' <summary>
    ''' The random name is used twice: as the tmux server socket, so that each test talks only to
    ''' its own server, and as the name of the temporary folder.
    ''' </summary>
    Private ReadOnly socket As String = "xeen" & Guid.NewGuid().ToString("N")
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), socket)
    Private ReadOnly ccFile As String = IO.Path.Combine(folder, "dark.cc")

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the server ends the session, which would otherwise sit in its ten-minute sleep
        ' after the program exits. The folder is then deleted with everything in it.
        Tmux("kill-server")
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub HalfValuesWithTheFolderTyped()
        Archive.Write(folder, "")
        Dim before = IO.File.ReadAllBytes(ccFile)

        Start(folder)
        WaitFor("Original Values")
        ' Nothing is typed, so the first choice is taken. The expected result is the "half"
        ' tables.
        Tmux("send-keys", "Enter")
        Finish(WaitFor("Complete!"))

        Assert.Equal(Patched(before, "half"), IO.File.ReadAllBytes(ccFile))
    End Sub

    <Fact>
    Public Sub OriginalValuesWithTheFullPathTyped()
        Archive.Write(folder, "")
        Dim before = IO.File.ReadAllBytes(ccFile)

        Start(ccFile)
        WaitFor("Original Values")
        ' One step down from the first choice; the expected result is the "original" tables.
        Tmux("send-keys", "Down", "Enter")
        Finish(WaitFor("Complete!"))

        Assert.Equal(Patched(before, "original"), IO.File.ReadAllBytes(ccFile))
    End Sub

    <Fact>
    Public Sub ExitInTheArchivesFolderLeavesTheFile()
        Archive.Write(folder, "")
        Dim before = IO.File.ReadAllBytes(ccFile)

        ' An empty answer only presses Enter. The program therefore has only its working directory
        ' to go on, and the session starts it in folder.
        Start("")
        WaitFor("Original Values")
        Tmux("send-keys", "Escape")
        ' The shell echoes "[exit N]" after dotnet returns, however the program ended.
        Dim screen = WaitFor("[exit ")

        Assert.Contains("[exit 0]", screen)
        Assert.DoesNotContain("Writing file", screen)
        Assert.Equal(before, IO.File.ReadAllBytes(ccFile))
    End Sub

    <Theory>
    <InlineData("missing", "File not found")>
    <InlineData("text", "The file is smaller than the 'table of contents.'")>
    <InlineData("zero", "The first two bytes of the file convert to 0")>
    <InlineData("nomon", "XEEN.MON 0xC5D8 [50648] not found in table of contents")>
    <InlineData("length", "XEEN.MON length is unexpected")>
    <InlineData("cut", "The .MON entries run past the end of the file")>
    Public Sub WrongInputEndsInTheProgramsOwnMessage(ByVal wrong As String, ByVal message As String)
        ' For "missing" nothing is written, and the constructor leaves the folder empty.
        If wrong = "text" Then IO.File.WriteAllText(ccFile, "This is not an archive." & vbLf)
        If wrong = "zero" Then IO.File.WriteAllBytes(ccFile, {0, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9})
        If wrong = "nomon" Or wrong = "length" Then Archive.Write(folder, wrong)
        'A whole archive cut right after its table of contents, so that both .MON entries point past the end
        If wrong = "cut" Then Archive.Write(folder, "") : IO.File.WriteAllBytes(ccFile, IO.File.ReadAllBytes(ccFile).Take(2 + 4 * 8).ToArray())
        ' This is Nothing when no file exists, so the final assert also checks that the program
        ' created none.
        Dim before = If(IO.File.Exists(ccFile), IO.File.ReadAllBytes(ccFile), Nothing)

        Start(folder)
        Dim screen = WaitFor("Press any key to exit...")
        Assert.Contains(message, screen)
        Finish(screen)

        Assert.Equal(before, If(IO.File.Exists(ccFile), IO.File.ReadAllBytes(ccFile), Nothing))
    End Sub

    'The archive with both .MON entries replaced by the program's own tables, as they are stored (XOR 0x35)
    Private Shared Function Patched(ByVal original As Byte(), ByVal values As String) As Byte()
        Dim result = CType(original.Clone(), Byte())
        For Each table In {("xeen", XeenOffset), ("dark", DarkOffset)}
            ' The resource name is built from the table and the choice, for example
            ' "XeenXPPatch._dark.mon.half".
            Using st = GetType(XeenUtilities).Assembly.GetManifestResourceStream($"XeenXPPatch._{table.Item1}.mon.{values}")
                Dim data(CInt(st.Length) - 1) As Byte
                st.ReadExactly(data)
                For i As Integer = 0 To data.Length - 1
                    ' Each resource byte is stored XORed with 0x35, so a byte 0x00 lands in the
                    ' archive as 0x35.
                    result(table.Item2 + i) = data(i) Xor &H35
                Next
            End Using
        Next
        Return result
    End Function

    'Starts the program in the archive's folder and types the answer at its prompt
    Private Sub Start(ByVal answer As String)
        Dim program = GetType(XeenUtilities).Assembly.Location
        ' The 200x60 window keeps lines from wrapping. The trailing sleep keeps the pane alive
        ' after exit, so its screen can still be captured.
        Tmux("new-session", "-d", "-x", "200", "-y", "60", "-c", folder, $"dotnet '{program}'; echo ""[exit $?]""; sleep 600")
        ' Keys are only sent after the ">>" prompt shows, so that none arrive before the program
        ' reads input.
        WaitFor(">>")
        ' With -l the answer is sent as literal text, so that a path is never read as key names.
        If answer <> "" Then Tmux("send-keys", "-l", answer)
        Tmux("send-keys", "Enter")
    End Sub

    'Presses a key at the program's last prompt and sees it end by itself
    Private Sub Finish(ByVal screen As String)
        Tmux("send-keys", "Enter")
        screen = WaitFor("[exit ")
        Assert.Contains("[exit 0]", screen)
        Assert.DoesNotContain("Unhandled exception", screen)
    End Sub

    Private Function WaitFor(ByVal text As String) As String
        Dim clock = Stopwatch.StartNew()
        Do
            ' -J joins wrapped lines, so long messages still match. "-S -" starts at the top of
            ' the history, so text that has scrolled away still counts.
            Dim screen = Tmux("capture-pane", "-p", "-J", "-S", "-")
            If screen.Contains(text) Then Return screen
            ' The screen is polled every 100 ms for about 30 seconds, roughly 300 captures, before
            ' the test fails with the last screen.
            If clock.Elapsed.TotalSeconds > 30 Then Assert.Fail($"'{text}' never showed; the screen:{vbLf}{screen}")
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Private Function Tmux(ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("tmux") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Every call goes to this test's own server through "-L socket".
        For Each arg In {"-L", socket}.Concat(args)
            info.ArgumentList.Add(arg)
        Next
        Using p = Process.Start(info)
            ' Standard output is read to its end before WaitForExit.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

End Class
