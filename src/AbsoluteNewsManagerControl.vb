' Base user control that reads settings from the app config, works out the current time shifted by
' a configured number of minutes, and builds image URLs. Each image helper maps a relative path to
' disk through getpath, checks that the file exists, and returns a URL under applicationurl, or a
' fallback when the file is missing or the check throws.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports Microsoft.VisualBasic
Public Class AbsoluteNewsManagerControl
	Inherits UserControl

    Public connectionstr As String = System.Configuration.ConfigurationManager.AppSettings("xlaANMconnectionstr")
    Public articlesfolder As string = System.Configuration.ConfigurationManager.AppSettings("xlaANMarticlesfolder")
    Public appsettings as AppConfigurationData = AppConfiguration.Settings
    ''' <summary>
    ''' Field initializers run in declaration order, so appsettings must be assigned above this line
    ''' because dateoffset reads it.
    ''' </summary>
    Public newnow As String = dateoffset(Now)
    ''' <summary>
    ''' Right("0" &amp; n, 2) pads to two digits: month 3 becomes "03", while 12 stays "12".
    ''' </summary>
    Public todaydate As String = Year(newnow) & "/" & Right("0" & Month(newnow), 2) & "/" & Right("0" & Day(newnow), 2)
    Public todaydatetime As String = Year(newnow) & "/" & Right("0" & Month(newnow), 2) & "/" & Right("0" & Day(newnow), 2) & " " & Right("0" & Hour(newnow), 2) & ":" & Right("0" & Minute(newnow), 2)

    Public Function dateoffset(what As string) As string
        ' "n" adds minutes, so an offset of 60 shifts the time forward one hour.
        dateoffset = DateAdd("n",appsettings.timeoffset,what)
    End Function

    Public Function getpath(what As String) As String
        If System.Configuration.ConfigurationManager.AppSettings("xlaANMphysicalpath") <> "" Then
            ' The configured root is joined with no separator added: "publishers/5.gif" becomes
            ' root & "publishers\5.gif".
            getpath = System.Configuration.ConfigurationManager.AppSettings("xlaANMphysicalpath") & replace(what,"/","\")
        Else
            getpath = Server.MapPath(what)
        End If
    End Function

    Public Function getpublisherphoto(publisherid as string) As string
        dim publisherfile as string = publisherid & ".gif"
        try
            if System.IO.File.Exists(getpath("publishers/" & publisherfile)) then
                getpublisherphoto = appsettings.applicationurl & "publishers/" & publisherfile
            else
                ' Publishers always get an image.
                getpublisherphoto = appsettings.applicationurl & "publishers/default.gif"
            end if
        catch
            getpublisherphoto = appsettings.applicationurl & "publishers/default.gif"
        end try
    End Function

    Public Function getthumbnailfile(articleid as string) As string
        dim thumbnailfile as string = articleid & ".gif"
        try
            if System.IO.File.Exists(getpath("thumbnails/" & thumbnailfile)) then
                getthumbnailfile = appsettings.applicationurl & "thumbnails/" & thumbnailfile
            else
                ' An empty string means the article has no thumbnail.
                getthumbnailfile = ""
            end if
        catch
            getthumbnailfile = ""
        end try
    End Function

    Public Function getzonetn(zoneid as string) As string
        ' The "Z" prefix keeps zone 4's "Z4.gif" apart from article 4's "4.gif" in the same
        ' folder.
        dim thumbnailfile as string = "Z" & zoneid & ".gif"
        try
            if System.IO.File.Exists(getpath("thumbnails/" & thumbnailfile)) then
                getzonetn = appsettings.applicationurl & "thumbnails/" & thumbnailfile
            else
                getzonetn = ""
            end if
        catch
            getzonetn = ""
        end try
    End Function

End Class
