/*
 * Three access-code generation modes with fixed integer values: None 0, Auto 1 and
 * QuestionReference 2.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum AccessCodeGeneration
    {
        None = 0,
        Auto = 1,
        QuestionReference = 2
    }
}
