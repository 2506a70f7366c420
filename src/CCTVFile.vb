Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' Serves CCTV file records over HTTP by dispatching on the action query parameter to stored
''' procedures reached through MainDSN. The read actions ALL, BY_ID and FILTER load rows into a
''' DataTable, which ProcessRequest turns into JSON with clsGlobal.DataTable2JSON. The write actions
''' SAVE, UPDATE and DELETE deserialize a JSON array from the models query parameter and run one
''' procedure call per element. They then write a plain-text status and end the response, so the
''' JSON write is never reached for them. Each procedure call opens and disposes its own connection.
''' </summary>
Public Class CCTVFile
    Implements System.Web.IHttpHandler
    Dim jss As New JavaScriptSerializer()
    Dim output As New clsResultData()
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim rs As New DataTable

        ' VB treats Nothing as equal to an empty string, so both a missing action and an empty
        ' "action=" end here with plain text before any dispatch.
        If context.Request.QueryString("action") = Nothing Then
            context.Response.Write("action is required")
            context.Response.End()
        End If

        ' An action that matches no case leaves rs as the empty DataTable created above, and that
        ' empty table is still serialized below.
        Select Case context.Request.QueryString("action")
            Case "ALL"
                rs = SearchAll(context)
            Case "BY_ID"
                rs = SearchByID(context)
            Case "FILTER"
                rs = Filter(context)
            Case "SAVE"
                SaveRecord(context)
            Case "UPDATE"
                UpdateRecord(context)
            Case "DELETE"
                DeleteRecord(context)
        End Select

        ' Only the read actions and unmatched actions get here, because each write method ends the
        ' response first.
        context.Response.ContentType = "application/json"
        context.Response.StatusCode = 200
        context.Response.Write(clsGlobal.DataTable2JSON(rs))

    End Sub

    Function SearchByID(ByVal context As HttpContext) As DataTable
        Dim rs As New DataTable
        ' As with action, an empty id counts as missing, and the response ends here without
        ' reaching the database.
        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using CON As New SqlConnection(MainDSN)
                CON.Open()
                Using CMD As New SqlCommand("[usp_cctv_file]", CON)
                    CMD.CommandType = CommandType.StoredProcedure
                    CMD.Parameters.AddWithValue("@action", "BY_ID")
                    CMD.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))
                    rs.Load(CMD.ExecuteReader())
                End Using
            End Using
        End If
        Return rs
    End Function
    Function Filter(ByVal context As HttpContext) As DataTable
        Dim rs As New DataTable
        If context.Request.QueryString("id") = Nothing Then
            context.Response.Write("missing_parameter")
            context.Response.End()
        Else
            Using CON As New SqlConnection(MainDSN)
                CON.Open()
                Using CMD As New SqlCommand("[usp_cctv_file]", CON)
                    CMD.CommandType = CommandType.StoredProcedure
                    CMD.Parameters.AddWithValue("@action", "FILTER")
                    CMD.Parameters.AddWithValue("@criteria", context.Request.QueryString("id"))
                    rs.Load(CMD.ExecuteReader())
                End Using
            End Using
        End If
        Return rs
    End Function

    Function SearchAll(ByVal context As HttpContext) As DataTable
        Dim rs As New DataTable

        Using CON As New SqlConnection(MainDSN)
            CON.Open()
            Using CMD As New SqlCommand("[usp_cctv_file]", CON)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@action", "ALL")
                rs.Load(CMD.ExecuteReader())
            End Using
        End Using

        Return rs

    End Function

    Sub SaveRecord(ByVal context As HttpContext)
        Try
            Dim ModelsString As String = context.Request.QueryString("models")
            Dim jss As New JavaScriptSerializer()
            ' Each JSON object becomes a dictionary, so model("CCTV_CODE") is a late-bound key
            ' lookup. A missing key or malformed JSON raises an exception that the SqlException
            ' handler below does not catch.
            Dim models = jss.Deserialize(Of List(Of Object))(ModelsString)
            ' Each element gets its own connection and no transaction. With two models where the
            ' second insert fails, the first stays saved and the client still receives error text.
            For Each model In models
                Using CON As New SqlConnection(MainDSN)
                    CON.Open()
                    Using CMD As New SqlCommand("[usp_cctv_file_create]", CON)
                        CMD.CommandType = CommandType.StoredProcedure
                        CMD.Parameters.AddWithValue("@CCTV_CODE", model("CCTV_CODE"))
                        CMD.Parameters.AddWithValue("@CCTV_DESCRIPTION", model("CCTV_DESCRIPTION"))
                        CMD.Parameters.AddWithValue("@REMARKS", model("REMARKS"))
                        CMD.ExecuteNonQuery()
                    End Using
                End Using
            Next
            context.Response.Write("saved")
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
        End Try
        ' This sits outside the Try, so the response ends both after success and after a SQL
        ' error.
        context.Response.End()
    End Sub

    Sub UpdateRecord(ByVal context As HttpContext)
        Try
            Dim ModelsString As String = context.Request.QueryString("models")
            Dim jss As New JavaScriptSerializer()
            Dim models = jss.Deserialize(Of List(Of Object))(ModelsString)
            ' Like the save loop, this commits row by row, and an earlier update survives a later
            ' failure.
            For Each model In models
                Using CON As New SqlConnection(MainDSN)
                    CON.Open()
                    Using CMD As New SqlCommand("[usp_cctv_file_update]", CON)
                        CMD.CommandType = CommandType.StoredProcedure
                        CMD.Parameters.AddWithValue("@CCTV_CODE", model("CCTV_CODE"))
                        CMD.Parameters.AddWithValue("@CCTV_DESCRIPTION", model("CCTV_DESCRIPTION"))
                        CMD.Parameters.AddWithValue("@REMARKS", model("REMARKS"))
                        CMD.ExecuteNonQuery()
                    End Using
                End Using
            Next
            context.Response.Write("updated")
            context.Response.End()
        Catch ex As SqlException
            context.Response.Write("error: " & ex.Message)
            context.Response.End()
        End Try
    End Sub

    Sub DeleteRecord(ByVal context As HttpContext)
        Try
            Dim ModelsString As String = context.Request.QueryString("models")
            Dim jss As New JavaScriptSerializer()
            Dim models = jss.Deserialize(Of List(Of Object))(ModelsString)
            For Each model In models
                Using CON As New SqlConnection(MainDSN)
                    CON.Open()
                    Using CMD As New SqlCommand("[usp_cctv_file_delete]", CON)
                        CMD.CommandType = CommandType.StoredProcedure
                        ' Only CCTV_CODE is read from each model, and it is passed to the
                        ' procedure as @CRITERIA.
                        CMD.Parameters.AddWithValue("@CRITERIA", model("CCTV_CODE"))
                        CMD.ExecuteNonQuery()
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
    ''' Returning False makes ASP.NET create a new handler instance for each request, so the
    ''' instance fields are not reused across requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
