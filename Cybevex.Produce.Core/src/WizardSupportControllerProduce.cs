/*
 * Serves uploaded, library and custom-field images, question attachments and library content to
 * the produce side of a wizard. PrepareImage normalizes an incoming image stream by fixing its
 * DPI, applying the EXIF orientation and optionally fitting it into the question's image settings.
 * GetImage loads bytes by content GUID or data GUID and falls back to a placeholder image when
 * nothing is found. It then resizes according to the thumb mode and returns GIF or PNG in their
 * own format and anything else as JPEG. GetAttachment and GetContent stream stored files as
 * downloads, and library items are served only for the caller's business unit.
 */
using Talrarix.MvcControllers;
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Library;
using Cybevex.Model;
using Cybevex.QAWizard;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using Cybevex.QAWizard.Design;
using ActionResult = System.Web.Mvc.ActionResult;

namespace Cybevex.Produce
{
    public abstract class WizardSupportControllerProduce : WizardSupportControllerBase
    {
        /// <summary>
        /// Declared abstract override so every concrete produce controller must supply its own
        /// upload limit instead of inheriting one from the base class.
        /// </summary>
        protected abstract override int GetMaxiumUploadSize();

        /// <summary>
        /// Concrete controllers must also supply the workflow comment for a task list state.
        /// </summary>
        protected abstract override string GetWorkflowComment(Guid taskListStateGuid);

        /// <summary>
        /// Fixes resolution to 96 DPI, applies the EXIF orientation, then optionally scales to the
        /// configured maximum box, returning encoded bytes.
        /// </summary>
        public static byte[] PrepareImage(Stream inputStream, bool resizeBackgroundImage, ImageSettings settings, bool useNativeFormat)
        {
            using (Bitmap bp = new Bitmap(inputStream))
            {
                // The memory stream collects the encoded output for every path below, including
                // the PNG fallbacks.
                var imageStream = new MemoryStream();

                // Make sure the DPI is set to screen resolution.
                bp.SetResolution(96, 96);

                // Rotate the image based on exif orientation
                PropertyItem prop = (from PropertyItem x in bp.PropertyItems where x.Id == 0x112 select x).FirstOrDefault();
                // The rotation steps run only when the image carries the orientation tag; any
                // other value of the tag leaves the pixels unchanged.
                if (prop != null)
                {
                    if (prop.Value[0] == 3)
                    {
                        bp.RotateFlip(RotateFlipType.Rotate180FlipNone);
                    }
                    else if (prop.Value[0] == 6)
                    {
                        bp.RotateFlip(RotateFlipType.Rotate90FlipNone);
                    }
                    else if (prop.Value[0] == 8)
                    {
                        bp.RotateFlip(RotateFlipType.Rotate270FlipNone);
                    }

                    // The tag is removed after rotating so readers that honor it do not rotate the
                    // saved image a second time.
                    bp.RemovePropertyItem(0x112);
                }
                // When the inner save fails, this outer handler saves the unresized bp instead of
                // the scaled image.
                try
                {
                    if (resizeBackgroundImage)
                    {
                        // Sizes are compared in points so the limits can be given in any unit,
                        // then converted back to pixels for the new bitmap.
                        var scaled = MeasureConversionHelper.ScaleDimensions(
                            MeasureConversionHelper.Convert(bp.Width, UnitsOfMeasure.Pixels, UnitsOfMeasure.Points),
                            MeasureConversionHelper.Convert(bp.Height, UnitsOfMeasure.Pixels, UnitsOfMeasure.Points),
                            0, 0,
                            MeasureConversionHelper.Convert(settings.MaxWidth, settings.UnitOfMeasure, UnitsOfMeasure.Points),
                            MeasureConversionHelper.Convert(settings.MaxHeight, settings.UnitOfMeasure, UnitsOfMeasure.Points), settings.StretchToFit);

                        // ScaleDimensions returns sizes in points, so they are converted back to
                        // pixels before the new bitmap is built.
                        scaled.Width = MeasureConversionHelper.Convert(scaled.Width, UnitsOfMeasure.Points, UnitsOfMeasure.Pixels);
                        scaled.Height = MeasureConversionHelper.Convert(scaled.Height, UnitsOfMeasure.Points, UnitsOfMeasure.Pixels);
                        // Convert.ToInt32 rounds the pixel sizes to the nearest whole number
                        // rather than truncating them.
                        using (Image imgPhoto = new Bitmap(bp, Convert.ToInt32(scaled.Width), Convert.ToInt32(scaled.Height)))
                        {
                            // This inner handler keeps the resized image when saving in its raw
                            // format fails, so the outer fallback does not replace it with the
                            // original size.
                            try
                            {
                                imgPhoto.Save(imageStream, useNativeFormat ? imgPhoto.RawFormat : ImageFormat.Png);
                            }
                            catch (ArgumentNullException)
                            {
                                imgPhoto.Save(imageStream, ImageFormat.Png);
                            }
                        }
                    }
                    else
                    {
                        // Without resizing, the orientation-fixed original is saved, in its own
                        // format or as PNG.
                        bp.Save(imageStream, useNativeFormat ? bp.RawFormat : ImageFormat.Png);
                    }
                }
                catch (ArgumentNullException)
                {
                    // Falls back to PNG when saving in the chosen format throws
                    // ArgumentNullException.
                    bp.Save(imageStream, ImageFormat.Png);
                }

                // ToArray copies every byte written, whatever the stream's current position.
                return imageStream.ToArray();
            }
        }

