Imports Cybevex.Model
Imports Cybevex.Controller
Imports Cybevex.Library
Imports Talrarix.MvcControllers
Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Imports System.Drawing

Public Class GetImage
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    ''' <summary>
    ''' Thumbnails are bounded to 90 by 90 pixels.
    ''' </summary>
    Private Const HEIGHT_LIMIT As Integer = 90
    Private Const WIDTH_LIMIT As Integer = 90

    ''' <summary>
    ''' Guid selects a content item, which needs ContentLibrary permission and the same business
    ''' unit; DataGuid selects a stored binary, which needs Design permission. Guid wins when both
    ''' are given. Any path that yields no bytes falls back to Images/NoImage.jpg.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim bImageContent As Byte() = New Byte() {}
        Dim ctlStreamImage As MemoryStream
        Dim strImageItemGuid As String = context.Request.QueryString("Guid")
        Dim strImageGuid As String = context.Request.QueryString("DataGuid")

        If Not String.IsNullOrEmpty(strImageItemGuid) Then
            If UserSettings.HasAccess(Permissions.ContentLibrary) Then
                Dim item As ContentItem = ContentItemController.GetContentItem(New Guid(strImageItemGuid), True)
                If item IsNot Nothing Then
                    If item.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                        ' An item from another business unit yields Nothing, which the fallback
                        ' below turns into the placeholder image.
                        bImageContent = Nothing
                    Else
                        bImageContent = LibraryService.GetData(item.ProviderName, strImageItemGuid, item.ReferenceId, Date.MaxValue)
                    End If
                End If
            End If
        ElseIf Not String.IsNullOrEmpty(strImageGuid) Then
            If UserSettings.HasAccess(Permissions.Design) Then
                Dim provider As New CybevexLibraryProvider
                bImageContent = provider.GetBinary(ApplicationSettings.Conn, New Guid(strImageGuid))
            End If
        End If

        ' Any failure while decoding or writing is caught and ignored, leaving the response with
        ' whatever had already been written.
        Try
            ' Covers a missing permission, a missing item and empty data alike, since each leaves
            ' the array Nothing or empty.
            If bImageContent Is Nothing OrElse bImageContent.Length = 0 Then
                ctlStreamImage = New MemoryStream(File.ReadAllBytes(context.Server.MapPath("Images/NoImage.jpg")))
            Else
                ctlStreamImage = New MemoryStream(bImageContent)
            End If

            Using ctlBitmap = New Bitmap(ctlStreamImage)
                Dim iWidth As Integer = ctlBitmap.Width
                Dim iHeight As Integer = ctlBitmap.Height

                ' Only Thumb=1 shrinks the image, and only when a side exceeds its limit; smaller
                ' images keep their size.
                If context.Request.QueryString("Thumb") = "1" AndAlso (iWidth > WIDTH_LIMIT Or iHeight > HEIGHT_LIMIT) Then
                    ' Scales the longer side to 90 and keeps the aspect ratio. A 300x150 image
                    ' becomes 90x45, from 150/(300/90)=45. A 100x400 image becomes 22x90, because
                    ' CInt rounds 22.5 to the even 22. A square 200x200 takes the Else branch and
                    ' becomes 90x90.
                    If iWidth > iHeight Then
                        iHeight = CInt(iHeight / (iWidth / WIDTH_LIMIT))
                        iWidth = WIDTH_LIMIT
                    Else
                        iWidth = CInt(iWidth / (iHeight / HEIGHT_LIMIT))
                        iHeight = HEIGHT_LIMIT
                    End If

                    ' This Bitmap constructor draws the source image scaled to the new size.
                    Using ctlThumbImage As New Bitmap(ctlBitmap, iWidth, iHeight)
                        Using ctlOutputStream As New MemoryStream
                            ' GIF and PNG sources keep their format. Every other source format is
                            ' re-encoded as JPEG.
                            If ctlBitmap.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                                context.Response.ContentType = "image/gif"
                                ctlThumbImage.Save(ctlOutputStream, ctlBitmap.RawFormat)
                                ' Encodes into a MemoryStream first because the GDI+ PNG encoder
                                ' needs a seekable stream, which the response output stream is
                                ' not.
                                ctlOutputStream.WriteTo(context.Response.OutputStream)
                            ElseIf ctlBitmap.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                                context.Response.ContentType = "image/png"
                                ctlThumbImage.Save(ctlOutputStream, ctlBitmap.RawFormat)
                                ctlOutputStream.WriteTo(context.Response.OutputStream)
                            Else
                                context.Response.ContentType = "image/jpeg"
                                ctlThumbImage.Save(ctlOutputStream, Imaging.ImageFormat.Jpeg)
                                ctlOutputStream.WriteTo(context.Response.OutputStream)
                            End If
                        End Using
                    End Using
                Else
                    ' This unscaled path repeats the same format choice, re-encoding the decoded
                    ' bitmap rather than sending the original bytes.
                    Using ctlOutputStream As New MemoryStream
                        If ctlBitmap.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                            context.Response.ContentType = "image/gif"
                            ctlBitmap.Save(ctlOutputStream, ctlBitmap.RawFormat)
                            ctlOutputStream.WriteTo(context.Response.OutputStream)
                        ElseIf ctlBitmap.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                            context.Response.ContentType = "image/png"
                            ctlBitmap.Save(ctlOutputStream, ctlBitmap.RawFormat)
                            ctlOutputStream.WriteTo(context.Response.OutputStream)
                        Else
                            context.Response.ContentType = "image/jpeg"
                            ctlBitmap.Save(ctlOutputStream, Imaging.ImageFormat.Jpeg)

                            ctlOutputStream.WriteTo(context.Response.OutputStream)
                        End If
                    End Using
                End If
            End Using
        Catch
        End Try
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' No per-request state is kept in fields, so ASP.NET can reuse one instance.
            Return True
        End Get
    End Property

End Class
