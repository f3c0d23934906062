' Holds each application setting as a public field that XmlSerializer maps to an element of
' alravio.config, so AppConfiguration can load or save the whole set in one call. The initial
' values act as defaults for elements missing from the file, because the serializer constructs the
' object before assigning what it reads.
Imports System

''' <summary>
''' Renaming or removing a public field changes the XML element name, so existing files would no
''' longer fill that setting.
''' </summary>
Public Class AppConfigurationData
  Public applicationurl As String = ""
  Public license As String = ""
  Public siteurl As String = ""
  Public xla_id As String = ""
  Public charset As String = "iso-8859-1"
  ''' <summary>
  ''' Most switches are strings rather than Booleans, so the values they accept are decided by the
  ''' code that reads them.
  ''' </summary>
  Public onlyadmins As String = ""
  Public pblaccess As String = ""
  Public pblusers As String = ""
  Public edtaccess As String = ""
  Public edtsearch As String = ""
  Public openfilesnew As String = ""
  Public emailsubject As String = ""
  Public norelated As String = ""
  Public relatedsummary As String = ""
  Public relateboth As String = ""
  Public readmore As String = ""
  Public rssenabled As String = ""
  Public rssarticle As String = ""
  Public rssdays As Integer = 0
  Public rsslastarticles As Integer = 0
  Public rssdesc As String = ""
  Public sitename As String = ""
  Public openexternal As String = ""
  Public mailadmin As String = ""
  Public sendername As String = ""
  Public smtpserver As String = ""
  Public includesubzones As String = ""
  Public defaulteditor As String = "html"
  Public zoneprotection As String = "any"
  Public specialurls As String = ""
  Public notifyeditor As String = ""
  Public notifyadmin As String = ""
  Public notifynew As String = ""
  Public notifymodified As String = ""
  Public zonecachetime As Integer = 5
  Public articlecachetime As Integer = 30
  Public aigurl As String = ""
  Public archiveenabled As String = ""
  Public relatedheadlinedate As String = ""
  Public archivedays As Integer = 0
  Public archiveaccess As String = ""
  Public notifysubject As String = ""
  Public emailsignature As String = ""
  Public sendbyemailmsg As String = ""
  Public nonewsmessage As String = ""
  Public timeoffset As Integer = 0
  Public externalcss As String = ""
  Public abmurl As String = ""
  Public abmzones As String = ""
  Public flashplayercode As String = ""
  Public audioplayercode As String = ""
  Public videoplayercode As String = ""
  Public securedips As String = ""
  ''' <summary>
  ''' Stored as a string with default "0", unlike the other day counts, which are Integers.
  ''' </summary>
  Public purgedays As String = "0"
  Public topbadge As String = ""
  Public badge1 As String = ""
  Public badge2 As String = ""
  Public badge3 As String = ""
  Public badge4 As String = ""
  Public topbanner As String = ""
  Public bottombanner As String = ""
  Public pageralign As String = ""
  Public summarylen As Integer = 500
  Public autoexpdays As Integer = 30
  Public adminlink As String = ""
  Public publicfrontend As String = ""
  Public wordfilter As String = ""
End Class
