using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Collection of validation rules
    /// </summary>
    [Serializable()]
    public class Validations: List<ValidationRule>
    {
    }
}
