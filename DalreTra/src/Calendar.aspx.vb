Imports System.Drawing.Color
Imports System.Web.UI

''' <summary>
''' Renders each day cell that has a calendar note as a small three-column table with a severity
''' colour, a closed-school icon, a trip count and a link that opens the note in a modal dialog;
''' days without a note keep the control's default rendering.
''' </summary>
Public Class Calendar
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Calendar1 As System.Web.UI.WebControls.Calendar
    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' FormatShortText cuts longer texts to 9 characters plus "...", so a 14-character text "Field
    ''' trip day" shows as "Field tri...".
    ''' </summary>
    Const MAX_SHORT_TEXT_LENGTH As Integer = 10
    ''' <summary>
    ''' Both sizes go into the showModalDialog settings string built in Calendar1_DayRender.
    ''' </summary>
    Const POPUP_HEIGHT As String = "200px"
    Const POPUP_WIDTH As String = "350px"
    Private strTripCalConnectionString As String
    Private strTripConnectionString As String
    ''' <summary>
    ''' Lives only inside GetCalendarNotes, which creates it and disposes of it after a single
    ''' query.
    ''' </summary>
    Private dl As TripDateTotaler.DataLayer
    Private calendarNotes As TripDateTotaler.CalendarNoteCollection
    ''' <summary>
    ''' Set after the first DayRender call so that notes are loaded once per request rather than
    ''' once per day cell.
    ''' </summary>
    Private haveNotes As Boolean = False

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' Stores the notes in the calendarNotes field for DayRender to read; the caller ignores the
    ''' return value. Trip.ini is found three folders above the application path.
    ''' </summary>
    Private Function GetCalendarNotes(ByVal startDate As Date, ByVal endDate As Date) As TripDateTotaler.CalendarNoteCollection
        'Call dl.GetCalendarNotes and dispose of dl.
        dl = New TripDateTotaler.DataLayer(TripDateTotaler.Util.AppPath() & "\..\..\..\Trip.ini")
        calendarNotes = dl.GetCalendarNotes(startDate, endDate)
        dl.Dispose()
        dl = Nothing
    End Function

    Protected Sub Calendar1_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles Calendar1.DayRender
        If Not haveNotes Then
            ' The first rendered cell is the first visible day, and adding 41 days covers the
            ' control's six-week grid of 42 cells.
            Me.GetCalendarNotes(e.Day.Date, e.Day.Date.AddDays(41))
            haveNotes = True
        End If

        If calendarNotes.Contains(e.Day.Date) Then
            Dim note As TripDateTotaler.CalendarNote = CType(calendarNotes(e.Day.Date), TripDateTotaler.CalendarNote)
            ' Null texts become empty strings before they reach UrlEncode, HtmlEncode and the
            ' tooltip.
            If note.ShortText Is Nothing Then note.ShortText = ""
            If note.LongText Is Nothing Then note.LongText = ""
            ' The note is passed to CalendarDetail.aspx in the query string. Apostrophes are
            ' escaped after URL encoding because the URL sits inside a single-quoted script
            ' string. The trailing return false stops the empty href from navigating.
            Dim js As String = "var winSettings='" & _
            "center:yes;" & _
            "resizable:no;" & _
            "dialogHeight:" & POPUP_HEIGHT & ";" & _
            "status:no;" & _
            "dialogWidth:" & POPUP_WIDTH & ";" & _
            "dialogHide:true;" & _
            "help:no;" & _
            "unadorned:yes" & _
            "'; " & _
            "var args=window.showModalDialog(" & _
            "'CalendarDetail.aspx?" & _
            "shortText=" & Server.UrlEncode(note.ShortText).Replace("'", "\'") & "&" & _
            "longText=" & Server.UrlEncode(note.LongText).Replace("'", "\'") & _
            "', window, winSettings); return false;"

            ' Any severity other than 1 to 3 leaves the cell's default background.
            Select Case note.Severity
                Case 3
                    e.Cell.BackColor = Tomato
                Case 2
                    e.Cell.BackColor = Yellow
                Case 1
                    e.Cell.BackColor = LightGreen
            End Select

            Dim table As New HtmlControls.HtmlTable
            Dim row As HtmlControls.HtmlTableRow
            Dim cell As HtmlControls.HtmlTableCell
            table.Style.Add("valign", "Top")
            table.CellPadding = 0
            table.CellSpacing = 0
            table.Width = "100%"
            table.Height = "100%"

            row = New HtmlControls.HtmlTableRow
            cell = New HtmlControls.HtmlTableCell
            cell.Width = "34%"
            cell.Style.Add("font-size", "Smaller")
            cell.VAlign = "Top"
            ' Moves the day-number control into the first column. This must run before
            ' e.Cell.Controls.Clear below.
            cell.Controls.Add(e.Cell.Controls(0))
            row.Cells.Add(cell)

            cell = New HtmlControls.HtmlTableCell
            cell.Align = "middle"
            If note.SchoolIsClosed Then cell.InnerHtml = "<img src=""closed.gif"" height=25 width=25>"
            cell.Width = "33%"
            row.Cells.Add(cell)

            cell = New HtmlControls.HtmlTableCell
            cell.Align = "right"
            ' The count is shown only when it is positive, so days with no trips leave this column
            ' empty.
            If note.TotalTrips > 0 Then cell.InnerHtml = "<b><font size=""+2"">" & note.TotalTrips & "</font></b>"
            cell.Width = "33%"
            cell.Style.Add("font-size", "Smaller")
            cell.VAlign = "Top"
            row.Cells.Add(cell)

            table.Rows.Add(row)

            row = New HtmlControls.HtmlTableRow
            row.VAlign = "Bottom"
            cell = New HtmlControls.HtmlTableCell
            cell.ColSpan = 3
            ' The script sits inside a double-quoted attribute, and the link text is the truncated
            ' short text, HTML-encoded.
            cell.InnerHtml = "<a href="""" onclick=""" & js & """>" & Server.HtmlEncode(Me.FormatShortText(note.ShortText)) & "</a>"
            cell.Style.Add("font-size", "Smaller")
            cell.VAlign = "Bottom"
            row.Cells.Add(cell)
            table.Rows.Add(row)

            e.Cell.Controls.Clear()
            e.Cell.Controls.Add(table)

            ' The tooltip shows the full short text, which the link may have cut.
            e.Cell.ToolTip = note.ShortText
        End If
    End Sub

    Private Function FormatShortText(ByVal shortText As String) As String
        ' Nothing and texts of up to 10 characters are returned unchanged.
        If Not shortText Is Nothing AndAlso shortText.Length > MAX_SHORT_TEXT_LENGTH Then
            Return shortText.Substring(0, MAX_SHORT_TEXT_LENGTH - 1) & _
            "..."
        Else
            Return shortText
        End If
    End Function

End Class
