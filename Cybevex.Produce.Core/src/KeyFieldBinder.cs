using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Mvc;
using Cybevex.Controller;
using Cybevex.ViewModel.Core;

namespace Cybevex.Produce
{
    /// <summary>
    /// A custom model binder that binds a KeyField,* to the viewmodel.
    /// </summary>
    public class KeyFieldBinder : IModelBinder
    {
        /// <summary>
        /// Binds the model.
        /// </summary>
        /// <param name="controllerContext">The controller context.</param>
        /// <param name="bindingContext">The binding context.</param>
        /// <returns>The bound KeyField collection.</returns>
        /// <exception cref="System.ArgumentNullException">bindingContext</exception>
        public object BindModel(ControllerContext controllerContext, ModelBindingContext bindingContext)
        {
            // The binding context is never used below, but a null one is still rejected.
            if (bindingContext == null)
            {
                throw new ArgumentNullException("bindingContext");
            }

            List<KeyFieldValue> ret = new List<KeyFieldValue>();
            // Keys come straight from the current request's query string, not from the value
            // provider.
            foreach (var key in HttpContext.Current.Request.QueryString.AllKeys)
            {
                // Any key starting with "KeyField" matches, but only the "KeyField_" prefix is
                // stripped before parsing.
                if (key.StartsWith("KeyField"))
                {
                    KeyFieldValue keyField = new KeyFieldValue();
                    // "KeyField_12" gives Id 12; a non-numeric or overflowing suffix makes
                    // Convert.ToInt32 throw and fail binding.
                    keyField.Id = Convert.ToInt32(key.Replace("KeyField_", ""));
                    // A null key, which a query segment with no name can yield, would throw at
                    // StartsWith above.
                    keyField.Value = HttpContext.Current.Request.QueryString[key.ToString()];
                    ret.Add(keyField);
                }
            }

            // With no matching keys an empty list is returned, never null.
            return ret;
        }
    }
}
