''' <summary>
''' Shows the program's usage text in a message box. It covers the required /u, /p and /wp switches,
''' the optional batch and retry switches, quoting of arguments with spaces, and how batch start and
''' end write the GPX header and footer.
''' </summary>
Module HelpMe_Class

    Sub DisplayHelp()
        Dim Help As String
        ' Columns line up through one or two vbTab after each switch, chosen by the switch's
        ' length, so a new switch needs matching tab spacing.
        Help = "Usage Instructions" & vbCrLf & vbCrLf & vbCrLf & "Usage: GetGPX2 /u username /p password /wp Waypoint [/batch(type) filename.GPX]" & vbCrLf & vbCrLf & _
        vbTab & "/u" & vbTab & vbTab & "GC Username" & vbCrLf & _
        vbTab & "/p" & vbTab & vbTab & "GC Password" & vbCrLf & _
        vbTab & "/wp" & vbTab & vbTab & "GC# of the cache" & vbCrLf & vbCrLf & _
        vbTab & "/batchstart" & vbTab & "Batch Mode is optional." & vbCrLf & _
        vbTab & "/batchrun" & vbTab & vbTab & "If chosen you must supply a" & vbCrLf & _
        vbTab & "/batchend" & vbTab & "File name to write the output to." & vbCrLf & vbCrLf & vbCrLf & _
        vbTab & "/retry" & vbTab & vbTab & "Will attempt 3 tries on error. Will not retry on bad passwords" & vbCrLf & vbCrLf & _
        "Enclose username, password, or filename in quotes if they contain spaces." & vbCrLf & vbCrLf & _
        "Notes: " & vbCrLf & _
        vbTab & "When using the " & Chr(34) & "batch(type)" & Chr(34) & " switch, the header and footer information will" & vbCrLf & _
        vbTab & "be wrote for you, if you use the " & Chr(34) & "Start" & Chr(34) & " and " & Chr(34) & "End" & Chr(34) & " batch command otherwise " & vbCrLf & _
        vbTab & "You will need to supply the header and footer information manually." & vbCrLf & _
        vbTab & "This includes the <XML> and <gpx> headers, and the </gpx> footer." & vbCrLf & vbCrLf & _
        vbTab & "Verbose mode writes a logfile of all errors, this mode IS ALWAYS ON!" & vbCrLf & _
        vbTab & "The file name is GetGPX20.Log"
        ' MsgBox waits until the user dismisses it, and the omitted style argument leaves the
        ' default OK button.
        MsgBox(Help, , "GetGPX 2.0 Usage Instructions")
    End Sub

End Module
