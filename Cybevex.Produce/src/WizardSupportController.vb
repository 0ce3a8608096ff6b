' Serves the wizard's browser-side helper requests: CSV export and import of a repeated section's
' rows, file uploads into questions, downloads of attachments, library fragments and images, help
' text, save dialogs, previews and generated documents. Most actions first fetch the wizard
' session from Session by its log guid and go to its current page. They then find a question or
' section by fragment guid and object guid and, when it sits inside a repeat, pick the instance
' named by a comma-separated repeat path. Uploads take two steps, SelectFile and SelectFileUpload,
' and both read the question from the query string through GetCurrentQuestion and check names
' against the same GetSupportedFileTypes list. Uploaded images pass through PrepareImage, and
' GetImage re-encodes and optionally resizes images when they are served.
Imports Cybevex.Common.HtmlParsing.ObjectModel
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports Talrarix.MvcControllers
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports System.Drawing
Imports Cybevex.Common.Extensions
Imports Microsoft.Security.Application
Imports System.Net
Imports System.Text
Imports System.IO
Imports Cybevex.Common
Imports System.Configuration
Imports System.Globalization
Imports System.Web
Imports System.Web.SessionState
Imports AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder
Imports ContentItem = Cybevex.Model.ContentItem

''' <summary>
''' Request validation is turned off for every action, so posted values that look like markup reach
''' the actions unfiltered; Authorize requires a signed-in user for all of them.
''' </summary>
<ValidateInput(False), Authorize>
Public Class WizardSupportController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Streams the rows of one repeated section as a CSV download. The section is searched in the
    ''' session's current page and current repeat row, then narrowed by repeatPath when it sits
    ''' inside another repeat. One CSV column is produced for each visible column heading that holds
    ''' at least one question, with the column title as header and the first question found as the
    ''' source of every cell.
    ''' </summary>
    <System.Web.Mvc.HttpGet(), DuplicateLoginCheck()>
    Public Sub ExportItems(logGuid As String, fragmentGuid As Guid, objectId As Guid, repeatPath As String)
        Dim headers As String() = {}
        ' Read once per request; when true, every cell passes through the formula-escaping helper
        ' inside CSVString.
        Dim escapeExcelFormula As Boolean = Cybevex.Controller.GlobalOptionsController.GetEscapeExcelFormula(UserSettings.BusinessUnit, False)

        Dim questions As Cybevex.QAWizard.Design.Question() = {}
        Dim sb = New StringBuilder
        Dim wiz As WizardSession

        ' The content type, attachment header and UTF-8 byte order mark are written before the
        ' session lookup, so a request with an unknown logGuid still downloads a file that holds
        ' only the mark.
        Response.ContentType = "text/csv"
        Response.AddHeader("content-disposition", "attachment; filename=LineItems.csv")
        Response.BinaryWrite(System.Text.Encoding.UTF8.GetPreamble())

        wiz = General.GetWizardSession(Session, logGuid)
        If wiz Is Nothing Then Return

        Dim s As Cybevex.QAWizard.Section
        ' FindChildObjectDeep searches by fragment guid and object guid inside the current page's
        ' current repeat row, and the result is taken as a Section.
        s = wiz.Pages(wiz.CurrentPageIndex).Rows(wiz.CurrentPageRepeatIndex).FindChildObjectDeep(fragmentGuid, objectId)
        ' repeatPath is split on commas and handed to GetRepeatPathNode to pick the section
        ' instance inside its parent repeat.
        If s.LayoutRepeatParent IsNot Nothing Then s = s.WizardFragment.GetRepeatPathNode(s, repeatPath.Split(","c))

        For Each col As ColumnHeading In s.ColumnHeadings
            If col.IsVisible Then
                Dim qList = col.ColumnModel.SelectNodesByType(Of Cybevex.QAWizard.Design.Question)()
                If qList.Count > 0 Then
                    ' ReDim Preserve with the old length as the new upper bound grows each array
                    ' by one. The two arrays therefore stay the same length and share indexes:
                    ' headers(i) titles the column whose cells come from questions(i).
                    ReDim Preserve headers(headers.Length)
                    ReDim Preserve questions(questions.Length)

                    headers(headers.Length - 1) = col.ColumnModel.Title
                    questions(questions.Length - 1) = qList.Item(0)
                End If
            End If
        Next

        If headers.Length > -1 Then
            ' Header cells are quoted by CSVString and joined with commas, with no comma after the
            ' last one.
            For idx As Integer = 0 To headers.Length - 1
                sb.Append(CSVString(headers(idx), escapeExcelFormula))
                If idx < headers.Length - 1 Then sb.Append(",")
            Next

            sb.Append(Environment.NewLine)
            ' Each repeat row becomes one line. For each stored design question, the matching
            ' runtime question is found inside that row by fragment guid and question guid, so the
            ' same design question yields a different answer in each row.
            For Each line In s.Rows
                For idx As Integer = 0 To questions.Length - 1
                    Dim qAnswer = CType(line.FindChildObjectDeep(fragmentGuid, questions(idx).QuestionGuid), Cybevex.QAWizard.Question)
                    ' For group logic questions the cell holds the DisplayText of the first
                    ' selected answer. If no answer is selected, nothing is appended and the cell
                    ' stays empty between its commas.
                    If questions(idx).QuestionTypeID = Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum.GroupLogic Then
                        For Each answer In qAnswer.Answers
                            If answer.Selected Then
                                sb.Append(CSVString(
                                          CType(answer.AnswerModel,
                                          Cybevex.QAWizard.Design.GroupLogicAnswer).DisplayText, escapeExcelFormula))
                                Exit For
                            End If
                        Next
                    ElseIf questions(idx).QuestionTypeID = Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum.Datasource Then
                        ' For data source questions the cell is the value of the design's
                        ' DisplayField column in the data source's current row, not the question's
                        ' Value.
                        sb.Append(CSVString(CType(qAnswer, Cybevex.QAWizard.DatasourceQuestion).DataSource.ColumnValue(CType(qAnswer.QuestionModel, Cybevex.QAWizard.Design.DatasourceQuestion).DisplayField), escapeExcelFormula))
                    Else
                        sb.Append(CSVString(qAnswer.Value, escapeExcelFormula))
                    End If

                    ' The separator test uses headers.Length, which equals questions.Length here,
                    ' so every data line has as many commas as the header line.
                    If idx < headers.Length - 1 Then sb.Append(",")
                Next

                sb.Append(Environment.NewLine)
            Next
        End If

        ' The whole CSV is built in memory and written in a single call after the preamble.
        Response.Write(sb.ToString())
    End Sub

    ''' <summary>
    ''' Sends the file stored in a content library question of the session as a download. When the
    ''' design restricts the question to unformatted text, the string form of ContentData is sent as
    ''' text/plain. For every other restriction, ContentData is cast to a byte array and sent as
    ''' application/octet-stream. Any failure becomes a bare HttpException, including an unknown
    ''' session or question or a cast that does not fit.
    ''' </summary>
    Public Function GetAttachment(fragmentGuid As Guid, qid As Guid, logGuid As String,
                                  path As String) As ActionResult

        Try
            Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
            Dim q As Cybevex.QAWizard.ContentLibraryQuestion
            q = wiz.Pages(wiz.CurrentPageIndex).FindQuestionDeep(fragmentGuid, qid, Nothing)

            If q.LayoutRepeatParent IsNot Nothing Then q = q.WizardFragment.GetRepeatPathNode(q, path.Split(","c))

            ' Semicolons and commas in the uploaded name are replaced with underscores, since
            ' either would split the Content-Disposition value; "a;b,c.pdf" becomes "a_b_c.pdf".
            Response.AddHeader("Content-Disposition", "attachment;filename=" _
                                        & q.UploadedFileName.Replace(";"c, "_"c).Replace(","c, "_"c))

            ' This split matches SelectFileUpload, which stores a string in ContentData for
            ' UnformattedText and bytes for the other restrictions.
            If CType(q.QuestionModel, Cybevex.QAWizard.Design.ContentLibraryQuestion).ContentTypeRestriction = Model.ContentType.UnformattedText Then
                Return Content(q.ContentData.ToString(), "text/plain")
            Else
                Return File(CType(q.ContentData, Byte()), "application/octet-stream")
            End If
        Catch
            Throw New HttpException
        End Try

    End Function

    ''' <summary>
    ''' Downloads the stored data of a library content item by its guid. For an item of a business
    ''' unit other than the user's, the action returns Nothing, which MVC turns into an empty
    ''' response rather than an error.
    ''' </summary>
    Function GetFragment(fragGuid As Guid, publishedBy As DateTime?) As ActionResult
        Dim contentItem As ContentItem = Cybevex.Controller.ContentItemController.GetContentItem(fragGuid, False)

        If contentItem.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            Return Nothing
        End If

        ' A missing publishedBy is replaced by Date.MaxValue before the library read.
        If Not publishedBy.HasValue Then publishedBy = Date.MaxValue
        Dim data As Byte() = Cybevex.Library.LibraryService.GetData(contentItem.ProviderName, fragGuid.ToString(), contentItem.ReferenceId, publishedBy.Value)

        Try
            ' Name and extension are joined and cleaned of semicolons and commas the same way as
            ' in GetAttachment, and the content type is chosen from the extension.
            Response.AddHeader("Content-Disposition", "attachment;filename=" _
                                & (contentItem.Name & contentItem.Extension).Replace(";"c, "_"c).Replace(","c, "_"c))

            Return File(data, Cybevex.Common.Functions.GetFileContentType(contentItem.Extension))
        Catch
            Throw New HttpException
        End Try
    End Function

    ''' <summary>
    ''' Serves image bytes, optionally resized. The source is a content item found by imageGuid
    ''' (bound from the "Guid" request value), or else a custom-field binary found by dataGuid;
    ''' missing or empty bytes fall back to a NoImage picture. thumb "2" sizes the image by the
    ''' question's ImageSettings, thumb "1" fits it within 90 by 90 pixels, and any other value
    ''' keeps its own size. GIF and PNG keep their format, and every other input is re-encoded as
    ''' JPEG.
    ''' </summary>
    Function GetImage(<Bind(Prefix:="Guid")> imageGuid As Guid?, dataGuid As Guid?, thumb As String,
                      publishedBy As DateTime?, fragmentGuid As Guid?, logGuid As String,
                      questionId As Guid?, repeatPath As String) As ActionResult

        Dim data As Byte() = New Byte() {}

        Dim settings As Cybevex.QAWizard.Design.ImageSettings = Nothing
        ' Image settings are read only when a logGuid is given. GetCurrentQuestion then finds the
        ' question from the FragmentGuid, QuestionId and repeatPath query-string values, not from
        ' this method's parameters, and only the first answer's ImageSettings are used.
        If Not String.IsNullOrEmpty(logGuid) Then
            Dim q = GetCurrentQuestion()
            For Each answer In q.Answers
                settings = answer.AnswerModel.ImageSettings
                Exit For
            Next
        End If

        If imageGuid.HasValue Then
            Dim s As ContentItem = Cybevex.Controller.ContentItemController.GetContentItem(imageGuid.Value, True)
            If s IsNot Nothing Then
                ' A content item of another business unit yields Nothing, which the check below
                ' turns into the NoImage picture, the same as for a content item that is not
                ' found.
                If s.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    data = Nothing
                Else
                    If Not publishedBy.HasValue Then
                        publishedBy = Date.MaxValue
                    End If

                    data = Cybevex.Library.LibraryService.GetData(s.ProviderName, imageGuid.Value.ToString(), s.ReferenceId, publishedBy.Value)
                End If
            End If
        ElseIf dataGuid.HasValue Then
            Dim libraryProvider = New Cybevex.Library.CybevexLibraryProvider()
            ' Read for the signed-in user, not by the data id alone. No bytes serve the 'No Image'
            ' picture, as for a content item of another business unit.
            data = libraryProvider.GetCustomFieldBinary(ApplicationSettings.Conn, UserSettings.UserGuid, dataGuid.Value)
        End If

        Try
            Dim stream As MemoryStream

            ' If image does not exist, return the 'No Image' image.
            If data Is Nothing OrElse data.Length = 0 Then
                stream = New MemoryStream(System.IO.File.ReadAllBytes(Server.MapPath("~/Images/NoImage.png")))
            Else
                stream = New MemoryStream(data)
            End If

            Using original As New Bitmap(stream)
                Dim thumbStream As New MemoryStream()
                Dim newImgheight, newImgWidth As Integer
                Dim contentType As String

                newImgWidth = original.Width
                newImgheight = original.Height

                ' Image is not being resized (probably for a preview window). Bypass resizing.
                If Not String.IsNullOrEmpty(logGuid) AndAlso settings IsNot Nothing AndAlso settings.MaxWidth = 0 AndAlso settings.MaxHeight = 0 Then
                    thumb = "0"
                End If

                If thumb = "2" Then
                    Dim maxWidth As Double = settings.MaxWidth
                    Dim maxHeight As Double = settings.MaxHeight
                    ' Settings in other units are converted to pixels, and the Min with
                    ' Double.MaxValue caps each converted value at the largest Double.
                    If settings.UnitOfMeasure <> UnitsOfMeasure.Pixels Then
                        maxWidth = Math.Min(MeasureConversionHelper.Convert(maxWidth, settings.UnitOfMeasure, UnitsOfMeasure.Pixels), Double.MaxValue)
                        maxHeight = Math.Min(MeasureConversionHelper.Convert(maxHeight, settings.UnitOfMeasure, UnitsOfMeasure.Pixels), Double.MaxValue)
                    End If

                    ' Stretching assigns the maxima directly and ignores the aspect ratio; the
                    ' Double values are rounded to Integer on assignment.
                    If settings.StretchToFit Then
                        ' Stretch image to the maximum width and height
                        newImgWidth = maxWidth
                        newImgheight = maxHeight
                    Else
                        ' If the image is wider than allowed, resize to meet maximum width.
                        ' If the resized image is taller than allowed, resize to meet maximum height.
                        Dim ratio As Double = 0
                        ' Worked example: a 400 by 300 image with maxima of 200 by 200 gets ratio
                        ' 0.5 from the width test and becomes 200 by 150; 150 is within the height
                        ' limit, so the second test changes nothing. A 300 by 600 image passes the
                        ' width test, and the height test scales it by one third to 100 by 200.
                        If newImgWidth > maxWidth Then
                            ratio = maxWidth / newImgWidth
                            newImgWidth = newImgWidth * ratio
                            newImgheight = newImgheight * ratio
                        End If
                        ratio = 0
                        If newImgheight > maxHeight Then
                            ratio = maxHeight / newImgheight
                            newImgWidth = newImgWidth * ratio
                            newImgheight = newImgheight * ratio
                        End If
                    End If

                    ' Drawing the original into a new Bitmap of the target size does the scaling.
                    ' The result is saved in the original's format for GIF and PNG and as JPEG
                    ' otherwise, with the matching content type.
                    Using bmpThumb As New Bitmap(original, newImgWidth, newImgheight)
                        If original.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                            contentType = "image/gif"
                            bmpThumb.Save(thumbStream, original.RawFormat)
                        ElseIf original.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                            contentType = "image/png"
                            bmpThumb.Save(thumbStream, original.RawFormat)
                        Else
                            contentType = "image/jpeg"
                            bmpThumb.Save(thumbStream, Imaging.ImageFormat.Jpeg)
                        End If
                    End Using

                ElseIf thumb = "1" AndAlso (newImgWidth > 90 Or newImgheight > 90) Then
                    ' Image is a thumbnail for quality selected images. 

                    If newImgWidth > newImgheight Then
                        ' The longer side becomes 90 and the other side is divided by the same
                        ' factor. For example, 300 by 120 has a factor of 300/90, about 3.33, so
                        ' it becomes 90 by 36. Images with both sides at most 90 skip this branch
                        ' and are sent at their own size.
                        newImgheight = newImgheight / (newImgWidth / 90)
                        newImgWidth = 90
                    Else
                        newImgWidth = newImgWidth / (newImgheight / 90)
                        newImgheight = 90
                    End If
                    Using bmpThumb As New Bitmap(original, newImgWidth, newImgheight)
                        If original.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                            contentType = "image/gif"
                            bmpThumb.Save(thumbStream, original.RawFormat)
                        ElseIf original.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                            contentType = "image/png"
                            bmpThumb.Save(thumbStream, original.RawFormat)
                        Else
                            contentType = "image/jpeg"
                            bmpThumb.Save(thumbStream, Imaging.ImageFormat.Jpeg)
                        End If
                    End Using
                Else
                    ' Without resizing, the original bitmap is saved again, so inputs other than
                    ' GIF and PNG are still re-encoded as JPEG.
                    If original.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                        contentType = "image/gif"
                        original.Save(thumbStream, original.RawFormat)
                    ElseIf original.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                        contentType = "image/png"
                        original.Save(thumbStream, original.RawFormat)
                    Else
                        contentType = "image/jpeg"
                        original.Save(thumbStream, Imaging.ImageFormat.Jpeg)
                    End If
                End If

                ' The stream is rewound so that File reads it from the start; the source bitmap is
                ' disposed when the Using block ends.
                thumbStream.Position = 0
                Return File(thumbStream, contentType)
            End Using
        Catch
            ' Any decoding or saving failure, such as bytes that are not an image, becomes a bare
            ' HttpException.
            Throw New HttpException
        End Try

    End Function

    ''' <summary>
    ''' Shows the file picker page. The message listing the allowed types comes from the same
    ''' GetSupportedFileTypes list that SelectFileUpload checks. Both therefore depend on the
    ''' UploadType, FragmentGuid, QuestionId, logGuid and repeatPath query-string values.
    ''' </summary>
    <System.Web.Mvc.HttpGet()>
    Public Function SelectFile() As ActionResult
        PrepareFileTypeMessage(ViewData, GetSupportedFileTypes())
        Dim httpRuntime = CType(ConfigurationManager.GetSection("system.web/httpRuntime"), System.Web.Configuration.HttpRuntimeSection)
        ' MaxRequestLength is in kilobytes; dividing by 1024 and rounding away from zero gives
        ' megabytes for the message, so 4096 shows as 4 and 10240 as 10. The raw kilobyte value is
        ' passed to the view as well.
        ViewData("sizeMsg") = String.Format(Resources.Strings.FileSizeLarge, Math.Round(httpRuntime.MaxRequestLength / 1024, 0, MidpointRounding.AwayFromZero))
        ViewData("MaxRequestLength") = httpRuntime.MaxRequestLength.ToString()

        Return View()
    End Function

    ''' <summary>
    ''' Receives an upload for the current question and stores it in the wizard session. With
    ''' fileTypes=1 in the query, only the name in dataFile is checked against the allowed types, so
    ''' the page can reject a file before sending it. An invalid name is answered with a message
    ''' listing the allowed types. Otherwise the first posted file is checked the same way and
    ''' written into the question according to UploadType.
    ''' </summary>
    Public Function SelectFileUpload() As ActionResult

        Try
            Dim validExtension As Boolean = False
            Dim q = GetCurrentQuestion()
            Dim fileName = String.Empty

            Dim supportedFileTypes = GetSupportedFileTypes()
            Response.ContentType = "text/plain"

            If Request.QueryString("fileTypes") = "1" Then
                ' Check the file extension is not one expected.
                For Each extension As String In supportedFileTypes
                    ' Each allowed entry is cut from its first dot, so "*.png" becomes ".png",
                    ' while ".png" and "*" stay as they are, and "*" accepts any name. The trimmed
                    ' entry is compared with the end of the name ignoring case, so "Photo.PNG"
                    ' matches ".png".
                    Dim characterPosition As Integer
                    characterPosition = extension.IndexOf("."c)
                    If characterPosition >= 0 Then
                        extension = extension.Substring(characterPosition, extension.Length - characterPosition)
                    End If
                    If extension = "*" OrElse
                        Request.QueryString("dataFile").EndsWith(extension.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        validExtension = True
                        Exit For
                    End If
                Next

                If Not validExtension Then
                    Return Content(String.Format(Resources.Strings.MsgInvalidFileType, Join(supportedFileTypes, ",")))
                End If
            Else
                ' Only the first posted file is read. A request with no file throws here and is
                ' answered with 500 by the handlers below.
                Dim uploadFile As HttpPostedFileBase = Request.Files(0)
                ' Check the file extension is not one expected.
                For Each extension As String In supportedFileTypes
                    Dim characterPosition As Integer
                    characterPosition = extension.IndexOf("."c)
                    If characterPosition >= 0 Then
                        extension = extension.Substring(characterPosition, extension.Length - characterPosition)
                    End If
                    If extension = "*" OrElse
                        uploadFile.FileName.EndsWith(extension.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        validExtension = True
                        Exit For
                    End If
                Next
                If validExtension Then
                    ' A name that carries a client path keeps only its last backslash-separated
                    ' segment, so "C:\docs\a.txt" becomes "a.txt"; forward slashes are not split.
                    If uploadFile.FileName.Contains("\") Then
                        Dim fullName = uploadFile.FileName.Split("\"c)
                        fileName = fullName(fullName.Length - 1)
                    Else
                        fileName = uploadFile.FileName
                    End If

                    If Request.QueryString("UploadType") = "data" Then
                        ' Write to q.CustomData
                        Using streamReader As New StreamReader(uploadFile.InputStream)
                            ' For data uploads, the whole file is read as text into the CustomData
                            ' of the data source question.
                            CType(q, Cybevex.QAWizard.DatasourceQuestion).CustomData = streamReader.ReadToEnd()
                        End Using
                    ElseIf Request.QueryString("UploadType") = "content" Then
                        ' Content uploads branch on the design restriction. Plain text is stored
                        ' as a string and also copied into Value, images pass through PrepareImage
                        ' in their own format without resizing, and anything else is stored as raw
                        ' bytes. GetAttachment reads these back with the same split.
                        Dim restriction = CType(q.QuestionModel, Cybevex.QAWizard.Design.ContentLibraryQuestion).ContentTypeRestriction
                        If restriction = ContentType.UnformattedText Then
                            ' Write to q.ContentData
                            Using streamReader As New StreamReader(uploadFile.InputStream)
                                CType(q, Cybevex.QAWizard.ContentLibraryQuestion).ContentData = streamReader.ReadToEnd()
                                q.Value = CType(q, Cybevex.QAWizard.ContentLibraryQuestion).ContentData
                            End Using
                        ElseIf restriction = ContentType.Image Then
                            ' Resize the image
                            Dim data As Byte() = PrepareImage(uploadFile.InputStream, False, Nothing, True)
                            CType(q, Cybevex.QAWizard.ContentLibraryQuestion).ContentData = data
                        Else
                            Dim data As Byte()

                            Using binaryReader As New BinaryReader(uploadFile.InputStream)
                                ' ContentLength bytes are read in one call, and disposing the
                                ' reader also closes the upload stream.
                                data = binaryReader.ReadBytes(uploadFile.ContentLength)
                                CType(q, Cybevex.QAWizard.ContentLibraryQuestion).ContentData = data
                            End Using
                        End If

                        ' The file name is kept for the Content-Disposition header of later
                        ' downloads, and any earlier validation message is cleared.
                        CType(q, Cybevex.QAWizard.ContentLibraryQuestion).UploadedFileName = fileName
                        CType(q, Cybevex.QAWizard.ContentLibraryQuestion).LastValidationMessage = ""
                    ElseIf Request.QueryString("UploadType") = "ink" Then
                        Dim imageData As Byte()

                        ' Ink backgrounds are resized according to the ink question's own
                        ' ResizeBackgroundImage flag and ImageSettings, saved as PNG, and stored
                        ' as a base64 string.
                        imageData = PrepareImage(uploadFile.InputStream, CType(q, Cybevex.QAWizard.InkQuestion).InkQuestionModel.ResizeBackgroundImage, CType(q, Cybevex.QAWizard.InkQuestion).InkQuestionModel.ImageSettings, False)
                        CType(q, Cybevex.QAWizard.InkQuestion).Background = Convert.ToBase64String(imageData)
                    End If
                End If
            End If

        Catch ex As HttpException
            ' A web event code of 3004 is answered with 413 Request Entity Too Large, and any
            ' other HttpException with 500.
            If ex.WebEventCode = 3004 Then
                Return New HttpStatusCodeResult(HttpStatusCode.RequestEntityTooLarge)
            End If
            Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
        Catch ex As Exception
            Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
        End Try

        ' Every other exception ends with 500. An upload whose extension did not match still
        ' ends with 200 OK.
        Return New HttpStatusCodeResult(HttpStatusCode.OK)

    End Function

    ''' <summary>
    ''' Quotes one CSV cell: inner double quotes are doubled and the result is wrapped in quotes, so
    ''' He said "hi" becomes "He said ""hi""". DBNull gives an empty, unquoted string. When turned
    ''' on, formula escaping runs after the quotes are doubled and before the wrapping.
    ''' </summary>
    Private Function CSVString(value As Object, escapeExcelFormula As Boolean) As String
        Dim result As String = String.Empty

        If value Is DBNull.Value Then Return String.Empty
        result = value.ToString.Replace("""", """""")

        If escapeExcelFormula Then result = Functions.GetEscapedExcelFormula(result)

        Return """" & result & """"
    End Function

    ''' <summary>
    ''' Finds the session question named by the query string: logGuid, FragmentGuid, QuestionId and,
    ''' for questions inside a repeat, a comma-separated repeatPath. A missing or malformed
    ''' FragmentGuid or QuestionId makes the Guid constructor throw.
    ''' </summary>
    Private Function GetCurrentQuestion() As Cybevex.QAWizard.Question
        Dim logGuid As String = Request.QueryString("logGuid")
        Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
        Dim fragGuid = New Guid(Request.QueryString("FragmentGuid"))
        Dim questionId = New Guid(Request.QueryString("QuestionId"))

        Dim q = wiz.Pages(wiz.CurrentPageIndex).FindQuestionDeep(fragGuid, questionId, Nothing)
        If q.LayoutRepeatParent IsNot Nothing Then q = q.WizardFragment.GetRepeatPathNode(q, Request.QueryString("repeatPath").Split(","c))

        Return q
    End Function

    ''' <summary>
    ''' Returns the allowed extensions for the current UploadType. The array is empty when
    ''' UploadType is unknown, when no restriction below matches, or when the data provider lookup
    ''' fails, and an empty list lets no name pass the checks in SelectFileUpload.
    ''' </summary>
    Private Function GetSupportedFileTypes() As String()
        Dim fileTypes As String()
        Dim supportedFileTypes As String() = New String() {}

        Dim q As Cybevex.QAWizard.Design.Question = GetCurrentQuestion().QuestionModel

        If Request.QueryString("UploadType") = "data" Then

            ' Find name of provider for data source in current question
            Try
                ' The provider is matched by name against the loaded data source extensions and
                ' asked for its comma-separated SupportedFileTypes. Any error in the lookup, cast
                ' or split returns the empty list.
                Dim name As String = Cybevex.Controller.DataServiceController.GetDataServiceProviderName(CType(q, Cybevex.QAWizard.Design.DatasourceQuestion).DataSourceGuid)
                Dim dataservice = Cybevex.ExtensionService.ExtensionService.GetDatasources()

                For Each item In dataservice
                    If item.Key = name Then
                        fileTypes = CType(item.Value, Cybevex.Extension.Datasource.IQueryProvidedData).SupportedFileTypes().Split(","c)
                        Return fileTypes
                    End If
                Next
            Catch
                Return supportedFileTypes
            End Try
        ElseIf Request.QueryString("UploadType") = "content" Then
            Select Case CType(q, Cybevex.QAWizard.Design.ContentLibraryQuestion).ContentTypeRestriction
                Case ContentType.DocumentFragment
                    fileTypes = New String() {".doc", ".docx"}
                    Return fileTypes
                Case ContentType.UnformattedText
                    fileTypes = New String() {".txt"}
                    Return fileTypes
                ' Image and unrestricted content use the question's ValidExtensions, split on
                ' commas, when they are set. Otherwise images get four picture extensions and
                ' unrestricted content gets "*", which accepts any file.
                Case ContentType.Image, ContentType.None
                    If String.IsNullOrWhiteSpace(CType(q, Cybevex.QAWizard.Design.ContentLibraryQuestion).ValidExtensions) Then
                        If CType(q, Cybevex.QAWizard.Design.ContentLibraryQuestion).ContentTypeRestriction = ContentType.Image Then
                            fileTypes = New String() {".bmp", ".gif", ".jpg", ".png"}
                        Else
                            fileTypes = New String() {"*"}
                        End If
                    Else
                        fileTypes = CType(q, Cybevex.QAWizard.Design.ContentLibraryQuestion).ValidExtensions.Split(","c)
                    End If
                    Return fileTypes
                Case ContentType.Audio
                    fileTypes = New String() {".wav", ".mp3"}
                    Return fileTypes
            End Select
        ElseIf Request.QueryString("UploadType") = "ink" Then
            ' Ink backgrounds also accept ".jpeg", which the image default for content questions
            ' does not.
            fileTypes = New String() {".bmp", ".gif", ".jpg", ".jpeg", ".png"}
            Return fileTypes
        End If
        Return supportedFileTypes
    End Function

    ''' <summary>
    ''' Sets the "Message" view data, plus "Extension" when more than one type is allowed, and shows
    ''' a "*" entry as the localized attachment text. With one type, the chosen message is a format
    ''' string filled with that type; ink has no single-type message, so its message would be empty.
    ''' With several types, the list goes in parentheses into "Extension", so {".doc", ".docx"}
    ''' gives "(.doc, .docx)", and the message stays unformatted. An empty list takes this second
    ''' branch and shows "()".
    ''' </summary>
    Private Sub PrepareFileTypeMessage(viewDictionary As ViewDataDictionary, fileTypes As String())

        Dim supportedTypes = ""
        Dim altMessage = ""
        For idx As Integer = 0 To fileTypes.Length - 1
            If idx > 0 Then supportedTypes += ", "
            If fileTypes(idx) = "*" Then
                supportedTypes += Resources.Strings.Attachment
            Else
                supportedTypes += fileTypes(idx)
            End If
        Next

        If fileTypes.Length = 1 Then
            If Request.QueryString("UploadType") = "data" Then
                altMessage = Resources.Strings.SelectDataFileMsg
            ElseIf Request.QueryString("UploadType") = "content" Then
                altMessage = Resources.Strings.SelectContentFileMsg
            End If
            supportedTypes = String.Format(altMessage, supportedTypes)
        Else
            If Request.QueryString("UploadType") = "data" Then
                altMessage = Resources.Strings.SelectDataMultipleFileMsg
            ElseIf Request.QueryString("UploadType") = "content" Then
                altMessage = Resources.Strings.SelectContentMultipleFileMsg
            ElseIf Request.QueryString("UploadType") = "ink" Then
                altMessage = Resources.Strings.SelectMultipleBackgroundImageMsg
            End If
            viewDictionary("Extension") = "(" & supportedTypes & ")"
            supportedTypes = altMessage
        End If

        viewDictionary("Message") = supportedTypes
    End Sub

    ''' <summary>
    ''' Decodes an uploaded image, turns it upright from its stored rotation hint, sets its
    ''' resolution and returns the encoded bytes. SelectFileUpload uses it for content images
    ''' (native format, no resize) and for ink backgrounds (PNG, resized by the settings). settings
    ''' is read only when resizeBackgroundImage is true.
    ''' </summary>
    Public Shared Function PrepareImage(inputStream As Stream, resizeBackgroundImage As Boolean, settings As Cybevex.QAWizard.Design.ImageSettings, useNativeFormat As Boolean) As Byte()

        Using original As Bitmap = New Bitmap(inputStream)
            Dim stream = New MemoryStream()

            ' The resolution is set to 96 dots per inch on the bitmap before any save.
            original.SetResolution(96.0F, 96.0F)

            ' The first byte of property item &H112 selects a rotation: 3 turns the bitmap 180
            ' degrees, 6 turns it 90 and 8 turns it 270, and other values leave it as it is.
            ' Rotating before the resize means the sizes below are the upright ones, so 4000 by
            ' 3000 with value 6 becomes 3000 by 4000. The item is removed so the rotation is not
            ' applied again when the saved bytes are read.
            Dim propItem = original.PropertyItems().FirstOrDefault(Function(t) t.Id = &H112)
            If (Not propItem Is Nothing) Then
                If (propItem.Value(0) = 3) Then
                    original.RotateFlip(RotateFlipType.Rotate180FlipNone)
                ElseIf (propItem.Value(0) = 6) Then
                    original.RotateFlip(RotateFlipType.Rotate90FlipNone)
                ElseIf (propItem.Value(0) = 8) Then
                    original.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End If

                original.RemovePropertyItem(&H112)
            End If

            Try
                If resizeBackgroundImage Then
                    ' Only written for converting to inches for now...
                    Dim size = Model.MeasureConversionHelper.ScaleDimensions(
                        MeasureConversionHelper.Convert(original.Width, UnitsOfMeasure.Pixels, UnitsOfMeasure.Inches),
                        MeasureConversionHelper.Convert(original.Height, UnitsOfMeasure.Pixels, UnitsOfMeasure.Inches),
                        0, 0, MeasureConversionHelper.Convert(settings.MaxWidth, settings.UnitOfMeasure, UnitsOfMeasure.Inches),
                        MeasureConversionHelper.Convert(settings.MaxHeight, settings.UnitOfMeasure, UnitsOfMeasure.Inches), settings.StretchToFit)

                    size.Width = MeasureConversionHelper.Convert(size.Width, UnitsOfMeasure.Inches, UnitsOfMeasure.Pixels)
                    size.Height = MeasureConversionHelper.Convert(size.Height, UnitsOfMeasure.Inches, UnitsOfMeasure.Pixels)

                    Using resized As Bitmap = New Bitmap(original, CInt(size.Width), CInt(size.Height))
                        ' With useNativeFormat, the resized bitmap's own RawFormat is passed to
                        ' Save; otherwise PNG is used.
                        resized.Save(stream, If(useNativeFormat, resized.RawFormat, Imaging.ImageFormat.Png))
                    End Using
                Else
                    original.Save(stream, If(useNativeFormat, original.RawFormat, Imaging.ImageFormat.Png))
                End If
            Catch ex As ArgumentNullException
                ' If Save throws ArgumentNullException, such as when the chosen format has no
                ' encoder, the original bitmap is written as PNG into the same stream.
                original.Save(stream, Imaging.ImageFormat.Png)
            End Try

            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Turns old-style wizard links into the "wizard/&lt;guid&gt;/" route, keeping the whole
    ''' original query string. In order of precedence, the guid comes from the project group of an
    ''' answer file (AnswerFileID), from the project group of a project log (LogGuid), or directly
    ''' from TemplateGroupGuid or id. Any value that is missing, unparsable or not found leads to
    ''' the home-page script.
    ''' </summary>
    <DuplicateLoginCheck()>
    Public Function LegacyTemplateWizard() As ActionResult

        Dim templateGroupGuid As String = ""
        Dim answerFile As AnswerFile = Nothing
        Dim log As ProjectLog = Nothing

        If Request.QueryString("TemplateGroupGuid") <> "" Then
            templateGroupGuid = Request.QueryString("TemplateGroupGuid")
        ElseIf Request.QueryString("id") <> "" Then
            templateGroupGuid = Request.QueryString("id")
        End If

        If Request.QueryString("AnswerFileID") <> "" Then
            Try
                answerFile = Cybevex.Controller.AnswerFileController.GetAnswerFileNoXml(Integer.Parse(Request.QueryString("AnswerFileID")))
            Catch
                Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
            End Try

            If answerFile Is Nothing Then Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))

            ' The redirect is relative, and Request.Url.Query keeps its leading "?", so
            ' "?AnswerFileID=7" goes to "wizard/<group guid>/?AnswerFileID=7".
            Return New RedirectResult("wizard/" &
                                      HttpUtility.UrlPathEncode(answerFile.ProjectGroupGuid.ToString()) & "/" &
                                      Request.Url.Query)
        ElseIf Request.QueryString("LogGuid") <> "" Then
            Try
                log = Cybevex.Controller.ProjectLogController.GetProjectLog(New Guid(Request.QueryString("LogGuid")), UserSettings.TenantKey)
            Catch
                Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
            End Try

            If log Is Nothing Then Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))

            Return New RedirectResult("wizard/" & HttpUtility.UrlPathEncode(log.ProjectGroupGuid.ToString()) & "/" & Request.Url.Query)
        ElseIf Not String.IsNullOrEmpty(templateGroupGuid) Then
            ' "?id=abc" redirects to "wizard/abc/?id=abc"; the value is path-encoded but not
            ' checked to be a guid.
            Return New RedirectResult("wizard/" & HttpUtility.UrlPathEncode(templateGroupGuid) & "/" & Request.Url.Query)
        End If

        Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))

    End Function

    ''' <summary>
    ''' Reformats a currency string for the client. The current culture is cloned only when the
    ''' requested symbol or patterns differ, because the current culture's NumberFormat is normally
    ''' read-only and cannot be changed in place. The value is parsed with currency rules under that
    ''' culture and written with the "C" specifier and the given number of decimal places. Under
    ''' en-US with "$", that culture's own patterns and 2 places, "1234.5" becomes "$1,234.50". Any
    ''' parse or format failure returns the input unchanged.
    ''' </summary>
    <HttpPostOrRedirect()>
    Function FormatCurrency(value As String, symbol As String, positivePattern As Integer,
                            negativePattern As Integer, decimalPlaces As Integer) As JsonResult

        Dim culture = CultureInfo.CurrentCulture

        If culture.NumberFormat.CurrencySymbol <> symbol Or culture.NumberFormat.CurrencyPositivePattern <> positivePattern Or culture.NumberFormat.CurrencyNegativePattern <> negativePattern Then
            culture = culture.Clone()
            culture.NumberFormat.CurrencySymbol = symbol
            culture.NumberFormat.CurrencyPositivePattern = positivePattern
            culture.NumberFormat.CurrencyNegativePattern = negativePattern
        End If

        Try
            Dim dValue = Decimal.Parse(value, NumberStyles.Currency, culture)
            Return Json(String.Format(culture, "{0:C" & decimalPlaces.ToString & "}", dValue))
        Catch ex As Exception
            Return Json(value)
        End Try
    End Function

    <HttpPostOrRedirect()>
    Function GetAddress(addressId As String) As JsonResult

        ' addressId goes through Convert.ToInt32, so an id that is not numeric throws before the
        ' lookup. The access check uses the fetched address's own id, and a user without access
        ' gets UnauthorizedAccessException instead of the address.
        Dim address As AddressBookItem = Cybevex.Controller.AddressController.GetAddress(Convert.ToInt32(addressId))

        If Not Cybevex.Controller.AddressController.HasAccess(UserSettings.UserGuid, address.AddressId) Then

            Throw New System.UnauthorizedAccessException()
        End If

        ' Format dates for display
        For Each field In address.CustomFields
            ' Date fields are reformatted through CDate in the current culture.
            ' Values that do not parse are left as they were.
            If field.ValidationType = Model.ValidationType.DateType AndAlso Not String.IsNullOrEmpty(field.Value) Then
                Try
                    field.Value = CDate(field.Value)
                Catch
                End Try
            End If
        Next

        Return Json(address)
    End Function

    ''' <summary>
    ''' Returns a question's formatted help text, taken from the repeat instance at repeatPath when
    ''' one is given. The text is sanitized before line breaks become "&lt;br /&gt;", so the
    ''' inserted tags are not removed by the sanitizing. Any failure, such as an unknown session or
    ''' question, returns an empty string.
    ''' </summary>
    <HttpPostOrRedirect()>
    Public Function GetHelpText(fragmentGuid As Guid, questionGuid As Guid, logGuid As String,
                                repeatPath As String) As JsonResult
        Try
            Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
            Dim q = wiz.Pages(wiz.CurrentPageIndex).FindQuestionDeep(fragmentGuid, questionGuid, Nothing)
            Dim field As Cybevex.QAWizard.Question

            If String.IsNullOrEmpty(repeatPath) Then
                field = q
            Else
                field = q.WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c))
            End If

            Return Json(HtmlParsing.Sanitize(field.HelpTextFormatted).Replace(vbNewLine, "<br />"))
        Catch ex As Exception
            Return Json("")
        End Try
    End Function

    ''' <summary>
    ''' Returns a column's help text. FindQAObject searches for the column starting at the current
    ''' page. When no column matches, reading ColumnModel on the null result throws, and the catch
    ''' answers with an empty string.
    ''' </summary>
    <HttpPostOrRedirect()>
    Public Function GetObjectHelpText(objectId As Guid, logGuid As String) As JsonResult
        Try
            Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
            Dim p = wiz.Pages(wiz.CurrentPageIndex)
            Dim col As Cybevex.QAWizard.Column = FindQAObject(wiz, objectId, p)

            Return Json(HtmlParsing.Sanitize(col.ColumnModel.HelpText).Replace(vbNewLine, "<br />"))
        Catch ex As Exception
            Return Json("")
        End Try
    End Function

    ''' <summary>
    ''' Builds the save dialog text. It starts as the wizard's default in-progress file name with
    ''' its references evaluated. It is replaced by the session's task list state comment when a
    ''' workflow exists and that comment is not empty. An unknown session renders the view without a
    ''' description.
    ''' </summary>
    <System.Web.Mvc.HttpGet()>
    Function SavePrompt(logGuid As String) As ActionResult
        Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
        Dim helpText As String = ""

        If wiz IsNot Nothing Then
            If Not String.IsNullOrEmpty(wiz.WizardModel.DefaultInProgressFileName) Then
                helpText = AnswerExpressionBuilder.EvaluateValidReferences(wiz.WizardModel.DefaultInProgressFileName, wiz, Nothing, False)
            End If

            Dim service As New Data.Service.TaskListStateService()

            If wiz.Workflow IsNot Nothing AndAlso wiz.Workflow.WorkflowModel.HasWorkflow AndAlso wiz.Workflow.TaskListStateGuid <> Guid.Empty Then
                Dim tls = service.GetTaskListState(wiz.Workflow.TaskListStateGuid, UserSettings.TenantKey)

                If tls IsNot Nothing AndAlso tls.Comment <> "" Then
                    helpText = tls.Comment
                End If
            End If


            ViewBag.SaveMessageDescription = HtmlParsing.Sanitize(helpText)
        End If

        Return View()
    End Function

    ''' <summary>
    ''' Renders the temporary-user save dialog with the evaluated help text and with the access code
    ''' and any error message held on the session's TemporaryUserSave.
    ''' </summary>
    <System.Web.Mvc.HttpGet()>
    Function TempUserSavePrompt(logGuid As String) As ActionResult
        Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
        Dim helpText As String = ""

        If wiz IsNot Nothing Then
            If Not String.IsNullOrEmpty(wiz.WizardModel.TemporaryUserSaveSettings.HelpText) Then
                helpText = AnswerExpressionBuilder.EvaluateValidReferences(wiz.WizardModel.TemporaryUserSaveSettings.HelpText, wiz, Nothing, False)
            End If

            ViewBag.AccessCodeDescription = HtmlParsing.Sanitize(helpText)
            ViewBag.AccessCode = wiz.TemporaryUserSave.AccessCode
            ViewBag.Err = wiz.TemporaryUserSave.ErrorMessage
        End If

        Return View()
    End Function

    <System.Web.Mvc.HttpGet(), AdHocLoginCheck()>
    Function TempUserReassignPrompt() As ActionResult
        Return View()
    End Function

    <System.Web.Mvc.HttpGet()>
    Function ImportRepeatedItems() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Imports a CSV upload as new rows of a repeated section, reading only file names that end in
    ''' ".csv". The first line is a header, and each CSV header is matched, ignoring case, to a
    ''' column title of the section; CSV columns with no match are skipped. Each later line adds one
    ''' repeat instance until the data ends or the section's MaximumRepeats is reached, where 0
    ''' means no limit. Any failure shows the incorrect CSV message, and rows added before the
    ''' failure stay in the session.
    ''' </summary>
    <HttpPostOrRedirect()>
    Public Function ImportRepeatedItems(logGuid As String, fragmentGuid As Guid, objectid As Guid,
                                        repeatpath As String, uploadControl As HttpPostedFileBase) As ActionResult
        If uploadControl IsNot Nothing AndAlso uploadControl.FileName IsNot Nothing AndAlso uploadControl.FileName.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then
            Dim wiz As WizardSession = General.GetWizardSession(Session, logGuid)
            Dim s As Cybevex.QAWizard.Section = Nothing

            Dim questions As Cybevex.QAWizard.Design.Question() = {}
            Dim headers As String() = {}
            Dim csvColumnToHeaders As Integer()
            Dim firstNewRow As Integer

            Try
                Dim csvFile As New Microsoft.VisualBasic.FileIO.TextFieldParser(uploadControl.InputStream)
                s = wiz.Pages(wiz.CurrentPageIndex).Rows(wiz.CurrentPageRepeatIndex).FindChildObjectDeep(fragmentGuid, objectid)
                If s.LayoutRepeatParent IsNot Nothing Then s = s.WizardFragment.GetRepeatPathNode(s, repeatpath.Split(","c))

                ' Holds the index of the last row present before the import, which is handed to
                ' the client script at the end.
                firstNewRow = s.Rows.Count - 1

                ' Unlike ExportItems, hidden columns are included here, so a CSV can fill columns
                ' that the export leaves out.
                For Each col As ColumnHeading In s.ColumnHeadings
                    Dim qList = col.ColumnModel.SelectNodesByType(Of Cybevex.QAWizard.Design.Question)()
                    If qList.Count > 0 Then
                        ReDim Preserve headers(headers.Length)
                        ReDim Preserve questions(questions.Length)

                        headers(headers.Length - 1) = col.ColumnModel.Title
                        questions(questions.Length - 1) = qList.Item(0)
                    End If
                Next

                csvFile.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                csvFile.SetDelimiters(",")
                csvFile.HasFieldsEnclosedInQuotes = True

                ' Read in the header values
                Dim csvHeaders As String() = csvFile.ReadFields()
                ' The map has one slot per CSV column and holds an index into headers and
                ' questions, or -1 when the column has no match.
                ReDim Preserve csvColumnToHeaders(csvHeaders.Length - 1)

                ' Prepare to populate answers for each repeated instance 
                For idx As Integer = 0 To csvColumnToHeaders.Length - 1
                    csvColumnToHeaders(idx) = -1
                Next

                ' Map csv columns to wiz column headers
                For idx1 As Integer = 0 To csvHeaders.Length - 1
                    For idx2 As Integer = 0 To headers.Length - 1
                        ' The inner loop stops at the first match, so when two section columns
                        ' share a title, the earlier one receives the data.
                        If csvHeaders(idx1).EqualsIgnoreCase(headers(idx2)) Then
                            csvColumnToHeaders(idx1) = idx2
                            Exit For
                        End If
                    Next
                Next

                ' Insert repeated rows for the CSV data
                While Not csvFile.EndOfData And (
                        CInt(s.SectionModel.MaximumRepeats) = 0 OrElse s.Rows.Count < CInt(s.SectionModel.MaximumRepeats))
                    ' With MaximumRepeats at 5, three existing rows and four data lines, two rows
                    ' are added and the last two lines are never read.
                    s.AddRepeatedInstance(s.Rows.Count)
                    Dim r As RepeatRow = s.Rows(s.Rows.Count - 1)
                    ' A data line with fewer fields than the header makes fields(idx) throw, which
                    ' ends the import in the catch.
                    Dim fields As String() = csvFile.ReadFields()

                    ' Set the answers for the repeated instance
                    For idx As Integer = 0 To csvColumnToHeaders.Length - 1
                        If csvColumnToHeaders(idx) > -1 Then
                            If questions(csvColumnToHeaders(idx)) IsNot Nothing Then
                                Dim answer As Cybevex.QAWizard.Question = r.FindChildObjectDeep(fragmentGuid, questions(csvColumnToHeaders(idx)).QuestionGuid)
                                ' Group logic answers are matched by DisplayText ignoring case,
                                ' and only the first match is selected; a value with no match
                                ' selects nothing.
                                If answer.QuestionModel.QuestionTypeID = Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum.GroupLogic Then
                                    For Each i In answer.Answers
                                        If CType(i.AnswerModel, Design.GroupLogicAnswer).DisplayText.EqualsIgnoreCase(fields(idx)) Then
                                            i.Selected = True
                                            Exit For
                                        End If
                                    Next
                                ElseIf answer.QuestionModel.QuestionTypeID = Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum.Datasource Then
                                    ' Each data source row is made current in turn until its
                                    ' display-field value equals the CSV text, ignoring case. If
                                    ' no row matches, the index held before the search is
                                    ' restored.
                                    Dim selectedRowOriginally As Boolean = False
                                    Dim originalIndex As Integer = CType(answer, Cybevex.QAWizard.DatasourceQuestion).SelectedIndex
                                    For row_id As Integer = 0 To CType(answer, Cybevex.QAWizard.DatasourceQuestion).DataSource.RowCount(False) - 1
                                        CType(answer, Cybevex.QAWizard.DatasourceQuestion).SelectedIndex = row_id
                                        If CType(answer, Cybevex.QAWizard.DatasourceQuestion).DataSource.ColumnValue(CType(answer.QuestionModel, Design.DatasourceQuestion).DisplayField).ToString().EqualsIgnoreCase(fields(idx)) Then
                                            selectedRowOriginally = True
                                            Exit For
                                        End If
                                    Next
                                    If Not selectedRowOriginally Then
                                        CType(answer, Cybevex.QAWizard.DatasourceQuestion).SelectedIndex = originalIndex
                                    End If
                                    ' Loads the float values into the question, taking into consideration the current selected Locale
                                ElseIf answer.QuestionModel.QuestionTypeID = Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum.UserPrompt AndAlso CType(answer, Cybevex.QAWizard.UserPromptQuestion).UserPromptQuestionModel.ValidationType = Model.ValidationType.Numeric Then
                                    Dim userPromptQuestion = CType(answer, Cybevex.QAWizard.UserPromptQuestion)
                                    Dim decimalValue As Decimal
                                    ' Numeric prompts are parsed with currency rules in the
                                    ' question's CurrencyCulture. In a culture with comma decimals
                                    ' and two places allowed, "1.234,567" parses to 1234.567 and
                                    ' rounds to 1234.57, then passes through an invariant string
                                    ' back to a Decimal. Text that does not parse is stored as
                                    ' typed.
                                    If Decimal.TryParse(fields(idx), NumberStyles.Currency, userPromptQuestion.CurrencyCulture, decimalValue) Then
                                        ' Round the provided float value to the allowed number of decimal places
                                        decimalValue = Math.Round(decimalValue, userPromptQuestion.UserPromptQuestionModel.DecimalPlaces)
                                        ' Cast to decimal to ensure consistent format specifier
                                        ' Then re-parse to the invariant, as the wizard is originally set up for fields imported from QuestionnaireService
                                        userPromptQuestion.Value = Decimal.Parse(decimalValue.ToString("0.###############", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                                    Else
                                        userPromptQuestion.Value = fields(idx)
                                    End If
                                Else
                                    ' All other question types take the raw CSV text as their
                                    ' Value.
                                    answer.Value = fields(idx)
                                End If
                            End If
                        End If

                    Next
                End While

            Catch
                ViewBag.Message = Resources.Strings.IncorrectCsv
                Return View()
            End Try

            'This script is returned to the parent window DOM of upload
            Return Content("<!DOCTYPE html><html><body><script type=""text/javascript"">" & String.Format("  parent.wiz.importComplete('{0}', '{1}', '{2}', '{3}');", s.WizardFragment.InstanceId.ToString(), s.SectionGuid.ToString(), Microsoft.Security.Application.Encoder.JavaScriptEncode(repeatpath, False), firstNewRow.ToString()) & "</script></body></html>")
        Else
            ' An upload with no file, no name or another extension gets the same incorrect CSV
            ' message.
            ViewBag.Message = Resources.Strings.IncorrectCsv
            Return View()
        End If
    End Function

    ''' <summary>
    ''' Searches depth-first for the Column whose ColumnGuid equals objectId. Only IContainer
    ''' objects are tested and descended into, children are visited in their stored order, and the
    ''' first match wins. Nothing means no column in that subtree has the guid.
    ''' </summary>
    Private Function FindQAObject(wiz As WizardSession, objectId As Guid, currentObject As Object) As Object

        If TypeOf (currentObject) Is Cybevex.QAWizard.IContainer Then
            If TypeOf (currentObject) Is Cybevex.QAWizard.Column Then
                If CType(currentObject, Cybevex.QAWizard.Column).ColumnGuid = objectId Then
                    Return currentObject
                End If
            End If

            For Each child In CType(currentObject, Cybevex.QAWizard.IContainer).Children
                Dim result = FindQAObject(wiz, objectId, child)
                If result IsNot Nothing Then Return result
            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Starts a preview generation for the session named by the logGuid query value and sends the
    ''' browser to the progress page for the new job. With no session, the returned page closes its
    ''' own window. The wizard is tagged with the user's business unit before it is handed to the
    ''' worker.
    ''' </summary>
    <System.Web.Mvc.HttpGet(), DuplicateLoginCheck()>
    Function Preview() As ActionResult

        Dim jobGuid = Guid.NewGuid()
        Dim wiz As WizardSession = General.GetWizardSession(Session, Request.QueryString("logGuid"))

        If wiz Is Nothing Then
            Return Content("<html><body><script>window.close();</script></body></html>")
        End If

        wiz.BusinessUnitGuid = UserSettings.BusinessUnit
        Dim currentTime As Date? = Nothing
        Dim generationDeviceTime = Talrarix.MvcControllers.AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(currentTime)
        ' SerializeWizard is true whenever session state is not held in process.
        Dim worker = New Cybevex.Worker.Processing() With {
                        .JobGuid = jobGuid,
                        .Wizard = wiz,
                        .GenType = GenerationType.Preview,
                        .SerializeWizard = Session.Mode <> SessionStateMode.InProc
                    }
        worker.RunTaskParallel(generationDeviceTime)

        ' Both the job guid and logGuid are URL-encoded into the progress page's query.
        Return Redirect("~/GenerateProgress?Preview=1&JobGuid=" & HttpUtility.UrlEncode(jobGuid.ToString()) & "&logGuid=" & HttpUtility.UrlEncode(Request.QueryString("logGuid")))
    End Function

    ''' <summary>
    ''' Looks up the documents the job produced for the current user. Exactly one document redirects
    ''' straight to the download handler, with its cleaned display name and extension in the path
    ''' and its id, extension and job in the query. Zero or several documents render a list view.
    ''' </summary>
    <System.Web.Mvc.HttpGet(), DuplicateLoginCheck()>
    Function PreviewFinish(jobGuid As Guid) As ActionResult
        Dim documents As DocumentCollection = Cybevex.Controller.DocumentController.GetDocumentsByJobId(jobGuid, UserSettings.UserGuid)
        If documents.Count = 1 Then
            Return Redirect("~/DocumentDownload.ashx/" & Microsoft.Security.Application.Encoder.UrlEncode(Common.Functions.MakeValidFileName(documents.Item(0).DisplayName)) & documents.Item(0).Extension & "?FileId=" & HttpUtility.UrlEncode(documents.Item(0).DocumentId.ToString()) & "&Extension=" & HttpUtility.UrlEncode(documents.Item(0).Extension) & "&JobId=" & HttpUtility.UrlEncode(jobGuid.ToString()))
        Else
            Return View(documents)
        End If
    End Function

    ''' <summary>
    ''' Sends job documents as a download. With getAll true, every document of the job is streamed
    ''' into one zip written directly to the response, and the action returns Nothing because the
    ''' body is already sent. Otherwise the single file named by fileId and extension is streamed. A
    ''' missing file or any error is answered with a plain "File does not exist." message.
    ''' </summary>
    <DuplicateLoginCheck>
    Async Function DocumentDownload(fileId As Guid?, extension As String, jobId As Guid, getAll As Boolean?, logGuid As Guid?) As Threading.Tasks.Task(Of ActionResult)
        Dim size = 0

        ' The script timeout is raised to 1800 seconds for this request.
        Server.ScriptTimeout = 1800
        Dim sessionId As String = Session.SessionID

        ' When a log guid is given, the download is logged as an analytics interaction with
        ' EventType "download", or "downloadAll" when getAll is true; focus and blur share one
        ' timestamp.
        If logGuid.HasValue Then
            Cybevex.Controller.ProjectLogController.InsertAnalyticsInteractionLog(New Model.AnalyticsInteractionLog() With {
                 .LogGuid = logGuid.Value,
                 .ControlID = "Finish page download",
                 .EventType = "download" & If(getAll, "All", ""),
                 .FocusTimeUtc = DateTime.UtcNow,
                 .BlurTimeUtc = DateTime.UtcNow,
                 .PageTitle = "Download"
                 })
        End If

        If getAll.HasValue AndAlso getAll.Value Then
            Response.AddHeader("Content-Disposition", "attachment")
            Response.ContentType = Cybevex.Common.Functions.GetFileContentType(".zip")

            Dim documents As DocumentCollection = Cybevex.Controller.DocumentController.GetDocumentsByJobId(jobId, UserSettings.UserGuid)
            Dim index As Integer = 0

            Using zipStream = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(Response.OutputStream)
                For Each docInfo As Document In documents
                    index += 1
                    ' The running index keeps names unique inside the zip, so two documents named
                    ' "Report" with ".docx" become "Report1.docx" and "Report2.docx". The index is
                    ' added before MakeValidFileName and the extension after it.
                    Dim fileName As String = Common.Functions.MakeValidFileName(docInfo.DisplayName & CStr(index)) & docInfo.Extension
                    Dim entry = New ICSharpCode.SharpZipLib.Zip.ZipEntry(fileName)
                    ' GetStream returns the document size through its last argument, and that size
                    ' is set on the entry before the entry is opened.
                    Using stream = Cybevex.Controller.DocumentController.GetStream(UserSettings.UserGuid, docInfo.DocumentId, docInfo.Extension, jobId, size)
                        entry.Size = size
                        zipStream.PutNextEntry(entry)
                        stream.CopyTo(zipStream)
                    End Using
                Next
                ' Finish writes the end of the zip archive after the last entry.
                zipStream.Finish()
            End Using
            Return Nothing
        Else
            Try
                ' fileId.Value throws when no file id is given, and the catch turns that into the
                ' same message.
                Dim docStream As Stream = Await Cybevex.Controller.DocumentController.GetStreamAsync(UserSettings.UserGuid, fileId.Value, extension, jobId)
                If docStream Is Nothing Then Return Content("File does not exist.")

                Response.Headers.Remove("Pragma")
                Response.AddHeader("Content-Disposition", "attachment")

                Return File(docStream, Cybevex.Common.Functions.GetFileContentType(extension))
            Catch ex As Exception
                Return Content("File does not exist.")
            End Try
        End If
    End Function

End Class
