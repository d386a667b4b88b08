Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Math
Imports System.Web.Mail
Imports Microsoft.VisualBasic

Public Class ClientUtils

	''' <summary>
	''' objPage is late-bound. Any failure, such as an object with no Response, is ignored, and the
	''' script closes the top-level browser window.
	''' </summary>
	Public Function CloseThisWindow(ByVal objPage)

		Try
			objPage.Response.Write("<script>top.window.close();</script>")
		Catch
		End Try

	End Function

End Class
