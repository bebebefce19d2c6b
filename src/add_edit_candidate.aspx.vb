' Handles the add and edit form for candidates in an Access database reached through OleDb, and
' stores an optional photo on disk named after the row's c_id. Page_Load picks the case from the
' posted action field, or from the query string when it only shows an edit form. It builds SQL
' text from format templates and runs it through the helper methods below. Those helpers share one
' connection, command, adapter and reader held in fields, and open and close the connection around
' each call, so a parameter added to the shared command must be cleared before the next query.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Configuration
Imports System.IO

Public Class add_edit_candidate
    Inherits System.Web.UI.Page


    Protected WithEvents Header_html1 As header_html

    Protected WithEvents Header1 As header

    Protected WithEvents Left_menu1 As left_menu

    Protected WithEvents file1 As HtmlControls.HtmlInputFile
    Protected mesg_out As String = ""
    Protected action_out As String = "add"
    ''' <summary>
    ''' Filled by db_fill_table with the candidate row being edited.
    ''' </summary>
    Protected d_list As New DataTable
    Protected candidate_name, candidate_party, candidate_info As String
    Dim tmp_obj As Object
    Dim conn As OleDbConnection
    Dim comm As OleDbCommand
    Dim dr As OleDbDataReader
    Dim da As OleDbDataAdapter
    Dim tmp_int As Integer
    ''' <summary>
    ''' Read from the appSettings key candidate_image when the page object is built; it is mapped
    ''' with Server.MapPath only at upload time.
    ''' </summary>
    Protected img_path_out As String = get_config_var("candidate_image")
    Protected img_ext As String = ""
    ''' <summary>
    ''' New(connstring) replaces this value before initialise builds the connection from it.
    ''' </summary>
    Private cs As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Server.MapPath("voting.mdb") & ";"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Only indexes 1 to 7 are used. Text values reach the templates through sql_text, and
            ' c_id values through to_id.
            Dim Qry(7) As String
            Dim last_id As Integer = 0
            Dim cand_id As String = ""

            Qry(1) = " insert into candidate (candidate_name,candidate_party,candidate_info,candidate_img_ext) values('{0}','{1}','{2}','{3}')"
            Qry(2) = " update candidate set candidate_name='{0}',candidate_party='{1}',candidate_info='{2}',candidate_img_ext='{4}' where c_id={3}"
            Qry(3) = " select * from candidate where c_id={0}"
            Qry(4) = " select count(*) from candidate where candidate_name='{0}'"
            Qry(5) = " update candidate set candidate_id='{0}' where c_id={1}"
            Qry(6) = " SELECT max(c_id) FROM candidate"
            Qry(7) = " SELECT max(c_id) FROM candidate where candidate_name=?"
            If Request.Form("action") = "add" Then


                ' The count of rows already holding this name comes back as an Object. sql_text
                ' keeps a quote in the name, as in O'Brien, inside the literal.
                If db_exec_scalar(String.Format(Qry(4), sql_text(Request.Form("candidate_name")))) = 1 Then
                    mesg_out = "Candidate Name is aleady present.please enter another name."
                Else

                    Me.img_ext = get_file_extension(Me.file1)
                    ' In VB an empty string equals Nothing, so no file, or a file without an
                    ' extension, skips both the image check and the upload.
                    If Me.img_ext <> Nothing AndAlso Not is_image_extension(Me.img_ext) Then
                        mesg_out = "Please upload an image file for the candidate photo."
                    Else
                        ' The maximum c_id is read before the insert, and the new row's c_id after
                        ' it, by its name, which the check above keeps unique: the autonumber is
                        ' not always the maximum plus one. With a new c_id of 42, the photo is
                        ' saved as "42.jpg" and the code becomes "VMH42QEW".
                        Dim max_id As Object = db_exec_scalar(Qry(6))
                        ' Max over an empty table returns DBNull, which becomes 0 here.
                        last_id = If(IsDBNull(max_id), 0, CInt(max_id))
                        db_exec(String.Format(Qry(1), sql_text(Request.Form("candidate_name")), sql_text(Request.Form("candidate_party")), sql_text(Request.Form("candidate_info")), sql_text(Me.img_ext)))
                        ' OleDb binds parameters by position, so this value fills the single ? in
                        ' the last query whatever its name. The shared command keeps it until the
                        ' Clear below, which stops it reaching later queries.
                        comm.Parameters.AddWithValue("candidate_name", Request.Form("candidate_name"))
                        Dim new_id As String = CStr(db_exec_scalar(Qry(7)))
                        comm.Parameters.Clear()
                        If Me.img_ext <> Nothing Then
                            ' upload_file joins folder and name by plain concatenation, so the
                            ' mapped folder must end with a path separator.
                            Call upload_file(Me.file1, Server.MapPath(img_path_out), new_id & "." & Me.img_ext)
                        End If
                        If (last_id <> 0) Then
                            cand_id = "VMH" & new_id & "QEW"
                            db_exec(String.Format(Qry(5), cand_id, new_id))
                        End If
                        Response.Redirect("manage_candidates.aspx?msg=radd")
                    End If
                End If
            ElseIf Request.Form("action") = "edit" Then

                Me.img_ext = get_file_extension(Me.file1)

                If Me.img_ext <> Nothing AndAlso Not is_image_extension(Me.img_ext) Then
                    mesg_out = "Please upload an image file for the candidate photo."
                Else
                    If Me.img_ext <> Nothing Then
                        ' The new photo overwrites any file with the same c_id and extension.
                        Call upload_file(Me.file1, Server.MapPath(img_path_out), to_id(Request.QueryString("c_id")) & "." & Me.img_ext)
                    Else
                        ' With no new photo, the stored extension is written back.
                        Call db_fill_table(Me.d_list, String.Format(Qry(3), to_id(Request.QueryString("c_id"))))
                        If (Me.d_list.Rows.Count > 0) Then Me.img_ext = CStr(Me.d_list.Rows(0)("candidate_img_ext"))
                    End If
                    ' The arguments fill {3} with c_id and {4} with the extension, matching the
                    ' placeholder numbers in the update template.
                    db_exec(String.Format(Qry(2), sql_text(Request.Form("candidate_name")), sql_text(Request.Form("candidate_party")), sql_text(Request.Form("candidate_info")), to_id(Request.QueryString("c_id")), sql_text(Me.img_ext)))
                    Response.Redirect("manage_candidates.aspx?msg=redit")
                End If

            ElseIf (Request.QueryString("action") = "edit") And (Request.QueryString("c_id") <> vbNullString) Then
                Call db_fill_table(Me.d_list, String.Format(Qry(3), to_id(Request.QueryString("c_id"))))
                If (Me.d_list.Rows.Count > 0) Then
                    Me.candidate_name = Me.d_list.Rows(0)("candidate_name")
                    Me.candidate_info = Me.d_list.Rows(0)("candidate_info")
                    Me.candidate_party = Me.d_list.Rows(0)("candidate_party")
                    Me.img_ext = CStr(Me.d_list.Rows(0)("candidate_img_ext"))
                    Me.action_out = "edit"
                End If
            End If

        Catch ex As Exception
            ' Any error, whether raised here or rethrown by the helpers, is written as plain text
            ' into the response.
            Response.Write(ex.Message)
        End Try

    End Sub

    Public Sub New()
        initialise()
    End Sub

    ''' <summary>
    ''' The field initializers, including the default cs, have already run when this body starts.
    ''' </summary>
    Public Sub New(ByVal connstring As String)
        cs = connstring
        initialise()
    End Sub

    Private Sub initialise()
        conn = New OleDbConnection(cs)
        comm = New OleDbCommand("", conn)
        da = New OleDbDataAdapter("", conn)
    End Sub

    Public Sub openconn()
        If conn.State <> System.Data.ConnectionState.Open Then
            conn.Open()
        End If
    End Sub

    ''' <summary>
    ''' Each close is guarded by a state check, so calling this twice is harmless, as db_exec does
    ''' in both its Try and Finally.
    ''' </summary>
    Public Sub closeconn()
        If dr IsNot Nothing Then
            If Not dr.IsClosed Then
                dr.Close()
            End If
        End If
        If conn.State <> System.Data.ConnectionState.Closed Then
            conn.Close()
        End If
    End Sub

    Public Function db_exec(ByVal query As String) As Integer
        Try
            openconn()
            comm.CommandText = query
            ' ExecuteNonQuery returns the number of rows affected.
            tmp_int = comm.ExecuteNonQuery()
            closeconn()
            Return tmp_int
        Catch ex As Exception
            Throw
        Finally
            closeconn()
        End Try
    End Function

    Public Function db_exec_scalar(ByVal query As String) As Object
        Try
            openconn()
            comm.CommandText = query
            tmp_obj = comm.ExecuteScalar
            closeconn()
            Return tmp_obj
        Catch ex As Exception
        Finally
            closeconn()
        End Try
    End Function

    ''' <summary>
    ''' Leaves both the connection and the reader in dr open for the caller; closeconn closes both.
    ''' </summary>
    Public Sub db_exec_reader(ByVal query As String)
        Try
            openconn()
            comm.CommandText = query
            dr = comm.ExecuteReader
        Catch ex As Exception

        End Try
    End Sub

    Public Sub db_fill_table(ByRef dt As DataTable, ByVal query As String)
        Try
            comm.CommandText = query
            da.SelectCommand = comm
            ' Fill opens a closed connection itself and closes it afterwards, so no openconn is
            ' needed. It appends rows to dt and uses any parameters comm still holds.
            da.Fill(dt)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function get_config_var(ByVal varname As String) As String
        ' AppSettings returns Nothing for a missing key.
        Return ConfigurationSettings.AppSettings(varname)
    End Function

    Public Function get_file_extension(ByRef inputfile As HtmlControls.HtmlInputFile)
        If (inputfile.PostedFile.FileName.Length > 0) Then
            ' TrimStart drops the leading dot, so "Photo.JPG" gives "jpg" and "Photo" gives "".
            Return Path.GetExtension(inputfile.PostedFile.FileName).ToLower.TrimStart("."c)
        End If
        Return ""
    End Function

    Public Function upload_file(ByRef inputfile As HtmlControls.HtmlInputFile, Optional ByVal ServerFolder As String = "", Optional ByVal FileName As String = "")
        If (FileName = "") Then
            ' Without a name, the file name sent by the client is used.
            FileName = inputfile.PostedFile.FileName
        End If
        inputfile.PostedFile.SaveAs(ServerFolder & FileName)
    End Function

    Private Function sql_text(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        ' Doubling each single quote keeps the value inside a quoted SQL literal, so O'Brien
        ' becomes O''Brien. Nothing becomes an empty string.
        Return value.Replace("'", "''")
    End Function

    Private Function is_image_extension(ByVal ext As String) As Boolean
        ' GetMimeMapping goes by extension alone, so "png" gives image/png while an unknown
        ' extension gives application/octet-stream and is rejected. The file content is not
        ' inspected here.
        Return MimeMapping.GetMimeMapping("file." & ext).StartsWith("image/", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function to_id(ByVal value As String) As String
        Dim id As Integer
        ' Anything that is not a whole number, including empty or missing input, becomes "0",
        ' while " 42 " becomes "42". The result is placed unquoted into SQL, so it must stay
        ' numeric.
        If Integer.TryParse(value, id) Then
            Return CStr(id)
        End If
        Return "0"
    End Function


End Class
