Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Web


Module GetGCGPX_Class

    ''' <summary>
    ''' Holds the hidden form state scraped from the last page: Viewstate is a flat array that
    ''' alternates field-name prefixes with raw values, and Vaildation holds the event-validation
    ''' value. Each later POST sends both back.
    ''' </summary>
    Private Structure ViewstateAndValidateion
        Dim Viewstate() As String
        Dim Vaildation As String
    End Structure

    ''' <summary>
    ''' Bundles the caller's credentials and cache page address so they travel together into the
    ''' form-body builder.
    ''' </summary>
    Private Structure GCInformation
        Dim Username As String
        Dim Password As String
        Dim CachePageURL As String
    End Structure

    ''' <summary>
    ''' Chooses which form fields BuildBuffer appends after the viewstate pairs.
    ''' </summary>
    Private Enum TypeToBuild
        Login = 1
        GetGPX = 2
    End Enum

    ''' <summary>
    ''' Runs four requests that share one CookieContainer, so session cookies carry from each to the
    ''' next. First a GET through the login address, then a login POST there, then a login POST
    ''' straight to the cache page, then a POST that presses the GPX download button. Any exception
    ''' from a request returns the NoInternetFound error string instead of throwing.
    ''' </summary>
    Function GetGCGPX(ByVal Username As String, ByVal Password As String, ByVal CachePageURL As String) As String
        Dim CacheInfoToPost As New GCInformation
        Dim PageRequest As HttpWebRequest
        Dim ServerPageSource As String
        CacheInfoToPost.Username = Username
        CacheInfoToPost.Password = Password
        CacheInfoToPost.CachePageURL = CachePageURL

        Dim ThisRequestCookie As New CookieContainer
        Dim Response As String
        Response = ""
        Dim ViewstateAndValdation As New ViewstateAndValidateion
        'try to get viewstate
        Try
            ' The first request is a plain GET, with no PostingForm. It only reads the hidden
            ' fields that the login POST needs.
            PageRequest = MakeHTTPRequest(NeedLogIn.Yes, CacheInfoToPost.CachePageURL)
            PageRequest.CookieContainer = ThisRequestCookie
            ServerPageSource = GetServersResponse(PageRequest)
        Catch Errors As Exception
            Return ErrorToString(ErrorCodes.NoInternetFound, "")
        End Try
        ' This must run before the next POST, because each POST sends back the hidden fields
        ' scraped from the page just returned.
        GetViewStateAndValidation(ViewstateAndValdation, ServerPageSource)

        ServerPageSource = ""
        Try
            PageRequest = MakeHTTPRequest(NeedLogIn.Yes, CacheInfoToPost.CachePageURL)
            ' PostingForm must come before RefreshPage, because RefreshPage opens the request
            ' stream and the headers cannot change after that.
            PostingForm(PageRequest, ThisRequestCookie, CacheInfoToPost.CachePageURL)
            RefreshPage(PageRequest, TypeToBuild.Login, ViewstateAndValdation, CacheInfoToPost)
            ServerPageSource = GetServersResponse(PageRequest)
        Catch Errors As Exception
            'if an HTTP error occurs add the internet not found error
            Return ErrorToString(ErrorCodes.NoInternetFound, "")
        End Try
        ' Refreshes the state from the login response. The next POST goes to the cache page itself
        ' and sends the credentials again with this new state.
        GetViewStateAndValidation(ViewstateAndValdation, ServerPageSource)
        ServerPageSource = ""
        Try
            PageRequest = MakeHTTPRequest(NeedLogIn.No, CacheInfoToPost.CachePageURL)
            PostingForm(PageRequest, ThisRequestCookie, CacheInfoToPost.CachePageURL)
            RefreshPage(PageRequest, TypeToBuild.Login, ViewstateAndValdation, CacheInfoToPost)
            ServerPageSource = GetServersResponse(PageRequest)
        Catch Errors As Exception
            'if an HTTP error occurs add the internet not found error
            Return ErrorToString(ErrorCodes.NoInternetFound, "")
        End Try

        ' A bad login is reported only when the mismatch message is found. The username and
        ' password are passed as the error detail.
        If ServerPageSource.IndexOf("Your username/password combination does not match") > 0 Then
            Return ErrorToString(ErrorCodes.BadUsernameOrPassword, CacheInfoToPost.Username & ", " & CacheInfoToPost.Password)
        End If
        ' If the page does not contain the download button's field name, there is no GPX button to
        ' press, so the function stops here.
        If ServerPageSource.IndexOf("btnGPXDL") = -1 Then
            Return ErrorToString(ErrorCodes.NoGPX, "")
        End If
        GetViewStateAndValidation(ViewstateAndValdation, ServerPageSource)
        ServerPageSource = ""
        Try
            ' Uses the CachePageURL parameter directly, which holds the same value as
            ' CacheInfoToPost.CachePageURL.
            PageRequest = MakeHTTPRequest(NeedLogIn.No, CachePageURL)
            PostingForm(PageRequest, ThisRequestCookie, CachePageURL)
            RefreshPage(PageRequest, TypeToBuild.GetGPX, ViewstateAndValdation, CacheInfoToPost)
            Response = GetServersResponse(PageRequest)
        Catch Errors As Exception
            'if an HTTP error occurs add the internet not found error
            Return ErrorToString(ErrorCodes.NoInternetFound, "")
        End Try
        ' An empty body with no exception is reported as its own error instead of being returned
        ' as empty text.
        If Response = "" Then
            Response = ErrorToString(ErrorCodes.GPXWasEmpty, "")
        End If
        GetGCGPX = Response
    End Function
    ''' <summary>
    ''' Turns the form fields into ASCII bytes, sets ContentLength to that byte count and writes the
    ''' bytes into the request body. After this, the request can only be sent, through
    ''' GetServersResponse.
    ''' </summary>
    Private Sub RefreshPage(ByRef PageRequest As HttpWebRequest, ByVal WhatToRefresh As TypeToBuild, ByVal VSVD As ViewstateAndValidateion, ByVal GCInfo As GCInformation)
        Dim Buffer As StringBuilder
        Dim PostData() As Byte
        Buffer = New StringBuilder
        BuildBuffer(Buffer, WhatToRefresh, VSVD, GCInfo)
        PostData = System.Text.Encoding.ASCII.GetBytes(Buffer.ToString)

        PageRequest.ContentLength = PostData.Length
        Dim PostStream As Stream = PageRequest.GetRequestStream
        PostStream.Write(PostData, 0, PostData.Length)
        PostStream.Flush()
        PostStream.Close()
    End Sub

    Private Sub BuildBuffer(ByRef Buffer As StringBuilder, ByVal BuildWhich As TypeToBuild, ByVal VSVD As ViewstateAndValidateion, ByVal GCInfo As GCInformation)

        With Buffer
            Dim I As Integer
            ' Even indices are name prefixes such as "&__VIEWSTATE=" and are added as they are.
            ' Odd indices are scraped values and get URL-encoded, so {"__VIEWSTATE=", "a+b"}
            ' yields "__VIEWSTATE=a%2bb".
            For I = 0 To VSVD.Viewstate.Length - 1
                If I Mod 2 = 1 Then
                    .Append(HttpUtility.UrlEncode(VSVD.Viewstate(I)))
                Else
                    .Append(VSVD.Viewstate(I))
                End If
            Next
            Select Case BuildWhich
                Case TypeToBuild.Login
                    .Append("&ctl00%24ContentBody%24myUsername=" & HttpUtility.UrlEncode(GCInfo.Username) & "&ctl00%24ContentBody%24myPassword=" & HttpUtility.UrlEncode(GCInfo.Password))
                    .Append("&ctl00%24ContentBody%24cookie=on&ctl00%24ContentBody%24Button1=Login")
                Case TypeToBuild.GetGPX
                    .Append("&btnGPXDL=GPX+eXchange+File")
                Case Else
            End Select
            ' Event validation always goes last, for both the login and the GPX posts.
            .Append("&__EVENTVALIDATION=")
            .Append(HttpUtility.UrlEncode(VSVD.Vaildation))
        End With
    End Sub

    ''' <summary>
    ''' Sets the POST headers, the shared cookie container and the cache page as Referer. It must be
    ''' called before the request stream is opened.
    ''' </summary>
    Private Sub PostingForm(ByRef PageToSend As HttpWebRequest, ByRef TheCookie As CookieContainer, ByVal CachePageURL As String)
        With PageToSend
            .CookieContainer = TheCookie
            .Method = "POST"
            .ContentType = "application/x-www-form-urlencoded"
            .KeepAlive = True
            .Referer = CachePageURL
        End With
    End Sub

    ''' <summary>
    ''' Sends the request and reads the whole body as text. The Finally closes the response even if
    ''' reading fails. Exceptions from GetResponse reach the Catch blocks in GetGCGPX.
    ''' </summary>
    Private Function GetServersResponse(ByRef PageRequester As HttpWebRequest) As String
        Dim PageResponse As HttpWebResponse = DirectCast(PageRequester.GetResponse(), HttpWebResponse)
        Try
            Dim Stream As Stream = PageResponse.GetResponseStream()
            Dim Reader As New StreamReader(Stream)
            GetServersResponse = Reader.ReadToEnd()
            Reader.Close()
            Stream.Close()
        Finally
            PageResponse.Close()
        End Try
    End Function

    Private Function MakeHTTPRequest(ByVal LogIn As NeedLogIn, ByVal CachePageURL As String) As HttpWebRequest
        MakeHTTPRequest = DirectCast(MakeWebRequest(LogIn, CachePageURL), HttpWebRequest)
    End Function
    ''' <summary>
    ''' Any NeedLogIn value other than No goes through GC_LOGIN_URL, with the cache address
    ''' URL-encoded onto its end. No requests the cache page itself.
    ''' </summary>
    Private Function MakeWebRequest(ByVal LogIn As NeedLogIn, ByVal CachePageURL As String) As WebRequest
        If LogIn <> NeedLogIn.No Then
            MakeWebRequest = WebRequest.Create(GC_LOGIN_URL + HttpUtility.UrlEncode(CachePageURL))
        Else
            MakeWebRequest = WebRequest.Create(UseHttps(CachePageURL))
        End If
    End Function
    Private Function UseHttps(ByVal Address As String) As String
        Dim Target As Uri = Nothing
        If Uri.TryCreate(Address, UriKind.Absolute, Target) AndAlso Target.Scheme = Uri.UriSchemeHttp Then
            Dim Builder As New UriBuilder(Target)
            Builder.Scheme = Uri.UriSchemeHttps
            If Target.IsDefaultPort Then Builder.Port = -1
            Return Builder.Uri.AbsoluteUri
        End If
        Return Address
    End Function
    ''' <summary>
    ''' Overwrites both fields from the given HTML, so the structure always reflects the most recent
    ''' page.
    ''' </summary>
    Private Sub GetViewStateAndValidation(ByRef VSVD As ViewstateAndValidateion, ByVal HTML_ToRead As String)
        VSVD.Viewstate = GetViewState_Class.GetViewState(HTML_ToRead)
        VSVD.Vaildation = GetEventValidation_Class.GetEventValidation(HTML_ToRead)
    End Sub
End Module
