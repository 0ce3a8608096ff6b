Imports System.Web

''' <summary>
''' Each instance is one crumb that links to the next through m_NextBreadCrumb, so the head object
''' carries the whole trail. The attribute lets the chain be serialized as a unit.
''' </summary>
<Serializable()> _
Public Class BreadCrumb
    Private m_PageContext As PageContexts = PageContexts.NotSet
    Private m_URL As String
    Private m_Description As String
    ''' <summary>
    ''' Nothing marks this crumb as the last one in the trail. PathAsHTML renders that crumb as
    ''' plain text, not as a link.
    ''' </summary>
    Private m_NextBreadCrumb As BreadCrumb = Nothing

    Public Sub New(ByVal pageContext As PageContexts, ByVal url As String, ByVal description As String)
        m_PageContext = pageContext
        m_URL = url
        m_Description = description
    End Sub

    ''' <summary>
    ''' If no description was given, the text is looked up in the string resources under the enum
    ''' member's name. If that lookup fails, the name is shown in brackets. For example,
    ''' PageContexts.Categories with no resource entry yields "[Categories]". The result is stored
    ''' back into m_Description, so the lookup runs at most once per crumb.
    ''' </summary>
    Private ReadOnly Property Description() As String
        Get
            If m_Description.Length = 0 Then
                m_Description = Resources.Strings.ResourceManager.GetString(System.Enum.GetName(GetType(PageContexts), m_PageContext))
                If m_Description Is Nothing Then m_Description = "[" & System.Enum.GetName(GetType(PageContexts), m_PageContext) & "]"
                Return m_Description
            Else
                Return m_Description
            End If
        End Get
    End Property

    ''' <summary>
    ''' A root context resets this crumb and drops the rest of the trail. A context already in the
    ''' trail keeps that crumb, updates it and cuts off everything after it. Any other context is
    ''' passed down the chain and appended at the end. For example, with Categories &gt;
    ''' CategoryEdit, inserting CategoryEdit again only refreshes its URL, while inserting Projects
    ''' replaces the whole trail with one crumb.
    ''' </summary>
    Public Sub InsertBreadCrumb(ByVal pageContext As PageContexts, ByVal url As String, ByVal description As String)
        If BreadCrumb.IsRootPageContext(pageContext) Then
            m_PageContext = pageContext
            m_URL = url
            m_Description = description
            m_NextBreadCrumb = Nothing
        ElseIf pageContext = m_PageContext Then
            m_URL = url
            m_Description = description
            m_NextBreadCrumb = Nothing
        Else
            If Not m_NextBreadCrumb Is Nothing Then
                m_NextBreadCrumb.InsertBreadCrumb(pageContext, url, description)
            Else
                m_NextBreadCrumb = New BreadCrumb(pageContext, url, description)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the trail recursively from this crumb to the end. For A &gt; B &gt; C it gives "&lt;a
    ''' href=A&gt;A&lt;/a&gt; / &lt;a href=B&gt;B&lt;/a&gt; / C". Descriptions are HTML-encoded, and
    ''' URLs are attribute-encoded.
    ''' </summary>
    Public Function PathAsHTML() As String
        If m_NextBreadCrumb Is Nothing Then
            Return HttpUtility.HtmlEncode(Description)
        Else
            Return "<a href=""" & HttpUtility.HtmlAttributeEncode(m_URL) & """>" & HttpUtility.HtmlEncode(Description) & "</a> / " & m_NextBreadCrumb.PathAsHTML()
        End If
    End Function

    ''' <summary>
    ''' Contexts listed here start a new trail when inserted instead of being appended.
    ''' </summary>
    Public Shared Function IsRootPageContext(ByVal pageContext As PageContexts) As Boolean
        Select Case pageContext
            Case PageContexts.Projects, PageContexts.PublishFolders, PageContexts.Users, PageContexts.Groups, PageContexts.SecurityPage, PageContexts.ContentLibrary, PageContexts.Datasources, PageContexts.CustomFields, PageContexts.Categories, PageContexts.Settings, PageContexts.LicenseManager, PageContexts.Reports, PageContexts.ManagementConsole, PageContexts.Tasks
                Return True
            Case Else
                Return False
        End Select
    End Function
End Class
