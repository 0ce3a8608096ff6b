/*
 * Two background sources: StaticImage, which is 0 and the default, and QuestionReference, which is
 * 1.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum BackgroundSource
    {
        StaticImage = 0,
        QuestionReference = 1
    }
}
