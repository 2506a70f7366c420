Imports Xunit

''' <summary>
''' Drives the data handlers over HTTP with the Site module's GetText, PostForm and Rows, and checks
''' each text answer or JSON row.
''' </summary>
Public Class DataTests

    ' A models= array: each record's code, and every other field named after the record's word.
    Private Shared Function Models(fields As String(), ParamArray records As String()) As String
        Dim items As New List(Of String)
        ' Records come in pairs of code and word: Models({"PRIO_CODE","PRIO_DESC"}, "A1", "north")
        ' gives [{"PRIO_CODE":"A1","PRIO_DESC":"north PRIO_DESC"}], escaped by Q for the query
        ' string.
        For i = 0 To records.Length - 1 Step 2
            Dim pairs As New List(Of String) From {$"""{fields(0)}"":""{records(i)}"""}
            For Each field In fields.Skip(1)
                pairs.Add($"""{field}"":""{records(i + 1)} {field}""")
            Next
            items.Add("{" & String.Join(",", pairs) & "}")
        Next
        Return Q("[" & String.Join(",", items) & "]")
    End Function

    ' A grid= array of hotline codes.
    Private Shared Function Grid(ParamArray codes As String()) As String
        ' Left unescaped, since PostForm sends it as form content, which encodes it.
        Return "[" & String.Join(",", codes.Select(Function(c) $"{{""HOTLINE_CODE"":""{c}""}}")) & "]"
    End Function

    <Theory>
    <InlineData("CCTVFile.ashx", "CCTV_CODE", "CCTV_DESCRIPTION", "REMARKS")>
    <InlineData("HotlineFile.ashx", "HOTLINE_CODE", "HOTLINE_DESCRIPTION", "HOTLINE_TYPE", "HOTLINE_NUMBER")>
    <InlineData("PriorityFile.ashx", "PRIO_CODE", "PRIO_DESC")>
    Public Sub FileSavesReadsUpdatesAndDeletes(handler As String, ParamArray fields As String())
        Dim code = fields(0)
        Assert.Equal("saved", GetText($"{handler}?action=SAVE&models={Models(fields, "A1", "north", "B1", "south")}"))
        ' ALL must list the codes in the order A1, B1.
        Assert.Equal({"A1", "B1"}, Rows($"{handler}?action=ALL").Select(Function(r) r(code)))

        Dim a = Assert.Single(Rows($"{handler}?action=BY_ID&id=A1"))
        Assert.Equal("north " & fields(1), a(fields(1)))
        ' FILTER by the word south must find only B1, whose non-code fields all begin with it.
        Assert.Equal("B1", Assert.Single(Rows($"{handler}?action=FILTER&id=south")) (code))

        Assert.Equal("updated", GetText($"{handler}?action=UPDATE&models={Models(fields, "A1", "east")}"))
        ' UPDATE keys on A1 and rewrites the other fields, so the last one now reads east plus its
        ' name.
        Assert.Equal("east " & fields.Last(), Assert.Single(Rows($"{handler}?action=BY_ID&id=A1"))(fields.Last()))

        ' The word is empty here, as DELETE is expected to go by the code alone.
        Assert.Equal("deleted", GetText($"{handler}?action=DELETE&models={Models(fields, "A1", "")}"))
        Assert.Empty(Rows($"{handler}?action=BY_ID&id=A1"))
        Assert.Equal("B1", Assert.Single(Rows($"{handler}?action=ALL"))(code))

        ' Saving the remaining B1 again must fail with the database's duplicate-key message,
        ' passed back after "error: ".
        Assert.StartsWith("error: Duplicate entry 'B1'", GetText($"{handler}?action=SAVE&models={Models(fields, "B1", "again")}"))
    End Sub

    <Fact>
    Public Sub NearHotlinesAreReplacedPerCamera()
        Dim fields = {"HOTLINE_CODE", "HOTLINE_DESCRIPTION", "HOTLINE_TYPE", "HOTLINE_NUMBER"}
        ' N1 and N3 share a type, fire HOTLINE_TYPE, so the type filter below can tell N2 apart.
        GetText("HotlineFile.ashx?action=SAVE&models=" & Models(fields, "N1", "fire", "N2", "police", "N3", "fire"))

        Assert.Equal("saved", PostForm("NearHotline.ashx?action=SAVE&id=CAM1", "grid", Grid("N1", "N2")))
        Dim near = Rows("NearHotline.ashx?action=BY_ID&id=CAM1")
        Assert.Equal({"N1", "N2"}, near.Select(Function(r) r("HOTLINE_CODE")))
        Assert.Equal("police HOTLINE_DESCRIPTION", near(1)("HOTLINE_DESCRIPTION"))
        Assert.Equal("N2", Assert.Single(Rows("NearHotline.ashx?action=BY_ID&id=CAM1&type=police%20HOTLINE_TYPE"))("HOTLINE_CODE"))

        ' A second SAVE for CAM1 replaces its list rather than adding to it.
        Assert.Equal("saved", PostForm("NearHotline.ashx?action=SAVE&id=CAM1", "grid", Grid("N3")))
        Assert.Equal("N3", Assert.Single(Rows("NearHotline.ashx?action=BY_ID&id=CAM1"))("HOTLINE_CODE"))

        Assert.StartsWith("error: Duplicate entry", PostForm("NearHotline.ashx?action=SAVE&id=CAM1", "grid", Grid("N1", "N1")))
        ' The failed save with N1 twice must leave the earlier list untouched.
        Assert.Equal("N3", Assert.Single(Rows("NearHotline.ashx?action=BY_ID&id=CAM1"))("HOTLINE_CODE"))
    End Sub

    <Fact>
    Public Sub AccidentIsReportedReceivedAndAnswered()
        Dim image = New String("Q"c, 3000) & "+/8="
        ' The image is 3004 characters long and goes into the query string unescaped; only the
        ' date goes through Q.
        Assert.Equal("saved", GetText($"Accidents.ashx?action=SAVE&CCTV_CODE=CAM1&REFNO=R1&PRIORITY=HIGH&TRANDATE={Q("2026-12-01 10:30:00")}&BASE64={image}&STATUS=PENDING"))

        Dim pending = Assert.Single(Rows("Accidents.ashx?action=BY_STATUS&id=PENDING"))
        Assert.Equal(image, pending("BASE64"))
        Assert.Equal("2026-12-01T10:30:00", pending("TRANDATE"))
        ' Reading by status marks the accident RECEIVED, so a second read finds nothing pending.
        Assert.Empty(Rows("Accidents.ashx?action=BY_STATUS&id=PENDING"))
        Assert.Equal("RECEIVED", Assert.Single(Rows("Accidents.ashx?action=BY_ID&id=R1"))("STATUS"))

        Assert.Equal("saved", PostForm("Accidents.ashx?action=UPDATE_STATUS", "REFNO", "R1", "STATUS", "RESPONDED", "REMARKS", "unit sent", "HOTLINE", "N1"))
        Assert.Equal("saved", PostForm("Accidents.ashx?action=UPDATE_ASSESSMENT", "REFNO", "R1", "POSTASSESSMENT", "minor"))
        Dim answered = Assert.Single(Rows("Accidents.ashx?action=ALL"))
        Assert.Equal({"RESPONDED", "unit sent", "N1", "minor"}, {answered("STATUS"), answered("REMARKS"), answered("HOTLINE"), answered("POSTASSESSMENT")})
        ' The response date depends on the clock, so only its presence is checked.
        Assert.NotEqual("", answered("RESPONSEDATE"))
    End Sub

End Class
