Imports System.Net.Http
Imports Xunit

Public Class PageTests

    ''' <summary>
    ''' A fresh name each run, u and ten hex digits, so Register never meets an existing user.
    ''' </summary>
    Private Shared Function NewUser() As String
        Return "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Private Shared Function Register(visitor As Browser, user As String, password As String, Optional returnUrl As String = "") As HttpResponseMessage
        ' Submit opens the page first and posts its hidden fields back; each field here is matched
        ' by the end of its control name.
        Return visitor.Submit("Register.aspx?ReturnUrl=" & Q(returnUrl), "UserName", user, "Password", password, "ConfirmPassword", password, "StepNextButtonButton", "Create User")
    End Function

    Private Shared Function LogIn(visitor As Browser, user As String, password As String) As HttpResponseMessage
        Return visitor.Submit("Login.aspx?ReturnUrl=%2fAbout.aspx", "UserName", user, "Password", password, "LoginButton", "Log In")
    End Function

    <Fact>
    Public Sub PlainPagesOpenInTheLayout()
        Dim home = New Browser().Html("Default.aspx")
        ' The home page's form posts back to itself.
        Assert.Contains("<form method=""post"" action=""Default.aspx"" id=""form1"">", home)

        Dim about = New Browser().Html("About.aspx")
        Assert.Contains("<h2>About</h2>", about)
        Assert.Contains("<a href=""Login.aspx"">Log In</a>", about)
        Assert.Contains("href=""Default.aspx"">Home</a>", about)
        Assert.Contains("href=""About.aspx"">About</a>", about)
    End Sub

    <Fact>
    Public Sub RegisterSignsInAndReturnsOnlyToLocalPages()
        Dim visitor As New Browser()
        Dim user = NewUser()
        Dim created = Register(visitor, user, "secret1", "/About.aspx")
        ' Browser follows no redirect, so Location shows where registration sends the new user.
        Assert.Equal("/About.aspx", created.Headers.Location.OriginalString)
        Dim about = visitor.Html("About.aspx")
        ' The new user is signed in at once: the layout shows the name and Log Out.
        Assert.Contains($"<span>{user}</span>", about)
        Assert.Contains(">Log Out</a>", about)

        ' A protocol-relative ReturnUrl leads off the site, so the redirect falls back to the
        ' root.
        Assert.Equal("/", Register(New Browser(), NewUser(), "secret1", "//elsewhere.example").Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub LoginTakesTheRightPasswordOnly()
        Dim user = NewUser()
        Register(New Browser(), user, "secret1")

        Assert.Contains("href=""Register.aspx?ReturnUrl=%2fAbout.aspx""", New Browser().Html("Login.aspx?ReturnUrl=%2fAbout.aspx"))
        ' A refused login answers with the page itself, so there is no Location.
        Assert.Null(LogIn(New Browser(), user, "wrong-password").Headers.Location)
        Assert.Equal("/About.aspx", LogIn(New Browser(), user, "secret1").Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub ChangePasswordIsForSignedInUsers()
        ' Anonymous visitors are redirected to Login with this page as ReturnUrl.
        Assert.Contains("/Login.aspx?ReturnUrl=%2fChangePassword.aspx", New Browser().Open("ChangePassword.aspx").Headers.Location.OriginalString)

        Dim visitor As New Browser()
        Dim user = NewUser()
        Register(visitor, user, "secret1")
        Dim changed = visitor.Submit("ChangePassword.aspx", "CurrentPassword", "secret1", "NewPassword", "secret2", "ConfirmNewPassword", "secret2", "ChangePasswordPushButton", "Change Password")
        ' Continue sits on the page the change returned, so that page, not a fresh GET, is posted
        ' back.
        Dim done = visitor.PostBack("ChangePassword.aspx", changed.Content.ReadAsStringAsync().Result, "ContinuePushButton", "Continue")
        Assert.Equal("/ChangePasswordSuccess.aspx", done.Headers.Location.OriginalString)
        Assert.Contains("Your password has been changed successfully.", visitor.Html("ChangePasswordSuccess.aspx"))

        ' Only the new password logs in afterwards.
        Assert.Null(LogIn(New Browser(), user, "secret1").Headers.Location)
        Assert.NotNull(LogIn(New Browser(), user, "secret2").Headers.Location)
    End Sub

End Class
