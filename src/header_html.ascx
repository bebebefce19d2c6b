<%@ Control Language="vb" Inherits="header_html" %>
<title>Voting - Candidates</title>
