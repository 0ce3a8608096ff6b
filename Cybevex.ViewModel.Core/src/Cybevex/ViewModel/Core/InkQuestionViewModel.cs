/*
 * Prepares an ink question for display. It converts the configured ink colour to hex and offers
 * the available colours both as a list sorted by localized name and as a name-to-colour map. It
 * also works out a default height from the background image's header, falling back to 300.
 */
using Cybevex.Common;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Cybevex.ViewModel.Core
{
    public class InkQuestionViewModel : QuestionViewModel<InkQuestion>
    {
        private Dictionary<string, int> m_ColourList;
        public bool ZoomedIn { get; set; }
        public bool ShowUploadButton
        {
            get
            {
                // Upload is offered only when the question allows background upload and the view
                // is not zoomed in.
                return Question.InkQuestionModel.AllowBackgroundUpload && !ZoomedIn;
            }
        }
        public string InkHex { get; set; }
        public List<SelectListItem> Colours { get; set; }

        public InkQuestionViewModel(InkQuestion model)
            : base(model)
        {
            ZoomedIn = false;
            InkHex = Functions.ArgbToHex(model.InkQuestionModel.InkColour);
            // Each colour's text is its localized resource name. The entry whose ARGB value equals
            // the question's ink colour is marked selected, and the list is sorted by text.
            Colours = (from item in Functions.ColourList()
                       select new SelectListItem { Text = Resources.Strings.ResourceManager.GetString(item.Key), Value = Functions.ArgbToHex(item.Value), Selected = model.InkQuestionModel.InkColour == item.Value }).OrderBy(x => x.Text).ToList();
        }

        /// <summary>
        /// -1 marks the height as not yet computed. LoadHeightDetails sets it before it can return,
        /// so the work happens on the first read of DefaultHeight.
        /// </summary>
        private int m_DefaultHeight = -1;

        public Dictionary<string, int> ColourList
        {
            get
            {
                if (m_ColourList != null)
                    return m_ColourList;

                // Built once. Dictionary.Add throws if two colours resolve to the same localized
                // name.
                m_ColourList = new Dictionary<string, int>();
                foreach(var item in Functions.ColourList())
                {
                    m_ColourList.Add(Resources.Strings.ResourceManager.GetString(item.Key), item.Value);
                }
                return m_ColourList;
            }
        }

        public int DefaultHeight
        {
            get
            {
                if (m_DefaultHeight == -1)
                    LoadHeightDetails();

                return m_DefaultHeight;
            }
        }

        private void LoadHeightDetails()
        {
            m_DefaultHeight = 300;

            string base64Image = Question.Background;
            // Only the first 32 Base64 characters are decoded, giving 24 bytes: an 8-byte
            // signature, 8 bytes of chunk length and type, 4 of width and 4 of height. A short
            // background, a signature mismatch or any decoding error leaves the default of 300.
            if (!string.IsNullOrEmpty(base64Image) && base64Image.Length > 32)
            {
                try
                {
                    using (MemoryStream stream = new MemoryStream(Convert.FromBase64String(base64Image.Substring(0, 32))))
                    {
                        using (var binaryReader = new BinaryReader(stream))
                        {
                            // Check png signature
                            if (
                              binaryReader.ReadByte() != 137
                              || binaryReader.ReadByte() != 80
                              || binaryReader.ReadByte() != 78
                              || binaryReader.ReadByte() != 71
                              || binaryReader.ReadByte() != 13
                              || binaryReader.ReadByte() != 10
                              || binaryReader.ReadByte() != 26
                              || binaryReader.ReadByte() != 10)
                            {
                                return;
                            }

                            binaryReader.ReadBytes(8);  // Read chunk size & header
                            binaryReader.ReadBytes(4);  // Read width

                            m_DefaultHeight = ReadLittleEndianInt32(binaryReader);
                        }
                    }
                }
                catch
                {
                    return;
                }
            }
        }

        /// <summary>
        /// The four bytes are stored in reverse order before BitConverter.ToInt32, so on a
        /// little-endian host the first byte read is the most significant. For example, 00 00 01 2C
        /// reads as 300.
        /// </summary>
        private static int ReadLittleEndianInt32(BinaryReader binaryReader)
        {
            byte[] bytes = new byte[4];
            for (int i = 0; i < 4; ++i)
            {
                bytes[4 - 1 - i] = binaryReader.ReadByte();
            }
            return BitConverter.ToInt32(bytes, 0);
        }
    }
}
