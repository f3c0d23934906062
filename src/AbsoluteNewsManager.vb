Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Collections
Imports System.IO
Imports System.Data.SqlClient 
Imports System.Text
Imports System.Configuration
Imports System.Web.Configuration
Imports System.text.RegularExpressions
Imports System.Net.Mail
Imports System.drawing.imaging
Imports system.drawing


''' <summary>
''' Base page class that the application's pages can inherit. Field initializers run when the page
''' is constructed, in declaration order, so later fields can use earlier ones. Page_Init then fills
''' the level and status labels, reads the user id, loads permissions and sets connectionstr.
''' Methods that use connectionstr (uservalidate, archivenow, isarticleeditable) therefore work only
''' after Page_Init has run. storedlogin and anmsearch read the connection string from configuration
''' themselves, so they do not depend on that order.
''' </summary>
Public Class AbsoluteNewsManager : Inherits System.Web.UI.Page

''' <summary>
''' Read first because apptitle and newnow (through dateoffset and appsettings.timeoffset) are
''' initialized from it in the lines that follow.
''' </summary>
Public appsettings as AppConfigurationData=AppConfiguration.Settings
Public apptitle as string = "Absolute News Manager V6.1 : Licensed to " & appsettings.license
''' <summary>
''' Current server time shifted by appsettings.timeoffset minutes and kept as a string. For example,
''' an offset of 90 turns 23:00 into 00:30 of the next day, and todaydate follows that shifted day.
''' </summary>
Public newnow as string = dateoffset(now())
''' <summary>
''' Right("0" &amp; n, 2) zero-pads each part, so month 7 becomes "07" and the result reads
''' yyyy/MM/dd.
''' </summary>
Public todaydate as string = year(newnow) & "/" & Right("0" & month(newnow) ,2) & "/" & Right("0" & day(newnow),2)
''' <summary>
''' Same padding, plus the 24-hour hour and minute. Seconds are left out, so a later getdate of this
''' value shows ":00".
''' </summary>
Public todaydatetime as string = year(newnow) & "/" & Right("0" & month(newnow) ,2) & "/" & Right("0" & day(newnow),2) & " " & Right("0" & hour(newnow),2) & ":" & Right("0" & minute(newnow),2) 
''' <summary>
''' Three slots whose index is the level number (0 to 2), filled in Page_Init. whichstatus has six
''' slots, but only 1 to 4 are filled, so 0 and 5 stay Nothing.
''' </summary>
Public whichlevel(2) as string
Public whichstatus(5) as string
Public articlefiles as string = "articlefiles/"
''' <summary>
''' Resolved through getpath while the page is being constructed. deletefiles looks for attachments
''' in this folder.
''' </summary>
Public attachmentsfolder as string = getpath(articlefiles)
''' <summary>
''' Stays empty when the setting is missing, and Page_Init then replaces it with "articles/".
''' </summary>
Public articlesfolder as string = ConfigurationManager.AppSettings("xlaANMarticlesfolder")
Public virtualpath as string = ConfigurationManager.AppSettings("xlaANMvirtualpath")
Public usrid as string
''' <summary>
''' Comma-separated permission list, loaded from the stored login in Page_Init and tested by the
''' one-argument haspermission.
''' </summary>
Public usrpermissions as string = ""
''' <summary>
''' Empty until Page_Init sets it from configuration.
''' </summary>
Public connectionstr as string = ""
Public strXiglasubcat as string = Server.HtmlDecode(ChrW(160) & ChrW(160)) & Server.UrlDecode("%E2%94%94%E2%94%80") & " "
Public appversion as string = "anm61"

  ''' <summary>
  ''' Builds a relative link from up to four parts plus an optional base prefix. Fill the public
  ''' fields, then call getlink.
  ''' </summary>
  Public class seolink
	Public a as string = ""
	Public z as string = ""
	Public headline as string = ""
	Public t as string = ""
	Public base as string = ""

	''' <summary>
	''' Lowercases the text, drops everything outside a-z and 0-9 (spaces, punctuation and non-ASCII
	''' letters included) and keeps at most 16 characters. For example, "Big News, Today!" becomes
	''' "bignewstoday".
	''' </summary>
	Public Function clean(h as string) as string
		Dim sHeadline as string = ""
		sHeadline = Regex.Replace(LCase(h), "[^a-z0-9]", "")
		sHeadline = Left(sHeadline, 16)
	  	clean = sHeadline
	End Function
	
	''' <summary>
	''' Parts are appended in a fixed order: the cleaned headline with "-", "z" &amp; z, "a" &amp;
	''' a, then "t-" &amp; t. Both "" and "0" skip z and a, but only "" skips t. ".aspx" is added
	''' only when some part was written, while base is prefixed even to an empty result. For
	''' example, headline "Big News Today", z "3", a "42" and base "/news/" give
	''' "/news/bignewstoday-z3a42.aspx".
	''' </summary>
	Public Function getlink() as string
		Dim url as string = ""
		If  headline <> "" Then
			url = clean(headline) & "-"
		End If
		If z <> "" and z <> "0" Then
			url = url & "z" & z
		End If
		If a <> "" and a <> "0" Then
			url = url & "a" & a
		End If
		If t <> "" Then
			url = url & "t-" & t 
		End If
		If url <> "" Then
			url = url & ".aspx"
		End If
		If base <> "" Then
			url = base & url
		End If

		getlink = url
	End Function
	
  End  Class

  ''' <summary>
  ''' Search filter for xlaANMsp_load_articles. Set the public fields, then call retrieve, which
  ''' fills results and totalpages as side effects. It reads its own connection string from
  ''' configuration, so it does not depend on the page's Page_Init.
  ''' </summary>
  Public Class anmsearch
	Public zones as string = ""
	Public publisherid as string = ""
	Public status as string = ""
	Public fdate as string = ""
	Public stdate as string = ""
	Public edate as string = ""
	Public pdate as string = ""
	Public hdate as string = ""
	Public tag as string = ""
	Public subzones as string = ""
	Public h as string = ""
	Public sort as string = ""
	Public ord as string = ""
	Public featured as string = ""
	Public currentpage as integer = 1
	Public pagesize as integer = 0
	Public connectionstr as string = ConfigurationManager.AppSettings("xlaANMconnectionstr")

	Public results as integer = 0
	Public totalpages as integer = 0

    ''' <summary>
    ''' Each string field is concatenated with "" so a field set to Nothing is sent as an empty
    ''' string. Only currentpage and pagesize go to the procedure as integers.
    ''' </summary>
    Public Function retrieve() as datatable

		' An empty zone list is sent as "0".
		If zones = "" Then
			zones = "0"
		End If

		' A missing or non-numeric publisher id is also sent as "0".
		If publisherid = "" or Not IsNumeric(publisherid) Then
			publisherid = "0"
		End If


      Dim strsproc as string = "xlaANMsp_load_articles"
	  Dim myConnection As SqlConnection = New SqlConnection(connectionstr)
      Dim adpt As SqlDataAdapter
      Dim myCommand As SqlCommand = New SqlCommand(strsproc, myConnection)
      Dim dt As DataTable = new DataTable()

      adpt = new SqlDataAdapter(myCommand)

      ' Mark the Command as a SPROC
      myCommand.CommandType = CommandType.StoredProcedure

      ' Add Parameters to SPROC
      myCommand.Parameters.AddWithValue("@zones", zones & "")
	  myCommand.Parameters.AddWithValue("@publisherid", publisherid & "")
	  myCommand.Parameters.AddWithValue("@status", status & "")
	  myCommand.Parameters.AddWithValue("@fdate", fdate & "")
	  myCommand.Parameters.AddWithValue("@stdate", stdate & "")
	  myCommand.Parameters.AddWithValue("@edate", edate & "")
	  myCommand.Parameters.AddWithValue("@pdate", pdate & "")
	  myCommand.Parameters.AddWithValue("@hdate", hdate & "")
	  myCommand.Parameters.AddWithValue("@sort", sort & "")
	  myCommand.Parameters.AddWithValue("@ord", ord & "")
	  myCommand.Parameters.AddWithValue("@featured", featured & "")
	  myCommand.Parameters.AddWithValue("@h", h & "")
	  myCommand.Parameters.AddWithValue("@subzones", subzones & "")
	  myCommand.Parameters.AddWithValue("@currentpage", currentpage )
	  myCommand.Parameters.AddWithValue("@pagesize", pagesize)
	  myCommand.Parameters.AddWithValue("@tag", tag & "") 
     
      ' Execute the SPROC
	  adpt.Fill(dt)
	
	' Takes the total count from the totalrecs column of the first row. results is assigned only
	' when at least one row comes back.
	If dt.Rows.Count > 0 Then
		results = dt.Rows(0).Item("totalrecs")
	End If
	
	If pagesize > 0 and results > 0 Then

		' Ceiling division. With 45 results and pagesize 10, Int(4.5) gives 4, which is less than
		' 4.5, so totalpages becomes 5. With 40 results it stays 4. A pagesize of 0 gives 0 pages.
		totalpages = Int(results / pagesize)

		If totalpages < results / pagesize Then
			totalpages = totalpages + 1 
		End If

	Else
		totalpages = 0
	End If

      Return dt
    
    End Function

  End  Class

''' <summary>
''' When the cookie is absent, reading .Value throws. On Error Resume Next skips that line, so
''' whatcookie stays Nothing and &amp; "" returns an empty string.
''' </summary>
Public Function getcookie(cookiename as string) as string
	Dim whatcookie as string
	On Error Resume Next
	whatcookie=Request.Cookies(cookiename).Value.ToString
	getcookie = whatcookie & ""
End Function

''' <summary>
''' Reads one subkey of a multi-value cookie. A missing cookie or key also yields "".
''' </summary>
Public Function getcookie(cookiename as string, keypair as string) as string
	Dim whatcookie as string
	On Error Resume Next
	whatcookie=Request.Cookies(cookiename).Item(keypair)
	getcookie = whatcookie & ""
End Function

''' <summary>
''' Writes one subkey and keeps the cookie's other subkeys (see _dosetcookie).
''' </summary>
Public Sub setcookie(cookiename as string, keypair as string, newvalue as string)
	_dosetcookie(cookiename, keypair, newvalue)
End Sub

''' <summary>
''' An empty keypair makes _dosetcookie replace the cookie's whole value rather than one subkey.
''' </summary>
Public Sub setcookie(cookiename as string , newvalue as string)
	_dosetcookie(cookiename,"", newvalue) 
End Sub

''' <summary>
''' Works on the outgoing cookie, so call it after setcookie in the same request. The expiry is set
''' 3650 days ahead.
''' </summary>
Public Sub persistcookie(cookiename as string)
  Response.Cookies(cookiename).Expires = DateTime.Now.AddDays(3650)  
End Sub

Public Sub persistcookie(cookiename as string, expiredate as date)
  Response.Cookies(cookiename).Expires = expiredate
End Sub

''' <summary>
''' Sets the expiry 3650 days in the past so the browser discards the cookie.
''' </summary>
Public Sub removecookie(cookiename as string)
  Response.Cookies(cookiename).Expires = DateTime.Now.AddDays(-3650)
End Sub

''' <summary>
''' Starts from the cookie the browser sent, so other subkeys survive. For example, setting
''' "permissions" on xlaANMadmin keeps "s" and "lvl" in the appended cookie. Browsers do not send
''' expiry dates back, so the re-sent cookie has no expiry unless persistcookie is called
''' afterwards.
''' </summary>
Public Sub _dosetcookie(cookiename as string, keypair as string, newvalue as string)
    Dim  aCookie as System.Web.HttpCookie
    
		If Request.Cookies(cookiename) is nothing Then
			aCookie = new HttpCookie(cookiename)
		Else
			aCookie = Request.Cookies(cookiename)		
		End If 
		
		If keypair <> "" Then		
			acookie(keypair) = newvalue
		Else
			acookie.Value = newvalue
		End If
  
	 Response.AppendCookie(acookie)
  
End Sub

''' <summary>
''' Reads the first column of every remaining row and joins the values with commas, so rows 3, 7 and
''' 9 give "3,7,9" and no rows give "". The reader is left open for the caller to close.
''' </summary>
Public Function drgetstring(dr as SqlDataReader) as string
  Dim myarr as ArrayList 
  Dim mystr as string
 	myarr  = New ArrayList
	
	While dr.Read()
		myarr.add(dr.Item(0))
	End While

 mystr = Join(myarr.ToArray, ",")
drgetstring = mystr
End Function

''' <summary>
''' o is late-bound and must expose an Items collection of ListItem. Both sides are wrapped in
''' commas so only whole entries match, case-insensitively. For example, with selectedlist "12,3",
''' the value "1" is not selected because ",1," is not in ",12,3,".
''' </summary>
Public Sub filllistbox(o as object, wtext as string, wval as string, selectedlist as string)
	Dim litem as New ListItem 
	litem.text = wtext
	litem.value = wval

	If Not selectedlist = "" And Not InStr(1,"," & selectedlist & ",", "," & wval & ",", vbTextCompare) = 0 Then
		litem.Selected = True
	Else 
		litem.Selected = False
	End If
	o.Items.Add(litem)
End Sub

''' <summary>
''' Clears the selection, then removes all items, so the control can be refilled with filllistbox.
''' </summary>
Public Sub clearlistbox(o as object)
		o.ClearSelection
		o.Items.Clear
End Sub

''' <summary>
''' Joins the selected values with commas. No selection returns defval. Two or more selections are
''' prefixed with "0,", so 4 and 9 give "0,4,9", while 4 alone gives "4".
''' </summary>
Public function listboxresults(o as object, defval as string) as string
	Dim x as integer = 0
	Dim myarr as ArrayList = New ArrayList 
	Dim tempresults as string

	Dim litem As ListItem 

    For Each litem in o.Items 
    	if litem.Selected Then
    		myarr.Add(litem.Value)
    		x = x + 1
    	End If
    Next
 
  tempresults = Join(myarr.ToArray, ",")
  
  If x = 0 Then
	tempresults = defval
  ElseIf x > 1 Then
	tempresults = "0," & tempresults
  End If
  
listboxresults = tempresults
End Function

''' <summary>
''' Any non-empty ischecked, even "false", checks the box; the ="true" test adds nothing. The
''' returned "checked" or "" is meant to be placed in HTML.
''' </summary>
Public function docheckbox(chkbox as object, ischecked as string) as string
	 

	If ischecked <> "" or ischecked="true" Then
        chkbox.checked = true
        docheckbox = "checked"
      Else
        chkbox.checked = false
		docheckbox =  ""
      End If
       
End Function

''' <summary>
''' Reports the box's current state as "checked" or "" without changing it.
''' </summary>
Public Function docheckbox(chkbox as object) as string
 If chkbox.checked = true Then
		docheckbox = "checked"
	Else
		docheckbox =  ""
	End If
End function

''' <summary>
''' Marks the response as already expired and sends no-cache headers, so browsers and proxies fetch
''' the page again each time.
''' </summary>
Public Sub nocache()
	 Response.Expires = 0
	 Response.ExpiresAbsolute = Now()
	 'HTTP 1.1
	 Response.AddHeader("pragma","no-cache")
	 Response.AddHeader("cache-control","private")
	 Response.CacheControl = "no-cache"
End Sub

Public Sub sendmail(recipient as string, bccrecipient as string , senderemail as string, Sendername as string, subject as string, message as string)
  	  	
  	  checkcp()

  	recipient = Replace(recipient, " ", ";")	
  	recipient = Replace(recipient, Chr(13) & Chr(10), ";")
  	recipient = Replace(recipient, ",", ";")
  
  	bccrecipient = Replace(bccrecipient, " ", ";")	
  	bccrecipient = Replace(bccrecipient, Chr(13) & Chr(10), ";")
  	bccrecipient = Replace(bccrecipient, ",", ";")
  
  Dim arrrecipient() as string
  Dim arrbccrecipient() as string
  Dim item as integer = 0
	
	Dim mailconn as System.Net.Mail.SmtpClient = new System.Net.Mail.SmtpClient
    Dim mailmsg As new MailMessage()
	mailmsg.BodyEncoding = System.Text.Encoding.GetEncoding("UTF-8")
  
  ' An empty sender name or address falls back to the application settings.
  If Sendername = "" Then
	Sendername = appsettings.sendername
  End If
	
  If senderemail = "" Then
	senderemail = appsettings.mailadmin
  End If

  
	mailmsg.From = new System.Net.Mail.MailAddress(senderemail, Sendername)
    
  arrrecipient = Split(recipient,";")
   For item = 0 to Ubound(arrrecipient)
	  If InStr(arrrecipient(item), "@")  <> 0 Then
	  	mailmsg.To.Add(arrrecipient(item))
	  End If
  Next
  
  
  If bccrecipient <> "" Then
	  arrbccrecipient = Split(bccrecipient,";")	  	
	   For item = 0 to Ubound(arrbccrecipient)
		    If InStr(arrbccrecipient(item), "@")  <> 0 Then
			  mailmsg.Bcc.Add(arrbccrecipient(item))
			End If
		 Next
  End If
	
	mailmsg.Subject = subject

	' The body is sent as HTML only when the trimmed message starts with "<". Otherwise it is
	' plain text.
	If Left(Trim(message),1) = "<" Then
		mailmsg.isBodyHtml = True
	End If

	mailmsg.Body = message
    
  
  	' The port from configuration is converted implicitly to an integer, so a non-numeric value
  	' throws here.
  	If ConfigurationManager.AppSettings("smtpserverport") <> "" Then
		mailconn.Port = ConfigurationManager.AppSettings("smtpserverport")
	End If

 
  	' Credentials are set only when both the user name and the password are configured. Otherwise
  	' SmtpClient keeps its defaults.
  	If ConfigurationManager.AppSettings("smtpusername") <> "" and ConfigurationManager.AppSettings("smtppassword") <> "" Then
		mailconn.DeliveryMethod = SmtpDeliveryMethod.Network
		mailconn.UseDefaultCredentials = false
		dim smtpauth as new System.Net.NetworkCredential(ConfigurationManager.AppSettings("smtpusername"), ConfigurationManager.AppSettings("smtppassword") )
		mailconn.Credentials = smtpauth
	End If

	' With no smtpserver setting, the host comes from SmtpClient's own configuration.
	If appsettings.smtpserver <> "" Then
      	mailconn.Host = appsettings.smtpserver
	End If
	' Sending is synchronous. If it throws, the exception propagates and the two Dispose calls
	' below do not run.
	mailconn.send(mailmsg)
	mailmsg.Dispose()
	mailconn.Dispose()
End Sub

''' <summary>
''' Short form that uses the default sender and no BCC list.
''' </summary>
Public Sub sendmail(recipient as string,  subject as string, message as string)
	sendmail(recipient,"","","", subject, message)
End Sub

''' <summary>
''' With no xlaANMallowedfiletypes setting, every file is allowed. Otherwise the setting is a
''' space-separated list of endings compared in lowercase, and entries of one character or fewer are
''' ignored. For example, ".jpg .pdf" allows "Report.PDF".
''' </summary>
Public Function allowupload(myfile as string) as Boolean
	checkcp()
	myfile = LCase(myfile)
	allowupload = True
	
	Dim filetypes as string = ConfigurationManager.AppSettings("xlaANMallowedfiletypes")
	
	If filetypes <> "" Then
		allowupload = False
		Dim arrfiletypes() as string
		Dim item as integer = 0
		arrfiletypes = split(LCase(filetypes)," ")
		For item = 0 to ubound(arrfiletypes)
			If myfile.EndsWith(Trim(arrfiletypes(item))) and Len(arrfiletypes(item)) > 1 Then
				allowupload = True
				Exit For
			End If
		Next
	End If
	
End Function

''' <summary>
''' Checks run in this order: checkcp, ipvalidate, the security seed in the cookie, the cookie level
''' (present, numeric and at least thislevel), then the database login. Any failure redirects to
''' logout.aspx. Response.Redirect ends the response, so later lines run only for users who pass.
''' This method needs Page_Init to have set connectionstr.
''' </summary>
Public function uservalidate(thislevel as integer) as integer
	Dim isvaliduser as Boolean = false 	
	checkcp()
	ipvalidate()
	
	Dim token as string = getcookie("xlaANMadmin","s")
	
	If token = ConfigurationManager.AppSettings("xlaANMsecurityseed") Then
		Dim mylevel as string = getcookie("xlaANMadmin","lvl")
		If mylevel = "" or Not IsNumeric(mylevel) or isDBNull(mylevel) Then
			response.Redirect("logout.aspx")
		end if
		
		If Val(mylevel) < thislevel Then
			response.Redirect("logout.aspx")
		End if 
		
		' Returns the cookie level, converted to an integer. It is set before the database check,
		' but a failed check redirects anyway.
		uservalidate = mylevel
		
		Dim pid as string = getcookie("xlaANMadmin","publisherid")
		Dim user as string = getcookie("xlaANMadmin","usr")
		Dim pwd as string = getcookie("xlaANMadmin","pwd")
		
		isvaliduser = false 
		Dim myConnection As SqlConnection = new SqlConnection(connectionstr)
		Dim myCommand As SqlCommand = New SqlCommand("xlaANMsp_app_login", myConnection)
		Dim myReader As SqlDataReader 
		
			' Mark the Command as a SPROC
		myCommand.CommandType = CommandType.StoredProcedure
			
			' Add Parameters to SPROC
		myCommand.Parameters.AddWithValue("@userid", pid)
		myCommand.Parameters.AddWithValue("@usr", user)
		myCommand.Parameters.AddWithValue("@pwd", pwd) 
		
		myConnection.Open()
		myReader = myCommand.ExecuteReader
		
		If myReader.Read() Then
			isvaliduser = True
			
			' The stored plevel must both equal the cookie level and reach thislevel, so a cookie
			' whose level was edited upwards fails here.
			If myReader.Item("plevel") <> mylevel Or myReader.Item("plevel") < thislevel Then
				isvaliduser = false
			End If
			
			' Refreshes the permissions subkey in the cookie. Page_Init itself reads permissions
			' from storedlogin instead.
			setcookie("xlaANMadmin","permissions",myReader.Item("permissions") )
		End If
		
		myReader.Close

	    myConnection.Close
		
		If Not isvaliduser Then
			Response.redirect("logout.aspx")
		End If
		
	Else
		response.Redirect("logout.aspx")
	End If

End Function

''' <summary>
''' An empty securedips setting admits every client. Otherwise it is a semicolon-separated list of
''' prefixes, and REMOTE_ADDR must start with one trimmed entry. Entries of one character or fewer
''' are ignored, and a mismatch redirects to logout.aspx.
''' </summary>
Public Sub ipvalidate()
	Dim isipok as Boolean = true
	If appsettings.securedips <> "" Then
		Dim thisip as string
		Dim arrips() as string
		Dim item as integer = 0
		isipok = false
		thisip = Request.ServerVariables("REMOTE_ADDR")
		
		arrips = split(appsettings.securedips,";")
		
		For item = 0 to ubound(arrips)
			If thisip.StartsWith(Trim(arrips(item))) and Len(arrips(item)) > 1 Then
				isipok = True
				Exit For
			End If
		Next
		
		If Not isipok Then
			Response.redirect("logout.aspx")
		End If
		
	End If
	
	If Not isipok Then
		Response.redirect("logout.aspx")
	End If
End Sub

''' <summary>
''' Deletes every file in attachmentsfolder whose name starts with the article id and a dash. For
''' article 42, "42-photo.jpg" goes but "420-a.jpg" stays.
''' </summary>
Public Sub deletefiles(articleid as string)
	checkcp()
	Dim files() as String = System.IO.Directory.GetFiles(attachmentsfolder, articleid & "-*")
	Dim sFile as String
	For Each sFile in files
    	System.IO.File.Delete(sFile)
	Next
End Sub


''' <summary>
''' Returns the URL of the publisher's own GIF when it exists on disk. A missing file or any error
''' in the check falls back to default.gif.
''' </summary>
Public Function getpublisherphoto(publisherid as string) as string
  Dim publisherfile as string = publisherid & ".gif"
	Try
		If System.IO.File.Exists(getpath("publishers/" & publisherfile)) Then
			getpublisherphoto = appsettings.applicationurl & "publishers/" & publisherfile
		Else
			getpublisherphoto = appsettings.applicationurl & "publishers/default.gif"
		End If
	Catch
		getpublisherphoto = appsettings.applicationurl & "publishers/default.gif"
	End Try
End Function

''' <summary>
''' Returns the thumbnail URL for the article id, or "" when the file is missing or the check fails.
''' </summary>
Public Function getthumbnailfile(articleid as string) as string
  Dim thumbnailfile as string = articleid & ".gif"
	Try
		If System.IO.File.Exists(getpath("thumbnails/" & thumbnailfile)) Then
			getthumbnailfile = appsettings.applicationurl & "thumbnails/" & thumbnailfile
		Else
			getthumbnailfile = ""
		End If
	Catch
		getthumbnailfile = ""
	End Try
End Function

''' <summary>
''' Same as getthumbnailfile, but the file name is "Z" followed by the zone id.
''' </summary>
Public Function getzonetn(zoneid as string) as string
  Dim thumbnailfile as string = "Z" & zoneid & ".gif"
  
	Try
		If System.IO.File.Exists(getpath("thumbnails/" & thumbnailfile)) Then
			getzonetn = appsettings.applicationurl & "thumbnails/" & thumbnailfile
		Else
			getzonetn = ""
		End If
	Catch
		getzonetn = ""
	End Try
End Function

''' <summary>
''' Keeps the first 6 hex digits of a new GUID, so there are 16^6 possible values and repeats can
''' occur.
''' </summary>
Public Function getguid() as string
	Dim s as string = left(replace(System.Guid.NewGuid().ToString,"-",""),6)
	getguid = s
End Function

''' <summary>
''' Adds appsettings.timeoffset minutes (which may be negative) and returns the result as a string
''' in the current culture's format.
''' </summary>
Public Function dateoffset(what as string) as string
	dateoffset  = Dateadd("n",appsettings.timeoffset,what)
End Function

''' <summary>
''' Does nothing unless archiving is enabled. Explicit ids are passed with an empty expiredate.
''' Otherwise the ids are empty and the cutoff is newnow minus archivedays. For example, archivedays
''' 30 becomes -30, giving the date 30 days earlier as yyyy/MM/dd. A negative setting is used as it
''' is, and a non-numeric one gives today.
''' </summary>
Public Sub archivenow(what as string)
	
	If appsettings.archiveenabled <> "" Then 
	
		Dim articleids as string = ""
		Dim archivedate as string = ""

		If what <> "" Then
			articleids = what
		Else
			Dim archivedays as integer = 0
			
			If IsNumeric(appsettings.archivedays) Then
				 archivedays= appsettings.archivedays
			End If
			
			If archivedays > 0 Then
				archivedays = -archivedays
			End If
					
			archivedate = Dateadd("d",archivedays,newnow)
					
			archivedate = Year(archivedate) & "/" & Right("0" & month(archivedate) ,2) & "/" & Right("0" & day(archivedate),2) 
		End If
	
		Dim myConnection As SqlConnection = New SqlConnection(connectionstr)
		Dim myCommand As SqlCommand = New SqlCommand("xlaANMsp_archive_articles", myConnection)
  	
		' Mark the Command as a SPROC
		myCommand.CommandType = CommandType.StoredProcedure
  	
		' Add Parameters to SPROC
		myCommand.Parameters.AddWithValue("@articleids", articleids)
		myCommand.Parameters.AddWithValue("@expiredate", archivedate)
  
		' Execute the SPROC
		myConnection.Open()
		myCommand.ExecuteNonQuery()
		' Close Connection
		myConnection.Close()
	End If
	 
End Sub

''' <summary>
''' The rules run in sequence and each can override the ones before it, so their order decides the
''' result. For example, with onlyadmins set, a level-0 publisher is first refused, but the last
''' rule still lets them edit their own pending article (status 2). For level 1 with edtaccess set,
''' the stored procedure's answer for usrid replaces the earlier rules, except that last one.
''' </summary>
Public Function isarticleeditable(articleid as integer , publisherid as integer, whatstatus as integer,  lvl as integer,  usrid as integer) as boolean
	checkcp()
	isarticleeditable = false
	Const ST_PENDING As Integer = 2

	If publisherid = usrid Or lvl > 0 Then
		isarticleeditable = true
	End if
		
	If appsettings.onlyadmins <>"" And lvl = 0 then
		isarticleeditable = false
	End if
	
	If appsettings.archiveaccess <>"" And lvl > 0  Then
		isarticleeditable = true
	End if
	

	If appsettings.edtaccess <>"" And lvl = 1  Then
		
		Dim myConnection As SqlConnection = New SqlConnection(connectionstr)
		Dim myCommand As SqlCommand = New SqlCommand("xlaANMsp_iseditable_article", myConnection)
  	
		' Mark the Command as a SPROC
		myCommand.CommandType = CommandType.StoredProcedure
  	
		' Add Parameters to SPROC
		myCommand.Parameters.AddWithValue("@articleid", articleid)
		myCommand.Parameters.AddWithValue("@publisherid", usrid)
 		
		' Execute the SPROC
		myConnection.Open()
		' The first column of the procedure's first row, converted to Boolean, is the answer.
		isarticleeditable = CBool(myCommand.ExecuteScalar())
		' Close Connection
		myConnection.Close()
	End if


	If publisherid = usrid And whatstatus = ST_PENDING Then
		isarticleeditable = true
	End if
	
	
End Function

''' <summary>
''' Case-insensitive whole-entry match in a comma list. For example, "del" is not found in
''' "edit,delete".
''' </summary>
Public Function haspermission(what as string, thepermissions as string) as boolean
	haspermission = false
	
	If InStr(1,"," & thepermissions & ",", "," & what & "," , vbTextCompare) <> 0 Then
		haspermission = true
	End If
	
End Function

''' <summary>
''' Same match against the usrpermissions loaded in Page_Init.
''' </summary>
Public Function haspermission(what as string) as boolean
	haspermission = false
	
	If InStr(1,"," & usrpermissions & ",", "," & what & "," , vbTextCompare) <> 0 Then
		haspermission = true
	End If
	
End Function

''' <summary>
''' Scales the image to exactly width × height, with no aspect-ratio correction, and overwrites the
''' same file in its original format. The copy into a second Bitmap lets the image loaded by
''' FromFile be disposed first. That releases the lock on the file, so Save can write over it.
''' </summary>
Public Sub resizeimage(filepath as string, width as integer, height as integer)
	Dim image As System.Drawing.Image
	Dim thumbNail As System.Drawing.Bitmap
	Dim whatformat as System.Drawing.Imaging.ImageFormat
		
	image = System.Drawing.Image.FromFile(filepath)
	whatformat = image.RawFormat

	Dim bmp As New Bitmap(image, width, height)
	thumbNail = New Bitmap(bmp)
	' Dispose of object
	bmp.Dispose()
	image.Dispose()
  
	thumbNail.Save(filepath, whatformat)
	thumbNail.Dispose()

End Sub

''' <summary>
''' With xlaANMphysicalpath set, "../" is removed, a trailing backslash is added if needed and
''' forward slashes become backslashes. For example, "D:\site" and "thumbnails/5.gif" give
''' "D:\site\thumbnails\5.gif". Without the setting, Server.MapPath resolves the path relative to
''' the current request.
''' </summary>
Public Function getpath(what as string) as string
	Dim physicalpath  as string = ConfigurationManager.AppSettings("xlaANMphysicalpath")
	If physicalpath <> "" Then
		what = Replace(what & "", "../","")
		If Not physicalpath.EndsWith("\") Then
			physicalpath = physicalpath & "\"
		End If
		getpath = physicalpath & Replace(what,"/","\")
	Else
		getpath = Server.MapPath(what)
	End If
End Function

''' <summary>
''' Formats a parseable date as yyyy/MM/dd HH:mm:ss with zero padding. Anything else becomes "-".
''' </summary>
Public Function getdate(what as string) as string
If IsDate(what) Then
	what = Year(what) & "/" & Right("0" & month(what) ,2) & "/" & Right("0" & day(what),2)  & " " & Right("0" & hour(what),2) & ":" & Right("0" & minute(what),2)  & ":" & Right("0" & second(what),2) 
Else
	what = "-"
End If

getdate = what
End Function

''' <summary>
''' Returns -1 instead of redirecting when the token, the cookie level or the stored level does not
''' agree, so callers can test the level without forcing a logout.
''' </summary>
Public Function getlevel() as integer
	Dim whichlevel as integer = -1
	Dim token as string = getcookie("xlaANMadmin","s") & ""
	If token = ConfigurationManager.AppSettings("xlaANMsecurityseed") Then
		Dim mylevel as string = getcookie("xlaANMadmin","lvl")
		
		If mylevel = "" or Not IsNumeric(mylevel) or IsDBNull(mylevel) Then
			whichlevel = -1		
		Else
			' The level counts only where the stored login holds it, as in uservalidate: the browser may change the cookie.
			Dim login as DataRow = storedlogin()
			If Not login Is Nothing AndAlso login.Item("plevel") = Val(mylevel) Then whichlevel = Val(mylevel)
		End If
	
	End If
	
	getlevel = whichlevel
End Function

' The stored login that the xlaANMadmin cookie names (publisherid, usr, pwd), as xlaANMsp_app_login finds it; Nothing when none matches.
Public Function storedlogin() as DataRow
	' Returns Nothing without querying when the token check fails. It reads the connection string
	' from configuration directly, so it works inside Page_Init before connectionstr is set. The
	' data adapter opens and closes the connection itself.
	storedlogin = Nothing
	If isuser() Then
		Dim dt As DataTable = new DataTable()
		Dim myCommand As SqlCommand = New SqlCommand("xlaANMsp_app_login", New SqlConnection(ConfigurationManager.AppSettings("xlaANMconnectionstr")))
		myCommand.CommandType = CommandType.StoredProcedure
		myCommand.Parameters.AddWithValue("@userid", getcookie("xlaANMadmin","publisherid"))
		myCommand.Parameters.AddWithValue("@usr", getcookie("xlaANMadmin","usr"))
		myCommand.Parameters.AddWithValue("@pwd", getcookie("xlaANMadmin","pwd"))
		Dim adpt As SqlDataAdapter = new SqlDataAdapter(myCommand)
		adpt.Fill(dt)
		If dt.Rows.Count > 0 Then storedlogin = dt.Rows(0)
	End If
End Function

''' <summary>
''' Checks only the cookie's numeric level and security token, with no database lookup, unlike
''' getlevel and uservalidate.
''' </summary>
Public Function isloggedin() as boolean
	isloggedin = false
	Dim mylevel as string = getcookie("xlaANMadmin","lvl") 
	Dim token as string = getcookie("xlaANMadmin","s") & ""
		
	If Not mylevel = "" and IsNumeric(mylevel) and token = ConfigurationManager.AppSettings("xlaANMsecurityseed") Then
	   isloggedin = true
	End If
End Function

''' <summary>
''' rating is a total and ratedby is a count. The average is doubled and rounded to the nearest half
''' star, with Math.Round rounding halves to even. For example, 17 over 5 gives an average of 3.4,
''' and Round(6.8) is 7. That odd count adds a half star, leaving 6, so three full stars are placed
''' before it, each with "Rated 3.4".
''' </summary>
Public Function getrating(rating as integer, ratedby as integer) as string
	Dim returnvalue as string = "Not Rated"
	Dim starcounter as integer = 0
	Dim numstars as integer = 0
	Dim imagehtml as string = ""
	Dim x as integer = 0
	Dim realvalue as double = 0
	
	If ratedby > 0 Then

		numstars = Math.Round((rating / ratedby) * 2)
		realvalue = Math.Round(rating / ratedby, 1)
		
		If numstars Mod 2 <> 0 Then
			imagehtml = "<img src=""" & appsettings.applicationurl & "images/halfstar.gif"" border=0 alt=""Rated " &				realvalue & """>"
			numstars = numstars - 1
		End If

		For x = 1 to Int(numstars/2)
			imagehtml = "<img src=""" & appsettings.applicationurl & "images/star.gif"" border=0 alt=""Rated " &				realvalue & """>" & imagehtml
		Next
	
		returnvalue = imagehtml	
	End If
	
	getrating = returnvalue
	
End Function

''' <summary>
''' Each semicolon-separated filter entry is replaced case-insensitively by "****", whatever its
''' length, including inside longer words.
''' </summary>
Public Function dowordfilter(what as string) as string
	Dim wordfilter as string = appsettings.wordfilter
	Dim returnstring as string = what
	Dim arrwordfilter() as string
	Dim x as integer = 0
	
	If wordfilter <> "" Then
		arrwordfilter =Split(wordfilter,";")
		For x = 0 To Ubound(arrwordfilter)
			returnstring  = Replace(returnstring, arrwordfilter(x),"****",1,-1,vbTextCompare)
		Next
	End If
	
	dowordfilter = returnstring 
End Function

''' <summary>
''' Gives the culture's full month name, then day/year. Values that do not parse as dates return
''' "Undefined".
''' </summary>
Public Function revertdate(thisdate as string) as string
	Dim dateisvalid as Boolean = IsDate(thisdate)
	Dim datestring as string = "Undefined"

	If dateisvalid Then
		datestring = MonthName(Month(thisdate), False)
		datestring = datestring & " " & Day(thisdate) & "/" & Year(thisdate)
	End If
	
	revertdate = datestring

End Function

Public Sub checkcp()
	Dim alravio_info as string = ""
	Try
		alravio_info = System.IO.File.ReadAllText(getpath("copyright.txt"))
	Catch
		alravio_info = ""
	End Try 
 
	If alravio_info = "" or InStr(1, alravio_info, "ALRAVIO SOFTWARE", vbTextCompare) = 0 Then
		Response.Write("Absolute News Manager - Copyright(c) ALRAVIO SOFTWARE" &  "<br>" &  "<a href=""http://www.alravio.com"">http://www.alravio.com</a>")
		Response.End()
	End If
End Sub


''' <summary>
''' First tries Directory.CreateDirectory. On failure, it falls back to the
''' Scripting.FileSystemObject COM object, creating the parent folders recursively from the top
''' down. A path with no backslash makes Substring throw, which is caught as a failure. No exception
''' escapes: if both ways fail, a script alert is written to the page.
''' </summary>
Public Sub MyCreateDirectory(ByVal DirectoryPath As String)
        
        Dim DirCreatedOK As Boolean = True

        Try
            ' attempt to create the folder in the standard way
            System.IO.Directory.CreateDirectory(DirectoryPath)
        Catch
            'if an error, flag it
            DirCreatedOK = False
        End Try

        If DirCreatedOK = False Then
            
            Try
                ' Remove any trailing slash on the directory path
                DirectoryPath = DirectoryPath.TrimEnd(New Char() {"\"c})

                'Create a filesystem objedt
                Dim objFSO = Server.CreateObject("Scripting.FileSystemObject")

                    ' Check whether the folder exists.
          	    If Not objFSO.FolderExists(DirectoryPath) Then

            	    ' Split the path into the Foldername, and the Parent path.
            	    Dim lngDivider As Integer = DirectoryPath.LastIndexOf("\")
            	    Dim strFolder As String = DirectoryPath.Substring(lngDivider + 1, DirectoryPath.Length - lngDivider - 1)
            	    Dim strFoldersParent As String = DirectoryPath.Substring(0, lngDivider)
            	    Dim objNewFolder

            	    ' Create the parent folder by recursing
            	    MyCreateDirectory(strFoldersParent)

            	    ' Then create the new folder within the parent
            	    objNewFolder = objFSO.GetFolder(strFoldersParent)
            	    objNewFolder.SubFolders.Add(strFolder)

          		End If

                DirCreatedOK = True
            Catch
                'if an error, flag it
                DirCreatedOK = False
            End Try

        End If

        If DirCreatedOK = False Then
            Response.Write("<script language=Javascript>alert('An error ocurred while trying to create a folder.\nMake sure that the ASPNET and NETWORKSERVICES account have the proper write permissions enabled "  & "');" & "</script>") 
        End If
End Sub


''' <summary>
''' Removes script and style blocks together with their contents, then every remaining tag. HTML
''' entities are left as they are. The text is cut to summarylen and "..." is added, so with
''' summarylen 10, "&lt;p&gt;Hello brave world&lt;/p&gt;" becomes "Hello brav...".
''' </summary>
Public Function autosummary(what as string) as string
	what = Regex.Replace(what, "<(script|style)[^>]*?>(?:.|\n)*?</\s*\1\s*>", "")
	what = Regex.Replace(what, "<(.|\n)*?>", "")
	what = Regex.Replace(what, "</?[a-z][a-z0-9]*[^<>]*>", "")
	
	If Len(what) > appsettings.summarylen  Then
			 what = Left(what, appsettings.summarylen )  & "..."
	End If
	
   	autosummary = what
   
End Function

''' <summary>
''' A base value that is not a date is replaced by todaydatetime. With autoexpdays 7, the result is
''' the date 7 days later, formatted by getdate. With autoexpdays 0 or less, the result is "-".
''' </summary>
Public Function autoexpiredate(what as string) as string	
	If NOT IsDate(what) Then
		what = todaydatetime
	End If
	Dim expdate as string = ""
	If appsettings.autoexpdays > 0 Then
		expdate  = Dateadd("d",appsettings.autoexpdays ,CDate(what))		
		expdate = getdate(expdate)	
	Else
		expdate = "-"
	End if
	
	autoexpiredate = expdate 	
	
End Function

Public Function dohtml(what as string) as string
	dohtml = Server.HtmlEncode(what)
End function

Public Sub checkprotection()
	Dim thisrefer as string = LCase(Request.ServerVariables("HTTP_REFERER"))
	Dim arrurls() 
	Dim item as integer = 0
	Dim matchfound as boolean 
	
	If appsettings.zoneprotection <> "any" and InStr(1, thisrefer, appsettings.applicationurl, vbTextCompare) = 0 and thisrefer <> "" Then
		
		arrurls = split(LCase(appsettings.specialurls),";")
		matchfound = false
		For item = 0 To UBound(arrurls)
			If Len(arrurls(item)) > 5 Then
				If InStr(arrurls(item), "http://") = 0 Then
					arrurls(item) = "http://" & arrurls(item)
				End If
				If InStr(thisrefer, arrurls(item)) = 1 Then
					matchfound = true
					Exit For 
				End If
			End If
		Next
	
		If appsettings.zoneprotection = "restricted" And matchfound = false Then
			Response.End()
		End If
		
		If appsettings.zoneprotection = "banned" And matchfound =true Then

			Response.End()
		End If
		
	End If

End Sub

''' <summary>
''' Caches the output on the server for w seconds, with a separate copy for each combination of
''' parameters. A w of 0 or less leaves caching unchanged.
''' </summary>
Public Sub applycache(w as integer)
	If w > 0 Then
		response.cache.setexpires(System.DateTime.now().addseconds(w))
		response.cache.setcacheability(system.web.httpcacheability.server)
		response.cache.setvaliduntilexpires(true)
		response.cache.VaryByParams("*") = True
	End If
End Sub

''' <summary>
''' Request(what) looks in the query string, form, cookies and server variables. A missing value
''' becomes "" before depure strips it.
''' </summary>
Public Function req(what as string) as string
	Dim tmp as string = Request(what) & ""
	tmp = depure(tmp)
	req = tmp
End Function

''' <summary>
''' Strips the listed characters and words and doubles single quotes. Dots and dashes go too, so
''' "3.5" becomes "35" and "a-b.c" becomes "abc". The words "script", "eclare" and "object" are
''' removed case-insensitively in a single pass.
''' </summary>
Public Function depure(what as string)  as string
	 what = Trim(what)
  	 what = replace(what, "<", "")
  	 what = replace(what, ">", "")
  	 what = replace(what, "(", "")
  	 what = replace(what, ")", "")
  	 what = replace(what, Chr(13)& Chr(10), "")
  	 what = replace(what, "-", "")
  	 what = replace(what, "*", "")
  	 what = replace(what, "@", "")
  	 what = replace(what, "%", "")
  	 what = replace(what, "?", "")
  	 what = replace(what, ".", "")
  	 what = replace(what, "/", "")
	 what = replace(what, "\", "")
  	 what = replace(what, "=", "")
  	 what = replace(what, Chr(34), "")
  	 what = replace(what, vbLf, "")
  	 what = replace(what, vbCr, "")
  	 what = replace(what, "'", "''")
  	 what = replace(what, Chr(43), "")
  	 what = replace(what, "script", "", 1, -1, vbTextCompare)
  	 what = replace(what, "eclare", "", 1, -1, vbTextCompare)
  	 what = replace(what, "object", "", 1, -1, vbTextCompare)
	 depure = what
End Function

''' <summary>
''' Request.QueryString.ToString() returns the URL-encoded form, where "&lt;" appears as "%3c". The
''' decoded copy is appended so encoded input is caught as well. Any "&lt;", "&gt;" or "script" ends
''' the response with a message.
''' </summary>
Public Sub xsscheck()
	Dim myinput as string
	Dim myinput1 as string
	Dim blockit as boolean = false
	myinput = Request.QueryString.ToString() & Request.Form.ToString()
	myinput1 = Server.UrlDecode(myinput)
	myinput = myinput & myinput1

		 
		 If(0 < InStr(1,myinput,"<",vbTextCompare) or 0 < InStr(1, myinput,">",vbTextCompare) or  0 < InStr(1, myinput , "script", vbTextCompare )) Then 
  				response.write("//XSS Attempt - Request Blocked")
  				response.end()
 		 End If 

End Sub

''' <summary>
''' Backslashes are escaped first so the backslashes added later are not doubled. CRLF is handled
''' before lone LF and CR so one line break becomes one "\n". Escaping "/" keeps "&lt;/script&gt;"
''' from closing a script block, and "It's" becomes "It\'s".
''' </summary>
Public Function jsformat(msg as string) as string
		Dim s as string = msg

		s = replace(s, "\", "\\")
		s = replace(s, "'", "\'")
   		s = replace(s, Chr(13) & chr(10), "\n")
   		s = replace(s, chr(10), "\n")
   		s = replace(s, Chr(13), "\n")   	
		s = replace(s, "/", "\/")
   		s = replace(s, Chr(34), "\" &  Chr(34)) 
			 
		jsformat = s
End Function

''' <summary>
''' Compares only the cookie token with the configured security seed.
''' </summary>
Public Function isuser() as boolean
Dim token as string = getcookie("xlaANMadmin","s") 

	    If ( token = ConfigurationManager.AppSettings("xlaANMsecurityseed") ) Then 
			isuser=true
			else 
			isuser=false
		end if

End Function

''' <summary>
''' Doubles single quotes first, then strips characters. Unlike depure, it keeps single "-", ".",
''' "/" and "=" and removes only "--", so "a--b" becomes "ab" while "a-b" stays.
''' </summary>
Public Function sanitize(what as string) as string
	what = Replace(what, "'", "''")
  	 what = Replace(what, "<", "")
  	 what = Replace(what, ">", "")
  	 what = Replace(what, "(", "")
  	 what = Replace(what, ")", "")
  	 what = Replace(what, Chr(13)& Chr(10), "")
  	 what = Replace(what, "--", "")
  	 what = Replace(what, "*", "")
  	 what = Replace(what, "@", "")
  	 what = Replace(what, "%", "")
  	 what = Replace(what, Chr(34), "")
  	 what = Replace(what, vbLf, "")
  	 what = Replace(what, vbCr, "")
  	 what = replace(what, "script", "", 1, -1, vbTextCompare)
  	 what = replace(what, "iframe", "", 1, -1, vbTextCompare)
	 
	sanitize = what
End Function

''' <summary>
''' A derived page that overrides this method must call it, or the labels, usrid, usrpermissions and
''' connectionstr stay unset.
''' </summary>
Public Overridable sub Page_Init()
		whichlevel(0) = "Publisher"
		whichlevel(1) = "Editor"
		whichlevel(2) = "Administrator"
		whichstatus(1) ="Publish"
		whichstatus(2) ="Pending"
		whichstatus(3) ="Expired"
		whichstatus(4) ="Archived"
		
		usrid = getcookie("xlaANMadmin","publisherid")
		' The stored login's permissions, not the cookie's: the browser may change the cookie.
		Dim login as DataRow = storedlogin()
		If Not login Is Nothing Then usrpermissions = login.Item("permissions")
		
		connectionstr = ConfigurationManager.AppSettings("xlaANMconnectionstr")
		
		' Falls back to "articles/" when the articles folder setting is missing.
		If articlesfolder = "" Then
			articlesfolder = "articles/"
		End If

End Sub

End Class
