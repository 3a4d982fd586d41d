' Entry point for one run that fetches a cache page's GPX data for a waypoint. Main parses the
' arguments, shows help if they are incomplete, loads the daily count from the registry and stops
' early when the usage check fails. Otherwise it calls GetGCGPX once, or up to AutoRetryMax times,
' then records the run and the status word and writes the data or closes up the batch file. The
' shared fields in ErrorControl carry each step's outcome to the log and status writers.
Option Strict On
Option Explicit On
Imports System.IO
Public Class GCPageGrab
    Overloads Shared Sub Main()
        Dim GCNumber As String, Password As String, Username As String
        Username = ""
        Password = ""
        GCNumber = ""
        Dim WhereInGPX As Constants.GPXPlacementOrder = Constants.GPXPlacementOrder.SingleFile
        Dim WriteLog As Boolean = False

        ' Sets the shared error state to NoError before any step can change it.
        ErrorToString(Constants.ErrorCodes.NoError)

        Dim MyLocation As String = GetLocation()

        ' Constants.BatchFileName is passed ByRef, so the parser fills the module field that the
        ' batch writers later read.
        Dim NeedHelp As Boolean = GetCommandLine(Username, Password, GCNumber, Constants.BatchFileName, WhereInGPX, WriteLog)

        If NeedHelp = True Then
            ErrorToString(Constants.ErrorCodes.DisplayHelpFile)

        Else
            Dim Response As String
            Dim RetryLimit As Integer = 1
            Dim RequestLocation As String
            Response = ""
            If AutoRetry Then RetryLimit = AutoRetryMax
            RequestLocation = GC_SEEK_CACHE_URL & GCNumber

            GetKeys()

            ' On a failed usage check, a run in the middle or at the end of a batch still appends
            ' the footer so the batch file is closed; SetKeys is skipped, so the count is not
            ' raised.
            If HammeringServerAvoidance() = False Then
                ErrorToString(Constants.ErrorCodes.MaxUses)
                Select Case WhereInGPX
                    Case Constants.GPXPlacementOrder.IntermediateCacheInBatch
                        PreserveGPX(MyLocation, Constants.GPXPlacementOrder.LastCacheInBatch)
                    Case Constants.GPXPlacementOrder.LastCacheInBatch
                        PreserveGPX(MyLocation, Constants.GPXPlacementOrder.LastCacheInBatch)
                End Select

                WriteErrorLevel(MyLocation)
                Exit Sub
            End If



            ' A bad username or password stops at once, since retrying cannot help; other failures
            ' wait 10 between attempts, but not after the last one. For example, /retry with three
            ' failures logs attempts 0, 1 and 2 and waits twice.
            For Counter As Integer = 1 To RetryLimit
                Response = GetGCGPX(Username, Password, RequestLocation)

                LogThis(MyLocation, GCNumber, Counter - 1)

                If Response = ERROR_CODE Then
                    If ErrorControlCode = Constants.ErrorCodes.BadUsernameOrPassword Then Exit For
                    If Counter <> RetryLimit Then GoToSleep(10)
                Else
                    ' A download that worked is kept, and not fetched again.
                    Exit For
                End If
            Next

            ' The run is counted whether or not the download worked, and the status word reflects
            ' the last attempt's error code.
            SetKeys()
            WriteErrorLevel(MyLocation)
            If Response = ERROR_CODE Then

                'WE ERRORED OUT, Insure the final GPX is closed up properly
                PreserveGPX(MyLocation, WhereInGPX)

            Else

                'if all went has planned, then write out my GPX file
                WriteGPX(Response, GCNumber, MyLocation, WhereInGPX)

            End If

        End If
    End Sub

    Private Shared Function GetLocation() As String
        ' Cuts the executable's full path at its last directory separator, so
        ' "C:\Tools\GetGPX.exe" gives "C:\Tools"; every output file is written there.
        Return System.Reflection.Assembly.GetExecutingAssembly.Location.Substring(0, System.Reflection.Assembly.GetExecutingAssembly.Location.LastIndexOf(Path.DirectorySeparatorChar))
    End Function

End Class
