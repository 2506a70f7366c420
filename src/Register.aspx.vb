Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web

Public Class Register
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim returnUrl As String = Request.QueryString("ReturnUrl")
        ' Only a local return address becomes the continue target; anything else leaves it empty.
        If IsLocalUrl(returnUrl) Then
            RegisterUser.ContinueDestinationPageUrl = returnUrl
        Else
            RegisterUser.ContinueDestinationPageUrl = String.Empty
        End If
    End Sub

    Private Shared Function IsLocalUrl(ByVal url As String) As Boolean
        If String.IsNullOrEmpty(url) Then
            Return False
        End If
        If url(0) = "/"c Then
            Return url.Length = 1 OrElse (url(1) <> "/"c AndAlso url(1) <> "\"c)
        End If
        Return url.Length > 1 AndAlso url(0) = "~"c AndAlso url(1) = "/"c
    End Function

    Protected Sub RegisterUser_CreatedUser(sender As Object, e As EventArgs) Handles RegisterUser.CreatedUser
        ' Signs the new user in with a cookie that ends with the browser session.
        FormsAuthentication.SetAuthCookie(RegisterUser.UserName, createPersistentCookie:=False)

        Dim continueUrl As String = RegisterUser.ContinueDestinationPageUrl
        ' Checks the target again before redirecting, and falls back to the app root "~/".
        If Not IsLocalUrl(continueUrl) Then
            continueUrl = "~/"
        End If
        Response.Redirect(continueUrl)
    End Sub

End Class
