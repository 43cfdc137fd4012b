''' <summary>
''' Runs the built program as a user does: through stubs/ports.sh, with answers on standard input,
''' against stand-ins started with stubs/detector.sh. The tests share the ports, so they stay in
''' this one class, which xunit runs one test at a time.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    Const Port0 As String = "/dev/ttyUSB0"
    Const Port1 As String = "/dev/ttyUSB1"

    'Event line as the program writes it: date and time, the six numbers, and maybe a name
    Const EventLine As String = "^(.+) \d+ \d+ \d+ [\d.]+ \d+ [\d.]+( \w+)?\s*$"

    Shared ReadOnly Stubs As String = FindStubs()
    ''' <summary>
    ''' Each test instance gets a fresh temporary directory, which is also the program's working
    ''' directory. Output files such as CW_data.txt and "copied" land here, and Dispose removes it
    ''' along with the card inside it.
    ''' </summary>
    ReadOnly work As String = Directory.CreateTempSubdirectory("myon").FullName
    ReadOnly card As String = Directory.CreateDirectory(Path.Combine(work, "card")).FullName
    ReadOnly detectors As New List(Of Process)
    ReadOnly printed As New Text.StringBuilder
    Dim program As Process

    ''' <summary>
    ''' Climbs from the test output directory one parent at a time until it reaches a directory
    ''' containing "stubs". The path is computed once for the whole class, and both shell scripts
    ''' are run from there.
    ''' </summary>
    Shared Function FindStubs() As String
        Dim dir As String = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            ' TrimEnd drops a trailing slash so that GetDirectoryName returns the parent. For
            ' example, ".../bin/Debug/net8.0/" becomes ".../bin/Debug/net8.0", whose parent is
            ' ".../bin/Debug".
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return Path.Combine(dir, "stubs")
    End Function

    Sub StartDetector(port As String, ParamArray options As String())
        ' The port is deleted first so that the wait below can only succeed once detector.sh has
        ' created the port again. Without this, the program could start against a leftover path
        ' from an earlier test.
        File.Delete(port)
        Dim info As New ProcessStartInfo(Path.Combine(Stubs, "detector.sh"))
        info.ArgumentList.Add(port)
        For Each o As String In options
            info.ArgumentList.Add(o)
        Next
        detectors.Add(Process.Start(info))
        WaitUntil(Function() File.Exists(port))
    End Sub

    Sub StartProgram(answers As String)
        printed.Clear()
        Dim info As New ProcessStartInfo(Path.Combine(Stubs, "ports.sh"), {"dotnet", Path.Combine(AppContext.BaseDirectory, "MyonCounter.dll")})
        info.WorkingDirectory = work
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        program = Process.Start(info)
        ' Lines arrive on another thread, so this handler and Output take the same lock on
        ' printed.
        AddHandler program.OutputDataReceived, Sub(sender, e)
                                                    SyncLock printed
                                                        printed.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        program.BeginOutputReadLine()
        ' All answers are written up front, each ending in LF, and the program reads them as it
        ' asks its questions.
        program.StandardInput.Write(answers)
        program.StandardInput.Flush()
    End Sub

    Function Output() As String
        SyncLock printed
            Return printed.ToString
        End SyncLock
    End Function

    Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            ' Once 60 seconds have passed, the check fails as an assertion, so the test reports a
            ' timeout instead of hanging.
            Assert.True(clock.Elapsed.TotalSeconds < 60, "timed out")
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Presses Ctrl+C first when asked, and returns the exit code.
    ''' </summary>
    Function Finish(Optional interrupt As Boolean = False) As Integer
        If interrupt Then
            ' Sends SIGINT through the kill command, as Ctrl+C does in a terminal. The tests
            ' expect exit code 1 after this.
            Process.Start("kill", {"-INT", program.Id.ToString}).WaitForExit()
        End If
        Assert.True(program.WaitForExit(60000), "the program did not end")
        ' Without a timeout it also waits for the last printed lines to arrive.
        program.WaitForExit()
        Return program.ExitCode
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        ' Kills a program that a failed test left running, so it does not keep the ports busy for
        ' the next test.
        If program IsNot Nothing AndAlso program.HasExited = False Then
            program.Kill()
        End If
        For Each detector As Process In detectors
            detector.Kill(True)
            detector.WaitForExit()
        Next
        File.Delete(Port0)
        File.Delete(Port1)
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Sub MenuShowsHelpAsksAgainAndQuits()
        StartProgram("h" & vbLf & "x" & vbLf & "q" & vbLf)
        Assert.Equal(0, Finish())
        Assert.Contains("===================== HELP", Output())
        ' Three prompts are expected: the first one, one after the help, and one after the unknown
        ' answer "x".
        Assert.Equal(3, Regex.Matches(Output(), "What would you like to do:").Count)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Sub Mode1RecordsBothDetectorsUntilCtrlC(sdSketch As Boolean)
        If sdSketch Then
            StartDetector(Port0, "--name", "Alpha", "--sd", card)
            StartDetector(Port1, "--name", "Beta", "--sd-failed")
        Else
            StartDetector(Port0, "--name", "Alpha")
            StartDetector(Port1, "--name", "Beta")
        End If
        ' "1" picks recording. The selection line mixes repeated and non-numeric entries, yet the
        ' checks below expect both detectors to be recorded. The final empty line answers one more
        ' question.
        StartProgram("1" & vbLf & "2, 2, 5, x, 1" & vbLf & vbLf)
        Dim data As String = Path.Combine(work, "CW_data.txt")
        ' Waits until each name has ended at least one event line, so both detectors have been
        ' read before Ctrl+C.
        WaitUntil(Function() File.Exists(data) AndAlso File.ReadAllText(data).Contains(" Alpha" & vbLf) AndAlso File.ReadAllText(data).Contains(" Beta" & vbLf))
        Assert.Equal(1, Finish(interrupt:=True))

        Dim lines As String() = File.ReadAllLines(data)
        Assert.All(lines.Take(5), Sub(line) Assert.StartsWith("###", line))
        ' Either order of the two IDs is accepted, and the line keeps its trailing ", ".
        Assert.Contains(lines(5), {"Device ID(s): Alpha, Beta, ", "Device ID(s): Beta, Alpha, "})
        ' Skip(7) passes the five header lines, the ID line and one more line. Every line after
        ' that must be a stamped event.
        For Each line As String In lines.Skip(7)
            Dim stamped As Match = Regex.Match(line, EventLine)
            Assert.True(stamped.Success AndAlso DateTime.TryParse(stamped.Groups(1).Value, Nothing), line)
            ' Group 2 holds the optional name with its leading space, so every event line must
            ' carry one of the two names.
            Assert.Contains(stamped.Groups(2).Value, {" Alpha", " Beta"})
        Next
    End Sub

    <Fact>
    Sub Mode2CopiesTheCardsFiles()
        File.WriteAllLines(Path.Combine(card, "run1.txt"), {"first 1", "first 2"})
        File.WriteAllLines(Path.Combine(card, "run2.txt"), {"second 1"})
        ' The stand-in sends a blank line after each file, so run2.txt follows a line outside any file.
        StartDetector(Port0, "--sd", card)
        ' Chooses mode 2, the first detector, and "copied" as the destination directory under
        ' work.
        StartProgram("2" & vbLf & "1" & vbLf & "copied" & vbLf)
        Assert.Equal(0, Finish())
        For Each name As String In {"run1.txt", "run2.txt"}
            Assert.Equal(File.ReadAllLines(Path.Combine(card, name)), File.ReadAllLines(Path.Combine(work, "copied", name)).Select(Function(l) l.TrimEnd()))
        Next
    End Sub

    <Fact>
    Sub Mode2WithoutTheSdSketchPrintsTheError()
        StartDetector(Port0)
        StartProgram("2" & vbLf & "1" & vbLf & vbLf)
        Assert.Equal(0, Finish())
        ' The plain sketch never sends the SD greeting, so the program must refuse to read the
        ' card.
        Assert.Contains("You are trying to read from the SD card.", Output())
    End Sub

    <Fact>
    Sub Mode3RemovesTheCardsFilesOnlyWhenConfirmed()
        File.WriteAllText(Path.Combine(card, "run1.txt"), "1 2 3")
        StartDetector(Port0, "--sd", card)
        ' The first run answers "n" and the file must survive. The second run answers "y" and the
        ' card must end up empty.
        StartProgram("3" & vbLf & "1" & vbLf & "n" & vbLf)
        Assert.Equal(0, Finish())
        Assert.True(File.Exists(Path.Combine(card, "run1.txt")))

        StartProgram("3" & vbLf & "1" & vbLf & "y" & vbLf)
        Assert.Equal(0, Finish())
        Assert.Contains("Finished deleting files.", Output())
        Assert.Empty(Directory.GetFiles(card))
    End Sub

    <Fact>
    Sub TwoDetectorsOnlyForRecording()
        StartDetector(Port0)
        StartDetector(Port1)
        ' Choosing two detectors in mode 2 is refused with a message, and the program still exits
        ' with code 0.
        StartProgram("2" & vbLf & "1,2" & vbLf)
        Assert.Equal(0, Finish())
        Assert.Contains("You selected multiple detectors.", Output())
    End Sub

    <Fact>
    Sub Mode4PassesTheEventsToEachPageUntilCtrlC()
        StartDetector(Port0)
        StartProgram("4" & vbLf & "1" & vbLf)
        WaitUntil(Function() Output().Contains("ws://"))
        Dim address As New Uri(Regex.Match(Output(), "ws://\S+").Value)
        For Each page As Integer In {1, 2}
            Using client As New ClientWebSocket()
                ' Connect and each receive get their own 30-second limit.
                client.ConnectAsync(address, New Threading.CancellationTokenSource(30000).Token).Wait()
                ' A page that connects early gets the header lines first. The second page gets
                ' event lines after several sends to the closed first one.
                Dim events As Integer = 0
                ' Each page must receive three stamped event lines. Other messages, such as header
                ' lines, are read and ignored.
                Do Until events = 3
                    Dim buffer(1023) As Byte
                    ' Each receive reads at most 1024 bytes and is decoded and matched on its own.
                    Dim received As WebSocketReceiveResult = client.ReceiveAsync(New ArraySegment(Of Byte)(buffer), New Threading.CancellationTokenSource(30000).Token).Result
                    Dim stamped As Match = Regex.Match(Text.Encoding.UTF8.GetString(buffer, 0, received.Count), EventLine)
                    If stamped.Success AndAlso DateTime.TryParse(stamped.Groups(1).Value, Nothing) Then
                        events += 1
                    End If
                Loop
            End Using
        Next
        Assert.Equal(1, Finish(interrupt:=True))
    End Sub

End Class
