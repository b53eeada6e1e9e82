<%@ Control Inherits="VelvaNor.IPCountryRedirectionVB.Edit" AutoEventWireup="false" %>
<asp:LinkButton ID="mainBtn" runat="server" Text="Back" OnClick="mainBtn_Click" />
<asp:Label ID="desclabel01" runat="server" Text="Visitors from these countries are sent to their page:" />
<asp:GridView ID="countryGridView" runat="server" AutoGenerateColumns="false" DataKeyNames="ID"
    OnRowDataBound="countryGridView_RowDataBound" OnRowCommand="countryGridView_RowCommand" OnRowDeleting="countryGridView_RowDeleting">
    <Columns>
        <asp:BoundField DataField="countryCODE" HeaderText="Code" />
        <asp:BoundField DataField="countryNAME" HeaderText="Country" />
        <asp:BoundField DataField="pageURL" HeaderText="Page" />
        <asp:TemplateField>
            <ItemTemplate>
                <asp:LinkButton ID="btnDelete" runat="server" Text="Delete" CommandName="Delete" />
            </ItemTemplate>
        </asp:TemplateField>
    </Columns>
</asp:GridView>
<asp:Label ID="desclabel02" runat="server" Text="Country:" />
<asp:DropDownList ID="countries" runat="server" />
<asp:Label ID="desclabel03" runat="server" Text="Page (full URL):" />
<asp:TextBox ID="urlLinkTextBox" runat="server" />
<asp:Button ID="btnAdd" runat="server" Text="Add" OnClick="btnAdd_Click" />
<asp:Label ID="desclabel04" runat="server" Text="Visitors from the country are sent to the page." />
<asp:Label ID="errorLabel" runat="server" />
