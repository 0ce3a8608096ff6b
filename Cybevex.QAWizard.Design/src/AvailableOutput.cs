/*
 * Routing option with a Name that can copy itself into a wizard, giving the copy a unique name
 * there and a new routing Guid.
 */
using System;
using System.Linq;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class AvailableOutput : RoutingOption
    {
        public string Name { get; set; }

        public AvailableOutput Copy(Wizard wiz)
        {
            AvailableOutput result = new AvailableOutput();
            CloneInternal(result);
            result.Name = Name;
            // If "Out" is taken, Copy tries "Out 2", then "Out 3", and so on. Each try is built
            // from the original Name, not from the previous attempt.
            int i = 2;
            while (wiz.AvailableOutputs.Any(x => x.Name == result.Name))
            {
                result.Name = Name + " " + i;
                i++;
            }
            result.RoutingOptionGuid = Guid.NewGuid();

            return result;
        }
    }
}
