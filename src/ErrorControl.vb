' Keeps the outcome of the current run in two shared fields and turns error codes into messages.
' ErrorToString records a code and its text, which LogThis and WriteErrorLevel read later.
' PreserveGPX writes only the batch header or footer, so a batch file still gets its opening or
' closing when no download is written.
Option Strict On
Option Explicit On
Module ErrorControl
    Friend ErrorCodeText As String
    Friend ErrorControlCode As Integer
    Friend Const ERROR_CODE As String = "ERROR"


    ''' <summary>
    ''' Every call returns the fixed word ERROR, even for NoError; the message goes to ErrorCodeText
    ''' instead, and the return value is only good for comparing with ERROR_CODE.
    ''' </summary>
    Friend Function ErrorToString(ByVal TheErrorCode As Constants.ErrorCodes, Optional ByVal ExtraInfo As String = "") As String
        Dim ThisErrorCodeText As String = ""
        Select Case TheErrorCode
            Case Constants.ErrorCodes.NoError
                ThisErrorCodeText = "No Errors To Report"
            Case Constants.ErrorCodes.BadUsernameOrPassword
                ThisErrorCodeText = "Bad Username or Password Supplied for GC.COM : " & ExtraInfo
            Case Constants.ErrorCodes.NoGPX
                ThisErrorCodeText = "The GPX Download Button Was Not Found! Are You A Premium Member?"
            Case Constants.ErrorCodes.NoInternetFound
                ThisErrorCodeText = "No Connection Found! Please Check You Internet Connection"
            Case Constants.ErrorCodes.GPXWasEmpty
                ThisErrorCodeText = "GPX Was Not Recived - No Other Information available"
            Case Constants.ErrorCodes.NoGsakLocation
                ThisErrorCodeText = "No GSAK Location was entered"
            Case Constants.ErrorCodes.GsakNotFound
                ThisErrorCodeText = "GSAK was not found at the location of : " & ExtraInfo
            Case Constants.ErrorCodes.GsakDidNotClose
                ThisErrorCodeText = "GSAK did not close perhaps you need a higher timeout. We Had To Close it!"
            Case Constants.ErrorCodes.GsakHung
                ThisErrorCodeText = "GSAK Apparently Locked Up... We Forced It CLOSED!"
            Case Constants.ErrorCodes.DisplayHelpFile
                ThisErrorCodeText = "Invalid Command Line Arguements, Help Screen Displayed"
                ' Choosing this code also shows the help screen, so Main needs no separate call
                ' for it.
                HelpMe_Class.DisplayHelp()
            Case Constants.ErrorCodes.MaxUses
                ThisErrorCodeText = "You have ran this tool " & CStr(Constants.TimesRan) & "/250 times today."
        End Select
        ErrorToString = ERROR_CODE
        ErrorCodeText = ThisErrorCodeText
        ErrorControlCode = TheErrorCode
    End Function
    ''' <summary>
    ''' Only First and Last write anything: First replaces the batch file with the header alone,
    ''' Last appends the footer, and Intermediate and SingleFile leave the file unchanged.
    ''' </summary>
    Friend Sub PreserveGPX(ByVal MyLocation As String, ByVal WhereInGPX As Constants.GPXPlacementOrder)
        Select Case WhereInGPX
            Case Constants.GPXPlacementOrder.FirstCacheInBatch
                WriteHeader(MyLocation)
            Case Constants.GPXPlacementOrder.LastCacheInBatch
                WriteFooter(MyLocation)
        End Select
    End Sub
End Module
