' Writes everything the tool leaves on disk: downloaded GPX data, batch headers and footers, a
' running log and a one-word status file. A single download becomes its own file named after the
' waypoint. Batch downloads are cut down to the content inside their gpx element and appended to
' one shared file named by Constants.BatchFileName, which gets its header from the first call and
' its footer from the last. A batch file stays well formed only if separate runs arrive in the
' order First, any Intermediate, then Last.
Option Strict On
Option Explicit On
Imports System.IO
Module FileIO_Class
    Friend Sub WriteGPX(ByVal Response As String, ByVal GCNumber As String, ByVal MyLocation As String, ByVal WhereInGPX As Constants.GPXPlacementOrder)
        Dim MyStreamWriter As StreamWriter
        If WhereInGPX = Constants.GPXPlacementOrder.SingleFile Then
            ' An existing file for the same waypoint is replaced, not appended to.
            If File.Exists(MyLocation & "\" & GCNumber & ".GPX") Then File.Delete(MyLocation & "\" & GCNumber & ".GPX")
            MyStreamWriter = New StreamWriter(MyLocation & "\" & GCNumber & ".GPX")
            MyStreamWriter.WriteLine(Response)
        Else
            If WhereInGPX = Constants.GPXPlacementOrder.FirstCacheInBatch Then
                ' Only the first call of a batch deletes the old file; every later call appends to
                ' it, and append mode creates the file if it is missing.
                If File.Exists(MyLocation & "\" & Constants.BatchFileName) Then File.Delete(MyLocation & "\" & Constants.BatchFileName)
            End If
            MyStreamWriter = New StreamWriter(MyLocation & "\" & Constants.BatchFileName, True)
            ' The search for "<GPX" runs on an upper-cased copy, so any case matches; the position
            ' found is reused on the original text, and the next ">" after it closes the opening
            ' tag.
            Dim StartOfGPX As Integer = Response.IndexOf(">", Response.ToUpper.IndexOf("<GPX") + 2)
            Dim EndOfGPX As Integer = Response.ToUpper.IndexOf("</GPX>", StartOfGPX + 1) - 1
            ' For example, with the opening tag's ">" at 300 and "</gpx>" at 900, EndOfGPX is 899
            ' and the substring holds characters 301 through 899, the content between the two
            ' tags.
            Dim StrippedGPX As String = Trim(Response.Substring(StartOfGPX + 1, EndOfGPX - StartOfGPX))
            Select Case WhereInGPX
                Case Constants.GPXPlacementOrder.FirstCacheInBatch
                    ' The header is written before the first block of content; Last writes its
                    ' content before the footer, so the tags wrap everything in between.
                    MyStreamWriter.WriteLine(Headers)
                    MyStreamWriter.WriteLine(StrippedGPX)
                Case Constants.GPXPlacementOrder.IntermediateCacheInBatch
                    MyStreamWriter.WriteLine(StrippedGPX)
                Case Constants.GPXPlacementOrder.LastCacheInBatch
                    MyStreamWriter.WriteLine(StrippedGPX)
                    MyStreamWriter.WriteLine(Footers)
            End Select
        End If
        MyStreamWriter.Close()

    End Sub
    ''' <summary>
    ''' Appends the closing tag without deleting anything; PreserveGPX uses it when the last
    ''' download of a batch failed.
    ''' </summary>
    Friend Sub WriteFooter(ByVal MyLocation As String)
        Dim MyStreamWriter As StreamWriter = New StreamWriter(MyLocation & "\" & Constants.BatchFileName, True)
        MyStreamWriter.WriteLine(Footers)
        MyStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Replaces any old batch file with the header alone, so later Intermediate and Last runs can
    ''' append to it.
    ''' </summary>
    Friend Sub WriteHeader(ByVal MyLocation As String)
        If File.Exists(MyLocation & "\" & Constants.BatchFileName) Then File.Delete(MyLocation & "\" & Constants.BatchFileName)
        Dim MyStreamWriter As StreamWriter = New StreamWriter(MyLocation & "\" & Constants.BatchFileName, True)
        MyStreamWriter.WriteLine(Headers)
        MyStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Opens the batch root element. Its "&lt;gpx" is the lower-case name that the GPX schema
    ''' requires, and must match the case of the closing tag in Footers.
    ''' </summary>
    Private Function Headers() As String
        Dim Temp As String
        Dim Quote As String = """"
        Temp = "<?xml version=" & Quote & "1.0" & Quote & " encoding=" & Quote & "utf-8" & Quote & "?>" & vbCrLf

        Temp &= "<gpx xmlns:xsi="
        Temp &= Quote & "http://www.w3.org/2001/XMLSchema-instance"
        Temp &= Quote & " xmlns:xsd="
        Temp &= Quote & "http://www.w3.org/2001/XMLSchema"
        Temp &= Quote & " version=" & Quote & "1.0" & Quote
        Temp &= " creator=" & Quote & "Groundspeak, Inc. All Rights Reserved. http://www.groundspeak.com" & Quote
        Temp &= " xsi:schemaLocation=" & Quote
        Temp &= "http://www.topografix.com/GPX/1/0 "
        Temp &= "http://www.topografix.com/GPX/1/0/GPX.xsd "
        Temp &= "http://www.groundspeak.com/cache/1/0 "
        Temp &= "http://www.groundspeak.com/cache/1/0/cache.xsd" & Quote
        Temp &= " xmlns=" & Quote & "http://www.topografix.com/GPX/1/0"
        Temp &= Quote & ">" & vbCrLf

        Headers = Temp
    End Function

    Private Function Footers() As String
        Dim Temp As String = "</gpx>" & vbCrLf
        Footers = Temp
    End Function
    ''' <summary>
    ''' Appends one line per attempt; AttemptNumber 0 means the first try and adds no suffix, so
    ''' Main's second attempt, passed as 1, ends with "Retry Attempt #1".
    ''' </summary>
    Friend Sub LogThis(ByVal MyLocation As String, ByVal WayPoint As String, Optional ByVal AttemptNumber As Integer = 0)
        Dim MyStreamWriter As StreamWriter = New StreamWriter(MyLocation & "\GetGPX20.log", True)
        Dim MyLogString As String = Now.ToLongTimeString & " WP-" & WayPoint & ": "
        MyLogString &= ErrorCodeText
        If AttemptNumber <> 0 Then MyLogString &= " Retry Attempt #" & CStr(AttemptNumber)
        MyStreamWriter.WriteLine(MyLogString)
        MyStreamWriter.Close()
    End Sub
    Friend Sub WriteErrorLevel(ByVal MyLocation As String)
        ' Overwritten on every run with a single word for calling scripts.
        Dim MyStreamWriter As StreamWriter = New StreamWriter(MyLocation & "\GetGPX20.err", False)
        Dim ReturnCode As String
        ' For example, MaxUses writes MAXUSES, while GsakHung or NoGPX both write ERROR.
        Select Case ErrorControlCode
            Case Constants.ErrorCodes.NoError
                ReturnCode = "OK"
            Case Constants.ErrorCodes.BadUsernameOrPassword
                ReturnCode = "PASSWORD"
            Case Constants.ErrorCodes.MaxUses
                ReturnCode = "MAXUSES"
            Case Else
                ReturnCode = "ERROR"
        End Select
        MyStreamWriter.WriteLine(ReturnCode)
        MyStreamWriter.Close()

    End Sub
End Module
