/*
 * Sets the ink question's background image when the question has none yet. For a file-sourced
 * background it decodes the base64 image. If resizing is enabled, it re-encodes the image through
 * PrepareImage with the question's image settings; otherwise it only checks that the bytes load as
 * an image. Any failure clears the background. For other sources the image is copied across
 * unchanged.
 */
using System;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core;
using System.IO;
using System.Drawing;

namespace Cybevex.Produce
{

    public class InkViewModel : InkQuestionViewModel
    {
        #region Constructors

        public InkViewModel(InkQuestion questionModel)
            : base(questionModel)
        {

            var tempImage = questionModel.BackgroundImage;

            // Validate the background image
            if (((QAWizard.Design.InkQuestion)questionModel.QuestionModel).BackgroundSource == BackgroundSource.File)
            {
                if (!questionModel.HasBackground())
                {
                    try
                    {
                        using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(tempImage)))
                        {
                            if (!string.IsNullOrEmpty(tempImage) && questionModel.InkQuestionModel.ResizeBackgroundImage)
                            {
                                tempImage = Convert.ToBase64String(WizardSupportControllerProduce.PrepareImage(ms, true, questionModel.InkQuestionModel.ImageSettings, false));
                            }
                            else
                            {
                                // Loading and disposing the image only tests that the bytes form a
                                // readable image; unreadable data throws and reaches the catch
                                // below.
                                using (Image.FromStream(ms))
                                {
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Bad base64 or unreadable image data leaves an empty background instead
                        // of letting the exception escape the constructor.
                        tempImage = string.Empty;
                    }
                    
                    questionModel.Background = tempImage;
                }
            }
            else
            {
                if (!questionModel.HasBackground())
                {
                    questionModel.Background = tempImage;
                }
            }
        }

        #endregion
    }
}
