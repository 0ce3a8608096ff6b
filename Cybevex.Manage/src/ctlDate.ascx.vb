' A date-entry user control: a textbox paired with a link that opens a client-side picker against
' a date selection page and writes the result into the textbox by its client ID. Value parses the
' text through DateHelper, using the user's timezone and the current culture, and a successful
' parse rewrites the text in short-date form. EnteredText is the property that page validators
' read, and it returns that date as a culture-independent string, or an empty string when the text
' doesn't parse.
Imports System.Web.UI
Imports Cybevex.Controller
Imports Cybevex.Common
Imports Talrarix.MvcControllers

<ValidationProperty("EnteredText")>
Partial Public Class ctlDate
    Inherits UserControl

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Registering under a fixed type and key means the script tag is emitted only once per
        ' page, even when several of these controls load.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "PickDate", String.Format("<script src=""{0}""></script>", ResolveUrl("~/Scripts/PickDate.js")))
        lnkPickDate.NavigateUrl = String.Format("javascript:pickDate('{0}', '{1}')", Server.UrlEncode(Me.ResolveUrl("~/controls/DateSelect.aspx")), txtDate.ClientID)

        If Not String.IsNullOrEmpty(CssClass) Then txtDate.CssClass = CssClass
    End Sub

    Public Property CssClass As String

    Public Property TextboxId() As String
        Get
            Return txtDate.ID
        End Get
        Set(ByVal value As String)
            ' Static mode makes the rendered id equal the given ID, so client script can find the
            ' box by that exact name.
            txtDate.ClientIDMode = System.Web.UI.ClientIDMode.Static
            txtDate.ID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the width of the datepicker textbox.
    ''' </summary>
    ''' <value>The width of the text box</value>
    ''' <returns>The width of the text box.</returns>
    Public Property TextboxWidth() As System.Web.UI.WebControls.Unit
        Get
            Return txtDate.Width
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Unit)
            txtDate.Width = value
        End Set
    End Property

    Public ReadOnly Property TextboxClientId() As String
        Get
            Return txtDate.ClientID
        End Get
    End Property

    Public Property Enabled() As Boolean
        Get
            Return txtDate.Enabled
        End Get
        Set(ByVal value As Boolean)
            txtDate.Enabled = value
            lnkPickDate.Enabled = value
        End Set
    End Property

    Public Property Value() As Date
        Get
            ' IsValidDate also rewrites txtDate.Text, so reading Value can change what the textbox
            ' shows.
            If IsValidDate() Then
                Return CDate(txtDate.Text)
            Else
                ' For a Date, Nothing is the default value (DateTime.MinValue), and this control
                ' treats that value as "no date".
                Return Nothing
            End If
        End Get
        Set(ByVal value As Date)
            ' Assigning Nothing clears the box instead of showing the minimum date.
            If value = Nothing Then
                txtDate.Text = String.Empty
            Else
                txtDate.Text = value.ToShortDateString
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a string representation of the date value - suitable for passing to ExcuteAndBuild
    ''' </summary>
    ''' <remarks>Local settings are for display only.  String values must be in a standard format</remarks>
    Public ReadOnly Property EnteredText() As String
        Get
            If Value = Nothing Then
                Return String.Empty
            Else
                ' The invariant culture keeps the slash literal, so 5 March 2024 gives "2024/03/05"
                ' whatever the user's date separator.
                Return Value.ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
            End If
        End Get
    End Property

    Public Function IsValidDate() As Boolean
        Dim d As Date
        ' The result follows the current thread culture, so the text "03/05/2024" is read as 5
        ' March under a day-first culture and as 3 May under a month-first culture.
        If DateHelper.TryParseDate(txtDate.Text, d, UserSettings.GetTimezone(), System.Threading.Thread.CurrentThread.CurrentCulture) Then
            SetDate(d)
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub SetDate(ByVal Value As Date)
        txtDate.Text = Value.ToShortDateString()
    End Sub

    Public ReadOnly Property TextBoxValueIsEmpty() As Boolean
        Get
            ' Text made only of whitespace counts as empty here, whereas Value would simply fail
            ' to parse it.
            If String.IsNullOrEmpty(Trim(txtDate.Text.ToString)) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class
