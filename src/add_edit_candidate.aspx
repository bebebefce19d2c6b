<%@ Page Language="vb" AutoEventWireup="false" Inherits="add_edit_candidate" %>
<%@ Register TagPrefix="uc" TagName="header_html" Src="header_html.ascx" %>
<%@ Register TagPrefix="uc" TagName="header" Src="header.ascx" %>
<%@ Register TagPrefix="uc" TagName="left_menu" Src="left_menu.ascx" %>
<html>
<head><uc:header_html id="Header_html1" runat="server" /></head>
<body>
<uc:header id="Header1" runat="server" />
<uc:left_menu id="Left_menu1" runat="server" />
<p class="mesg"><%= mesg_out %></p>
<form runat="server" enctype="multipart/form-data">
  <input type="hidden" name="action" value="<%= action_out %>" />
  <p>Name: <input type="text" name="candidate_name" value="<%: candidate_name %>" /></p>
  <p>Party: <input type="text" name="candidate_party" value="<%: candidate_party %>" /></p>
  <p>Info: <textarea name="candidate_info"><%: candidate_info %></textarea></p>
  <p>Photo: <input type="file" id="file1" runat="server" /></p>
  <% If img_ext <> "" Then %>
  <p><img src="<%: img_path_out & Request.QueryString("c_id") & "." & img_ext %>" alt="photo" /></p>
  <% End If %>
  <p><input type="submit" value="Save" /></p>
</form>
</body>
</html>
