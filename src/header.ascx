<%@ Control Language="vb" Inherits="header" %>
<h1>Online Voting</h1>
