<%@ Page Language="vb" AutoEventWireup="false" Inherits="manage_candidates" %>
<%@ Register TagPrefix="uc" TagName="header_html" Src="header_html.ascx" %>
<%@ Register TagPrefix="uc" TagName="header" Src="header.ascx" %>
<%@ Register TagPrefix="uc" TagName="left_menu" Src="left_menu.ascx" %>
<html>
<head><uc:header_html id="Header_html1" runat="server" /></head>
<body>
<uc:header id="Header1" runat="server" />
<uc:left_menu id="Left_menu1" runat="server" />
<p class="mesg"><%= mesg_out %></p>
<table>
  <tr><th>Code</th><th>Name</th><th>Party</th><th></th></tr>
  <% For Each row As System.Data.DataRow In d_list.Rows %>
  <tr><td><%: row("candidate_id") %></td><td><%: row("candidate_name") %></td><td><%: row("candidate_party") %></td>
    <td><a href="add_edit_candidate.aspx?action=edit&amp;c_id=<%: row("c_id") %>">Edit</a></td></tr>
  <% Next %>
</table>
</body>
</html>
