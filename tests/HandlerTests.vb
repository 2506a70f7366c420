Imports Xunit

Public Class HandlerTests

    <Theory>
    <InlineData("Accidents.ashx")>
    <InlineData("CCTVFile.ashx")>
    <InlineData("HotlineFile.ashx")>
    <InlineData("NearHotline.ashx")>
    <InlineData("PriorityFile.ashx")>
    Public Sub EachHandlerAsksForActionAndId(handler As String)
        ' Every handler must answer in plain text, not fail, when action is missing, and when
        ' BY_ID lacks its id.
        Assert.Equal("action is required", GetText(handler))
        Assert.Equal("missing_parameter", GetText(handler & "?action=BY_ID"))
    End Sub

End Class
