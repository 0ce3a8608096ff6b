Imports System.Drawing
Imports System.Text
Imports System.Web.UI
Imports Talrarix.MvcControllers

Partial Public Class DateSelect
    Inherits BasePage

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Only the exact string "False" hides the month and year rows.
            If Request.QueryString("view") = "False" Then
                monthrow.Visible = False
                yearrow.Visible = False
            End If
            ' The lists are filled only on first load; on postback view state restores them.
            If Not Page.IsPostBack Then
                Dim MyDate As Date = UserSettings.GetNow

                'Populates the values within the month and year drop down lists for use by the user.
                For count As Integer = 1 To 12
                    ' MonthName gives the current culture's name, used as both text and value, so
                    ' FindByValue below looks months up by name.
                    ddlMonth.Items.Insert(count - 1, MonthName(count))
                Next

                ' end_Year is the lower bound; the list runs from the current year minus 200 to
                ' plus 200, 401 entries.
                Dim end_Year As Integer = MyDate.Year - 200
                Dim start_Year As Integer = MyDate.Year + 200
                Dim current_Year As Integer = 0

                For count As Integer = end_Year To start_Year
                    ddlYear.Items.Insert(current_Year, count)
                    current_Year += 1
                Next

                'find the date that is selected by the user.  If none is passed in, the default date is today's date.
                If (Request.QueryString("SelDate") = "" OrElse IsDate(Request.QueryString("SelDate")) = False) Then
                    'The default date is now
                    ddlMonth.Items.FindByValue(MonthName(MyDate.Month)).Selected = True
                    ddlYear.Items.FindByValue(MyDate.Year).Selected = True
                Else
                    'The default date is the passed in date
                    CalCalendar.SelectedDate = CDate(Request.QueryString("SelDate"))
                    CalCalendar.VisibleDate = CDate(Request.QueryString("SelDate"))
                    ddlMonth.Items.FindByValue(MonthName(CalCalendar.VisibleDate.Month)).Selected = True
                    ddlYear.Items.FindByValue(CalCalendar.VisibleDate.Year).Selected = True
                End If
            Else
                ' The onclick added in DayRender sets this field when the already-selected day is
                ' clicked; the Calendar raises no SelectionChanged for the same date, so the
                ' handler is called here.
                If hidCurrentSelected.Value <> "" Then
                    Call CalCalendar_SelectionChanged(Nothing, Nothing)
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as an unmatched month or year, shows one generic message.
            lblError.Text = Resources.Strings.DateSelectErrMessage
        End Try
    End Sub

    Private Sub ddlMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlMonth.SelectedIndexChanged, ddlYear.SelectedIndexChanged
        ' Keeps the selected day in the new month and year; if that day does not exist, such as 31
        ' in a 30-day month, the last day of the month is used instead.
        Dim tmp = CalCalendar.SelectedDate.Day.ToString & " " & ddlMonth.SelectedItem.Value & " " & ddlYear.SelectedItem.Value.ToString

        If Not IsDate(tmp) Then
            ' The month number comes from parsing day 1 of the named month in a fixed year.
            tmp = DateTime.DaysInMonth(CInt(ddlYear.SelectedItem.Value), Month(CDate("1 " & ddlMonth.SelectedItem.Value & " 2000"))) & " " & ddlMonth.SelectedItem.Value & " " & ddlYear.SelectedItem.Value.ToString
        End If

        ' Setting SelectedDate in code raises no SelectionChanged, so the popup stays open.
        CalCalendar.SelectedDate = CDate(tmp)
        CalCalendar.VisibleDate = CDate(tmp)
    End Sub

    Protected Sub CalCalendar_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles CalCalendar.DayRender

        If e.Day.IsSelected Then
            'The date is selected, so add some text to the cell
            Dim text = "<a href=""" & e.SelectUrl & """ onclick=""document.getElementById('" & hidCurrentSelected.ClientID & "').value=1;"" style=""color:" & CalCalendar.SelectedDayStyle.ForeColor.Name & """>" & e.Day.DayNumberText & "</a>"
            e.Cell.Text = text
        End If

    End Sub

    Private Sub CalCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalCalendar.SelectionChanged
        Dim popupScript As New StringBuilder

        'Build the statement to update the parent textbox and close the popup dialog.
        popupScript.Append("<" & "script" & " type=""text/javascript"">")
        popupScript.Append(Environment.NewLine)
        ' JavaScriptEncode returns a quoted literal, so the format adds no quotes of its own; src
        ' is the id of the element on the opener page.
        popupScript.AppendFormat("window.opener.document.getElementById({0}).value = {1};", Microsoft.Security.Application.Encoder.JavaScriptEncode(Request.QueryString("src")), Microsoft.Security.Application.Encoder.JavaScriptEncode(CalCalendar.SelectedDate.ToShortDateString))
        popupScript.Append(Environment.NewLine)
        popupScript.Append("window.close();")
        popupScript.Append(Environment.NewLine)
        popupScript.Append("<" & "/" & "script" & ">")

        'Register the Clientscript block to write out the JavaScript code.
        Page.Controls.Add(New LiteralControl(popupScript.ToString))
    End Sub

End Class
