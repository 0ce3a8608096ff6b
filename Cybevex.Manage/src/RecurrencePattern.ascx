<%@ Control Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ctlRecurrencePattern" %>
<%@ Register TagPrefix="uc" TagName="ctlDate" Src="~/ctlDate.ascx" %>
<input type="hidden" id="RecurrencePatternID" runat="server" />
<table>
<tr><td>
<asp:RadioButton ID="optMinutely" runat="server" GroupName="Frequency" Text="<%$ Resources:Strings, Minutely %>" /><br />
<asp:RadioButton ID="optHourly" runat="server" GroupName="Frequency" Text="<%$ Resources:Strings, Hourly %>" /><br />
<asp:RadioButton ID="optDaily" runat="server" GroupName="Frequency" Text="<%$ Resources:Strings, Daily %>" /><br />
<asp:RadioButton ID="optWeekly" runat="server" GroupName="Frequency" Text="<%$ Resources:Strings, Weekly %>" /><br />
<asp:RadioButton ID="optMonthly" runat="server" GroupName="Frequency" Text="<%$ Resources:Strings, Monthly %>" /><br />
<asp:RadioButton ID="optYearly" runat="server" GroupName="Frequency" Text="<%$ Resources:Strings, Yearly %>" />
</td><td>
<div data-recurrence-view="5"><asp:Literal runat="server" Text="<%$ Resources:Strings, Every %>" /> <asp:TextBox ID="txtMinutelyEvery" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, Minutes %>" /></div>
<div data-recurrence-view="0"><asp:Literal runat="server" Text="<%$ Resources:Strings, Every %>" /> <asp:TextBox ID="txtHourlyEvery" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, Hours %>" /></div>
<div data-recurrence-view="1"><asp:RadioButton ID="optDailyEvery" runat="server" GroupName="Daily" Checked="true" Text="<%$ Resources:Strings, Every %>" /> <asp:TextBox ID="txtDailyEveryDay" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, Days %>" /><br />
<asp:RadioButton ID="optDailyWeekday" runat="server" GroupName="Daily" Text="<%$ Resources:Strings, Everyweekday %>" /></div>
<div data-recurrence-view="2"><asp:Literal runat="server" Text="<%$ Resources:Strings, RecurEvery %>" /> <asp:TextBox ID="txtWeeklyEveryDay" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, WeeksOn %>" /><br />
<asp:CheckBox ID="chkMonday" runat="server" Text="<%$ Resources:Strings, Monday %>" />
<asp:CheckBox ID="chkTuesday" runat="server" Text="<%$ Resources:Strings, Tuesday %>" />
<asp:CheckBox ID="chkWednesday" runat="server" Text="<%$ Resources:Strings, Wednesday %>" />
<asp:CheckBox ID="chkThursday" runat="server" Text="<%$ Resources:Strings, Thursday %>" />
<asp:CheckBox ID="chkFriday" runat="server" Text="<%$ Resources:Strings, Friday %>" />
<asp:CheckBox ID="chkSaturday" runat="server" Text="<%$ Resources:Strings, Saturday %>" />
<asp:CheckBox ID="chkSunday" runat="server" Text="<%$ Resources:Strings, Sunday %>" /></div>
<div data-recurrence-view="3"><asp:RadioButton ID="optMonthlyDay" runat="server" GroupName="Monthly" Checked="true" Text="<%$ Resources:Strings, Day %>" /> <asp:TextBox ID="txtMonthEveryDay" runat="server" />
<asp:Literal runat="server" Text="<%$ Resources:Strings, OfEvery %>" /> <asp:TextBox ID="txtMonthEveryMonth" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, Months %>" /><br />
<asp:RadioButton ID="optMonthlyThe" runat="server" GroupName="Monthly" Text="<%$ Resources:Strings, The %>" />
<asp:DropDownList ID="lstMonthTheFrequency" runat="server">
<asp:ListItem Value="1" Text="<%$ Resources:Strings, First %>" />
<asp:ListItem Value="2" Text="<%$ Resources:Strings, Second %>" />
<asp:ListItem Value="3" Text="<%$ Resources:Strings, Third %>" />
<asp:ListItem Value="4" Text="<%$ Resources:Strings, Fourth %>" />
<asp:ListItem Value="-1" Text="<%$ Resources:Strings, Last %>" />
</asp:DropDownList>
<asp:DropDownList ID="lstMonthTheDay" runat="server">
<asp:ListItem Value="SU" Text="<%$ Resources:Strings, Sunday %>" />
<asp:ListItem Value="MO" Text="<%$ Resources:Strings, Monday %>" />
<asp:ListItem Value="TU" Text="<%$ Resources:Strings, Tuesday %>" />
<asp:ListItem Value="WE" Text="<%$ Resources:Strings, Wednesday %>" />
<asp:ListItem Value="TH" Text="<%$ Resources:Strings, Thursday %>" />
<asp:ListItem Value="FR" Text="<%$ Resources:Strings, Friday %>" />
<asp:ListItem Value="SA" Text="<%$ Resources:Strings, Saturday %>" />
</asp:DropDownList>
<asp:Literal runat="server" Text="<%$ Resources:Strings, OfEvery %>" /> <asp:TextBox ID="txtMonthlyTheMonth" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, Months %>" /></div>
<div data-recurrence-view="4"><asp:RadioButton ID="optYearlyEvery" runat="server" GroupName="Yearly" Checked="true" Text="<%$ Resources:Strings, Every %>" />
<asp:DropDownList ID="lstYearlyEveryMonth" runat="server">
<asp:ListItem Value="1" Text="<%$ Resources:Strings, January %>" />
<asp:ListItem Value="2" Text="<%$ Resources:Strings, February %>" />
<asp:ListItem Value="3" Text="<%$ Resources:Strings, March %>" />
<asp:ListItem Value="4" Text="<%$ Resources:Strings, April %>" />
<asp:ListItem Value="5" Text="<%$ Resources:Strings, May %>" />
<asp:ListItem Value="6" Text="<%$ Resources:Strings, June %>" />
<asp:ListItem Value="7" Text="<%$ Resources:Strings, July %>" />
<asp:ListItem Value="8" Text="<%$ Resources:Strings, August %>" />
<asp:ListItem Value="9" Text="<%$ Resources:Strings, September %>" />
<asp:ListItem Value="10" Text="<%$ Resources:Strings, October %>" />
<asp:ListItem Value="11" Text="<%$ Resources:Strings, November %>" />
<asp:ListItem Value="12" Text="<%$ Resources:Strings, December %>" />
</asp:DropDownList>
<asp:TextBox ID="txtYearlyEveryDay" runat="server" /><br />
<asp:RadioButton ID="optYearlyThe" runat="server" GroupName="Yearly" Text="<%$ Resources:Strings, The %>" />
<asp:DropDownList ID="lstYearlyTheFrequency" runat="server">
<asp:ListItem Value="1" Text="<%$ Resources:Strings, First %>" />
<asp:ListItem Value="2" Text="<%$ Resources:Strings, Second %>" />
<asp:ListItem Value="3" Text="<%$ Resources:Strings, Third %>" />
<asp:ListItem Value="4" Text="<%$ Resources:Strings, Fourth %>" />
<asp:ListItem Value="-1" Text="<%$ Resources:Strings, Last %>" />
</asp:DropDownList>
<asp:DropDownList ID="lstYearlyTheDay" runat="server">
<asp:ListItem Value="SU" Text="<%$ Resources:Strings, Sunday %>" />
<asp:ListItem Value="MO" Text="<%$ Resources:Strings, Monday %>" />
<asp:ListItem Value="TU" Text="<%$ Resources:Strings, Tuesday %>" />
<asp:ListItem Value="WE" Text="<%$ Resources:Strings, Wednesday %>" />
<asp:ListItem Value="TH" Text="<%$ Resources:Strings, Thursday %>" />
<asp:ListItem Value="FR" Text="<%$ Resources:Strings, Friday %>" />
<asp:ListItem Value="SA" Text="<%$ Resources:Strings, Saturday %>" />
</asp:DropDownList>
<asp:Literal runat="server" Text="<%$ Resources:Strings, OfString %>" />
<asp:DropDownList ID="lstYearlyTheMonth" runat="server">
<asp:ListItem Value="1" Text="<%$ Resources:Strings, January %>" />
<asp:ListItem Value="2" Text="<%$ Resources:Strings, February %>" />
<asp:ListItem Value="3" Text="<%$ Resources:Strings, March %>" />
<asp:ListItem Value="4" Text="<%$ Resources:Strings, April %>" />
<asp:ListItem Value="5" Text="<%$ Resources:Strings, May %>" />
<asp:ListItem Value="6" Text="<%$ Resources:Strings, June %>" />
<asp:ListItem Value="7" Text="<%$ Resources:Strings, July %>" />
<asp:ListItem Value="8" Text="<%$ Resources:Strings, August %>" />
<asp:ListItem Value="9" Text="<%$ Resources:Strings, September %>" />
<asp:ListItem Value="10" Text="<%$ Resources:Strings, October %>" />
<asp:ListItem Value="11" Text="<%$ Resources:Strings, November %>" />
<asp:ListItem Value="12" Text="<%$ Resources:Strings, December %>" />
</asp:DropDownList></div>
</td></tr>
<tr><td><asp:Literal runat="server" Text="<%$ Resources:Strings, RangeOfRecurrence %>" /></td><td>
<asp:RadioButton ID="optRepeatCount" runat="server" GroupName="Range" Text="<%$ Resources:Strings, EndAfter %>" /> <asp:TextBox ID="txtRepeatCount" runat="server" /> <asp:Literal runat="server" Text="<%$ Resources:Strings, Occurrences %>" /><br />
<asp:RadioButton ID="optRepeatUntil" runat="server" GroupName="Range" Text="<%$ Resources:Strings, EndBy %>" /> <uc:ctlDate ID="dteEndBy" runat="server" />
</td></tr>
</table>
