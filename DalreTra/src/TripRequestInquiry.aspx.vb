''' <summary>
''' Looks up a trip request by the number the user types and copies its fields into protected string
''' fields for the page markup to display inside a result panel. On the first request, district
''' information is fetched once and kept in ViewState through DistrictInfo, so postbacks reuse it
''' without another lookup. On submit, the text is parsed as an integer and passed to
''' GetTripRequestByRequestNumber. A Nothing result shows a message; otherwise every display field
''' is filled and the panel is made visible. The display fields are plain members, so they hold
''' values only during the postback that runs the click handler.
''' </summary>
Public Class TripRequestInquiry
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtRequestNumber As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents pnlResult As System.Web.UI.WebControls.Panel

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
    ''' These values are not kept between requests; only btnSubmit_Click assigns them, for the
    ''' markup to render in that same response.
    ''' </summary>
    Protected ArriveTime As String
    Protected Contact As String
    Protected Customer As String
    Protected CustSpec As String
    Protected DepTime As String
    Protected Departure As String
    Protected Destination As String
    Protected DestSpec As String
    Protected EnteredBy As String
    Protected EnteredDate As String
    Protected EstMile As String
    Protected EstTime As String
    Protected Fund As String
    Protected Grade As String
    Protected IntTripNum As String
    Protected LeaveTime As String
    Protected NumAdults As String
    Protected NumStudents As String
    Protected NumHand As String
    Protected PO As String
    Protected Purpose As String
    Protected RequestDt As String
    Protected RequestNum As String
    Protected RequestorEmail As String
    Protected RetDate As String
    Protected RetTime As String
    Protected Status As String
    Protected StatusComment As String
    Protected StatusDate As String
    Protected TripCat As String
    Protected TripCom As String

    ''' <summary>
    ''' Backed by ViewState so the value survives postbacks; an empty string is returned when
    ''' nothing has been stored.
    ''' </summary>
    Protected Property DistrictInfo() As String
        Get
            If ViewState("DistrictInfo") Is Nothing Then
                Return ""
            Else
                Return Convert.ToString(ViewState("DistrictInfo"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("DistrictInfo") = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs only on the first request; later postbacks read the stored value back from
        ' ViewState.
        If Not IsPostBack Then
            'Get the district-specific information.
            Me.DistrictInfo = TripDateTotaler.TripRequest.GetDistrictInfo()
        End If
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim tr As TripDateTotaler.TripRequest

        ' Int32.Parse accepts only text forming a whole number within the Int32 range; empty or
        ' other input raises an exception before any lookup runs.
        tr = TripDateTotaler.TripRequest.GetTripRequestByRequestNumber(Int32.Parse(txtRequestNumber.Text))

        If tr Is Nothing Then
            lblMessage.Text = "No Trip Requests Found"
        Else
            ' Clears any earlier "not found" message from a previous submit.
            lblMessage.Text = ""

            ' The stamp fields combine the short date with the long time after a space.
            EnteredBy = tr.EnteredBy & " " & tr.EnterDate.ToShortDateString & " " & tr.EnterDate.ToLongTimeString
            RequestNum = tr.RequestNumber
            RequestDt = tr.RequestDate.ToShortDateString & " " & tr.RequestDate.ToLongTimeString
            Status = tr.Status
            StatusComment = tr.StatusComment
            StatusDate = tr.StatusDate.ToShortDateString & " " & tr.StatusDate.ToLongTimeString
            Customer = tr.Customer
            Contact = tr.Contact
            Destination = tr.Destination
            Fund = tr.Fund
            ' Departure and return are shown as dates only, since their times come from the
            ' separate time fields below.
            Departure = tr.DepartDate.ToShortDateString
            RetDate = tr.ReturnDate.ToShortDateString
            DepTime = tr.DepartTime
            ArriveTime = tr.ArriveTime
            LeaveTime = tr.LeaveTime
            RetTime = tr.ReturnTime
            NumAdults = tr.NumAdults
            NumStudents = tr.NumStudents
            NumHand = tr.NumHand
            EstTime = tr.EstTime
            EstMile = tr.EstMiles
            Purpose = tr.Purpose
            CustSpec = tr.CustomerSpecialInstructions
            DestSpec = tr.DestinationSpecialInstructions
            TripCom = tr.TripComments
            PO = tr.PO
            IntTripNum = tr.InternalTripNumber
            TripCat = tr.TripCategory
            Grade = tr.Grade
            RequestorEmail = tr.RequestorEmail

            ' The panel is made visible only after a request has been found.
            pnlResult.Visible = True
        End If
    End Sub
End Class
