<%@ Control Language="vb" Inherits="left_menu" %>
<ul>
  <li><a href="manage_candidates.aspx">Manage candidates</a></li>
  <li><a href="add_edit_candidate.aspx">Add a candidate</a></li>
</ul>
