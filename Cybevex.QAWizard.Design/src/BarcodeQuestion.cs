using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Generate a barcode
    /// </summary>
    [Serializable]
    public sealed class BarcodeQuestion : Question
    {
        /// <summary>
        /// Barcode format type
        /// </summary>
        public BarcodeType BarcodeType { get; set; }

        /// <summary>
        /// Barcode format sub type (QRCode only)
        /// </summary>
        public int BarcodeSubType { get; set; }

        /// <summary>
        /// Location of the barcode code (for barcodes with codes)
        /// </summary>
        public BarcodeCodeLocation BarcodeCodeLocation { get; set; }

        /// <summary>
        /// Barcode rotation
        /// </summary>
        public float Rotation { get; set; }

        /// <summary>
        /// Columns per barcode (PDF417)
        /// </summary>
        public Int32 Columns { get; set; }

        /// <summary>
        /// Rows per barcode (PDF417)
        /// </summary>
        public Int32 Rows { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.Barcode;
            }
        }

        public BarcodeQuestion()
        {
            Init();
        }

        public BarcodeQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            Init();
        }

        /// <summary>
        /// Both constructors call this, so every barcode starts with its code placed below the
        /// barcode.
        /// </summary>
        private void Init()
        {
            BarcodeCodeLocation = Design.BarcodeCodeLocation.Below;
        }

        /// <summary>
        /// The base overload copies only the common question data. Each barcode setting must be
        /// copied here, so a new property needs a line of its own.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            BarcodeQuestion result = new BarcodeQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, result);
            result.BarcodeType = BarcodeType;
            result.BarcodeSubType = BarcodeSubType;
            result.BarcodeCodeLocation = BarcodeCodeLocation;
            result.Rotation = Rotation;
            result.Columns = Columns;
            result.Rows = Rows;
            return result;
        }

        /// <summary>
        /// Barcode questions are never shown as a display question.
        /// </summary>
        public override bool IsDisplayQuestionType
        {
            get
            {
                return (false);
            }
        }
    }
}
