Imports System.Xml.Linq

' The rules the jobs rest on that need no site, called as Main calls them.
Public Class RuleTests
    Private Shared Function Gpx(Code As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<gpx version=""1.0"" xmlns=""http://www.topografix.com/GPX/1/0"">" & vbCrLf &
            "<wpt lat=""1"" lon=""2""><name>" & Code & "</name></wpt>" & vbCrLf & "</gpx>"
    End Function

    ''' <summary>
    ''' Sets a value of the program's registry key and writes it out. Returns the old value.
    ''' </summary>
    Private Shared Function SetKey(Name As String, Value As Object) As Object
        ' OpenSubKey gives Nothing when the key is absent, so the key must already exist; opening
        ' it writable is what lets SetValue succeed.
        Dim Key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\TALTELIX", True)
        ' Assigning the function's name sets its return value, read before the value is
        ' overwritten so the caller can restore it.
        SetKey = Key.GetValue(Name)
        Key.SetValue(Name, Value)
        Key.Flush()
        Key.Close()
    End Function

    <Fact>
    Public Sub GetKeysStartsTheCountAgainOnlyAfterMoreThan24Hours()
        ' Runs once before anything is saved, so the values kept for restoring are those GetKeys
        ' left.
        Constants.GetKeys()
        ' A window start 24 hours back must keep the stored count of 7, while 25 hours back must
        ' start it again at 0; the count is stored as the string "7" yet compared with the number
        ' 7.
        Dim WindowStart As Object = SetKey("UpTime", Date.UtcNow.AddHours(-24))
        Dim Count As Object = SetKey("RunTime", "7")
        Try
            Constants.GetKeys()
            Assert.Equal(7, Constants.TimesRan)

            SetKey("UpTime", Date.UtcNow.AddHours(-25))
            Constants.GetKeys()
            Assert.Equal(0, Constants.TimesRan)
        Finally
            ' Both values go back even when an assert fails, since the tests share the current
            ' user's registry.
            SetKey("UpTime", WindowStart)
            SetKey("RunTime", Count)
        End Try
    End Sub

    <Fact>
    Public Sub GetViewStateReadsOneFieldOrTheCountedFields()
        Dim Form As String = "<!DOCTYPE html>" & vbLf & "<html><head><title>A page long enough for the count to lie past 100 characters</title></head><body>" & vbLf
        Dim Field As Func(Of String, String, String) = Function(Name, Value) "<input type=""hidden"" name=""" & Name & """ id=""" & Name & """ value=""" & Value & """ />" & vbLf
        ' A single field gives its name with "=" and its value as it stands, unencoded.
        Assert.Equal({"__VIEWSTATE=", "a/b+c="}, GetViewState(Form & Field("__VIEWSTATE", "a/b+c=")))
        Dim Counted As String = Form & Field("__VIEWSTATEFIELDCOUNT", "3") & Field("__VIEWSTATE", "first") & Field("__VIEWSTATE1", "second") & Field("__VIEWSTATE2", "third")
        ' With a count, the count field comes first, each later name starts with "&", and the
        ' array ends with a Nothing entry.
        Assert.Equal({"__VIEWSTATEFIELDCOUNT=", "3", "&__VIEWSTATE=", "first", "&__VIEWSTATE1=", "second", "&__VIEWSTATE2=", "third", Nothing}, GetViewState(Counted))
    End Sub

    <Fact>
    Public Sub BatchStartRunAndEndGiveOneWellFormedFile()
        Dim Folder As String = NewFolder()
        Constants.BatchFileName = "batch.gpx"
        ' The three calls stand for the first, middle and last runs of one batch in one folder and
        ' file.
        WriteGPX(Gpx("GC1"), "GC1", Folder, Constants.GPXPlacementOrder.FirstCacheInBatch)
        WriteGPX(Gpx("GC2"), "GC2", Folder, Constants.GPXPlacementOrder.IntermediateCacheInBatch)
        WriteGPX(Gpx("GC3"), "GC3", Folder, Constants.GPXPlacementOrder.LastCacheInBatch)
        Dim Batch As XDocument = XDocument.Load(Path.Combine(Folder, "batch.gpx"))
        Assert.Equal("gpx", Batch.Root.Name.LocalName)
        ' Every child of the root is taken, so any stray element there would break the expected
        ' list; each waypoint's Value is just its name text.
        Dim Names = Batch.Root.Elements().Select(Function(Wpt) Wpt.Value)
        Assert.Equal({"GC1", "GC2", "GC3"}, Names)
    End Sub

    <Fact>
    Public Sub PreserveGPXWritesTheHeaderAtTheStartAndTheFooterAtTheEndOnly()
        Dim Folder As String = NewFolder()
        Dim Batch As String = Path.Combine(Folder, "batch.gpx")
        Constants.BatchFileName = "batch.gpx"
        PreserveGPX(Folder, Constants.GPXPlacementOrder.FirstCacheInBatch)
        Assert.StartsWith("<?xml", File.ReadAllText(Batch))
        Dim Header As String = File.ReadAllText(Batch)
        ' A middle run must leave the file exactly as the first run wrote it.
        PreserveGPX(Folder, Constants.GPXPlacementOrder.IntermediateCacheInBatch)
        Assert.Equal(Header, File.ReadAllText(Batch))
        ' The last run adds the footer, so even a batch without waypoints parses as a gpx
        ' document.
        PreserveGPX(Folder, Constants.GPXPlacementOrder.LastCacheInBatch)
        Assert.Equal("gpx", XDocument.Load(Batch).Root.Name.LocalName)
    End Sub

    <Fact>
    Public Sub WriteErrorLevelNamesOkPasswordMaxusesAndError()
        Dim Folder As String = NewFolder()
        For Each Pair In {Tuple.Create(Constants.ErrorCodes.NoError, "OK"),
                          Tuple.Create(Constants.ErrorCodes.BadUsernameOrPassword, "PASSWORD"),
                          Tuple.Create(Constants.ErrorCodes.MaxUses, "MAXUSES"),
                          Tuple.Create(Constants.ErrorCodes.NoGPX, "ERROR")}
            ' Each code is set through ErrorToString before WriteErrorLevel runs; every read sees
            ' only the latest name, so the .err file is rewritten each time.
            ErrorToString(Pair.Item1)
            WriteErrorLevel(Folder)
            Assert.Equal(Pair.Item2, ReadErr(Folder))
        Next
    End Sub

    <Fact>
    Public Sub LogThisMarksOnlyRetriesWithTheirNumber()
        Dim Folder As String = NewFolder()
        ErrorToString(Constants.ErrorCodes.NoGPX)
        ' A retry number of 0 gives the plain line, stamped HH:MM:SS, then WP- and the code; 2
        ' adds " Retry Attempt #2".
        LogThis(Folder, "GC1", 0)
        LogThis(Folder, "GC1", 2)
        Dim Lines() As String = File.ReadAllLines(Path.Combine(Folder, "GetGPX20.log"))
        Assert.Matches("^\d\d:\d\d:\d\d WP-GC1: The GPX Download Button Was Not Found! Are You A Premium Member\?$", Lines(0))
        Assert.EndsWith("Premium Member? Retry Attempt #2", Lines(1))
    End Sub
End Class
