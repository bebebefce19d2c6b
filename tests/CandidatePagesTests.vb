''' <summary>
''' The site that run.sh serves for the tests at SITE_URL, on a fresh database: the first two
''' candidates are added once, before any test, so that the first add meets an empty table; the
''' third is the one that the edit test changes.
''' </summary>
Public Class Site
    ''' <summary>
    ''' Redirects are not followed, so tests can see the 302 Found and its Location header. A
    ''' missing SITE_URL makes the Uri constructor throw when the fixture is built.
    ''' </summary>
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {
        .BaseAddress = New Uri(Environment.GetEnvironmentVariable("SITE_URL")), .Timeout = TimeSpan.FromMinutes(2)}
    ''' <summary>
    ''' These are short byte runs, not whole images. The tests only compare them byte for byte with
    ''' what the site serves back.
    ''' </summary>
    Public ReadOnly Jpg As Byte() = {&HFF, &HD8, &HFF, &HE0, 1, 2, 3}
    Public ReadOnly Gif As Byte() = Text.Encoding.ASCII.GetBytes("GIF89a-2")
    ''' <summary>
    ''' The responses of the first two adds are kept, because those adds happen only once and a test
    ''' must check their status and redirect later.
    ''' </summary>
    Public ReadOnly FirstAdd, SecondAdd As HttpResponseMessage

    ''' <summary>
    ''' xUnit builds this fixture once for CandidatePagesTests, so these three posts run in this
    ''' order before any test. That order gives them c_id 1, 2 and 3, which the tests use.
    ''' </summary>
    Public Sub New()
        FirstAdd = Post("add_edit_candidate.aspx", "add", "Ann O'Neil", "Green", "a.jpg", Jpg)
        SecondAdd = Post("add_edit_candidate.aspx", "add", "Bob Stone", "Red", "b.gif", Gif)
        Post("add_edit_candidate.aspx", "add", "Dee Edit", "Green", "d.gif", Gif)
    End Sub

    ''' <summary>
    ''' .Result blocks until the response arrives. A non-success status makes GetStringAsync fail,
    ''' and the failure surfaces as an exception here.
    ''' </summary>
    Public Function GetText(ByVal path As String) As String
        Return Client.GetStringAsync(path).Result
    End Function

    ''' <summary>Posts the page's form as a browser does: with its __VIEWSTATE and the file1 part.</summary>
    Public Function Post(ByVal path As String, ByVal action As String, ByVal name As String, ByVal party As String,
                         ByVal fileName As String, ByVal file As Byte()) As HttpResponseMessage
        ' The page is fetched first so its current __VIEWSTATE can be echoed back. If the field is
        ' absent, the group value is "" and an empty state is posted.
        Dim viewstate = Regex.Match(GetText(path), "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
        Dim form As New MultipartFormDataContent()
        form.Add(New StringContent(viewstate), "__VIEWSTATE")
        form.Add(New StringContent(action), "action")
        form.Add(New StringContent(name), "candidate_name")
        form.Add(New StringContent(party), "candidate_party")
        ' The info text is derived from the name, so for example "Bob Stone" gets "info of Bob
        ' Stone", which the edit test expects in the textarea.
        form.Add(New StringContent("info of " & name), "candidate_info")
        Dim part As New ByteArrayContent(file)
        ' The header is written by hand so the filename is sent exactly as given. Passing "" and
        ' no bytes mimics a browser form with no file chosen.
        part.Headers.Add("Content-Disposition", $"form-data; name=""file1""; filename=""{fileName}""")
        form.Add(part)
        Return Client.PostAsync(path, form).Result
    End Function

    ''' <summary>The rows of manage_candidates.aspx: code, name and party, decoded.</summary>
    Public Function Listed() As List(Of String())
        ' The lazy groups take the first three cells of each row in page order. HtmlDecode undoes
        ' entity encoding, such as an encoded apostrophe in "O'Neil".
        Return Regex.Matches(GetText("manage_candidates.aspx"), "<tr><td>(.*?)</td><td>(.*?)</td><td>(.*?)</td>").
            Select(Function(m) {1, 2, 3}.Select(Function(i) WebUtility.HtmlDecode(m.Groups(i).Value)).ToArray()).ToList()
    End Function
End Class

Public Class CandidatePagesTests
    Implements IClassFixture(Of Site)

    Private ReadOnly site As Site

    ''' <summary>
    ''' xUnit passes in the shared Site, so all tests here see one database and its accumulated
    ''' rows.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    <Fact>
    Public Sub AddFormIsEmptyWithTheThreeControls()
        Dim page = site.GetText("add_edit_candidate.aspx")
        Assert.Contains("<title>Voting - Candidates</title>", page)
        Assert.Contains("<h1>Online Voting</h1>", page)
        Assert.Contains("href=""manage_candidates.aspx""", page)
        Assert.Contains("name=""action"" value=""add""", page)
        Assert.Contains("name=""candidate_name"" value=""""", page)
        Assert.DoesNotContain("<img", page)
    End Sub

    <Fact>
    Public Sub AddStoresTheFirstWithoutCodeAndTheNextWithOne()
        For Each answer In {site.FirstAdd, site.SecondAdd}
            Assert.Equal(HttpStatusCode.Found, answer.StatusCode)
            Assert.EndsWith("manage_candidates.aspx?msg=radd", answer.Headers.Location.ToString())
        Next
        Dim rows = site.Listed()
        Assert.Equal({"", "Ann O'Neil", "Green"}, rows(0))
        ' The code embeds the c_id: Bob is row 2 and gets VMH2QEW, while the first candidate's
        ' code is expected empty.
        Assert.Equal({"VMH2QEW", "Bob Stone", "Red"}, rows(1))
        Assert.Equal(site.Jpg, site.Client.GetByteArrayAsync("candidate_images/1.jpg").Result)
        Assert.Equal(site.Gif, site.Client.GetByteArrayAsync("candidate_images/2.gif").Result)
        site.Post("add_edit_candidate.aspx", "add", "Eve Gone", "Red", "e.gif", site.Gif)
        ' The sqlite3 tool deletes row 4 (Eve) directly in SITE_DB. Three rows are then left, so a
        ' code based on row count would give 4. Expecting VMH5QEW and 5.jpg shows the new id
        ' follows the deleted one instead.
        Process.Start("sqlite3", {Environment.GetEnvironmentVariable("SITE_DB"), "delete from candidate where c_id=4"}).WaitForExit()
        site.Post("add_edit_candidate.aspx", "add", "Fay New", "Red", "f.jpg", site.Jpg)
        ' This relies on Fay being listed last. The page's query has no ORDER BY.
        Assert.Equal({"VMH5QEW", "Fay New", "Red"}, site.Listed().Last())
        Assert.Equal(site.Jpg, site.Client.GetByteArrayAsync("candidate_images/5.jpg").Result)
    End Sub

    <Fact>
    Public Sub AddIsRefusedForAStoredNameOrAFileThatIsNoImage()
        Dim page = site.Post("add_edit_candidate.aspx", "add", "Bob Stone", "Blue", "c.gif", site.Gif).Content.ReadAsStringAsync().Result
        Assert.Contains("Candidate Name is aleady present.please enter another name.", page)
        ' The bytes are the same as the accepted Gif, so only the .txt name can cause this
        ' refusal.
        page = site.Post("add_edit_candidate.aspx", "add", "Cy Text", "Blue", "c.txt", site.Gif).Content.ReadAsStringAsync().Result
        Assert.Contains("Please upload an image file for the candidate photo.", page)
        Dim names = site.Listed().Select(Function(r) r(1)).ToList()
        ' Asserts exactly one row is named Bob Stone, so the refused duplicate was not stored.
        Assert.Single(names, "Bob Stone")
        Assert.DoesNotContain("Cy Text", names)
    End Sub

    <Fact>
    Public Sub EditFormShowsTheStoredRowAndANonNumberGivesTheAddForm()
        Dim page = site.GetText("add_edit_candidate.aspx?action=edit&c_id=2")
        Assert.Contains("name=""action"" value=""edit""", page)
        Assert.Contains("name=""candidate_name"" value=""Bob Stone""", page)
        Assert.Contains("name=""candidate_party"" value=""Red""", page)
        Assert.Contains(">info of Bob Stone</textarea>", page)
        Assert.Contains("<img src=""candidate_images/2.gif""", page)
        ' A non-numeric c_id is expected to fall back to the empty add form rather than fail.
        page = site.GetText("add_edit_candidate.aspx?action=edit&c_id=x")
        Assert.Contains("name=""action"" value=""add""", page)
        Assert.Contains("name=""candidate_name"" value=""""", page)
    End Sub

    <Fact>
    Public Sub SavingAnEditStoresTheNewValuesAndPhoto()
        Dim png As Byte() = {&H89, &H50, &H4E, &H47, 9}
        Dim answer = site.Post("add_edit_candidate.aspx?action=edit&c_id=3", "edit", "Dee Edit", "Blue", "new.png", png)
        Assert.Equal(HttpStatusCode.Found, answer.StatusCode)
        Assert.EndsWith("manage_candidates.aspx?msg=redit", answer.Headers.Location.ToString())
        Dim page = site.GetText("add_edit_candidate.aspx?action=edit&c_id=3")
        Assert.Contains("name=""candidate_party"" value=""Blue""", page)
        Assert.Contains("<img src=""candidate_images/3.png""", page)
        Assert.Equal(png, site.Client.GetByteArrayAsync("candidate_images/3.png").Result)
        ' Party goes back to Red with no file part content, and that post is not checked.
        site.Post("add_edit_candidate.aspx?action=edit&c_id=3", "edit", "Dee Edit", "Red", "", {})
        ' A 256-character party is expected to be refused with the form shown again, giving 200
        ' instead of a redirect. The photo must stay 3.png, so an empty file part keeps the stored
        ' image.
        answer = site.Post("add_edit_candidate.aspx?action=edit&c_id=3", "edit", "Dee Edit", New String("x"c, 256), "", {})
        Assert.Equal(HttpStatusCode.OK, answer.StatusCode)
        Assert.Contains("<img src=""candidate_images/3.png""", site.GetText("add_edit_candidate.aspx?action=edit&c_id=3"))
    End Sub

    <Fact>
    Public Sub ManagePageConfirmsEachSaveAndLinksEachCandidate()
        Assert.Contains("The candidate was added.", site.GetText("manage_candidates.aspx?msg=radd"))
        Assert.Contains("The candidate was updated.", site.GetText("manage_candidates.aspx?msg=redit"))
        Dim page = site.GetText("manage_candidates.aspx")
        ' Without msg, neither confirmation text appears.
        Assert.DoesNotContain("The candidate was", page)
        ' The ampersand in the link appears HTML-encoded as &amp; in the page source.
        Assert.Contains("<a href=""add_edit_candidate.aspx?action=edit&amp;c_id=1"">", page)
        Assert.Contains("<a href=""add_edit_candidate.aspx?action=edit&amp;c_id=2"">", page)
    End Sub
End Class
