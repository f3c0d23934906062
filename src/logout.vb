' The page that uservalidate and ipvalidate send the browser to: it signs the user out.
Public Class logout : Inherits AbsoluteNewsManager

Sub Page_Load()
	removecookie("xlaANMadmin")
End Sub

End Class
