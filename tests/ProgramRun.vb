' Starts the built GetGpx2.exe under Mono from a copy in its own temporary folder, and finds and
' closes its message boxes on the X display with xdotool.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module ProgramRun
    ''' <summary>A new folder holding a copy of the exe, as a user's install would.</summary>
    Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "getgpx2-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GetGpx2.exe"), Path.Combine(Folder, "GetGpx2.exe"))
        Return Folder
    End Function

    ''' <summary>Starts the exe in Folder. Home, when given, is the user's home and so its registry.</summary>
    Function Start(Folder As String, Arguments As String, Optional Home As String = Nothing) As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "GetGpx2.exe") & """ " & Arguments)
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        If Home IsNot Nothing Then Info.EnvironmentVariables("HOME") = Home
        Return Process.Start(Info)
    End Function

    Function Xdotool(Arguments As String) As String
        Dim Info As New ProcessStartInfo("xdotool", Arguments)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Tool As Process = Process.Start(Info)
            Dim Output As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            Return Output.Trim()
        End Using
    End Function

    ''' <summary>Waits for a visible window of that title, presses Return on it and returns True.</summary>
    Function CloseWindow(Title As String, Optional Seconds As Integer = 60) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do While Date.Now < Until
            Dim Found As String = Xdotool("search --onlyvisible --name """ & Title & """")
            If Found <> "" Then
                Dim Window As String = Found.Split(ControlChars.Lf)(0)
                Xdotool("windowfocus --sync " & Window)
                Xdotool("key --window " & Window & " Return")
                Return True
            End If
            Threading.Thread.Sleep(500)
        Loop
        Return False
    End Function

    Function ReadErr(Folder As String) As String
        Return File.ReadAllText(Path.Combine(Folder, "GetGPX20.err")).Trim()
    End Function
End Module
