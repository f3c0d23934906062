' Reads and writes the application's settings as an XML-serialized AppConfigurationData file named
' alravio.config, and keeps the deserialized object in the ASP.NET cache. Settings returns the
' cached copy, or loads the file and caches it. SaveSettings clears the cache entry and then
' writes the file. Both work out the file path the same way: from the xlaANMphysicalpath app
' setting, falling back to the site folder. Both also need a current HttpContext.
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System
Imports System.Configuration
Imports System.IO
Imports System.Xml.Serialization


'Configuration class
Public Class AppConfiguration

  ''' <summary>
  ''' Served from the cache when present; otherwise alravio.config is loaded and cached until the
  ''' file changes or 60 minutes pass unused.
  ''' </summary>
  Public Shared ReadOnly Property Settings() As AppConfigurationData
    Get
      Dim webContext As HttpContext = HttpContext.Current
      Dim webCache As Cache = webContext.Cache
      ' The cache key joins a fixed prefix with the xlaANMsecurityseed app setting, so Settings,
      ' resetcache and the insert below must build it identically, or entries will be missed.
      Dim config As AppConfigurationData = CType(webCache("xlaANMconfig" & ConfigurationManager.AppSettings("xlaANMsecurityseed")), AppConfigurationData)
      If config Is Nothing Then
        Dim physicalPath As String = ""
        ' A configured folder is used only when its value is longer than two characters, so
        ' D:\site becomes D:\site\alravio.config.
        If Len(ConfigurationManager.AppSettings("xlaANMphysicalpath")) > 2 Then
          physicalPath = ConfigurationManager.AppSettings("xlaANMphysicalpath")
          If Not physicalPath.EndsWith("\") Then physicalPath &= "\"
          physicalPath &= "alravio.config"
        End If
        ' Falls back to alravio.config relative to the current request when no folder is
        ' configured or the file does not exist there.
        If physicalPath = "" Or Not File.Exists(physicalPath) Then physicalPath = webContext.Server.MapPath("alravio.config")
        config = LoadSettings(physicalPath)
        webCache.Insert("xlaANMconfig" & ConfigurationManager.AppSettings("xlaANMsecurityseed"), _
         config, New CacheDependency(physicalPath), System.Web.Caching.Cache.NoAbsoluteExpiration, _
         TimeSpan.FromMinutes(60))
      End If

      Return config
    End Get
  End Property

  Private Shared Function LoadSettings(ByVal filename As String) As AppConfigurationData
    Dim reader As StreamReader = File.OpenText(filename)
    Dim xms As XmlSerializer = New XmlSerializer(GetType(AppConfigurationData))
    Dim conf As Object
    Try
      conf = xms.Deserialize(reader)
    Finally
      reader.Close()
    End Try

    Return conf
  End Function

  Public Shared Function SaveSettings(ByVal data As AppConfigurationData) As String
    Dim ret As String = ""
    Dim webContext As HttpContext = HttpContext.Current
    ' Clearing the cached entry first makes the next Settings call reload the file from disk.
    resetcache()
    Dim physicalPath As String = ""
    Dim xms As XmlSerializer = New XmlSerializer(GetType(AppConfigurationData))
    If Len(ConfigurationManager.AppSettings("xlaANMphysicalpath")) > 2 Then
      physicalPath = ConfigurationManager.AppSettings("xlaANMphysicalpath")
      If Not physicalPath.EndsWith("\") Then physicalPath &= "\"
      physicalPath &= "alravio.config"
    End If
    If physicalPath = "" Or Not File.Exists(physicalPath) Then physicalPath = webContext.Server.MapPath("alravio.config")
    Try
      Dim writer As StreamWriter = File.CreateText(physicalPath)
      xms.Serialize(writer, data)
      ret = ""

      writer.Close()

    Catch
      Dim writer As StringWriter = New StringWriter()
      xms.Serialize(writer, data)
      ret = writer.ToString()
      writer.Close()
    End Try
    Return ret
  End Function

  Public Shared Sub resetcache()
    Dim webContext As HttpContext = HttpContext.Current
    webContext.Cache.Remove("xlaANMconfig" & ConfigurationManager.AppSettings("xlaANMsecurityseed"))
  End Sub

End Class
