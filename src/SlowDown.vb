Module SlowDown
    Function HammeringServerAvoidance() As Boolean
        Dim Howlong As Integer
        'Howlong, the wait in seconds, is chosen from TimesRan, which depends
        'on how many GPX files we have already downloaded.
        'The main point of this function is to stop the server
        'from kicking us out due to hammering.

        'Hammering was determined to be 3 requests in 5 sec's

        Select Case TimesRan
            ' if less than or equal to 19
            Case 0 To 19
                Howlong = 9
                '20-49
            Case 20 To 49
                Howlong = 20
                '50-99
            Case 50 To 99
                Howlong = 30
                '100-249
            Case 100 To 249
                Howlong = 60
            Case Else
                Call SetKeys()
                Dim Message As String = "This tool can only be ran 250 times per day." & vbCrLf & "You have Downloaded 250 GPX's Today" & vbCrLf & "You have ran this tool " & TimesRan & " times today."
                MsgBox(Message)
                Return False
        End Select

        Dim SecondsSinceLastRun As Integer = CInt(DateDiff(DateInterval.Second, LastRunTime, Date.UtcNow))
        Do Until SecondsSinceLastRun >= Howlong
            Call GoToSleep()
            SecondsSinceLastRun = CInt(DateDiff(DateInterval.Second, LastRunTime, Date.UtcNow))
        Loop
        Return True
    End Function

    Sub GoToSleep(Optional ByVal HowLong As Integer = 2)
        Threading.Thread.Sleep(SleepTime(HowLong))
    End Sub

    Private Function SleepTime(Optional ByVal Howlong As Integer = 2) As Integer
        SleepTime = Howlong * 1000
    End Function
End Module
