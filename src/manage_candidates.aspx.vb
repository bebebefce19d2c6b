''' <summary>
''' On each load, the page sets mesg_out from the msg query value: "radd" gives the added text,
''' "redit" gives the updated text, and any other value leaves it empty. It then fills d_list with
''' every candidate row from voting.mdb, found through Server.MapPath. The adapter's Fill opens the
''' connection itself and closes it again when done.
''' </summary>
Public Class manage_candidates
    Inherits System.Web.UI.Page

    Protected WithEvents Header_html1 As header_html

    Protected WithEvents Header1 As header

    Protected WithEvents Left_menu1 As left_menu

    Protected mesg_out As String = ""
    Protected d_list As New DataTable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.QueryString("msg") = "radd" Then
            mesg_out = "The candidate was added."
        ElseIf Request.QueryString("msg") = "redit" Then
            mesg_out = "The candidate was updated."
        End If
        Dim conn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Server.MapPath("voting.mdb") & ";")
        Dim da As New OleDb.OleDbDataAdapter(" select * from candidate", conn)
        da.Fill(Me.d_list)
    End Sub

End Class