        /// <summary>
        /// The thumb value selects the output: "2" fits the image to the question's image settings,
        /// "1" makes a thumbnail of at most 90 pixels, and any other value returns the image at its
        /// own size.
        /// </summary>
        public ActionResult GetImage(Guid? guid, Guid? dataGuid, string thumb, DateTime? publishedBy, Guid? fragmentGuid, string logGuid, Guid? questionId, string repeatPath)
        {
            // Starting with an empty array means a request with neither guid nor dataGuid gets the
            // placeholder image.
            byte[] bytes = new byte[0];
            MemoryStream stream;

            ImageSettings settings = null;
            if (!string.IsNullOrEmpty(logGuid))
            {
                var wizard = Cybevex.Produce.WizardStore.GetWizardSession(Session, logGuid);
                // With a log GUID, both fragmentGuid and questionId must be supplied; the image
                // settings come from the first answer of the question.
                var question = GetCurrentQuestion(wizard, fragmentGuid.Value, questionId.Value, repeatPath);
                // Only the first answer's image settings are used, and settings stay null when the
                // question has no answers.
                foreach (var resp in question.Answers)
                {
                    settings = resp.AnswerModel.ImageSettings;
                    break;
                }
            }

            // When both GUIDs are given, guid takes precedence and dataGuid is ignored.
            if (guid.HasValue)
            {
                var contentItem = ContentItemController.GetContentItem(guid.Value, true);

                if (contentItem != null)
                {
                    //only allow access via produce for the same business unit
                    if (contentItem.BusinessUnitGuid != UserSettings.BusinessUnit)
                    {
                        // Null bytes lead to the placeholder image below instead of the other
                        // unit's content.
                        bytes = null;
                    }
                    else
                    {
                        if (!publishedBy.HasValue)
                        {
                            // Without a date the latest published version is requested.
                            publishedBy = DateTime.MaxValue;
                        }

                        // publishedBy selects which published version the library returns for this
                        // item.
                        bytes = LibraryService.GetData(contentItem.ProviderName, guid.Value.ToString(), contentItem.ReferenceId, publishedBy.Value);
                    }
                }
            }
            else if (dataGuid.HasValue)
            {
                CybevexLibraryProvider lib = new CybevexLibraryProvider();
                // Custom field binaries are read for the current user by the data GUID.
                bytes = lib.GetCustomFieldBinary(ApplicationSettings.Conn, UserSettings.UserGuid, dataGuid.Value);
            }

            try
            {
                // Both null and empty results share the placeholder path, so an unknown item still
                // yields an image.
                if (bytes == null || bytes.Length == 0)
                {
                    // image isn't found or error - display the 'no image' image
                    stream = new MemoryStream(System.IO.File.ReadAllBytes(Server.MapPath("~/Images/NoImage.png")));
                }
                else
                {
                    // loding image from bytes
                    stream = new MemoryStream(bytes);
                }

                using (System.Drawing.Bitmap bmpPhoto = new System.Drawing.Bitmap(stream))
                {
                    // mem is not disposed here because it is handed to the File result, which
                    // writes it to the response.
                    MemoryStream mem = new MemoryStream();
                    string fileType;
                    // Sizes start at the original dimensions, so branches that do not scale keep
                    // the image as it is.
                    int newWidth = bmpPhoto.Width;
                    int newHeight = bmpPhoto.Height;

                    // nothing set or max size set to zero and no image rendering option..
                    if (!string.IsNullOrEmpty(logGuid) && settings != null && settings.MaxWidth == 0 && settings.MaxHeight == 0)
                    {
                        // Forcing mode "0" makes a question with no size limit return its image
                        // unscaled, whatever thumb was requested.
                        thumb = "0";
                    }

                    // form background image
                    if (thumb == "2")
                    {
                        // Mode "2" takes its limits from the image settings loaded from the
                        // question above.
                        double MaxWidth = settings.MaxWidth;
                        double MaxHeight = settings.MaxHeight;

                        if (!settings.UnitOfMeasure.Equals(UnitsOfMeasure.Pixels))
                        {
                            // Limits given in other units are converted to pixels so they can be
                            // compared with the bitmap's pixel size.
                            MaxWidth = Math.Min(MeasureConversionHelper.Convert(MaxWidth, settings.UnitOfMeasure, UnitsOfMeasure.Pixels), double.MaxValue);
                            MaxHeight = Math.Min(MeasureConversionHelper.Convert(MaxHeight, settings.UnitOfMeasure, UnitsOfMeasure.Pixels), double.MaxValue);
                        }

                        if (settings.StretchToFit)
                        {
                            // Stretching sets the exact limit size and does not keep the aspect
                            // ratio.
                            newWidth = (int)MaxWidth;
                            newHeight = (int)MaxHeight;
                        }
                        else
                        {
                            // Width and height are fitted one after the other, for example
                            // 1000x800 into 500x200: the width ratio 0.5 gives 500x400, then the
                            // height ratio 0.5 gives 250x200.
                            double ratio = 0;
                            if (newWidth > MaxWidth)
                            {
                                ratio = MaxWidth / newWidth;
                                newWidth = (int)(newWidth * ratio);
                                newHeight = (int)(newHeight * ratio);
                            }

                            ratio = 0;
                            // This check runs on the already width-fitted size, so the aspect
                            // ratio is kept across both steps.
                            if (newHeight > MaxHeight)
                            {
                                ratio = MaxHeight / newHeight;
                                newWidth = (int)(newWidth * ratio);
                                newHeight = (int)(newHeight * ratio);
                            }
                        }

                        using (Image imgPhoto = new Bitmap(bmpPhoto, newWidth, newHeight))
                        {
                            // GIF and PNG keep their format; every other format is re-encoded as
                            // JPEG.
                            if (bmpPhoto.RawFormat.Equals(ImageFormat.Gif))
                            {
                                fileType = "image/gif";
                                imgPhoto.Save(mem, bmpPhoto.RawFormat);
                            }
                            else if (bmpPhoto.RawFormat.Equals(ImageFormat.Png))
                            {
                                fileType = "image/png";
                                imgPhoto.Save(mem, bmpPhoto.RawFormat);
                            }
                            else
                            {
                                fileType = "image/jpeg";
                                imgPhoto.Save(mem, ImageFormat.Jpeg);
                            }
                        }
                    }
                    else if (thumb == "1")
                    {
                        // Mode "1" is a thumbnail capped at 90 pixels on the longer side, e.g.
                        // 300x150 becomes 90x45; smaller images are left unscaled.
                        if (newWidth > 90 || newHeight > 90)
                        {
                            // Multiplying before dividing keeps integer precision, for example
                            // 95x10 becomes 90x9 because 10*90/95 truncates 900/95 to 9.
                            if (newWidth > newHeight)
                            {
                                newHeight = newHeight * 90 / newWidth;
                                newWidth = 90;
                            }
                            else
                            {
                                newWidth = newWidth * 90 / newHeight;
                                newHeight = 90;
                            }

                            using (Image imgPhoto = new Bitmap(bmpPhoto, newWidth, newHeight))
                            {
                                if (bmpPhoto.RawFormat.Equals(ImageFormat.Gif))
                                {
                                    fileType = "image/gif";
                                    imgPhoto.Save(mem, bmpPhoto.RawFormat);
                                }
                                else if (bmpPhoto.RawFormat.Equals(ImageFormat.Png))
                                {
                                    fileType = "image/png";
                                    imgPhoto.Save(mem, bmpPhoto.RawFormat);
                                }
                                else
                                {
                                    fileType = "image/jpeg";
                                    imgPhoto.Save(mem, ImageFormat.Jpeg);
                                }
                            }
                        }
                        else if (bmpPhoto.RawFormat.Equals(ImageFormat.Gif))
                        {
                            fileType = "image/gif";
                            bmpPhoto.Save(mem, bmpPhoto.RawFormat);
                        }
                        else if (bmpPhoto.RawFormat.Equals(ImageFormat.Png))
                        {
                            fileType = "image/png";
                            bmpPhoto.Save(mem, bmpPhoto.RawFormat);
                        }
                        else
                        {
                            fileType = "image/jpeg";
                            bmpPhoto.Save(mem, ImageFormat.Jpeg);
                        }
                    }
                    else if (bmpPhoto.RawFormat.Equals(ImageFormat.Gif))
                    {
                        fileType = "image/gif";
                        bmpPhoto.Save(mem, bmpPhoto.RawFormat);
                    }
                    else if (bmpPhoto.RawFormat.Equals(ImageFormat.Png))
                    {
                        fileType = "image/png";
                        bmpPhoto.Save(mem, bmpPhoto.RawFormat);
                    }
                    else
                    {
                        fileType = "image/jpeg";
                        bmpPhoto.Save(mem, ImageFormat.Jpeg);
                    }

                    // The stream is rewound so the response is read from its first byte.
                    mem.Position = 0;
                    return File(mem, fileType);
                }
            }
            catch
            {
                // Any failure decoding or resizing is reported as an HTTP error.
                throw new HttpException();
            }
        }

