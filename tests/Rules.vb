' The rules, branches and error paths that the jobs rest on. A job's values reach it through the
' query string: a lambda that captured them could not cross into the host.
Public Class Rules
    ''' <summary>
    ''' Writing back the same text changes only the file's write time, so a new Settings object can
    ''' only come from the write itself. The loop polls for up to 50 × 100 ms, five seconds, before
    ''' the final assertion.
    ''' </summary>
    <Fact> Sub Settings_are_read_again_when_the_file_changes()
        PageHost.Run(Sub(p)
            Dim cached = AppConfiguration.Settings
            File.WriteAllText(p.getpath("alravio.config"), File.ReadAllText(p.getpath("alravio.config")))
            For i = 1 To 50
                If AppConfiguration.Settings IsNot cached Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.NotSame(cached, AppConfiguration.Settings)
        End Sub)
    End Sub

    ''' <summary>
    ''' A folder with the file's name makes the write fail, and SaveSettings must then return the
    ''' settings as XML text instead of "". Finally puts the file back, because every later test in
    ''' this run opens pages in the same copied root.
    ''' </summary>
    <Fact> Sub Settings_that_cannot_be_written_come_back_as_XML()
        PageHost.Run(Sub(p)
            Dim settings = p.getpath("alravio.config")
            File.Move(settings, settings & ".old")
            Directory.CreateDirectory(settings) ' in the file's place
            Try
                Assert.Contains("<license>Test Licensee</license>", AppConfiguration.SaveSettings(p.appsettings))
            Finally
                Directory.Delete(settings)
                File.Move(settings & ".old", settings)
            End Try
        End Sub)
    End Sub

    ''' <summary>
    ''' Each cookie must end in the signed-out redirect of Jobs.SignedOut. Rows: a wrong seed, a
    ''' missing level (even against page level 0), level 1 against a level 2 page, a wrong password,
    ''' and editor claiming level 2, which his stored login does not hold. The page level arrives as
    ''' the query value "level".
    ''' </summary>
    <Theory>
    <InlineData("s=wrong&lvl=2&publisherid=1&usr=admin&pwd=secret", 1)> ' wrong seed
    <InlineData("s=testseed&publisherid=1&usr=admin&pwd=secret", 0)> ' no level
    <InlineData("s=testseed&lvl=1&publisherid=2&usr=editor&pwd=secret", 2)> ' level below the page's
    <InlineData("s=testseed&lvl=2&publisherid=1&usr=admin&pwd=wrong", 1)> ' wrong password
    <InlineData("s=testseed&lvl=2&publisherid=2&usr=editor&pwd=secret", 1)> ' level changed in the cookie
    Sub Admin_check_signs_out(cookie As String, level As Integer)
        Assert.EndsWith(Jobs.SignedOut, PageHost.Run(Sub(p) p.uservalidate(CInt(p.Request("level"))), "xlaANMadmin=" & cookie, "level=" & level))
    End Sub

    ''' <summary>
    ''' SimpleWorkerRequest reports the client address as 127.0.0.1. The first list, holding only
    ''' 10. and 192.168., must therefore sign the request out.
    ''' </summary>
    <Theory>
    <InlineData("10.;192.168.", Jobs.SignedOut)>
    <InlineData("10.; 127.0.", "")>
    Sub Only_allowed_addresses_pass(securedips As String, expected As String)
        Assert.EndsWith(expected, PageHost.Run(Sub(p)
            p.appsettings.securedips = p.Request("ips")
            p.ipvalidate()
        End Sub, query:="ips=" & securedips))
    End Sub

    ''' <summary>
    ''' A wrong seed with a valid level must fail all three checks. The right seed with level "x"
    ''' must still count as a user, yet give level -1 and not count as logged in. So isuser rests on
    ''' the seed, and isloggedin also needs a numeric level.
    ''' </summary>
    <Fact> Sub Nobody_is_signed_in_without_the_seed_and_a_level()
        PageHost.Run(Sub(p)
            Assert.Equal(-1, p.getlevel())
            Assert.False(p.isloggedin())
            Assert.False(p.isuser())
        End Sub, "xlaANMadmin=s=wrong&lvl=2")
        PageHost.Run(Sub(p)
            Assert.Equal(-1, p.getlevel())
            Assert.False(p.isloggedin())
            Assert.True(p.isuser())
        End Sub, "xlaANMadmin=s=testseed&lvl=x")
    End Sub

    ''' <summary>
    ''' Worked values: zone 1 alone gives 1,6,5, and subzones "1" adds 2 in front. Zone 2 gives
    ''' 7,4,3 by default and 3,4,7 when sorted by headline ascending. Three results with pagesize 3
    ''' make exactly one page. Dates are given as yyyy/MM/dd.
    ''' </summary>
    <Fact> Sub Search_filters()
        PageHost.Run(Sub(p)
            Assert.Equal("1,6,5", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "1"}))
            Assert.Equal("2,1,6,5", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "1", .subzones = "1"}))
            Assert.Equal("7,4,3,2", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "0,2,3"}))
            Assert.Equal("4", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "2", .status = "2,3"}))
            Assert.Equal("7,3", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.publisherid = "2"}))
            Assert.Equal("3", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.h = "CUP"}))
            Assert.Equal("1", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.tag = "vote"}))
            Assert.Equal("1", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.featured = "1"}))
            Assert.Equal("3", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.fdate = "2026/01/12"}))
            Assert.Equal("4,3,2", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.stdate = "2026/01/11", .edate = "2026/01/13"}))
            Assert.Equal("7,3", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "2", .pdate = "2026/01/15"}))
            Assert.Equal("1,6", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "1", .hdate = "2026/12/01"}))
            Assert.Equal("3,4,7", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.zones = "2", .sort = "headline", .ord = "asc"}))
            Dim last As New AbsoluteNewsManager.anmsearch With {.zones = "2", .pagesize = 3}
            Assert.Equal("7,4,3", Jobs.Ids(last))
            Assert.Equal(1, last.totalpages)
        End Sub)
    End Sub

    ''' <summary>
    ''' archivenow("") names no article and must archive only article 5. Once archiveenabled is
    ''' blank, archivenow("7") must leave article 7 as it was.
    ''' </summary>
    <Fact> Sub Archiving_by_days_and_only_when_enabled()
        PageHost.Run(Sub(p)
            p.archivenow("")
            Assert.Equal("5", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.status = "4", .h = "old news"}))
            p.appsettings.archiveenabled = ""
            p.archivenow("7")
            Assert.Equal("", Jobs.Ids(New AbsoluteNewsManager.anmsearch With {.status = "4", .h = "tennis"}))
        End Sub)
    End Sub

    ''' <summary>
    ''' The calls differ only in their arguments. With onlyadmins "1", (1, 3, 1, 0, 3) must give
    ''' False while (4, 3, 2, 0, 3) must give True.
    ''' </summary>
    <Fact> Sub Who_may_edit_without_editors_zones()
        PageHost.Run(Sub(p)
            Assert.False(p.isarticleeditable(1, 3, 1, 0, 2)) ' another's article, publisher
            Assert.True(p.isarticleeditable(1, 3, 1, 1, 2)) ' editor
            p.appsettings.onlyadmins = "1"
            Assert.False(p.isarticleeditable(1, 3, 1, 0, 3)) ' own published article
            Assert.True(p.isarticleeditable(4, 3, 2, 0, 3)) ' own pending article
        End Sub)
    End Sub

    ''' <summary>
    ''' With only recipient, subject and body given, the sender must come from the settings, both in
    ''' MAIL FROM and as "News Desk" in the From header. A body without markup must go out as
    ''' text/plain.
    ''' </summary>
    <Fact> Sub Mail_falls_back_on_the_settings_and_plain_text()
        Dim said = Smtp.Mailed(Sub(p) p.sendmail("d@example.com", "Plain", "Just text"))
        Assert.Contains("MAIL FROM:<admin@example.com>", said)
        Assert.Contains("From: ""News Desk"" <admin@example.com>", said)
        Assert.Contains("text/plain", said)
    End Sub

    ''' <summary>
    ''' A file named "taken" blocks the folder path "taken/sub". The expected message must match the
    ''' page's output character for character.
    ''' </summary>
    <Fact> Sub A_folder_that_cannot_be_made_is_reported()
        Assert.Contains("An error ocurred while trying to create a folder", PageHost.Run(Sub(p)
            File.WriteAllText(p.attachmentsfolder & "taken", "")
            p.MyCreateDirectory(p.attachmentsfolder & "taken/sub")
        End Sub))
    End Sub

    ''' <summary>
    ''' Unreadable dates give "-" or "Undefined", and zero votes give "Not Rated". getrating(8, 2)
    ''' is exactly 4, so no half star: that file would add a fifth "star.gif". An unreadable date
    ''' makes autoexpiredate count 30 days from now, and autoexpdays 0 turns the expiry off.
    ''' </summary>
    <Fact> Sub Text_and_dates_without_values()
        PageHost.Run(Sub(p)
            Assert.Equal("-", p.getdate("soon"))
            Assert.Equal("Undefined", p.revertdate("soon"))
            Assert.Equal("Not Rated", p.getrating(0, 0))
            Assert.Equal(4, Split(p.getrating(8, 2), "star.gif").Length - 1)
            Assert.Equal(p.getdate(DateAdd("d", 30, p.todaydatetime)), p.autoexpiredate("soon"))
            p.appsettings.autoexpdays = 0
            Assert.Equal("-", p.autoexpiredate("2026-01-01"))
        End Sub)
    End Sub

    ''' <summary>
    ''' Assert.Equal checks the whole output, so "" means the request went on untouched.
    ''' "restricted" lets through a host in specialurls or the site's own address. "banned" ends the
    ''' request only for a listed host. "any" passes all.
    ''' </summary>
    <Theory>
    <InlineData("restricted", "http://partner.example/x", "")>
    <InlineData("restricted", "http://site.example/news/x", "")>
    <InlineData("banned", "http://partner.example/x", "[ended]")>
    <InlineData("banned", "http://elsewhere.example/x", "")>
    <InlineData("any", "http://elsewhere.example/x", "")>
    Sub Zone_protection(zoneprotection As String, referer As String, expected As String)
        Assert.Equal(expected, PageHost.Run(Sub(p)
            p.appsettings.zoneprotection = p.Request("zp")
            p.appsettings.specialurls = "partner.example;other.example"
            p.checkprotection()
        End Sub, query:="zp=" & zoneprotection, referer:=referer))
    End Sub

    <Fact> Sub Without_the_copyright_file_nothing_runs()
        Assert.Equal("Absolute News Manager - Copyright(c) ALRAVIO SOFTWARE<br><a href=""http://www.alravio.com"">http://www.alravio.com</a>[ended]", PageHost.Run(Sub(p)
            File.Move(p.getpath("copyright.txt"), p.getpath("copyright.old"))
            Try
                p.checkcp()
            Finally
                File.Move(p.getpath("copyright.old"), p.getpath("copyright.txt"))
            End Try
        End Sub))
    End Sub

    ''' <summary>
    ''' docheckbox with "" must return "" and also clear a box that was checked.
    ''' </summary>
    <Fact> Sub List_results_with_none_and_one_selected()
        PageHost.Run(Sub(p)
            Dim list As New UI.WebControls.ListBox()
            p.filllistbox(list, "News", "1", "")
            p.filllistbox(list, "Sports", "2", "")
            Assert.Equal("0", p.listboxresults(list, "0"))
            list.Items(1).Selected = True
            Assert.Equal("2", p.listboxresults(list, "0"))
            Dim box As New UI.WebControls.CheckBox With {.Checked = True}
            Assert.Equal("", p.docheckbox(box, ""))
            Assert.False(box.Checked)
        End Sub)
    End Sub
End Class
