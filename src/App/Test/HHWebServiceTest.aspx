<%@ Page Language="C#" AutoEventWireup="false" Inherits="Test_HHWebServiceTest" %>
<!DOCTYPE html>
<html>
<head><title>HHQuery ticket range test</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lblHandHeldId" runat="server" AssociatedControlID="txtHandHeldId" Text="Handheld ID" />
        <asp:TextBox ID="txtHandHeldId" runat="server" /><br />
        <asp:Label ID="lblAttendantName" runat="server" AssociatedControlID="txtAttendantName" Text="Attendant login name" />
        <asp:TextBox ID="txtAttendantName" runat="server" /><br />
        <asp:Label ID="lblOrganisation" runat="server" AssociatedControlID="txtOrganisationId" Text="Organisation ID" />
        <asp:TextBox ID="txtOrganisationId" runat="server" /><br />
        <asp:Button ID="btnTest" runat="server" Text="Test" /><br />
        <asp:Label ID="lblResult" runat="server" />
    </form>
</body>
</html>
