Imports System.Web.UI.WebControls
Imports System.Globalization
Imports Talrarix.MvcControllers

''' <summary>
''' Time entry component
''' </summary>
''' <remarks>
''' <p>Name: ctlTime.ascx.vb</p>
''' <p>Version: 8.0</p>
''' <p>Date: 12.06.12</p>
'''</remarks>
Partial Class ctlTime
    Inherits System.Web.UI.UserControl

#Region "Members"

    Private _CssClass As String

#End Region

#Region "Events"

    ''' <summary>
    ''' When the page loads.
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">EventArgs</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only a non-empty CssClass replaces the class set on the textbox in markup.
        If Not String.IsNullOrEmpty(Me.CssClass) Then
            txtTime.CssClass = Me.CssClass
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or Sets CSS Style.
    ''' </summary>
    ''' <value>CSS Style to apply to the control.</value>
    ''' <returns>CSS Style applied to the control.</returns>
    Public Property CssClass() As String
        Get
            Return _CssClass
        End Get
        Set(ByVal value As String)
            _CssClass = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Text Box Width.
    ''' </summary>
    ''' <value>Text Box Width.</value>
    ''' <returns>Current Text Box Width.</returns>
    Public Property TextboxWidth() As Unit
        Get
            Return txtTime.Width
        End Get
        Set(ByVal value As Unit)
            txtTime.Width = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the value of the time control.
    ''' </summary>
    ''' <value>TimeSpan value of time.</value>
    ''' <returns>TimeSpan value of time.</returns>
    Public Property Value() As TimeSpan
        Get
            ' IsValidTime rewrites the box into the current culture's short time pattern, so
            ' reading Value also reformats the box and lets ParseExact below match.
            If IsValidTime() Then
                Dim d As DateTime = Date.ParseExact(txtTime.Text, CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern, Nothing, DateTimeStyles.NoCurrentDateDefault)
                'Remove date from DateTime to create new time instance
                Return New TimeSpan(d.Hour, d.Minute, 0)
            Else
                'Zero if date is invalid
                Return New TimeSpan(0)
            End If
        End Get
        Set(ByVal value As TimeSpan)
            ' A zero span clears the box, so midnight and an empty entry both read back as zero.
            If value.Ticks = 0 Then
                txtTime.Text = String.Empty
            Else
                ' Adding the span to Date.MinValue gives a DateTime only for formatting; 9 hours
                ' 30 minutes shows as "09:30" or "9:30 AM" depending on culture.
                txtTime.Text = Date.MinValue.Add(value).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            End If
        End Set
    End Property

        ''' <summary>
        ''' Checks whether the value is a valid time.
        ''' </summary>
        ''' <returns>True / False if value is a valid time.</returns>
        Public Function IsValidTime() As Boolean
            Dim sTimeToValidate As String

            ' An empty box is invalid and is never reformatted.
            If txtTime.Text.Length = 0 Then
                Return False
            End If

            sTimeToValidate = txtTime.Text

            ' CDate parses with the current culture and also accepts full dates; SetTime keeps
            ' only the time part.
            If CheckTime(sTimeToValidate) Then
                SetTime(CDate(sTimeToValidate))

                Return True
            Else
                'Shortcut for Now specifier
                sTimeToValidate = sTimeToValidate.ToLowerInvariant

                ' The text is lower-cased first, so "NOW" and "Noon" also match.
                If sTimeToValidate = "now" Then
                    Dim timeNow As DateTime

                    timeNow = UserSettings.GetNow

                    ' Minutes are padded to two digits, so 9 hours 5 minutes becomes "9:05" before
                    ' SetTime converts it back to a time.
                    SetTime(timeNow.Hour.ToString & ":" & timeNow.Minute.ToString("0#"))

                    Return True
                ElseIf sTimeToValidate = "noon" Then
                    SetTime("12:00 PM")

                    Return True
                ElseIf sTimeToValidate = "midnight" Then
                    SetTime("12:00 AM")

                    Return True
                End If

                'Perhaps allow 9am, 0900, 900, etc.
                If IsNumeric(sTimeToValidate) AndAlso sTimeToValidate.Length = 3 Then
                    If CheckTime(sTimeToValidate.Substring(0, 1) & ":" & sTimeToValidate.Substring(1, 2)) Then
                        SetTime(sTimeToValidate.Substring(0, 1) & ":" & sTimeToValidate.Substring(1, 2))

                        Return True
                    End If
                ElseIf IsNumeric(sTimeToValidate) AndAlso sTimeToValidate.Length = 4 Then
                    If CheckTime(sTimeToValidate.Substring(0, 2) & ":" & sTimeToValidate.Substring(2, 2)) Then

                        SetTime(sTimeToValidate.Substring(0, 2) & ":" & sTimeToValidate.Substring(2, 2))

                        Return True
                    End If
                End If

                ' On failure the text is left as typed.
                Return False
            End If
        End Function

    ''' <summary>
    ''' Checks we can convert the string to a valid time.
    ''' </summary>
    ''' <param name="Value">Value to test.</param>
    ''' <returns>True / False if can convert to a valid time.</returns>
    Private Function CheckTime(ByRef Value As String) As Boolean
        ' Any exception from the conversion counts as not a time; Value itself is not changed.
        Try
            Dim testDate As Date = CDate(Value)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the textbox to the correct time format.
    ''' </summary>
    ''' <param name="Value">Valid time value to set.</param>
    Private Sub SetTime(ByVal Value As Date)
        ' Writing the short time pattern is what lets the Value getter parse the text exactly.
        txtTime.Text = Value.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
    End Sub

#End Region
End Class
