' One test for each job of ../shared/JOBS.md, numbered as there, each on a page opened in a real ASP.NET host.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each Fact hands PageHost.Run a lambda that runs inside the ASP.NET host on a freshly opened
''' AbsoluteNewsManager page, with the optional second argument as the raw Cookie header of that
''' request. An assertion that fails inside the lambda comes back as the plain Exception that
''' PageHost rethrows with the inner text. So a failure shows the assertion's message, not its xUnit
''' type.
''' </summary>
Public Class Jobs
    ' What Response.Redirect("logout.aspx") leaves, the request ended.
    Public Const SignedOut = "<a href=""/logout.aspx"">here</a></h2>" & vbCrLf & "</body><html>" & vbCrLf & "[ended]"

    ' The ids of the articles that the search retrieves, in order.
    Public Shared Function Ids(search As AbsoluteNewsManager.anmsearch) As String
        ' Joins the id column of every row with commas and no spaces, so rows with ids 7, 4 and 3
        ' give "7,4,3" and no rows give "". Comparing this one string fixes both which articles
        ' were found and their order.
        Return String.Join(",", search.retrieve().Rows.Cast(Of Data.DataRow)().Select(Function(row) row("id")))
    End Function

    ''' <summary>
    ''' newnow must fall between 119 and 121 minutes after the test machine's clock, so it must run
    ''' two hours ahead, with a minute of slack either way. todaydatetime must be that same moment
    ''' cut to the minute in yyyy/MM/dd HH:mm form.
    ''' </summary>
    <Fact> Sub Job01_page_opens()
        PageHost.Run(Sub(p)
            Assert.Equal("Absolute News Manager V6.1 : Licensed to Test Licensee", p.apptitle)
            Assert.InRange(CDate(p.newnow), Now.AddMinutes(119), Now.AddMinutes(121))
            Assert.Equal(Format(CDate(p.newnow), "yyyy/MM/dd HH:mm"), p.todaydatetime)
            Assert.Equal({"Publisher", "Editor", "Administrator"}, p.whichlevel)
            Assert.Equal("Archived", p.whichstatus(4))
            Assert.Equal("1", p.usrid)
            Assert.Equal("zones,users", p.usrpermissions) ' the stored login's, not the cookie's
            Assert.StartsWith("Data Source=127.0.0.1,1433;", p.connectionstr)
            Assert.Equal("articles/", p.articlesfolder)
        End Sub, "xlaANMadmin=s=testseed&lvl=2&publisherid=1&usr=admin&pwd=secret&permissions=news")
    End Sub

    ''' <summary>
    ''' Settings must hand back the very same object until SaveSettings succeeds, which it reports
    ''' with "". After that a new object is read that keeps the changed sitename and the license
    ''' that was not touched.
    ''' </summary>
    <Fact> Sub Job02_settings_are_cached_saved_and_read_again()
        PageHost.Run(Sub(p)
            Dim settings = AppConfiguration.Settings
            Assert.Same(settings, AppConfiguration.Settings)
            settings.sitename = "Saved Site"
            Assert.Equal("", AppConfiguration.SaveSettings(settings))
            Dim again = AppConfiguration.Settings
            Assert.NotSame(settings, again)
            Assert.Equal("Saved Site", again.sitename)
            Assert.Equal("Test Licensee", again.license)
        End Sub)
    End Sub

    ''' <summary>
    ''' The request carries one cookie, prefs, with the single key colour. setcookie adds size, and
    ''' the response cookie is expected to hold both values. persistcookie with no date must push
    ''' the expiry more than nine years out. With #1/1/2030# (1 January 2030) it must set exactly
    ''' that date. removecookie must give an expiry in the past even for "old", which the request
    ''' never sent.
    ''' </summary>
    <Fact> Sub Job03_cookies()
        PageHost.Run(Sub(p)
            Assert.Equal("red", p.getcookie("prefs", "colour"))
            Assert.Equal("", p.getcookie("missing"))
            p.setcookie("prefs", "size", "big")
            p.persistcookie("prefs")
            p.setcookie("visit", "1")
            p.persistcookie("visit", #1/1/2030#)
            p.removecookie("old")
            Dim prefs = p.Response.Cookies("prefs")
            Assert.Equal({"red", "big"}, {prefs("colour"), prefs("size")})
            Assert.True(prefs.Expires > Now.AddYears(9))
            Assert.Equal("1", p.Response.Cookies("visit").Value)
            Assert.Equal(#1/1/2030#, p.Response.Cookies("visit").Expires)
            Assert.True(p.Response.Cookies("old").Expires < Now)
        End Sub, "prefs=colour=red")
    End Sub

    ''' <summary>
    ''' BuildManager compiles logout.aspx from the copied web root, and ProcessRequest runs it on
    ''' the same HttpContext. So the expired xlaANMadmin cookie it sets is visible through
    ''' p.Response. out is everything the host captured, so it must also hold the title and sign-out
    ''' text rendered by the logout page.
    ''' </summary>
    <Fact> Sub Job04_logout_page_signs_out()
        Dim out = PageHost.Run(Sub(p)
            Dim page = CType(Compilation.BuildManager.CreateInstanceFromVirtualPath("~/logout.aspx", GetType(UI.Page)), UI.Page)
            page.ProcessRequest(HttpContext.Current)
            Assert.True(p.Response.Cookies("xlaANMadmin").Expires < Now)
        End Sub, "xlaANMadmin=s=testseed&lvl=2")
        Assert.Contains("<title>Absolute News Manager V6.1 : Licensed to Test Licensee</title>", out)
        Assert.Contains("You are signed out.", out)
    End Sub

    ''' <summary>
    ''' With the right seed and password, uservalidate(1) must return the cookie's level 2 and put
    ''' the stored login's permissions into the response cookie. The empty output shows that nothing
    ''' was written and the request was not ended: PageHost would have added "[ended]".
    ''' </summary>
    <Fact> Sub Job05_admin_check_passes_a_stored_login()
        Dim out = PageHost.Run(Sub(p)
            Assert.Equal(2, p.uservalidate(1))
            Assert.Equal("zones,users", p.Response.Cookies("xlaANMadmin")("permissions"))
        End Sub, "xlaANMadmin=s=testseed&lvl=2&publisherid=1&usr=admin&pwd=secret")
        Assert.Equal("", out)
    End Sub

    ''' <summary>
    ''' The cookie claims level 1 for publisher 2. The second Run, below, claims level 2 for the
    ''' same login and must give -1, which Response.Write turns into the text "-1".
    ''' </summary>
    <Fact> Sub Job06_who_is_signed_in()
        PageHost.Run(Sub(p)
            Assert.Equal(1, p.getlevel())
            Assert.True(p.isloggedin())
            Assert.True(p.isuser())
            Assert.True(p.haspermission("articles"))
            Assert.False(p.haspermission("users")) ' added to the cookie, not to the stored login
            ' With a second argument the list to search is given directly, and "USERS" is expected
            ' to match "users" regardless of case.
            Assert.True(p.haspermission("USERS", "zones,users"))
        End Sub, "xlaANMadmin=s=testseed&lvl=1&publisherid=2&usr=editor&pwd=secret&permissions=articles,users")
        ' A level that the stored login does not hold
        Assert.Equal("-1", PageHost.Run(Sub(p) p.Response.Write(p.getlevel()), "xlaANMadmin=s=testseed&lvl=2&publisherid=2&usr=editor&pwd=secret"))
    End Sub

    ''' <summary>
    ''' Zone 2 lists articles 7, 4 and 3 in that order (see Rules.Search_filters). With two to a
    ''' page, 3 results make 2 pages, and page 2 starts with article 3, which is also the only match
    ''' for h = "CUP" there.
    ''' </summary>
    <Fact> Sub Job07_articles_are_listed_a_page_at_a_time()
        PageHost.Run(Sub(p)
            Dim search As New AbsoluteNewsManager.anmsearch With {.zones = "2", .pagesize = 2, .currentpage = 2}
            Dim rows = search.retrieve().Rows
            Assert.Equal(3, search.results)
            Assert.Equal(2, search.totalpages)
            Assert.Equal("Cup final tonight", rows(0)("headline"))
            Assert.Equal("Ed Editor", rows(0)("publisher"))
        End Sub)
    End Sub

    ''' <summary>
    ''' archivenow with an explicit id must move article 6 to status 4. The search by status 4 and
    ''' headline text then finds it alone.
    ''' </summary>
    <Fact> Sub Job08_listed_articles_are_archived()
        PageHost.Run(Sub(p)
            p.archivenow("6")
            Assert.Equal("6", Ids(New AbsoluteNewsManager.anmsearch With {.status = "4", .h = "archive me"}))
        End Sub)
    End Sub

    ''' <summary>
    ''' With edtaccess set to "1", the call isarticleeditable(1, 3, 1, 1, 2) must give False.
    ''' Rules.Who_may_edit_without_editors_zones leaves edtaccess as configured and expects True
    ''' from the same arguments, so the setting is what confines an editor to his zones.
    ''' </summary>
    <Fact> Sub Job09_an_editor_may_edit_in_his_zones()
        PageHost.Run(Sub(p)
            p.appsettings.edtaccess = "1"
            Assert.True(p.isarticleeditable(4, 3, 2, 1, 2)) ' Sports, the editor's zone
            Assert.False(p.isarticleeditable(1, 3, 1, 1, 2)) ' News
        End Sub)
    End Sub

    ''' <summary>
    ''' The AUTH PLAIN line must carry Base64 of an empty authorization id, NUL, the user name, NUL
    ''' and the password. Both comma-separated addresses in the first argument and the second
    ''' address must each get their own RCPT TO. A body starting with " &lt;p&gt;" must go out as
    ''' text/html.
    ''' </summary>
    <Fact> Sub Job10_mail_goes_through_the_configured_server()
        Dim said = Smtp.Mailed(Sub(p) p.sendmail("a@example.com, b@example.com", "c@example.com", "desk@example.com", "Desk", "Hello", " <p>Hi</p>"))
        Assert.Contains("AUTH PLAIN " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(vbNullChar & "mailer" & vbNullChar & "mailpass")), said)
        Assert.Contains("MAIL FROM:<desk@example.com>", said)
        For Each recipient In {"a", "b", "c"}
            Assert.Contains("RCPT TO:<" & recipient & "@example.com>", said)
        Next
        Assert.Contains("Subject: Hello", said)
        Assert.Contains("text/html", said)
    End Sub

    ''' <summary>
    ''' allowupload must accept an upper-case .JPG and refuse .exe. deletefiles("42") must remove
    ''' 42-a and 42-b but keep 420-c, so the id is matched as a whole, not as a bare prefix.
    ''' resizeimage must yield exactly 4 by 3 from a 10 by 10 image. MyCreateDirectory must create
    ''' 2026 and 2026/12 in one call. getpath("articlefiles/…") and attachmentsfolder must name the
    ''' same folder.
    ''' </summary>
    <Fact> Sub Job11_uploads_and_files()
        PageHost.Run(Sub(p)
            Assert.True(p.allowupload("Photo.JPG"))
            Assert.False(p.allowupload("run.exe"))
            For Each name In {"42-a.txt", "42-b.txt", "420-c.txt"}
                File.WriteAllText(p.attachmentsfolder & name, "")
            Next
            p.deletefiles("42")
            Assert.Equal({False, False, True}, {"42-a.txt", "42-b.txt", "420-c.txt"}.Select(Function(name) File.Exists(p.attachmentsfolder & name)))
            Dim image = p.getpath("articlefiles/pic.png")
            Using bitmap As New Drawing.Bitmap(10, 10)
                bitmap.Save(image, Drawing.Imaging.ImageFormat.Png)
            End Using
            p.resizeimage(image, 4, 3)
            Using bitmap As New Drawing.Bitmap(image)
                Assert.Equal(New Drawing.Size(4, 3), bitmap.Size)
            End Using
            p.MyCreateDirectory(p.getpath("articlefiles/2026/12"))
            Assert.True(Directory.Exists(p.attachmentsfolder & "2026/12"))
            Assert.True(File.Exists(p.getpath("images/star.gif")))
        End Sub)
    End Sub

    ''' <summary>
    ''' All files are written into the temporary copy of the web root that PageHost made, not into
    ''' src. They stay there for later tests in the same run, since that host is shared. Without a
    ''' file, a publisher photo falls back to publishers/default.gif and a thumbnail gives "". A
    ''' zone's thumbnail is looked up as Z followed by the zone id.
    ''' </summary>
    <Fact> Sub Job12_image_links()
        PageHost.Run(Sub(p)
            Assert.Equal("/news/publishers/default.gif", p.getpublisherphoto("99"))
            Assert.Equal("", p.getthumbnailfile("8"))
            File.WriteAllText(p.getpath("publishers/5.gif"), "")
            Directory.CreateDirectory(p.getpath("thumbnails"))
            File.WriteAllText(p.getpath("thumbnails/8.gif"), "")
            File.WriteAllText(p.getpath("thumbnails/Z3.gif"), "")
            Assert.Equal("/news/publishers/5.gif", p.getpublisherphoto("5"))
            Assert.Equal("/news/thumbnails/8.gif", p.getthumbnailfile("8"))
            Assert.Equal("/news/thumbnails/Z3.gif", p.getzonetn("3"))
        End Sub)
    End Sub

    ''' <summary>
    ''' Worked values: dateoffset adds two hours (10:30 becomes 12:30), and autoexpiredate adds 30
    ''' days (1 January becomes 31 January). getrating(7, 2) is 3.5, so three full stars plus one
    ''' half star. Splitting on "images/star.gif" does not count "images/halfstar.gif", so the count
    ''' is exactly 3. jsformat must turn ' into \', " into \", / into \/ and CRLF into a single \n.
    ''' </summary>
    <Fact> Sub Job13_text_and_dates()
        PageHost.Run(Sub(p)
            Assert.Equal("2026/03/05 07:08:09", p.getdate("2026-03-05 07:08:09"))
            Assert.Equal("March 5/2026", p.revertdate("2026-03-05"))
            Assert.Equal(#1/1/2026 12:30:00 PM#, CDate(p.dateoffset("2026-01-01 10:30")))
            Assert.Equal("Hello world, this is...", p.autosummary("<p>Hello <b>world</b>, this is long</p>"))
            Assert.Equal("2026/01/31 10:00:00", p.autoexpiredate("2026-01-01 10:00"))
            Dim stars = p.getrating(7, 2)
            Assert.Equal(3, Split(stars, "images/star.gif").Length - 1)
            Assert.Contains("<img src=""/news/images/halfstar.gif"" border=0 alt=""Rated 3.5"">", stars)
            Assert.Equal("What the **** is ****?", p.dowordfilter("What the Darn is heck?"))
            Assert.Equal("&lt;b&gt;", p.dohtml("<b>"))
            Assert.Equal("it\'s \""a\"" \/ b\n", p.jsformat("it's ""a"" / b" & vbCrLf))
            Assert.Matches("^[0-9a-f]{6}$", p.getguid())
            Dim link As New AbsoluteNewsManager.seolink With {.headline = "big news 2026", .z = "3", .a = "12", .base = "/news/"}
            Assert.Equal("/news/bignews2026-z3a12.aspx", link.getlink())
        End Sub)
    End Sub

    ''' <summary>
    ''' req must drop the parentheses and the dash and double the quote: a(b)-c' becomes abc''.
    ''' checkprotection must stay last in the lambda: with zoneprotection "restricted" and a foreign
    ''' referrer it ends the request, so no later assertion would run. An out of exactly "[ended]"
    ''' also shows that checkcp and the rest wrote nothing.
    ''' </summary>
    <Fact> Sub Job14_request_guards()
        Dim out = PageHost.Run(Sub(p)
            p.checkcp()
            Assert.Equal("abc''", p.req("q"))
            Assert.Equal("O''Brien ", p.sanitize("O'Brien <script>--"))
            p.nocache()
            Assert.Equal("no-cache", p.Response.CacheControl)
            p.appsettings.zoneprotection = "restricted"
            p.checkprotection()
        End Sub, query:="q=a(b)-c'", referer:="http://elsewhere.example/page")
        Assert.Equal("[ended]", out)
        Assert.Equal("//XSS Attempt - Request Blocked[ended]", PageHost.Run(Sub(p) p.xsscheck(), query:="q=%3Cb%3E"))
    End Sub

    ''' <summary>
    ''' filllistbox selects each item whose value is in the comma list "1,3". listboxresults then
    ''' gives "0,1,3". Rules.List_results_with_none_and_one_selected expects "0" with none selected
    ''' and "2" with only Sports selected. docheckbox must leave the box checked after "yes", so the
    ''' next call with no value still reports "checked".
    ''' </summary>
    <Fact> Sub Job15_form_helpers()
        PageHost.Run(Sub(p)
            Dim list As New UI.WebControls.ListBox()
            p.filllistbox(list, "News", "1", "1,3")
            p.filllistbox(list, "Sports", "2", "1,3")
            p.filllistbox(list, "Local", "3", "1,3")
            Assert.Equal("0,1,3", p.listboxresults(list, "0"))
            p.clearlistbox(list)
            Assert.Equal(0, list.Items.Count)
            Dim box As New UI.WebControls.CheckBox()
            Assert.Equal("checked", p.docheckbox(box, "yes"))
            Assert.Equal("checked", p.docheckbox(box))
            Dim command As New SqlClient.SqlCommand("xlaANMsp_app_login", New SqlClient.SqlConnection(p.connectionstr)) With {.CommandType = Data.CommandType.StoredProcedure}
            command.Parameters.AddWithValue("@userid", "2")
            command.Parameters.AddWithValue("@usr", "editor")
            command.Parameters.AddWithValue("@pwd", "secret")
            command.Connection.Open()
            Assert.Equal("2", p.drgetstring(command.ExecuteReader()))
            command.Connection.Close()
        End Sub)
    End Sub

    ''' <summary>
    ''' The control is added to p.Controls before any member is read, and each value it gives must
    ''' equal the page's own.
    ''' </summary>
    <Fact> Sub Job16_control_opens()
        PageHost.Run(Sub(p)
            Dim control As New AbsoluteNewsManagerControl()
            p.Controls.Add(control)
            Assert.Equal(p.todaydate, control.todaydate)
            Assert.Equal(p.todaydatetime, control.todaydatetime)
            Assert.Equal(p.getpath("images/star.gif"), control.getpath("images/star.gif"))
            Assert.Equal("/news/publishers/default.gif", control.getpublisherphoto("99"))
            Assert.Equal("", control.getthumbnailfile("99"))
            Assert.Equal("", control.getzonetn("99"))
        End Sub)
    End Sub
End Class
