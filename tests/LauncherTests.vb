Imports System.Net.Sockets
Imports System.Text

''' <summary>Each job as a user asks for it: a client instance sends it to the running server.</summary>
Public Class LauncherTests

    ''' <summary>
    ''' Every failure case below compares the client's whole trimmed reply with this text.
    ''' </summary>
    Private Const ErrorReply As String = """error"":""error"""

    <Fact>
    Public Sub ServerAnswersClientsAndLogsUntilExitApp()
        Using server As New Launcher
            ' A window handle of 0 is expected to give "no results" and to log the missing windows
            ' controller checked below.
            Assert.Equal("no results", server.Send("checkDialogs", "0", "Word"))
            ' This request ends without the "<EOF>" marker that Probe sends. The later Probe must
            ' still be answered, so the exitApp inside this text is expected not to stop the
            ' server.
            Using dropped As New TcpClient("127.0.0.1", 9874)
                dropped.GetStream().Write(Encoding.ASCII.GetBytes("x<> exitApp"), 0, 11)
            End Using
            Assert.Equal("no results", server.Probe())
            ' Stop fails the test unless the server exits within 30 seconds. The log is read only
            ' after that.
            server.Stop()
            Assert.Contains("LOG: Start Server.", server.Log)
            Assert.Contains("LOG: Start Client.", server.Log)
            Assert.Contains("LOG:    Start action: checkDialogs", server.Log)
            Assert.Contains("Error: No Windows Controller.", server.Log)
        End Using
    End Sub

    <Fact>
    Public Sub OpenAndRescueShowEachArtifactAndReplyItsWindow()
        Using server As New Launcher
            ' An Artifact call with no macros writes an empty file. The accented name checks that
            ' such a path still opens.
            Dim word = server.Send("open", "Word", server.Artifact("tarea é.docx"), "2", "100", "False")
            Dim excel = server.Send("open", "Excel", server.Artifact("b.xlsx"), "4", "100", "False")
            Dim powerPoint = server.Send("rescueArtifact", "PowerPoint", server.Artifact("c.pptx"), "1", "0", "False")
            Assert.Equal(3, {word, excel, powerPoint}.Where(Function(hwnd) CInt(hwnd) > 0).Distinct().Count())
            Dim shown = server.Stop()
            ' Each line is the last namespace part, then ": ", then the setting. WindowState
            ' prints its enum name, and a Single such as 75 prints as "75".
            Assert.Contains("Word: WindowState=wdWindowStateNormal", shown)
            Assert.Contains("Word: Left=75", shown)
            Assert.Contains("Excel: Top=75", shown)
            Assert.Contains("PowerPoint: WindowState=ppWindowNormal", shown)
        End Using
    End Sub

    <Fact>
    Public Sub OpenOfAMissingDocumentRepliesError()
        Using server As New Launcher
            ' OfficeFile.Open throws FileNotFoundException before the file joins the list, and the
            ' expected reply is the error text.
            Assert.Equal(ErrorReply, server.Send("open", "Word", Path.Combine(server.Home, "missing.docx"), "5", "0", "False"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveRepliesTheQuestionsMacroValues()
        Using server As New Launcher
            server.Send("open", "Word", server.Artifact("a.docx", "q1=yes", "q2=no"), "5", "0", "False")
            ' Run returns the text after "name=", so the line q1=yes answers "yes".
            Assert.Equal("{""q1"":""yes"",""q2"":""no""}", server.Send("save", "Word", "{q1,q2}", "none"))
            server.Send("open", "Excel", server.Artifact("b.xlsx", "q1=7"), "5", "0", "False")
            ' Run searches the open files in opening order and stops at the first match. Here q1
            ' comes from b.xlsx (7) and q2 only from score.xlsm (8).
            Assert.Equal("{""q1"":""7"",""q2"":""8""}", server.Send("save", "Excel", "{q1,q2}", server.Artifact("score.xlsm", "q2=8")))
            server.Send("open", "PowerPoint", server.Artifact("c.pptx"), "5", "0", "False")
            ' c.pptx is empty, so q1=p can only come from the score.ppam add-in.
            Assert.Equal("{""q1"":""p""}", server.Send("save", "PowerPoint", "{q1}", server.Artifact("score.ppam", "q1=p")))
            Dim shown = server.Stop()
            Assert.Contains("Word: Save " & Path.Combine(server.Home, "a.docx"), shown)
            Assert.Contains("Excel: Close " & Path.Combine(server.Home, "score.xlsm"), shown)
            Assert.Contains("PowerPoint: Save " & Path.Combine(server.Home, "c.pptx"), shown)
        End Using
    End Sub

    <Fact>
    Public Sub SaveRepliesErrorForAnUndefinedQuestionAReadOnlyArtifactOrNoApplication()
        Using server As New Launcher
            ' No Excel workbook has been opened yet, and this save is expected to fail.
            Assert.Equal(ErrorReply, server.Send("save", "Excel", "{q1}", server.Artifact("score.xlsm", "q1=1")))
            Dim document = server.Artifact("a.docx", "q1=yes")
            server.Send("open", "Word", document, "5", "0", "False")
            ' q9 appears in no open file, so Run throws COMException &H800A03EC.
            Assert.Equal(ErrorReply, server.Send("save", "Word", "{q1,q9}", "none"))
            ' The document is now in the list twice. ActiveDocument takes the last entry, the
            ' read-only copy, whose Save throws IOException.
            server.Send("open", "Word", document, "5", "0", "True")
            Assert.Equal(ErrorReply, server.Send("save", "Word", "{q1}", "none"))
            Dim scoring = server.Artifact("score.xlsm", "q1=1")
            server.Send("open", "Excel", server.Artifact("b.xlsx"), "5", "0", "False")
            Assert.Equal(ErrorReply, server.Send("save", "Excel", "{q1,q9}", scoring))
            ' The scoring workbook is expected to be closed even though its save job failed.
            Assert.Contains("Excel: Close " & scoring, server.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub CloseAloneClosesTheArtifactAndFlagTrueQuits()
        Using server As New Launcher
            Dim book = server.Artifact("b.xlsx", "m=1")
            server.Send("open", "Excel", book, "5", "0", "False")
            server.Send("macro", "Excel", "m", "undefined", book)
            server.Send("close", "Excel", "False")
            Dim document = server.Artifact("a.docx", "q1=yes")
            server.Send("open", "Word", document, "5", "0", "False")
            server.Send("close", "Word", "True")
            Assert.Equal(ErrorReply, server.Send("save", "Word", "{q1}", "none"))
            Dim shown = server.Stop()
            ' The book is named by both the macro job and the close job, yet exactly one Close
            ' line may appear. With the flag False, no Quit may appear.
            Assert.Single(shown.Split({vbLf}, StringSplitOptions.None), Function(line) line.Trim() = "Excel: Close " & book)
            Assert.DoesNotContain("Excel: Quit", shown)
            ' Close must come directly before Quit. Carriage returns are stripped first so Windows
            ' line endings cannot break the match.
            Assert.Contains("Word: Close " & document & vbLf & "Word: Quit", shown.Replace(vbCr, ""))
        End Using
    End Sub

    <Fact>
    Public Sub MacroRunsWithItsParameterInEachApplication()
        Using server As New Launcher
            server.Send("open", "Word", server.Artifact("a.docx", "m=1"), "5", "0", "False")
            ' Run prints its arguments joined with ", ", which gives "m(p)".
            server.Send("macro", "Word", "m", "p", "none")
            server.Send("open", "Excel", server.Artifact("b.xlsx"), "5", "0", "False")
            server.Send("macro", "Excel", "m", "undefined", server.Artifact("score.xlsm", "m=1"))
            server.Send("open", "PowerPoint", server.Artifact("c.pptx"), "5", "0", "False")
            server.Send("macro", "PowerPoint", "m", "undefined", server.Artifact("score.ppam", "m=1"))
            ' m is defined only in score.ppam, and other.ppam defines nothing. An error here means
            ' score.ppam no longer answers Run after its macro job.
            Assert.Equal(ErrorReply, server.Send("save", "PowerPoint", "{m}", server.Artifact("other.ppam")))
            Dim shown = server.Stop()
            Assert.Contains("Word: Run m(p)", shown)
            ' With the parameter "undefined", Run is expected to receive no arguments, so it
            ' prints "m()".
            Assert.Contains("Excel: Run m()", shown)
            Assert.Contains("Excel: Close " & Path.Combine(server.Home, "score.xlsm"), shown)
            Assert.Contains("PowerPoint: Run m()", shown)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshWindowLaysOutEachPosition()
        ' Each entry is a position code, then the expected Left, Top, Width and Height.
        Dim layouts = {"1: 0 0 750 525", "2: 75 0 675 600", "3: 0 0 675 600", "4: 0 75 750 525", "5: 0 0 750 600", "-1: 0 0 750 600"}
        Using server As New Launcher
            server.Send("open", "Word", server.Artifact("a.docx"), "5", "0", "False")
            For Each layout In layouts
                server.Send("refreshWindow", "Word", layout.Split(":"c)(0), "100", "1000", "800")
            Next
            Dim shown = server.Stop().Replace(vbCr, "")
            For Each layout In layouts
                Dim size = layout.Split(" "c)
                ' Splitting "2: 75 0 675 600" on spaces gives size(1)=75 as Left, 0 as Top, 675 as
                ' Width and 600 as Height. Each layout must print Top=10000 first.
                Assert.Contains(String.Format("Word: Top=10000{4}Word: Left={0}{4}Word: Top={1}{4}Word: Width={2}{4}Word: Height={3}",
                                              size(1), size(2), size(3), size(4), vbLf), shown)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CheckDialogsAndActiveWindowRunUpToUser32()
        Using server As New Launcher
            Dim hwnd = server.Send("open", "Word", server.Artifact("a.docx"), "5", "0", "False")
            Assert.Equal("no results", server.Send("checkDialogs", hwnd, "Word"))
            ' The checkDialogs job is expected to log the handle it was given.
            Assert.Contains("Start checkD: " & hwnd, server.Log)
            Assert.Contains("Finish checkD.", server.Log)
            Assert.Equal("no results", server.Send("activeWindow", hwnd))
            ' The client's standard error should name SetForegroundWindow, showing that the job
            ' reached that user32 call.
            Assert.Contains("SetForegroundWindow", server.ClientErrors)
        End Using
    End Sub

End Class
