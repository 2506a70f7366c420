Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Public Class Accidents
    Implements System.Web.IHttpHandler
    Dim jss As New JavaScriptSerializer()
    Dim output As New clsResultData
    Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Dim result As New DataTable

        ' A missing action ends the response with plain text; Response.End stops the request here,
        ' so nothing below runs.
        If context.Request.QueryString("action") = Nothing Then
            context.Response.Write("action is required")
            context.Response.End()
        End If

        Dim action As String = context.Request.QueryString("action")
        ' Only ALL, BY_STATUS and BY_ID fill result. The three write actions send their own text
        ' reply and end the response, so the JSON lines below never run for them. An unrecognized
        ' action leaves result as the empty table created above.
        Select Case action
            Case "ALL"
                result = SearchAll(context)
            ' Both cases share one lookup: the procedure gets the action name itself, which tells
            ' a status search from an id search, and gets id as the criteria.
            Case "BY_STATUS", "BY_ID"
                result = SearchByID(context)
            Case "SAVE"
                SaveRecord(context)
            Case "UPDATE_STATUS"
                UpdateStatus(context)
            Case "UPDATE_ASSESSMENT"
                UpdateAssessment(context)
        End Select
        context.Response.ContentType = "application/json"
        context.Response.StatusCode = 200
        context.Response.Write(clsGlobal.DataTable2JSON(result))
    End Sub

    ''' <summary>
    ''' Reads rows for the action and id pair through usp_accident. A missing id ends the response
    ''' with missing_parameter instead.
    ''' </summary>
    Public Function SearchByID(ByVal context As HttpContext) As DataTable
        Dim dt As New DataTable
        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using cn As New SqlConnection(MainDSN())
                cn.Open()
                Using cmd As New SqlCommand("[usp_accident]", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@action", context.Request.QueryString("action"))
                    cmd.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))
                    dt.Load(cmd.ExecuteReader)
                End Using

                ' Fetching PENDING by status also marks each fetched record RECEIVED. The table
                ' was loaded before these updates, so the caller still sees PENDING in the
                ' returned rows. The WHERE on PENDING leaves a record alone if its status changed
                ' after the read. Example: three pending rows give three single-row updates on the
                ' same open connection.
                If context.Request.QueryString("id") = "PENDING" And context.Request.QueryString("action") = "BY_STATUS" Then
                    For Each row As DataRow In dt.Rows
                        Using cmd As New SqlCommand("UPDATE ACCIDENTS SET [STATUS] = 'RECEIVED' WHERE [STATUS] = 'PENDING' AND REFNO = @REFNO", cn)
                            cmd.CommandType = CommandType.Text
                            cmd.Parameters.AddWithValue("@REFNO", row("REFNO"))
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End If

            End Using
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Passes the fixed action ALL to usp_accident, so the result doesn't depend on query values.
    ''' </summary>
    Public Function SearchAll(ByVal context As HttpContext) As DataTable

        Using cn As New SqlConnection(MainDSN())
            cn.Open()
            Using cmd As New SqlCommand("[usp_accident]", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@action", "ALL")
                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader)
                ' Returning inside the Using blocks still disposes the command and connection, and
                ' the loaded table keeps its rows.
                Return dt
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Creates a record from query-string values, with POSTINGDATE set to the server's current
    ''' time.
    ''' </summary>
    Public Sub SaveRecord(ByVal context As HttpContext)
        Try
            Using cn As New SqlConnection(MainDSN())
                cn.Open()
                Using cmd As New SqlCommand("[usp_accident_create]", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CCTV_CODE", context.Request.QueryString("CCTV_CODE"))
                    cmd.Parameters.AddWithValue("@REFNO", context.Request.QueryString("REFNO"))
                    cmd.Parameters.AddWithValue("@PRIORITY", context.Request.QueryString("PRIORITY"))
                    cmd.Parameters.AddWithValue("@TRANDATE", context.Request.QueryString("TRANDATE"))
                    ' URL decoding turns '+' into a space, and base64 text uses '+', so spaces are
                    ' turned back. A missing BASE64 stays Nothing through the ?. operator.
                    cmd.Parameters.AddWithValue("@BASE64", context.Request.QueryString("BASE64")?.Replace(" ", "+"))
                    cmd.Parameters.AddWithValue("@STATUS", context.Request.QueryString("STATUS"))
                    cmd.Parameters.AddWithValue("@POSTINGDATE", Date.Now)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            context.Response.Write("saved")
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
        End Try
        ' Ending here keeps ProcessRequest from appending JSON after the saved or error text.
        context.Response.End()
    End Sub

    ''' <summary>
    ''' Unlike SaveRecord, reads its fields from the posted form body, and stamps RESPONSEDATE with
    ''' server time.
    ''' </summary>
    Public Sub UpdateStatus(ByVal context As HttpContext)
        Try
            Using cn As New SqlConnection(MainDSN())
                cn.Open()
                Using cmd As New SqlCommand("[usp_accident_update]", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@REFNO", context.Request.Form.Item("REFNO"))
                    cmd.Parameters.AddWithValue("@STATUS", context.Request.Form.Item("STATUS"))
                    cmd.Parameters.AddWithValue("@REMARKS", context.Request.Form.Item("REMARKS"))
                    cmd.Parameters.AddWithValue("@HOTLINE", context.Request.Form.Item("HOTLINE"))
                    cmd.Parameters.AddWithValue("@RESPONSEDATE", DateTime.Now)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            context.Response.Write("saved")
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
        End Try
        context.Response.End()
    End Sub

    Public Sub UpdateAssessment(ByVal context As HttpContext)
        Try
            Using cn As New SqlConnection(MainDSN())
                cn.Open()
                ' Changes only POSTASSESSMENT on records matching REFNO. An unknown REFNO updates
                ' no rows and still reports saved.
                Using cmd As New SqlCommand("UPDATE ACCIDENTS SET POSTASSESSMENT=@POSTASSESSMENT WHERE REFNO = @REFNO", cn)
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@REFNO", context.Request.Form.Item("REFNO"))
                    cmd.Parameters.AddWithValue("@POSTASSESSMENT", context.Request.Form.Item("POSTASSESSMENT"))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            context.Response.Write("saved")
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
        End Try
        context.Response.End()
    End Sub


    ''' <summary>
    ''' False makes ASP.NET create a fresh handler for each request, so the instance fields are not
    ''' shared between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
