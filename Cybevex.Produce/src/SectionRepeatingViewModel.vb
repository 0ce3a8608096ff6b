' Adds a repeat path and export detection to a repeating section view model. IsExporting compares
' the current request's URL and form fields against this section.
Imports System.Web
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core

Public Class SectionRepeatingViewModel
    Inherits SectionRepeatingLayoutViewModel

    Public Property RepeatPath As String
    Public Sub New(sectionModel As Section)
        MyBase.New(sectionModel)
        ' RepeatPath stays Nothing when the section has no repeat parent.
        If sectionModel.LayoutRepeatParent IsNot Nothing Then
            RepeatPath = sectionModel.LayoutRepeatParent.RepeatPath()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for an exportSection request whose objectId form field equals this
    ''' section's Guid, where the section is repeated and either there is no repeat parent or the
    ''' posted repeatPath matches. On such a request, a missing or malformed objectId makes New Guid
    ''' throw.
    ''' </summary>
    Public Function IsExporting() As Boolean
        If HttpContext.Current.Request.RawUrl.Contains("exportSection") AndAlso
            Section.SectionGuid = New Guid(HttpContext.Current.Request.Form("objectId")) AndAlso
            Section.SectionModel.IsRepeated Then
            If Section.LayoutRepeatParent Is Nothing OrElse
                Section.LayoutRepeatParent.RepeatPath() = HttpContext.Current.Request.Form("repeatPath") Then
                Return True
            End If
        End If
        Return False
    End Function
End Class
