' Stand-in for the geocaching site that GetGpx2 signs in to, for tests and tries on a machine that
' can't reach the real one. It serves the login page and cache pages as ASP.NET forms with view
' state and event validation, checks sign-ins against the accounts in site.xml, and answers a
' premium account's GPX button with a GPX 1.0 file built from the cache's record there.
Module Program
    Private Const SESSION_COOKIE As String = "gcsession"
    Private Data As XDocument
    ' Each view state issued, with the event validation issued beside it.
    Private ReadOnly Issued As New ConcurrentDictionary(Of String, String)
    ' Each session cookie's signed-in account.
    Private ReadOnly Sessions As New ConcurrentDictionary(Of String, XElement)

    Sub Main(Args As String())
        Data = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "site.xml"))
        Dim Site As WebApplication = WebApplication.CreateBuilder(Args).Build()
        Site.Run(AddressOf Answer)
        Site.Run()
    End Sub

    Private Function NewToken() As String
        Return Convert.ToBase64String(RandomNumberGenerator.GetBytes(48))
    End Function

    Private Async Function Answer(Context As HttpContext) As Task
        Dim Request As HttpRequest = Context.Request
        Dim Form As IFormCollection = If(Request.HasFormContentType, Await Request.ReadFormAsync(), FormCollection.Empty)
        Dim Account As XElement = Nothing
        Sessions.TryGetValue(If(Request.Cookies(SESSION_COOKIE), ""), Account)
        Dim SignInFailed As Boolean = False
        Dim IsCachePage As Boolean = Request.Path.Value.Equals("/seek/cache_details.aspx", StringComparison.OrdinalIgnoreCase)
        If Not IsCachePage AndAlso Not Request.Path.Value.Equals("/login/default.aspx", StringComparison.OrdinalIgnoreCase) Then
            Context.Response.StatusCode = 404
            Return
        End If

        If HttpMethods.IsPost(Request.Method) Then
            ' A view state sent over several fields is joined again before it is checked.
            Dim ViewState As String = Form("__VIEWSTATE")
            Dim FieldCount As Integer
            If Integer.TryParse(Form("__VIEWSTATEFIELDCOUNT"), FieldCount) Then
                For Field As Integer = 1 To FieldCount - 1
                    ViewState &= Form("__VIEWSTATE" & Field).ToString()
                Next
            End If
            Dim Validation As String = Nothing
            If ViewState Is Nothing OrElse Not Issued.TryGetValue(ViewState, Validation) OrElse Validation <> Form("__EVENTVALIDATION") Then
                Await Page(Context, "Error", "<p>The state of this page was not recognised.</p>", False)
                Return
            End If
            If Form("ctl00$ContentBody$Button1") = "Login" Then
                Account = Data.Root.Elements("account").FirstOrDefault(
                    Function(Known) Known.@name = Form("ctl00$ContentBody$myUsername") AndAlso Known.@password = Form("ctl00$ContentBody$myPassword"))
                If Account Is Nothing Then
                    SignInFailed = True
                Else
                    Dim Session As String = NewToken()
                    Sessions(Session) = Account
                    Context.Response.Cookies.Append(SESSION_COOKIE, Session)
                End If
            End If
        End If

        If SignInFailed Then
            Await Page(Context, "Login", "<p class=""Validation"">Your username/password combination does not match. Make sure you entered your information correctly.</p>" & LoginFields(), False)
        ElseIf Not IsCachePage Then
            If Account IsNot Nothing AndAlso HttpMethods.IsPost(Request.Method) AndAlso Request.Query("redir").Count > 0 Then
                Context.Response.Redirect(Request.Query("redir"))
            Else
                Await Page(Context, "Login", LoginFields(), False)
            End If
        Else
            Dim Code As String = Request.Query("wp")
            Dim Cache As XElement = Data.Root.Elements("cache").FirstOrDefault(Function(Known) String.Equals(Known.@code, Code, StringComparison.OrdinalIgnoreCase))
            Dim Premium As Boolean = Account IsNot Nothing AndAlso Account.@premium = "true"
            If Cache Is Nothing Then
                Context.Response.StatusCode = 404
                Await Page(Context, "Cache Not Found", "<p>No cache has the code " & WebUtility.HtmlEncode(Code) & ".</p>", True)
            ElseIf Premium AndAlso Form("btnGPXDL").Count > 0 Then
                Context.Response.ContentType = "application/gpx+xml"
                Context.Response.Headers.ContentDisposition = "attachment; filename=" & Cache.@code & ".gpx"
                Await Context.Response.WriteAsync(Gpx(Cache, Request))
            Else
                Dim Body As String = "<h2>" & WebUtility.HtmlEncode(Cache.@name) & " (" & Cache.@code & ")</h2><p>" & WebUtility.HtmlEncode(Cache.Value) & "</p>"
                If Premium Then Body &= "<input type=""submit"" name=""btnGPXDL"" value=""GPX eXchange File"" id=""btnGPXDL"" />"
                Await Page(Context, Cache.@name, Body, True)
            End If
        End If
    End Function

    Private Function LoginFields() As String
        Return "<input name=""ctl00$ContentBody$myUsername"" type=""text"" /><input name=""ctl00$ContentBody$myPassword"" type=""password"" />" &
            "<input type=""checkbox"" name=""ctl00$ContentBody$cookie"" /><input type=""submit"" name=""ctl00$ContentBody$Button1"" value=""Login"" />"
    End Function

    ''' <summary>
    ''' Writes an ASP.NET form page with a new view state and event validation. A cache page sends its
    ''' view state over three fields, with their count, as large pages do.
    ''' </summary>
    Private Async Function Page(Context As HttpContext, Title As String, Body As String, ManyFields As Boolean) As Task
        ' Each view state here is only a random 48-byte token that the stub looks up in Issued, so
        ' it holds no page state. ASP.NET instead serializes the controls' state into the view
        ' state and checks it with a MAC, with no server-side table.
        Dim ViewState As String = NewToken()
        Dim Validation As String = NewToken()
        Issued(ViewState) = Validation
        Dim Html As String = "<!DOCTYPE html>" & vbLf & "<html><head><title>" & WebUtility.HtmlEncode(Title) & "</title></head><body>" & vbLf &
            "<form method=""post"" action=""" & WebUtility.HtmlEncode(Context.Request.Path.Value & Context.Request.QueryString.Value) & """ id=""aspnetForm"">" & vbLf
        If ManyFields Then
            Html &= "<input type=""hidden"" name=""__VIEWSTATEFIELDCOUNT"" id=""__VIEWSTATEFIELDCOUNT"" value=""3"" />" & vbLf
            For Field As Integer = 0 To 2
                ' The 64-character token is always cut into three fields of 16, 16 and 32
                ' characters. ASP.NET splits a view state only when it is longer than
                ' MaxPageStateFieldLength, and then into as many fields of that length as it
                ' needs.
                Html &= Hidden("__VIEWSTATE" & If(Field = 0, "", CStr(Field)), ViewState.Substring(Field * 16, If(Field = 2, ViewState.Length - 32, 16)))
            Next
        Else
            Html &= Hidden("__VIEWSTATE", ViewState)
        End If
        Html &= Body & vbLf & Hidden("__EVENTVALIDATION", Validation) & "</form></body></html>"
        Context.Response.ContentType = "text/html; charset=utf-8"
        Await Context.Response.WriteAsync(Html)
    End Function

    Private Function Hidden(Name As String, Value As String) As String
        Return "<input type=""hidden"" name=""" & Name & """ id=""" & Name & """ value=""" & Value & """ />" & vbLf
    End Function

    ''' <summary>A GPX 1.0 file holding the one cache, as the site's GPX button sends it.</summary>
    Private Function Gpx(Cache As XElement, Request As HttpRequest) As String
        Dim Document As XElement =
            <gpx xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:xsd="http://www.w3.org/2001/XMLSchema" version="1.0" creator="GcSite stand-in" xmlns="http://www.topografix.com/GPX/1/0">
                <name>Cache Listing Generated from the GcSite stand-in</name>
                <desc>This is an individual cache generated from the GcSite stand-in</desc>
                <time><%= Date.UtcNow.ToString("s") %>Z</time>
                <wpt lat=<%= Cache.@lat %> lon=<%= Cache.@lon %>>
                    <time><%= Cache.@placed %>T00:00:00</time>
                    <name><%= Cache.@code %></name>
                    <desc><%= Cache.@name %> by <%= Cache.@owner %>, <%= Cache.@type %> (<%= Cache.@difficulty %>/<%= Cache.@terrain %>)</desc>
                    <url><%= Request.Scheme %>://<%= Request.Host.Value %>/seek/cache_details.aspx?wp=<%= Cache.@code %></url>
                    <sym>Geocache</sym>
                    <type>Geocache|<%= Cache.@type %></type>
                    <groundspeak:cache available="True" archived="False" xmlns:groundspeak="http://www.groundspeak.com/cache/1/0">
                        <groundspeak:name><%= Cache.@name %></groundspeak:name>
                        <groundspeak:placed_by><%= Cache.@owner %></groundspeak:placed_by>
                        <groundspeak:type><%= Cache.@type %></groundspeak:type>
                        <groundspeak:container><%= Cache.@container %></groundspeak:container>
                        <groundspeak:difficulty><%= Cache.@difficulty %></groundspeak:difficulty>
                        <groundspeak:terrain><%= Cache.@terrain %></groundspeak:terrain>
                        <groundspeak:country><%= Cache.@country %></groundspeak:country>
                        <groundspeak:state><%= Cache.@state %></groundspeak:state>
                        <groundspeak:short_description html="False"><%= Cache.Value %></groundspeak:short_description>
                        <groundspeak:encoded_hints><%= Cache.@hint %></groundspeak:encoded_hints>
                    </groundspeak:cache>
                </wpt>
            </gpx>
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & Document.ToString()
    End Function
End Module
