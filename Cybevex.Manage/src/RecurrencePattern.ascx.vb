' Edits one recurrence pattern through server controls. Each frequency has a radio option wired to
' the client function changeView, which switches the visible panel. On the first request,
' Page_Load fills the fields either from a pattern passed to the RecurrencePattern setter or from
' LoadDefaults. On postback, the fields keep their posted values and only the panel script is
' registered again. Reading RecurrencePattern builds a new object from the current field values
' and returns Nothing on any invalid input. The setter must therefore run before this control's
' Load event on the initial request.
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers
Imports Cybevex.Model

Partial Public Class ctlRecurrencePattern
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' The view numbers must match the ones LoadRecurrencePattern registers: 5 minutely, 0 hourly,
    ''' 1 daily, 2 weekly, 3 monthly, 4 yearly.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        optMinutely.Attributes("onclick") = "changeView(5)"
        optHourly.Attributes("onclick") = "changeView(0)"
        optDaily.Attributes("onclick") = "changeView(1)"
        optWeekly.Attributes("onclick") = "changeView(2)"
        optMonthly.Attributes("onclick") = "changeView(3)"
        optYearly.Attributes("onclick") = "changeView(4)"
        ' Registered under the fixed type and key "Recurrence", so several instances of this
        ' control on one page still include the script file once.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "Recurrence",
                    String.Format("<script src=""{0}?v=10_2_1""></script>", ResolveUrl("~/Scripts/RecurrencePatternChange.js")))
        ' m_Pattern is read only here and only on the first request, so a setter call made after
        ' Load, or on a postback, never reaches the fields.
        If Not Page.IsPostBack Then
            If m_Pattern Is Nothing Then
                LoadDefaults()
            Else
                LoadRecurrencePattern(m_Pattern)
            End If
        Else
            ' Every branch uses the same key "ChangeMe". ClientScriptManager ignores a second
            ' registration with the same type and key, so only the first checked option's script
            ' is emitted.
            If optMinutely.Checked Then Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(5)</script>")
            If optHourly.Checked Then Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(0)</script>")
            If optDaily.Checked Then Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(1)</script>")
            If optWeekly.Checked Then Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(2)</script>")
            If optMonthly.Checked Then Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(3)</script>")
            If optYearly.Checked Then Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(4)</script>")
        End If
    End Sub

    ''' <summary>
    ''' Holds the pattern handed to the setter until Page_Load copies it into the fields. The getter
    ''' never reads it.
    ''' </summary>
    Dim m_Pattern As RecurrencePattern

    ''' <summary>
    ''' Returns the picker value in the user's own time zone, unconverted. The built pattern's
    ''' RepeatUntilUtc holds the UTC equivalent.
    ''' </summary>
    Public ReadOnly Property EndByDate As DateTime
        Get
            Return dteEndBy.Value
        End Get
    End Property

    Public ReadOnly Property EndByDateSelected As Boolean
        Get
            Return optRepeatUntil.Checked
        End Get
    End Property

    ''' <summary>
    ''' Get and Set are not symmetric. Get rebuilds from the controls, and Set only queues a pattern
    ''' for loading. Every validation exception, including a FormatException from parsing a
    ''' malformed hidden ID, becomes Nothing, so callers detect bad input by checking for Nothing.
    ''' </summary>
    Public Property RecurrencePattern As RecurrencePattern
        Get
            Try
                Return BuildRecurrencePattern()
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As RecurrencePattern)
            m_Pattern = value
        End Set
    End Property

    ''' <summary>
    ''' Select Case True takes the first checked option in the order minutely, hourly, daily,
    ''' weekly, monthly, yearly. If none is checked, Frequency and Interval keep the
    ''' RecurrencePattern defaults, and only the end condition is validated.
    ''' </summary>
    Private Function BuildRecurrencePattern() As RecurrencePattern
        Dim sPattern As New RecurrencePattern

        ' The hidden field carries the ID of a loaded pattern across postbacks. When it is empty,
        ' the ID is left at the object's default.
        Dim sIDString As String = RecurrencePatternID.Value
        If sIDString <> "" Then sPattern.RecurrencePatternId = New Guid(sIDString)

        Select Case True
            Case optMinutely.Checked
                sPattern.Frequency = RecurrencePattern.FrequencyEnum.Minutely
                ' OrElse stops CInt from running on text such as "abc". "0" is numeric but fails
                ' the < 1 test. IsNumeric accepts "1.6", which CInt rounds to 2.
                If Not IsNumeric(txtMinutelyEvery.Text) OrElse CInt(txtMinutelyEvery.Text) < 1 Then
                    Throw New Exception(Resources.Strings.InvalidPattern)
                End If

                sPattern.Interval = CInt(txtMinutelyEvery.Text)

            Case optHourly.Checked
                sPattern.Frequency = RecurrencePattern.FrequencyEnum.Hourly
                If Not IsNumeric(txtHourlyEvery.Text) OrElse CInt(txtHourlyEvery.Text) < 1 Then
                    Throw New Exception(Resources.Strings.InvalidPattern)
                End If

                sPattern.Interval = CInt(txtHourlyEvery.Text)

            Case optDaily.Checked
                sPattern.Frequency = RecurrencePattern.FrequencyEnum.Daily
                ' The weekday choice ignores the daily text box and encodes Monday to Friday as
                ' five two-letter day codes with interval 1. LoadRecurrencePattern relies on a
                ' non-empty ByDay to recognise this choice.
                If optDailyWeekday.Checked Then
                    sPattern.Interval = 1
                    sPattern.ByDay.Add("MO")
                    sPattern.ByDay.Add("TU")
                    sPattern.ByDay.Add("WE")
                    sPattern.ByDay.Add("TH")
                    sPattern.ByDay.Add("FR")
                Else
                    If Not IsNumeric(txtDailyEveryDay.Text) Then
                        Throw New Exception(Resources.Strings.InvalidPattern)
                    End If
                    sPattern.Interval = CInt(txtDailyEveryDay.Text)
                End If

            Case optWeekly.Checked
                If Not IsNumeric(txtWeeklyEveryDay.Text) Then
                    Throw New Exception(Resources.Strings.InvalidPattern)
                End If

                ' At least one day must be ticked. The plain Or evaluates every box, which is
                ' harmless for Boolean checks.
                If Not (chkSunday.Checked Or chkMonday.Checked Or chkTuesday.Checked Or chkWednesday.Checked Or chkThursday.Checked Or chkFriday.Checked Or chkSaturday.Checked) Then
                    Throw New Exception(Resources.Strings.InvalidPattern)
                End If

                sPattern.Frequency = RecurrencePattern.FrequencyEnum.Weekly
                sPattern.Interval = CInt(txtWeeklyEveryDay.Text)

                ' Codes are added in the fixed order SU to SA, regardless of the order the boxes
                ' were ticked. LoadRecurrencePattern looks up these same codes.
                If chkSunday.Checked Then
                    sPattern.ByDay.Add("SU")
                End If
                If chkMonday.Checked Then
                    sPattern.ByDay.Add("MO")
                End If
                If chkTuesday.Checked Then
                    sPattern.ByDay.Add("TU")
                End If
                If chkWednesday.Checked Then
                    sPattern.ByDay.Add("WE")
                End If
                If chkThursday.Checked Then
                    sPattern.ByDay.Add("TH")
                End If
                If chkFriday.Checked Then
                    sPattern.ByDay.Add("FR")
                End If
                If chkSaturday.Checked Then
                    sPattern.ByDay.Add("SA")
                End If

            Case optMonthly.Checked
                sPattern.Frequency = RecurrencePattern.FrequencyEnum.Monthly
                ' "Day N of every M months". The day text is added to ByMonthDay as entered, after
                ' only a numeric check.
                If optMonthlyDay.Checked Then
                    If Not IsNumeric(txtMonthEveryDay.Text) Then
                        Throw New Exception(Resources.Strings.InvalidPattern)
                    End If
                    If Not IsNumeric(txtMonthEveryMonth.Text) Then
                        Throw New Exception(Resources.Strings.InvalidPattern)
                    End If

                    sPattern.Interval = CInt(txtMonthEveryMonth.Text)
                    sPattern.ByMonthDay.Add(txtMonthEveryDay.Text)
                Else
                    ' "The Nth weekday of every M months". BySetPosition comes from the frequency
                    ' list's item value, which LoadRecurrencePattern expects to be 1, 2, 3, 4 or
                    ' -1.
                    If Not IsNumeric(txtMonthlyTheMonth.Text) Then
                        Throw New Exception(Resources.Strings.InvalidPattern)
                    End If

                    sPattern.Interval = CInt(txtMonthlyTheMonth.Text)
                    sPattern.BySetPosition = CInt(lstMonthTheFrequency.SelectedItem.Value)
                    sPattern.ByDay.Add(lstMonthTheDay.SelectedItem.Value)
                End If
            Case optYearly.Checked
                sPattern.Frequency = RecurrencePattern.FrequencyEnum.Yearly
                ' Both yearly forms fix Interval at 1, so the pattern repeats every year.
                If optYearlyThe.Checked Then
                    sPattern.Interval = 1
                    sPattern.BySetPosition = CInt(lstYearlyTheFrequency.SelectedItem.Value)
                    sPattern.ByDay.Add(lstYearlyTheDay.SelectedItem.Value)
                    sPattern.ByMonth.Add(lstYearlyTheMonth.SelectedItem.Value)
                Else
                    If Not IsNumeric(txtYearlyEveryDay.Text) Then
                        Throw New Exception(Resources.Strings.InvalidPattern)
                    End If
                    ' The month comes from the list's item value, and the day text is added as
                    ' typed.
                    sPattern.Interval = 1
                    sPattern.ByMonth.Add(lstYearlyEveryMonth.SelectedItem.Value)
                    sPattern.ByMonthDay.Add(txtYearlyEveryDay.Text)
                End If
        End Select

        ' An end date takes precedence over a count. If neither option is checked, the pattern is
        ' rejected.
        If optRepeatUntil.Checked Then
            ' IsValidDate is checked before Value is read, so an unparsable entry throws the same
            ' InvalidPattern message as the other fields.
            If Not dteEndBy.IsValidDate Then Throw New Exception(Resources.Strings.InvalidPattern)
            ' The end date is stored in UTC. Loading converts it back to the user's time zone.
            sPattern.RepeatUntilUtc = UserSettings.ToUniversalTime(dteEndBy.Value)
        ElseIf optRepeatCount.Checked Then
            If Not IsNumeric(txtRepeatCount.Text) Then
                Throw New Exception(Resources.Strings.InvalidPattern)
            End If
            sPattern.RepeatCount = CInt(txtRepeatCount.Text)
        Else
            Throw New Exception(Resources.Strings.InvalidPattern)
        End If

        Return sPattern
    End Function

    ''' <summary>
    ''' The reverse of BuildRecurrencePattern. It also registers the panel script itself, because
    ''' Page_Load's postback branch does not run on the first request.
    ''' </summary>
    Private Sub LoadRecurrencePattern(Pattern As RecurrencePattern)
        RecurrencePatternID.Value = Pattern.RecurrencePatternId.ToString

        With Pattern
            Select Case .Frequency
                Case RecurrencePattern.FrequencyEnum.Minutely
                    optMinutely.Checked = True
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(5)</script>")
                    txtMinutelyEvery.Text = .Interval.ToString
                Case RecurrencePattern.FrequencyEnum.Hourly
                    optHourly.Checked = True
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(0)</script>")
                    txtHourlyEvery.Text = .Interval.ToString
                Case RecurrencePattern.FrequencyEnum.Daily
                    optDaily.Checked = True
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(1)</script>")
                    ' Count is used as a Boolean here, so any non-zero count selects the weekday
                    ' option. The builder adds days to a daily pattern only for that option.
                    If .ByDay.Count Then
                        optDailyWeekday.Checked = True
                    Else
                        optDailyEvery.Checked = True
                        txtDailyEveryDay.Text = .Interval.ToString
                    End If
                Case RecurrencePattern.FrequencyEnum.Weekly
                    optWeekly.Checked = True
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(2)</script>")
                    txtWeeklyEveryDay.Text = .Interval.ToString
                    ' All boxes are cleared first, so only days present in ByDay end up ticked,
                    ' whatever the markup default was.
                    chkSunday.Checked = False
                    chkMonday.Checked = False
                    chkTuesday.Checked = False
                    chkWednesday.Checked = False
                    chkThursday.Checked = False
                    chkFriday.Checked = False
                    chkSaturday.Checked = False
                    If .ByDay.IndexOf("SU") > -1 Then
                        chkSunday.Checked = True
                    End If
                    If .ByDay.IndexOf("MO") > -1 Then
                        chkMonday.Checked = True
                    End If
                    If .ByDay.IndexOf("TU") > -1 Then
                        chkTuesday.Checked = True
                    End If
                    If .ByDay.IndexOf("WE") > -1 Then
                        chkWednesday.Checked = True
                    End If
                    If .ByDay.IndexOf("TH") > -1 Then
                        chkThursday.Checked = True
                    End If
                    If .ByDay.IndexOf("FR") > -1 Then
                        chkFriday.Checked = True
                    End If
                    If .ByDay.IndexOf("SA") > -1 Then
                        chkSaturday.Checked = True
                    End If

                Case RecurrencePattern.FrequencyEnum.Monthly
                    optMonthly.Checked = True
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(3)</script>")
                    ' An empty ByDay means the day-of-month form, which needs at least one
                    ' ByMonthDay entry. Indexing entry 0 throws if that list is empty.
                    If .ByDay.Count = 0 Then
                        optMonthlyDay.Checked = True
                        txtMonthEveryDay.Text = .ByMonthDay(0).ToString
                        txtMonthEveryMonth.Text = .Interval.ToString
                    Else
                        optMonthlyThe.Checked = True

                        ' Each item's selection is set from a comparison, so the list needs at
                        ' least five items ordered 1, 2, 3, 4, -1. For example, BySetPosition -1
                        ' selects only item 4, and 5 selects none.
                        lstMonthTheFrequency.Items(0).Selected = (.BySetPosition = 1)
                        lstMonthTheFrequency.Items(1).Selected = (.BySetPosition = 2)
                        lstMonthTheFrequency.Items(2).Selected = (.BySetPosition = 3)
                        lstMonthTheFrequency.Items(3).Selected = (.BySetPosition = 4)
                        lstMonthTheFrequency.Items(4).Selected = (.BySetPosition = -1)

                        ' Clearing the old selection first leaves at most one item marked. If
                        ' FindByValue finds no match, no item stays marked.
                        If Not lstMonthTheDay.SelectedItem Is Nothing Then lstMonthTheDay.SelectedItem.Selected = False
                        Dim tmp As ListItem = lstMonthTheDay.Items.FindByValue(.ByDay(0).ToString)
                        If Not tmp Is Nothing Then
                            tmp.Selected = True
                        End If

                        txtMonthlyTheMonth.Text = .Interval.ToString
                    End If
                Case RecurrencePattern.FrequencyEnum.Yearly
                    optYearly.Checked = True
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "ChangeMe", "<script>changeView(4)</script>")
                    ' An empty ByDay means the "month and day" form. A non-empty ByDay means the
                    ' "Nth weekday of a month" form.
                    If .ByDay.Count = 0 Then
                        optYearlyEvery.Checked = True
                        ' The month is matched by its string value, so list values must use the
                        ' same text as ByMonth(0).ToString, for example "3" for March.
                        Dim tmp As ListItem = lstYearlyEveryMonth.Items.FindByValue(.ByMonth(0).ToString)
                        If Not tmp Is Nothing Then
                            tmp.Selected = True
                        End If
                        txtYearlyEveryDay.Text = .ByMonthDay(0).ToString
                    Else
                        optYearlyThe.Checked = True

                        ' Uses the same five-item order as the monthly frequency list: 1, 2, 3, 4,
                        ' -1.
                        lstYearlyTheFrequency.Items(0).Selected = (.BySetPosition = 1)
                        lstYearlyTheFrequency.Items(1).Selected = (.BySetPosition = 2)
                        lstYearlyTheFrequency.Items(2).Selected = (.BySetPosition = 3)
                        lstYearlyTheFrequency.Items(3).Selected = (.BySetPosition = 4)
                        lstYearlyTheFrequency.Items(4).Selected = (.BySetPosition = -1)

                        If .ByDay.Count > 0 Then
                            If Not lstYearlyTheDay.SelectedItem Is Nothing Then lstYearlyTheDay.SelectedItem.Selected = False
                            Dim tmp As ListItem = lstYearlyTheDay.Items.FindByValue(.ByDay(0).ToString)
                            If Not tmp Is Nothing Then
                                tmp.Selected = True
                            End If
                        End If

                        If .ByMonth.Count > 0 Then
                            If Not lstYearlyTheMonth.SelectedItem Is Nothing Then lstYearlyTheMonth.SelectedItem.Selected = False
                            Dim tmp As ListItem = lstYearlyTheMonth.Items.FindByValue(.ByMonth(0).ToString)
                            If Not tmp Is Nothing Then
                                tmp.Selected = True
                            End If
                        End If
                    End If
            End Select

            ' DateTime.MinValue marks "no end date", and the control then shows the repeat count
            ' instead.
            If .RepeatUntilUtc = DateTime.MinValue Then
                optRepeatUntil.Checked = False
                optRepeatCount.Checked = True
                txtRepeatCount.Text = .RepeatCount.ToString
            Else
                optRepeatCount.Checked = False
                optRepeatUntil.Checked = True
                dteEndBy.Value = Cybevex.Common.DateHelper.UtcToTimezone(.RepeatUntilUtc, UserSettings.GetTimezone())
            End If
        End With
    End Sub

    ''' <summary>
    ''' Defaults to a weekly pattern ending three months after the user's today, with no weekday
    ''' ticked. Because the method is public, calling it on a postback overwrites the user's
    ''' entries.
    ''' </summary>
    Public Sub LoadDefaults()
        Dim Today As DateTime = UserSettings.GetToday
        optWeekly.Checked = True

        optRepeatUntil.Checked = True
        dteEndBy.Value = Today.AddMonths(3)

        ' The Integer Day is assigned to Text through VB's implicit conversion. On the 7th, both
        ' boxes get "7".
        txtMonthEveryDay.Text = Today.Day
        txtYearlyEveryDay.Text = Today.Day

        ' "%M" formats the month as a number without a leading zero, with % marking a
        ' single-character custom format. A March date gives "3", so the month lists need unpadded
        ' numeric values for a match.
        Dim tmp As ListItem = lstYearlyEveryMonth.Items.FindByValue(Today.ToString("%M", Threading.Thread.CurrentThread.CurrentCulture))
        If Not tmp Is Nothing Then
            tmp.Selected = True
        End If

        ' tmp is reused for the second list. As with the first list, an unmatched month leaves
        ' that list's selection unchanged.
        tmp = lstYearlyTheMonth.Items.FindByValue(Today.ToString("%M", Threading.Thread.CurrentThread.CurrentCulture))
        If Not tmp Is Nothing Then
            tmp.Selected = True
        End If
    End Sub

End Class
