' Supplies the current thread culture's day names, month names and short date pattern as quoted
' strings ready to drop into a JavaScript date picker setup. JQueryDate returns a new, stateless
' helper on each call.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Web.Mvc

Public Module JQueryDateHtmlHelperModule
    <Extension()>
    Public Function JQueryDate(ByVal helper As HtmlHelper) As JQueryDateHtmlHelper
        Return New JQueryDateHtmlHelper()
    End Function
End Module

Public Class JQueryDateHtmlHelper
    Public ReadOnly Property DayNames As MvcHtmlString
        Get
            Return GetDayNames("dddd")
        End Get
    End Property

    Public ReadOnly Property DayNamesMin As MvcHtmlString
        Get
            Return GetDayNames("ddd")
        End Get
    End Property

    Private Function GetDayNames(ByVal formatString As String) As MvcHtmlString
        Dim dayNameList = New List(Of String)
        Dim date1 As DateTime = New DateTime(2011, 1, 1, System.Globalization.CultureInfo.InvariantCulture.Calendar)
        'Ensure sunday starts date
        date1 = date1.AddDays(7 - CInt(date1.DayOfWeek))
        ' 1 Jan 2011 is a Saturday (DayOfWeek 6), so adding 7 - 6 = 1 day gives Sunday 2 Jan. The
        ' seven names therefore run Sunday to Saturday, each in single quotes and joined by
        ' commas.
        For i As Integer = 0 To 6
            dayNameList.Add("'" & date1.AddDays(i).ToString(formatString, Thread.CurrentThread.CurrentCulture) & "'")
        Next
        Return New MvcHtmlString(String.Join(",", dayNameList.ToArray()))
    End Function

    Public ReadOnly Property MonthNames As MvcHtmlString
        Get
            Return New MvcHtmlString("'" & String.Join("','", Thread.CurrentThread.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames) & "'")
        End Get
    End Property

    Public ReadOnly Property DatePattern As MvcHtmlString
        Get
            ' Maps .NET pattern letters to the picker's: "yyyy" becomes "yy" and "MM" becomes
            ' "mm", so "MM/dd/yyyy" turns into "mm/dd/yy".
            Return New MvcHtmlString(Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.Replace("yy", "y").Replace("M", "m"))
        End Get
    End Property
End Class