        /// <summary>
        /// Returns the file uploaded to a content library question on the wizard's current page. A
        /// missing wizard, question or data makes the catch below report an HttpException.
        /// </summary>
        public ActionResult GetAttachment(
            [ModelBinder(typeof(SessionBinder))] WizardSession wizard,
            Guid fragmentGuid,
            Guid questionid,
            string repeatpath)
        {
            try
            {
                var question = (Cybevex.QAWizard.ContentLibraryQuestion)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, questionid, null);

                // Only questions inside a repeat layout are resolved through the comma-separated
                // repeat path to their specific copy.
                if (question.LayoutRepeatParent != null)
                {
                    question = (Cybevex.QAWizard.ContentLibraryQuestion)question.WizardFragment.GetRepeatPathNode(question, repeatpath.Split(','));
                }
                // Semicolons and commas in the file name are replaced so they cannot split the
                // Content-Disposition header.
                Response.AddHeader("Content-Disposition", "attachment;filename=\"" + question.UploadedFileName.Replace(';', '_').Replace(',', '_') + "\"");
                // Text content is returned as a string; all other content is treated as a byte
                // array.
                if (((Cybevex.QAWizard.Design.ContentLibraryQuestion)question.QuestionModel).ContentTypeRestriction == ContentType.UnformattedText)
                {
                    // For unformatted text, the content data is converted to a string and sent as
                    // plain text.
                    return Content(question.ContentData.ToString(), "text/plain");
                }

                // All other content is expected to be a byte array and is sent as a generic binary
                // download.
                return File((byte[])question.ContentData, "application/octet-stream");
            }
            catch
            {
                throw new HttpException();
            }
        }

        /// <summary>
        /// Downloads a content library item by GUID, using the latest published version when no
        /// date is given.
        /// </summary>
        public ActionResult GetContent(Guid contentGuid, DateTime? publishedBy)
        {
            var contentItem = ContentItemController.GetContentItem(contentGuid, false);

            //only allow access via produce for the same business unit
            if (contentItem.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                // A null action result gives the caller an empty response instead of the item.
                return null;
            }
            if (!publishedBy.HasValue)
            {
                publishedBy = DateTime.MaxValue;
            }

            // GetData runs outside the try block, so its failures are not turned into an
            // HttpException.
            var bytes = LibraryService.GetData(contentItem.ProviderName, contentGuid.ToString(), contentItem.ReferenceId, publishedBy.Value);
            try
            {
                // The download name joins the item's name and extension, with semicolons and
                // commas replaced so they cannot break the header.
                Response.AddHeader("Content-Disposition",
                    "attachment;filename=\"" + (contentItem.Name + contentItem.Extension).Replace(';', '_').Replace(',', '_') + "\"");

                // The content type is derived from the item's file extension.
                return File(bytes, Functions.GetFileContentType(contentItem.Extension));
            }
            catch
            {
                throw new HttpException();
            }
        }
    }
}
