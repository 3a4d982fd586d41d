' Holds the program's shared enums, constants and run state, and keeps a per-user registry record
' of how often the tool ran. GetKeys makes sure the key and its values exist, loads the run count
' and timestamps into the shared fields, and clears the count once more than 24 hours have passed
' since the stored window start. SetKeys then raises the count and stores the time of this run.
' Main calls GetKeys before its usage check and SetKeys after the download attempts, so TimesRan
' is state shared between the two.
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Module Constants


    ''' <summary>
    ''' ErrorControl keeps these as integers in ErrorControlCode, and WriteErrorLevel gives NoError,
    ''' BadUsernameOrPassword and MaxUses their own status words, and ERROR to the rest.
    ''' </summary>
    Friend Enum ErrorCodes
        DisplayHelpFile = 0
        NoError = 42
        BadUsernameOrPassword = 100
        NoInternetFound = 200
        NoGPX = 300
        GPXWasEmpty = 400
        NoGsakLocation = 500
        GsakNotFound = 501
        GsakDidNotClose = 502
        GsakHung = 503
        MaxUses = 609
    End Enum
    Friend Enum NeedLogIn
        Yes = True
        No = False
    End Enum


    ''' <summary>
    ''' Tells the writers whether a download becomes its own file or part of a shared batch file:
    ''' First starts the file with the header, Intermediate appends, Last appends and closes it with
    ''' the footer.
    ''' </summary>
    Friend Enum GPXPlacementOrder
        NoGPX = 0
        SingleFile = 1
        FirstCacheInBatch = 2
        IntermediateCacheInBatch = 3
        LastCacheInBatch = 4
    End Enum

    Friend Const APP_NAME As String = "GETGPX"
    Friend Const MACRO_NAME As String = "\" & APP_NAME & ".gsk"
    Friend Const NO_RESPONSE As String = "NO RESPONSE"
    Friend Const APPEND_LOG As Boolean = True
    ''' <summary>
    ''' ReadOnly rather than Const because the value is built from the settings site address when
    ''' the module initializes.
    ''' </summary>
    Friend ReadOnly GC_LOGIN_URL As String = My.Settings.SiteAddress & "/login/default.aspx?RESET=Y&redir="
    Friend ReadOnly GC_SEEK_CACHE_URL As String = My.Settings.SiteAddress & "/seek/cache_details.aspx?wp="
    Friend Const LOG_IN As Boolean = True
    Friend Const NO_LOG_IN As Boolean = False
    Friend TimesRan As Integer
    Friend LastDayRan As DateTime
    Friend LastRunTime As DateTime
    Friend AutoRetry As Boolean
    Friend AutoRetryMax As Integer = 3
    ''' <summary>
    ''' Filled through the ByRef argument that Main passes to GetCommandLine, and read by every
    ''' batch file writer.
    ''' </summary>
    Friend BatchFileName As String = ""

    Private Const MY_KEY_PATH As String = "Software\TALTELIX"
    Private Const APPKEY As String = "TALTELIX"
    Private Const TIMESTAMP_KEY As String = "UpTime"
    Private Const RUN_TIMES As String = "RunTime"
    Private Const LAST_RUN_TIME As String = "DownTime"
    Private HKCU As RegistryKey = Registry.CurrentUser
    Private KeyRing As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' Only the count and the last run time are written here; the window start stays as it is, so
    ''' the 24-hour window is measured from the last reset, not from the last run.
    ''' </summary>
    Friend Sub SetKeys()
        Constants.TimesRan += 1

        Dim CurrentUser As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
        Dim MyKey As RegistryKey = CurrentUser.CreateSubKey(Constants.APPKEY)
        MyKey.SetValue(Constants.RUN_TIMES, CStr(Constants.TimesRan), RegistryValueKind.String)
        MyKey.SetValue(Constants.LAST_RUN_TIME, System.DateTime.UtcNow)
        MyKey.Close()
        CurrentUser.Close()
    End Sub
    Friend Sub GetKeys()

        CheckForMyKeys()

        Dim Current_User As RegistryKey = Registry.CurrentUser
        Current_User = Current_User.OpenSubKey(Constants.MY_KEY_PATH, False)
        ' The DateTime values saved by SetValue are stored as text and parsed back here.
        Constants.LastDayRan = Convert.ToDateTime(Current_User.GetValue(Constants.TIMESTAMP_KEY))
        Constants.TimesRan = CInt(Current_User.GetValue(Constants.RUN_TIMES))
        Constants.LastRunTime = CDate(Current_User.GetValue(Constants.LAST_RUN_TIME))
        Current_User.Close()
        ' For example, a window start 25 hours ago gives 25, which exceeds 24, so the count and
        ' the window start are both reset; at exactly 24 nothing changes.
        Dim TimeDiff As Integer = DateDiff(DateInterval.Hour, Constants.LastDayRan, System.DateTime.UtcNow)
        If TimeDiff > 24 Then
            Constants.TimesRan = 0
            Dim CurrentUser As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
            Dim MyKey As RegistryKey = CurrentUser.CreateSubKey(Constants.APPKEY)
            MyKey.SetValue(Constants.RUN_TIMES, "0", RegistryValueKind.String)
            MyKey.SetValue(Constants.TIMESTAMP_KEY, System.DateTime.UtcNow)
            MyKey.Close()
            CurrentUser.Close()
        End If
    End Sub
    ''' <summary>
    ''' Three cases: no key, so it is created with its values; a key without the window start value,
    ''' so the values are written; or a complete key, which is left alone.
    ''' </summary>
    Private Sub CheckForMyKeys()
        Dim ThisKeyRing As RegistryKey = Registry.CurrentUser
        Dim MyKeyRing As RegistryKey = ThisKeyRing.OpenSubKey(MY_KEY_PATH, True)
        If MyKeyRing Is Nothing Then
            CreateKey(ThisKeyRing)
            ThisKeyRing.Close()
        ElseIf MyKeyRing.GetValue(Constants.TIMESTAMP_KEY, Nothing) Is Nothing Then
            CreateValues(MyKeyRing)
            MyKeyRing.Close()
        Else
            MyKeyRing.Close()
        End If
    End Sub

    ''' <summary>
    ''' ByRef lets the caller's variable point to the new subkey, so the Close in CheckForMyKeys
    ''' closes that subkey.
    ''' </summary>
    Private Sub CreateKey(ByRef ThisKeyRing As RegistryKey)
        ThisKeyRing = ThisKeyRing.CreateSubKey(MY_KEY_PATH, RegistryKeyPermissionCheck.ReadWriteSubTree)
        CreateValues(ThisKeyRing)
    End Sub
    Private Sub CreateValues(ByRef ThisKeyRing As RegistryKey)
        ' The window start is dated one day back, so once another hour boundary passes, DateDiff
        ' in GetKeys exceeds 24 and the window restarts.
        ThisKeyRing.SetValue(Constants.TIMESTAMP_KEY, System.DateTime.UtcNow.AddDays(-1))
        ThisKeyRing.SetValue(Constants.RUN_TIMES, "0", RegistryValueKind.String)
        ThisKeyRing.SetValue(Constants.LAST_RUN_TIME, System.DateTime.UtcNow)
    End Sub

End Module
