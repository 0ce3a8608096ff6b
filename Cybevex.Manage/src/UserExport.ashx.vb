' Streams the users that match the saved search filters to the browser as a CSV download. The
' filters come from session keys that the Users page writes just before it redirects here, and
' IReadOnlySessionState gives this handler read access to them. A caller without the User
' permission is audited and redirected instead. Otherwise a header row is built from the reader's
' schema column names, each data row is written as quoted, comma-separated fields, and the output
' is flushed in batches so the file arrives while rows are still being read. An export audit event
' is logged once the reader has been disposed.
Imports System.Data.Common
Imports System.Web
Imports System.Web.SessionState
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Talrarix.MvcControllers

Public Class UserExport
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        'Begin processing

        'Verify rights
        If Not UserSettings.HasAccess(Permissions.User) Then
            AuditLogger.LogAccessDeniedEvent()
            context.Response.Redirect("~/AccessDenied.aspx")
            Exit Sub
        End If

        context.Response.ContentType = "text/csv"
        context.Response.AddHeader("Content-Disposition", "attachment;")

        'Retrieve all data from the core
        Using objDataExporter As DbDataReader = UserController.GetUserData(
                UserSettings.BusinessUnit,
                CInt(context.Session("UGroup")),
                CStr(context.Session("PUserName")),
                CInt(context.Session("ShowActiveUsers")),
                CStr(context.Session("FirstName")),
                CStr(context.Session("LastName")))

            Dim escapeExcelFormula As Boolean = GlobalOptionsController.GetEscapeExcelFormula(UserSettings.BusinessUnit, False)

            'Export All data
            Dim output As System.IO.TextWriter = context.Response.Output
            'Header containing field names
            Dim sbld As System.Data.DataRowCollection = objDataExporter.GetSchemaTable().Rows
            ' One slot per schema column; GetValues refills this same array for every row.
            Dim data As Object() = New Object(sbld.Count - 1) {}

            Dim bFirst As Boolean = True
            ' bFirst stops a comma from being written before the first field of a line.
            For Each objRow As Object In sbld
                If Not bFirst Then
                    output.Write(",")
                End If
                output.Write("""")
                ' Every field is wrapped in double quotes, and CSVString doubles any quote inside
                ' it, so ab"c is written as "ab""c".
                output.Write(CSVString(objRow("ColumnName"), escapeExcelFormula))
                output.Write("""")
                bFirst = False
            Next
            output.Write(ControlChars.CrLf)
            output.Flush()
            ' Flushing here sends the header row to the client before any data rows are read.
            context.Response.Flush()

            'Content
            Dim rowCount As Integer = 0
            While objDataExporter.Read
                objDataExporter.GetValues(data)
                bFirst = True
                For Each s As Object In data
                    If Not bFirst Then
                        output.Write(",")
                    End If
                    output.Write("""")
                    output.Write(CSVString(s, escapeExcelFormula))
                    output.Write("""")
                    bFirst = False
                Next

                output.Write(ControlChars.CrLf)
                rowCount += 1
                'Write every 100 rows
                If rowCount Mod 100 = 0 Then
                    ' Flushes after every 100th row, for example rows 100 and 200; any rows left
                    ' over go out when the response ends.
                    output.Flush()
                    context.Response.Flush()
                End If
            End While
        End Using

        ' Runs only after every row has been written and the reader is closed.
        AuditLogger.LogEvent("Export Users", "")
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

    Private Function CSVString(value As Object, escapeExcelFormula As Boolean) As String
        Dim result As String = String.Empty

        ' A database null becomes an empty field, which is written as "".
        If value Is DBNull.Value Then
            Return String.Empty
        Else
            If TypeOf value Is String Then
                ' Quotes are doubled only in string values; other types are written with ToString.
                result = (CStr(value)).Replace("""", """""")
            Else
                result = value.ToString
            End If

            If escapeExcelFormula Then
                result = Common.Functions.GetEscapedExcelFormula(result)
            End If

            Return result
        End If
    End Function
End Class
