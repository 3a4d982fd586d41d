''' <summary>
''' Scrapes a page's viewstate hidden fields into a flat array that alternates form-field prefixes
''' with raw values, ready for BuildBuffer to join into a POST body. A page with a
''' __VIEWSTATEFIELDCOUNT field yields the count pair, the __VIEWSTATE pair and one pair for each
''' numbered __VIEWSTATE1, __VIEWSTATE2 and so on. Otherwise it yields only the __VIEWSTATE pair.
''' </summary>
Module GetViewState_Class

    Function GetViewState(ByVal Response As String) As String()
        Dim PageLocation, StartLocation As Integer
        Dim ResultArray() As String
        Dim SearchString As String = "id=""__VIEWSTATEFIELDCOUNT"" value="""
        StartLocation = 0
        PageLocation = 0
        ReDim ResultArray(1)
        If Response.Contains(SearchString) Then
            StartLocation = Response.IndexOf("""", Response.LastIndexOf(SearchString))
            ' If that quote lies within the first 100 characters, nothing is parsed and the
            ' two-slot array comes back holding Nothing.
            If StartLocation > 100 Then
                PageLocation = Response.IndexOf("""", StartLocation + (SearchString.Length - 5))
                Dim ViewStateLength As Integer
                ' The count comes from a four-character window starting at the quote found above,
                ' with quotes and whitespace removed, so a window such as "12" gives 12.
                Dim Temp As String = Response.Substring(PageLocation, 4)
                Temp = Temp.Replace("""", "")
                Temp = Temp.Trim
                ' Allows two slots per pair: the count pair plus one pair per viewstate field. A
                ' count of 3 gives (3+1)*2 = 8, and the loop fills indices 4 to 7 with
                ' __VIEWSTATE1 and __VIEWSTATE2. ReDim(8) also creates index 8, which stays
                ' Nothing and adds nothing when appended.
                ViewStateLength = (CInt(Temp) + 1) * 2
                ReDim ResultArray(ViewStateLength)
                ResultArray(0) = "__VIEWSTATEFIELDCOUNT="
                ResultArray(1) = Temp
                ' The +17 moves past id="__VIEWSTATE", so the next quote found opens the value
                ' attribute, and +1 starts at the value itself. The closing quote is then searched
                ' from two characters in.
                StartLocation = Response.IndexOf("""", Response.IndexOf("id=""__VIEWSTATE""") + 17) + 1
                PageLocation = Response.IndexOf("""", StartLocation + 2)
                ResultArray(2) = "&__VIEWSTATE="
                ResultArray(3) = Response.Substring(StartLocation, PageLocation - StartLocation)
                Dim IttCount As Integer = 1
                Dim I As Integer
                For I = 4 To ViewStateLength - 1 Step 2
                    StartLocation = Response.IndexOf("""", Response.IndexOf("id=""__VIEWSTATE" & IttCount & """") + 17) + 1
                    PageLocation = Response.IndexOf("""", StartLocation + 2)
                    ResultArray(I) = "&__VIEWSTATE" & CStr(IttCount) & "="
                    ResultArray(I + 1) = Response.Substring(StartLocation, PageLocation - StartLocation)
                    IttCount += 1
                Next
            End If
        Else
            'The cache we are working with only has 1 viewstate, we need this to prevent a pretty crash
            StartLocation = Response.IndexOf("""", Response.IndexOf("id=""__VIEWSTATE""") + 17) + 1
            PageLocation = Response.IndexOf("""", StartLocation + 2)
            ResultArray(0) = "__VIEWSTATE="
            ResultArray(1) = Response.Substring(StartLocation, PageLocation - StartLocation)
        End If
        GetViewState = ResultArray
    End Function

End Module
