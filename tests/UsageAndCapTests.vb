' Jobs 1 and 9 of ../shared/JOBS.md, through the exe as a user starts it.
Public Class UsageAndCapTests
    <Fact>
    Public Sub NoSwitchesOrAnEmptyOrMissingValueShowTheUsageBox()
        Dim Folder As String = NewFolder()
        ' No switches, an empty user name, a /u with no value at the end, no /p, and an unknown
        ' switch must each bring up the usage box.
        For Each Arguments As String In {"", "/u """" /p pw /wp GC1", "/p pw /wp GC1 /u", "/u name /wp GC1", "/x"}
            Using Program As Process = Start(Folder, Arguments)
                Assert.True(CloseWindow("GetGPX 2.0 Usage Instructions"), "no usage box for: " & Arguments)
                Assert.True(Program.WaitForExit(30000))
            End Using
        Next
        ' No run got far enough to write a log.
        Assert.False(File.Exists(Path.Combine(Folder, "GetGPX20.log")))
    End Sub

    <Fact>
    Public Sub AtTheDailyCapNothingIsFetchedAndTheBatchIsClosed()
        ' A user of its own whose registry, a file under Mono, holds 250 runs in the current window.
        Dim Folder As String = NewFolder()
        Dim Home As String = Path.Combine(Folder, "home")
        ' Under Mono the registry is a folder tree below HOME, with lower-case key folders, so
        ' this Home gives the run its own counts.
        Dim KeyFolder As String = Path.Combine(Home, ".mono", "registry", "CurrentUser", "software", "taltelix")
        Directory.CreateDirectory(KeyFolder)
        File.WriteAllText(Path.Combine(KeyFolder, "values.xml"),
            <values>
                <value name="UpTime" type="string"><%= Date.UtcNow.ToString() %></value>
                <value name="RunTime" type="string">250</value>
            </values>.ToString())
        Using Program As Process = Start(Folder, "/u name /p pw /wp GC1 /batchrun batch.gpx", Home)
            Assert.True(CloseWindow("GetGpx2"))
            Assert.True(Program.WaitForExit(30000))
        End Using
        Assert.Equal("MAXUSES", ReadErr(Folder))
        ' Even with nothing fetched, the batch file ends with its closing tag.
        Assert.EndsWith("</gpx>", File.ReadAllText(Path.Combine(Folder, "batch.gpx")).Trim())
        Assert.False(File.Exists(Path.Combine(Folder, "GetGPX20.log")))
    End Sub
End Class
