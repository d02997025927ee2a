<%@ Page Language="C#" AutoEventWireup="false" Inherits="Achievements.MilestoneQuery" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Milestone Query</title>
</head>
<body>
    <form id="Form1" runat="server">
        <div id="divQuery" runat="server">
            <h2>Milestone Query</h2>
            <p>Milestone 1: <ic:iDropDownList ID="iddlMs1" runat="server" /></p>
            <p>Milestone 2: <ic:iDropDownList ID="iddlMs2" runat="server" /></p>
            <p>Milestone 3: <ic:iDropDownList ID="iddlMs3" runat="server" /></p>
            <p>Milestone 4: <ic:iDropDownList ID="iddlMs4" runat="server" /></p>
            <asp:Button ID="btnGenerate" runat="server" Text="Generate" />
            <asp:Button ID="btnExport" runat="server" Text="Export" />
        </div>
        <div id="divResult" runat="server">
            <asp:Label ID="lblInfo" runat="server" />
            <asp:DataGrid ID="dgResults" runat="server" AutoGenerateColumns="false" Visible="false">
                <Columns>
                    <asp:BoundColumn DataField="RoleID" HeaderText="ID" />
                    <asp:BoundColumn DataField="DisplayName" HeaderText="Name" />
                    <asp:TemplateColumn HeaderText="Contact Details" />
                    <asp:BoundColumn DataField="t1" HeaderText="Milestone 1" DataFormatString="{0:dd MMM yyyy}" />
                    <asp:BoundColumn DataField="s1" HeaderText="Status" />
                    <asp:BoundColumn DataField="t2" HeaderText="Milestone 2" DataFormatString="{0:dd MMM yyyy}" />
                    <asp:BoundColumn DataField="s2" HeaderText="Status" />
                    <asp:BoundColumn DataField="t3" HeaderText="Milestone 3" DataFormatString="{0:dd MMM yyyy}" />
                    <asp:BoundColumn DataField="s3" HeaderText="Status" />
                    <asp:BoundColumn DataField="t4" HeaderText="Milestone 4" DataFormatString="{0:dd MMM yyyy}" />
                    <asp:BoundColumn DataField="s4" HeaderText="Status" />
                </Columns>
            </asp:DataGrid>
        </div>
    </form>
</body>
</html>
