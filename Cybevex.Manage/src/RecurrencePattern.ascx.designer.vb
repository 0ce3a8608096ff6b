Partial Public Class ctlRecurrencePattern

    '''<summary>
    '''RecurrencePatternID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RecurrencePatternID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''optMinutely control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optMinutely As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''optHourly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optHourly As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''optDaily control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optDaily As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''optWeekly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optWeekly As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''optMonthly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optMonthly As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''optYearly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optYearly As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtMinutelyEvery control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMinutelyEvery As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHourlyEvery control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHourlyEvery As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''optDailyEvery control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optDailyEvery As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtDailyEveryDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDailyEveryDay As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''optDailyWeekday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optDailyWeekday As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtWeeklyEveryDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtWeeklyEveryDay As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chkMonday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMonday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkTuesday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkTuesday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkWednesday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkWednesday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkThursday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkThursday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkFriday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkFriday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkSaturday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSaturday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkSunday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSunday As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''optMonthlyDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optMonthlyDay As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtMonthEveryDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMonthEveryDay As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtMonthEveryMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMonthEveryMonth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''optMonthlyThe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optMonthlyThe As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lstMonthTheFrequency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstMonthTheFrequency As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstMonthTheDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstMonthTheDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtMonthlyTheMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMonthlyTheMonth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''optYearlyEvery control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optYearlyEvery As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lstYearlyEveryMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstYearlyEveryMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtYearlyEveryDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtYearlyEveryDay As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''optYearlyThe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optYearlyThe As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''lstYearlyTheFrequency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstYearlyTheFrequency As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstYearlyTheDay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstYearlyTheDay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstYearlyTheMonth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstYearlyTheMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''optRepeatCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optRepeatCount As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtRepeatCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRepeatCount As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''optRepeatUntil control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optRepeatUntil As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''dteEndBy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dteEndBy As Global.Cybevex.Manage.ctlDate
End Class
