' Returns the text inside the first pair of quotes that follows the id="__EVENTVALIDATION"
' attribute in an HTML response.
Option Strict On
Option Explicit On
Module GetEventValidation_Class
    Friend Function GetEventValidation(ByVal Response As String) As String
        Dim StartString As Integer = Response.IndexOf("""", Response.IndexOf("id=""__EVENTVALIDATION""") + 23) + 1
        Dim EndString As Integer = Response.IndexOf("""", StartString + 2)
        Return Response.Substring(StartString, EndString - StartString)
    End Function

End Module
