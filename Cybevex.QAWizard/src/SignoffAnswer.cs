/*
 * Answer for a sign-off question, whose output value joins the details of the question's sign-offs
 * into one block of text.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
	
	[Serializable()]
	public class SignoffAnswer : Answer
	{
		public override Answer Clone()
		{
			SignoffAnswer answer = new SignoffAnswer();
			return base.Clone(answer);
		}

	    public SignoffQuestion SignoffQuestion
	    {
	        get { return (SignoffQuestion)Question; }
	        set { Question = value; }
	    }
		
		public override Object OutputValue(bool formatOutput)
		{
			string tempText = null;
			tempText = "";

            foreach (SignOff item in SignoffQuestion.Signoffs)
            {
                if (!String.IsNullOrEmpty(tempText))
                {
                    tempText += "\r\n";

                    // Spacing adds line breaks after the first one, so with Spacing 2, details A
                    // and B give A, three line breaks, then B.
                    for (int i = 1; i <= SignoffQuestion.Signoffs.Spacing; i++)
                    {
                        tempText += "\r\n";
                    }
                }
                tempText += item.OtherDetail;
            }

			// Output is null when the text is empty or the question is inactive.
			if (!string.IsNullOrEmpty(tempText) && Question.IsActive)
			{
				return tempText;
			}

			return null;
		}
    }
}
