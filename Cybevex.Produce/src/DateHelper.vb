' Parses a date string in the current user's time zone and thread culture. It returns
' DateTime.MinValue on failure, so callers must test for that value.
Imports System.Threading
Imports Talrarix.MvcControllers

Public Class DateHelper
    Public Shared Function ToDate(value As String) As DateTime
        Dim dateValue As DateTime
        If Cybevex.Common.DateHelper.TryParseDate(value, dateValue, UserSettings.GetTimezone(), Thread.CurrentThread.CurrentCulture) Then
            Return dateValue
        Else
            Return DateTime.MinValue
        End If
    End Function
End Class
