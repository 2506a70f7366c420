Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization

''' <summary>
''' Handler for rows pairing hotline codes with the id passed in the query string; reads return JSON
''' rows, and SAVE replaces the whole set of rows for that id.
''' </summary>
Public Class NearHotline
    Implements System.Web.IHttpHandler

    Dim jss As New JavaScriptSerializer()
    Dim output As New clsResultData

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim dt As New DataTable

        If context.Request.QueryString("action") = Nothing Then
            context.Response.Write("action is required")
            context.Response.End()
        End If

        ' Reads fill dt; SAVE ends the response itself, so only reads reach the JSON write.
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

        End Select

        context.Response.ContentType = "application/json"
        context.Response.StatusCode = 200
        context.Response.Write(DataTable2JSON(dt))

    End Sub

    Function SearchByID(ByVal context As HttpContext) As DataTable
        Dim dt As New DataTable

        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using conn As New SqlConnection(MainDSN)
                conn.Open()

                Using cmd As New SqlCommand("[usp_near_hotline]", conn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@action", "BY_ID")
                    cmd.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))
                    cmd.Parameters.AddWithValue("@type", context.Request.QueryString("type"))

                    dt.Load(cmd.ExecuteReader)
                End Using
            End Using
        End If

        Return dt

    End Function

    Function Filter(ByVal context As HttpContext) As DataTable
        Dim dt As New DataTable

        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using conn As New SqlConnection(MainDSN)
                conn.Open()

                Using cmd As New SqlCommand("[usp_near_hotline]", conn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@action", "FILTER")
                    cmd.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))

                    dt.Load(cmd.ExecuteReader)
                End Using
            End Using
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Sends only the ALL action; the rows are buffered before the connection is disposed on
    ''' return.
    ''' </summary>
    Function SearchAll(ByVal context As HttpContext) As DataTable

        Using conn As New SqlConnection(MainDSN)
            conn.Open()

            Using cmd As New SqlCommand("[usp_near_hotline]", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@action", "ALL")

                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader)

                Return dt
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Replaces the rows for the id query value by deleting them and then inserting one row per
    ''' grid item, all in one transaction so that a failure keeps the old set.
    ''' </summary>
    Sub SaveRecord(ByVal context As HttpContext)

        Try
            'delete first
            Using conn As New SqlConnection(MainDSN)
                conn.Open()
                ' Each command below must be given this transaction, because SqlClient rejects a
                ' command on a connection with a pending local transaction unless the command is
                ' enlisted in it.
                Dim trans As SqlTransaction = conn.BeginTransaction()

                Using cmd As New SqlCommand("[usp_near_hotline_delete]", conn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CRITERIA", context.Request.QueryString("id"))
                    cmd.ExecuteNonQuery()
                End Using

                'save
                Dim GridString As String = context.Request.Form("grid")
                Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
                Dim grid = serializer.Deserialize(Of List(Of Object))(GridString)

                ' An empty grid array commits only the delete, leaving no rows for the id.
                For Each item In grid

                    Using cmd As New SqlCommand("[usp_near_hotline_create]", conn, trans)
                        cmd.CommandType = CommandType.StoredProcedure

                        cmd.Parameters.AddWithValue("@HOTLINE_CODE", item("HOTLINE_CODE"))
                        cmd.Parameters.AddWithValue("@CCTV_CODE", context.Request.QueryString("id"))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' If any call throws before this point, disposing the connection rolls back the
                ' uncommitted transaction, so the delete is undone too.
                trans.Commit()
            End Using
            context.Response.Write("saved")
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
        End Try
        ' Ends the request on success or on SQL error, so no JSON follows the status text.
        context.Response.End()

    End Sub

    ''' <summary>
    ''' False gives each request its own handler instance.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
