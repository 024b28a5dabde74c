Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.RegularExpressions
Imports DalreTra.TripDateTotaler

''' <summary>
''' Serves the site with the README's command over sample databases with calculated totals.
''' </summary>
Public Class SiteFixture : Implements IDisposable

    ''' <summary>
    ''' A fixed loopback address. Its port, 18080, is also handed to the site script, which
    ''' TestData.Run passes on as the PORT environment variable.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:18080/"
    Private ReadOnly _site As Process

    ''' <summary>
    ''' xUnit builds this fixture once for all of SiteTests. The steps run in this order: a fresh
    ''' folder with sample databases, one totals run so the calendar has totals, then the site
    ''' itself. After that it polls for up to 120 s until Calendar.aspx answers with non-empty text.
    ''' </summary>
    Public Sub New()
        NewFolder()
        Call New TripDateTotaler.TripDateTotaler().Start()
        _site = Run(Root & "/scripts/site", "18080")
        WaitFor(Function() [Get]("Calendar.aspx") <> "", 120)
    End Sub

    ''' <summary>
    ''' Any WebException, such as a refused connection while the site is still starting, becomes an
    ''' empty string; the constructor's WaitFor relies on that.
    ''' </summary>
    Public Shared Function [Get](ByVal page As String) As String
        Try
            Return New WebClient().DownloadString(Url & page)
        Catch ex As WebException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Posts the page's form back with its hidden fields and these values.
    ''' </summary>
    Public Shared Function PostBack(ByVal page As String, ByVal values As NameValueCollection) As String
        ' Each call does a fresh GET and copies the hidden fields, such as ASP.NET's view state,
        ' into the caller's collection. A field is copied only where the caller gave no value, so
        ' the caller's values win. The pattern needs the attributes in exactly the order type,
        ' name, id, value.
        For Each field As Match In Regex.Matches([Get](page), "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            If values(field.Groups(1).Value) Is Nothing Then values(field.Groups(1).Value) = field.Groups(2).Value
        Next
        ' UploadValues posts the collection as a URL-encoded form, and the reply bytes are decoded
        ' as UTF-8.
        Return Text.Encoding.UTF8.GetString(New WebClient().UploadValues(Url & page, values))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the site by killing its process id through bash, then waits for the process to
        ' exit.
        Run("-c ""kill " & _site.Id & """").WaitForExit()
        _site.WaitForExit()
    End Sub

End Class

Public Class SiteTests : Implements IClassFixture(Of SiteFixture)

    ''' <summary>
    ''' The constructor only takes the fixture so that xUnit creates it. The tests use SiteFixture's
    ''' shared members instead.
    ''' </summary>
    Public Sub New(ByVal fixture As SiteFixture)
    End Sub

    <Fact>
    Public Sub CalendarShowsNotesWithTotalsAndNavigates()
        Dim page As String = SiteFixture.Get("Calendar.aspx")
        ' The link text is cut to nine characters plus "...": "Snow closure" shows as "Snow
        ' clos...", and "Band & Choir" shows as "Band & Ch...", where &amp; counts as one
        ' character. The ">3<" is the day's total trips. The detail link carries both texts
        ' URL-encoded.
        Assert.Matches("(?s)title=""Snow closure""[^>]*background-color:Tomato.*closed\.gif.*\+2"">3<.*" & _
            "CalendarDetail\.aspx\?shortText=Snow\+closure&longText=All\+schools.*>Snow clos\.\.\.</a>", page)
        Assert.Matches("(?s)title=""Band &amp; Choir""[^>]*background-color:LightGreen.*shortText=Band\+%26\+Choir&longText=Band\+.*" & _
            ">Band &amp; Ch\.\.\.</a>", page)

        ' Takes the V-number postback argument from the next-month link, which renders as &gt;.
        ' Posting it as __EVENTARGUMENT moves the calendar forward one month.
        Dim nextMonth As String = Regex.Match(page, "__doPostBack\('Calendar1','(V\d+)'\)[^>]*>&gt;").Groups(1).Value
        page = SiteFixture.PostBack("Calendar.aspx", New NameValueCollection From {{"__EVENTTARGET", "Calendar1"}, {"__EVENTARGUMENT", nextMonth}})
        Assert.Contains(Date.Today.AddMonths(1).ToString("yyyy MMMM"), page)
        Assert.Matches("(?s)title=""Board meeting""[^>]*background-color:Yellow.*>Board mee\.\.\.</a>", page)
    End Sub

    <Fact>
    Public Sub DetailShowsBothTexts()
        Assert.Matches("(?s)Snow closure.*All schools closed", SiteFixture.Get("CalendarDetail.aspx?shortText=Snow%20closure&longText=All%20schools%20closed"))
    End Sub

    <Fact>
    Public Sub InquiryShowsTheDistrictAndFindsRequests()
        Assert.Contains("Springfield Public Schools<br>100 Main Street", SiteFixture.Get("TripRequestInquiry.aspx"))

        Dim found As String = SiteFixture.PostBack("TripRequestInquiry.aspx", New NameValueCollection From {{"txtRequestNumber", "1001"}, {"btnSubmit", "Submit"}})
        For Each value As String In {"Lincoln High School", "Science Museum", "jsmith@example.org", "Meet at the east door"}
            Assert.Contains(value, found)
        Next
        ' 999 matches no sample request, so the page shows its empty message and none of request
        ' 1001's data.
        Dim unknown As String = SiteFixture.PostBack("TripRequestInquiry.aspx", New NameValueCollection From {{"txtRequestNumber", "999"}, {"btnSubmit", "Submit"}})
        Assert.Contains("No Trip Requests Found", unknown)
        Assert.DoesNotContain("Lincoln High School", unknown)
    End Sub

End Class
