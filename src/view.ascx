<%@ Control Inherits="VelvaNor.IPCountryRedirectionVB.View" AutoEventWireup="false" %>
<asp:HyperLink ID="lnkSettings" runat="server" Text="Settings" />
<asp:Label ID="adminGuideLabel" runat="server" Text="Choose in the settings which countries are sent to which page." />
<asp:Label ID="labelStatus" runat="server" />
