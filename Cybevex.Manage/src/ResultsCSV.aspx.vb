' Streams report results for one project and date range as a downloadable CSV file, for users with
' Design permission. Page_Load checks access and raises the script and session timeouts for a long
' export. It then fetches a DataTable from ReportController and writes a UTF-8 byte order mark, a
' quoted header row and one quoted line per record. Every cell passes through CSVString, after
' which the timeouts are restored.
Imports Cybevex.Controller
Imports Cybevex.Model

Public Class ResultsCSV
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The original timeouts are kept so they can be put back after the export.
        Dim SessionTimeout As Integer = Session.Timeout
        Dim scriptTimeout As Integer = Server.ScriptTimeout
        Dim provider As IFormatProvider = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim escapeExcelFormula As Boolean = GlobalOptionsController.GetEscapeExcelFormula(Talrarix.MvcControllers.UserSettings.BusinessUnit, False)

        If Not Talrarix.MvcControllers.UserSettings.HasAccess(Permissions.Design) Then
            Response.Redirect("~/AccessDenied.aspx")
        End If

        Server.ScriptTimeout = 3600
        Session.Timeout = 120

        ' Dates are parsed with the invariant culture, then converted with
        ' UserSettings.ToUniversalTime before the query.
        Dim dt As DataTable = ReportController.GetResults(Talrarix.MvcControllers.UserSettings.ToUniversalTime(Date.Parse(Request("StartDate"), Globalization.CultureInfo.InvariantCulture)), Talrarix.MvcControllers.UserSettings.ToUniversalTime(Date.Parse(Request("FinishDate"), Globalization.CultureInfo.InvariantCulture)), CInt(Request("Project")))

        Response.Charset = ""
        Response.ContentType = "text/csv"
        Response.AddHeader("content-disposition", "attachment; filename=Results.csv")
        ' The byte order mark lets spreadsheet programs detect UTF-8.
        Response.BinaryWrite(System.Text.Encoding.UTF8.GetPreamble())

        For i As Integer = 0 To dt.Columns.Count - 1
            Response.Write("""" & CSVString(dt.Columns(i).ColumnName, escapeExcelFormula) & """")
            If i <> dt.Columns.Count - 1 Then Response.Write(",")
        Next
        Response.Write(vbNewLine)

        If dt.Rows.Count <> 0 Then
            For Each dr As DataRow In dt.Rows

                For i As Integer = 0 To dt.Columns.Count - 1
                    Dim value As String = ""
                    If Not dr.IsNull(i) Then
                        value = dr.Item(i).ToString()
                        ' DateTime cells use a fixed year-month-day 24-hour layout rather than the
                        ' culture's default text.
                        If dt.Columns(i).DataType Is System.Type.GetType("System.DateTime") Then
                            value = CDate(dr.Item(i)).ToString("yyyy-MM-dd HH:mm:ss", provider)
                        End If
                    End If

                    ' Every cell is quoted, so a null cell is written as "".
                    Response.Write("""" & CSVString(value, escapeExcelFormula) & """")
                    If i <> dt.Columns.Count - 1 Then Response.Write(",")
                Next

                Response.Write(vbNewLine)
            Next
        End If

        Session.Timeout = SessionTimeout
        Server.ScriptTimeout = scriptTimeout
        Response.End()
    End Sub

    Private Function CSVString(ByVal value As Object, ByVal escapeExcelFormula As Boolean) As String
        Dim returnValue As String = String.Empty

        ' Page_Load always passes strings, so this check only matters for other object input.
        If value Is DBNull.Value Then
            Return String.Empty
        End If

        If TypeOf value Is String Then
            ' Embedded quotes are doubled, so a"b becomes a""b and reads back as a"b inside the
            ' surrounding quotes.
            returnValue = CType(value, String).Replace("""", """""")
        Else
            returnValue = value.ToString()
        End If

        ' Formula escaping runs after quote doubling, on the already doubled text.
        If escapeExcelFormula Then
            returnValue = Cybevex.Common.Functions.GetEscapedExcelFormula(returnValue)
        End If

        Return returnValue
    End Function

End Class
