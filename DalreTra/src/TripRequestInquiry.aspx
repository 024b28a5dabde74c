<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TripRequestInquiry.aspx.vb" Inherits="DalreTra.TripRequestInquiry" %>
<html>
<head><title>Trip Request Inquiry</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><%= DistrictInfo %></p>
<p>Request number: <asp:TextBox id="txtRequestNumber" runat="server" />
<asp:Button id="btnSubmit" runat="server" Text="Submit" />
<asp:Label id="lblMessage" runat="server" ForeColor="Red" /></p>
<asp:Panel id="pnlResult" runat="server" Visible="False">
<table border="1" cellpadding="3">
<tr><td>Request number</td><td><%: RequestNum %></td><td>Request date</td><td><%: RequestDt %></td></tr>
<tr><td>Entered by</td><td><%: EnteredBy %></td><td>Requestor e-mail</td><td><%: RequestorEmail %></td></tr>
<tr><td>Status</td><td><%: Status %></td><td>Status date</td><td><%: StatusDate %></td></tr>
<tr><td>Status comment</td><td colspan="3"><%: StatusComment %></td></tr>
<tr><td>Customer</td><td><%: Customer %></td><td>Contact</td><td><%: Contact %></td></tr>
<tr><td>Destination</td><td><%: Destination %></td><td>Fund</td><td><%: Fund %></td></tr>
<tr><td>Departure</td><td><%: Departure %></td><td>Return date</td><td><%: RetDate %></td></tr>
<tr><td>Depart time</td><td><%: DepTime %></td><td>Arrive time</td><td><%: ArriveTime %></td></tr>
<tr><td>Leave time</td><td><%: LeaveTime %></td><td>Return time</td><td><%: RetTime %></td></tr>
<tr><td>Students</td><td><%: NumStudents %></td><td>Adults</td><td><%: NumAdults %></td></tr>
<tr><td>Handicapped</td><td><%: NumHand %></td><td>Grade</td><td><%: Grade %></td></tr>
<tr><td>Estimated time</td><td><%: EstTime %></td><td>Estimated miles</td><td><%: EstMile %></td></tr>
<tr><td>Purpose</td><td colspan="3"><%: Purpose %></td></tr>
<tr><td>Customer instructions</td><td colspan="3"><%: CustSpec %></td></tr>
<tr><td>Destination instructions</td><td colspan="3"><%: DestSpec %></td></tr>
<tr><td>Trip comments</td><td colspan="3"><%: TripCom %></td></tr>
<tr><td>PO</td><td><%: PO %></td><td>Internal trip number</td><td><%: IntTripNum %></td></tr>
<tr><td>Trip category</td><td colspan="3"><%: TripCat %></td></tr>
</table>
</asp:Panel>
</form>
</body>
</html>
