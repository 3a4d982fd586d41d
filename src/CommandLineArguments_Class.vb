' Parses the process command line into the caller's ByRef variables and returns True when the help
' screen should be shown instead of a download. Switches are matched without regard to case; /u,
' /p and /wp take the next argument as their value, the three batch switches choose the placement
' and take the batch file name, and /retry sets the shared AutoRetry flag read later by Main. Help
' turns False only when some value or batch switch was used and the username, password and
' waypoint are all non-empty.
Option Strict On
Option Explicit On
Module CommandLineArguments_Class
    Friend Function GetCommandLine(ByRef Username As String, ByRef Password As String, ByRef GCNumber As String, _
                                 ByRef BatchFileName As String, ByRef WhereInGPX As Constants.GPXPlacementOrder, ByRef WriteLog As Boolean) As Boolean
        Dim Help As Boolean = True

        Dim MyCommandLine() As String = Environment.GetCommandLineArgs
        Dim VirginCommandLine As Boolean = True
        ' Element 0 of GetCommandLineArgs is the program itself, so an upper bound of 0 means no
        ' arguments were given and help is returned.
        If MyCommandLine.GetUpperBound(0) > 0 Then
            Dim LastArgument As Integer = MyCommandLine.GetUpperBound(0)
            ' The scan starts at element 0, so the program path is also tested and falls through
            ' to Case Else.
            Dim MyCounter As Integer = MyCommandLine.GetLowerBound(0)
            Do While MyCounter <= LastArgument
                Dim ArgCase As String = LCase(MyCommandLine(MyCounter))
                Select Case ArgCase
                    Case "/u"
                        ' Value switches use two slots; a switch given last gets an empty value,
                        ' and the jump by two ends the loop.
                        Username = If(MyCounter < LastArgument, MyCommandLine(MyCounter + 1), "")
                        MyCounter += 2
                        ' Help already starts True, so an empty value only keeps it that way; a
                        ' non-empty value marks the command line as used.
                        If Username = "" Then Help = True Else VirginCommandLine = False
                    Case "/p"
                        Password = If(MyCounter < LastArgument, MyCommandLine(MyCounter + 1), "")
                        MyCounter += 2
                        If Password = "" Then Help = True Else VirginCommandLine = False
                    Case "/wp"
                        GCNumber = If(MyCounter < LastArgument, MyCommandLine(MyCounter + 1), "")
                        MyCounter += 2
                        If GCNumber = "" Then Help = True Else VirginCommandLine = False
                    ' Batch switches count as used even when no file name follows them, and a
                    ' later batch switch overrides an earlier one.
                    Case "/batchstart"
                        WhereInGPX = Constants.GPXPlacementOrder.FirstCacheInBatch
                        BatchFileName = If(MyCounter < LastArgument, MyCommandLine(MyCounter + 1), "")
                        MyCounter += 2
                        VirginCommandLine = False
                    Case "/batchrun"
                        WhereInGPX = Constants.GPXPlacementOrder.IntermediateCacheInBatch
                        BatchFileName = If(MyCounter < LastArgument, MyCommandLine(MyCounter + 1), "")
                        MyCounter += 2
                        VirginCommandLine = False
                    Case "/batchend"
                        WhereInGPX = Constants.GPXPlacementOrder.LastCacheInBatch
                        BatchFileName = If(MyCounter < LastArgument, MyCommandLine(MyCounter + 1), "")
                        MyCounter += 2
                        VirginCommandLine = False
                    Case "/retry"
                        Constants.AutoRetry = True
                        MyCounter += 1
                    ' Unknown tokens are skipped one slot at a time.
                    Case Else
                        MyCounter += 1
                End Select
            Loop
            If VirginCommandLine = False Then
                ' For example, "/u A /p B" with no /wp leaves GCNumber empty, so Help stays True.
                If Not (Username = "" OrElse Password = "" OrElse GCNumber = "") Then
                    Help = False
                End If
            End If
        Else
            Help = True
        End If
        Return Help
    End Function
End Module
