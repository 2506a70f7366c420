Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization

''' <summary>
''' HTTP handler for hotline records: the action query value picks a read (ALL, BY_ID, FILTER) that
''' returns rows as JSON, or a write (SAVE, UPDATE, DELETE) that answers with a plain status word.
''' </summary>
Public Class HotlineFile
    Implements System.Web.IHttpHandler

    Dim jss As New JavaScriptSerializer()
    Dim output As New clsResultData

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        ' Starts empty, so an action that loads nothing, or an unrecognized action, still reaches
        ' the JSON write below with an empty table.
        Dim dt As New DataTable

        ' In VB string comparison Nothing equals the empty string, so both a missing action and
        ' "?action=" stop here, and Response.End halts the request before the Select runs.
        If context.Request.QueryString("action") = Nothing Then
            context.Response.Write("action is required")
            context.Response.End()
        End If

        ' The write actions end the response themselves, so only the three read actions reach the
        ' JSON output after this block.
        Select Case context.Request.QueryString("action")
            Case "ALL"
                dt = SearchAll(context)

            Case "BY_ID"
                dt = SearchByID(context)

            Case "FILTER"
                dt = Filter(context)

            Case "SAVE"
                SaveRecord(context)

            Case "UPDATE"
                UpdateRecord(context)

            Case "DELETE"
                DeleteRecord(context)
        End Select

        context.Response.ContentType = "application/json"
        context.Response.StatusCode = 200
        context.Response.Write(DataTable2JSON(dt))

    End Sub

    ''' <summary>
    ''' Looks up rows by the id query value through the shared procedure with action BY_ID; an empty
    ''' id is treated as missing, as with the action check.
    ''' </summary>
    Function SearchByID(ByVal context As HttpContext) As DataTable
        Dim dt As New DataTable

        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using conn As New SqlConnection(MainDSN)
                conn.Open()

                Using cmd As New SqlCommand("[usp_hotline]", conn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@action", "BY_ID")
                    cmd.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))

                    ' DataTable.Load buffers every row before the Using blocks close the reader
                    ' and connection, so the returned table stays usable.
                    dt.Load(cmd.ExecuteReader)
                End Using
            End Using
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Uses the same procedure and the same id value as SearchByID and differs only in the FILTER
    ''' action, so the procedure decides how criteria is matched.
    ''' </summary>
    Function Filter(ByVal context As HttpContext) As DataTable
        Dim dt As New DataTable

        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using conn As New SqlConnection(MainDSN)
                conn.Open()

                Using cmd As New SqlCommand("[usp_hotline]", conn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@action", "FILTER")
                    cmd.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))

                    dt.Load(cmd.ExecuteReader)
                End Using
            End Using
        End If

        Return dt

    End Function

    Function SearchAll(ByVal context As HttpContext) As DataTable

        ' Returning inside both Using blocks still disposes the command and connection before the
        ' caller gets the loaded table.
        Using conn As New SqlConnection(MainDSN)
            conn.Open()

            Using cmd As New SqlCommand("[usp_hotline]", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@action", "ALL")

                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader)

                Return dt
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Inserts each model in the JSON array given in the models query value, e.g.
    ''' models=[{"HOTLINE_CODE":"A",...},{"HOTLINE_CODE":"B",...}] makes two create calls.
    ''' </summary>
    Sub SaveRecord(ByVal context As HttpContext)

        Try
            Dim ModelsString As String = context.Request.QueryString("models")
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            ' JavaScriptSerializer turns each JSON object into a string-keyed dictionary, which
            ' the late-bound model("...") lookups below index by field name.
            Dim models = serializer.Deserialize(Of List(Of Object))(ModelsString)

            For Each model In models

                ' Each model gets its own connection and no transaction, so if B fails after A
                ' succeeds, A stays inserted and the reply is "error: " plus the message.
                Using conn As New SqlConnection(MainDSN)
                    conn.Open()

                    Using cmd As New SqlCommand("[usp_hotline_create]", conn)
                        cmd.CommandType = CommandType.StoredProcedure

                        cmd.Parameters.AddWithValue("@HOTLINE_CODE", model("HOTLINE_CODE"))
                        cmd.Parameters.AddWithValue("@HOTLINE_DESCRIPTION", model("HOTLINE_DESCRIPTION"))
                        cmd.Parameters.AddWithValue("@HOTLINE_TYPE", model("HOTLINE_TYPE"))
                        cmd.Parameters.AddWithValue("@HOTLINE_NUMBER", model("HOTLINE_NUMBER"))

                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Next
            context.Response.Write("saved")
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
        End Try
        ' Runs after both success and SQL error, ending the request so ProcessRequest never
        ' appends JSON to the status text.
        context.Response.End()

    End Sub

    ''' <summary>
    ''' Runs the same per-model loop as SaveRecord through the update procedure, passing the same
    ''' four fields.
    ''' </summary>
    Sub UpdateRecord(ByVal context As HttpContext)

        Try
            Dim ModelsString As String = context.Request.QueryString("models")
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            Dim models = serializer.Deserialize(Of List(Of Object))(ModelsString)

            For Each model In models

                Using conn As New SqlConnection(MainDSN)
                    conn.Open()

                    Using cmd As New SqlCommand("[usp_hotline_update]", conn)
                        cmd.CommandType = CommandType.StoredProcedure

                        cmd.Parameters.AddWithValue("@HOTLINE_CODE", model("HOTLINE_CODE"))
                        cmd.Parameters.AddWithValue("@HOTLINE_DESCRIPTION", model("HOTLINE_DESCRIPTION"))
                        cmd.Parameters.AddWithValue("@HOTLINE_TYPE", model("HOTLINE_TYPE"))
                        cmd.Parameters.AddWithValue("@HOTLINE_NUMBER", model("HOTLINE_NUMBER"))

                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Next
            context.Response.Write("updated")
            ' Response.End raises ThreadAbortException, which this SqlException handler does not
            ' catch, so a successful update never writes "error".
            context.Response.End()
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
            context.Response.End()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes each model by its HOTLINE_CODE alone; other fields in the JSON objects are ignored.
    ''' </summary>
    Sub DeleteRecord(ByVal context As HttpContext)

        Try
            Dim ModelsString As String = context.Request.QueryString("models")
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            Dim models = serializer.Deserialize(Of List(Of Object))(ModelsString)

            For Each model In models
                Using conn As New SqlConnection(MainDSN)
                    conn.Open()

                    Using cmd As New SqlCommand("[usp_hotline_delete]", conn)
                        cmd.CommandType = CommandType.StoredProcedure

                        cmd.Parameters.AddWithValue("@CRITERIA", model("HOTLINE_CODE"))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Next
            context.Response.Write("deleted")
            context.Response.End()
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
            context.Response.End()
        End Try

    End Sub

    ''' <summary>
    ''' False makes ASP.NET build a new handler for each request, so the instance fields are never
    ''' shared between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
