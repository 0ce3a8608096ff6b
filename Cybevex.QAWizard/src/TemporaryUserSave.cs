/*
 * Wraps a design-layer temporary save model with an access code and error message; only the model
 * is set on construction.
 */
using System;

using TemporarysUserSave = Cybevex.QAWizard.Design.TemporarysUserSave;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class TemporaryUserSave
    {
        public TemporarysUserSave Model { get; set; }
        public string AccessCode { get; set; }
        public string ErrorMessage { get; set; }


        public TemporaryUserSave(TemporarysUserSave model)
        {
            Model = model;
        }
    }
}
