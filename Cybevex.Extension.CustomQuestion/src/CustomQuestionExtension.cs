using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using Cybevex.QAWizard;
using Cybevex.Model;
using Cybevex.Controller;

namespace Cybevex.Extension.CustomQuestion
{
    /// <summary>
    /// Abstract type that the majority of extensions will derive from.
    /// </summary>
    public abstract class CustomQuestionExtension : ExtensionBase
    {
        /// <summary>
        /// Script call emitted into extension HTML to ask the wizard to refresh after a change.
        /// </summary>
        protected const string TRIGGER_REFRESH = "triggerRefresh();";

        private const string XTF_ID = "ID";
        private const string OBJECT_TYPE = "Object_Type";
        private const string BINARY = "Binary";
        private const string DATETIME = "DateTime";

        private GlobalSettingIdentity m_GlobalSettingIdentity;

        /// <summary>
        /// Defines an Id and a name, must be implemented
        /// </summary>
        /// <value>The extension identity.</value>
        public abstract ExtensionIdentity ExtensionIdentity { get; protected set; }

        /// <summary>
        /// 16px x 16px identifing icon, shown in the UI
        /// </summary>
        /// <value>The icon 16x16 PNG.</value>
        public abstract byte[] Icon16x16Png { get; }

        /// <summary>
        /// 48px x 48px identifing icon, shown in the UI
        /// </summary>
        /// <value>The icon 48x48 PNG.</value>
        public abstract byte[] Icon48x48Png { get; }

        /// <summary>
        /// Gets the global setting identity.
        /// </summary>
        /// <value>The global setting identity.</value>
        public override GlobalSettingIdentity GlobalSettingIdentity
        {
            get
            {
                // Until a derived class assigns an identity, a new one is built from
                // ExtensionIdentity on every read, so callers get a fresh object each time rather
                // than a shared instance.
                if (m_GlobalSettingIdentity == null)
                {
                    var id = ExtensionIdentity;
                    return new GlobalSettingIdentity()
                    {
                        Id = id.Id,
                        Name = id.Name
                    };
                }
                else
                    return m_GlobalSettingIdentity;
            }
            protected set { m_GlobalSettingIdentity = value; }
        }

        /// <summary>
        /// Writes the html.
        /// </summary>
        /// <param name="controlPrefix">The control prefix.</param>
        /// <param name="props">The properties.</param>
        /// <param name="writer">The writer.</param>
        public abstract void WriteHtml(string controlPrefix, CustomQuestionProperties props, TextWriter writer);

        /// <summary>
        /// Gets the available inputs.
        /// </summary>
        /// <returns>List of AvailableInput that can be configured in the UI</returns>
        public virtual List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>();
        }

        /// <summary>
        /// Gets the available outputs.
        /// </summary>
        /// <returns>List of AvailableOutput that can be configured in the UI</returns>
        public virtual List<AvailableOutput> GetAvailableOutputs()
        {
            return new List<AvailableOutput>();
        }

        /// <summary>
        /// Initialises the available inputs, when the control is first loaded.
        /// </summary>
        /// <param name="props">The properties. All of the inputs will have their <c>Value</c> set to NULL.
        /// You can access all inputs through <c>props.Attributes()</c>, or traverse them through <c>props.Inputs</c></param>
        public virtual void InitialiseInputs(CustomQuestionProperties props)
        {
            // Each input's current Value, null on first load, is copied into the attributes, so
            // every configured input has an entry before rendering.
            foreach (var attribute in props.QuestionInputs)
            {
                props.UpdateAttribute(attribute.InputTypeId, attribute.Value);
            }
        }

        /// <summary>
        /// Occurs on the callback when an input has changed.
        /// </summary>
        /// <param name="input">The input (AvailableInput).</param>
        /// <param name="oldValue">The old value. This can also be accessed through <c>props.GetAttribute(input.InputTypeId)</c>, as <c>input.Value</c> has already been changed by the time this method is called.</param>
        /// <param name="props">The custom question properties attached to the control.</param>
        public virtual void InputChanged(CustomQuestionInput input, object oldValue, CustomQuestionProperties props)
        {
            // Input.Value already holds the new value, so this overwrites the old one. Overrides
            // that need the previous value must read it from oldValue before calling this.
            props.UpdateAttribute(input.InputTypeId, input.Value);
        }

        /// <summary>
        /// Determines whether this control is valid.
        /// </summary>
        /// <param name="props">The control properties.</param>
        /// <param name="validationMessage">Custom validation message</param>
        /// <returns></returns>
        public virtual bool IsValid(CustomQuestionProperties props, ref string validationMessage)
        {
            return true;
        }

        /// <summary>
        /// Determines whether the wizard contains a value for this control.
        /// </summary>
        /// <param name="props">The control properties.</param>
        /// <returns>
        ///   <c>true</c> if the wizard has recieved answers for this control; otherwise, <c>false</c>.
        /// </returns>
        public virtual bool HasBeenAnswered(CustomQuestionProperties props)
        {
            // The default reports an answer is always present. Derived classes that can be left
            // blank should override this.
            return true;
        }

        /// <summary>
        /// Fills the answer file node, when the wizard is saved.
        /// </summary>
        /// <param name="answerFileNode">The answer file node.</param>
        /// <param name="props">The control properties.</param>
        public virtual void FillAnswerFileNode(XElement answerFileNode, CustomQuestionProperties props)
        {
            // Each attribute Guid becomes one "ID<guid>" attribute. The same Guid appearing twice
            // would make XElement.Add throw for a duplicate attribute name.
            foreach (Guid attribute in props.Attributes())
            {
                object value = props.GetAttribute(attribute);
                // Binary values are stored as Base64 because an XML attribute can only hold text.
                // The second attribute, named "ID<guid>Object_Type", tells ReadAnswerFileNode to
                // decode them.
                if (value is byte[])
                {
                    answerFileNode.Add(new XAttribute(XTF_ID + attribute.ToString(), Convert.ToBase64String((byte[])value)));
                    answerFileNode.Add(new XAttribute(XTF_ID + attribute.ToString() + OBJECT_TYPE, BINARY));
                }
                else if (value is DateTime)
                {
                    // XAttribute formats a DateTime in XML (ISO 8601) form, which
                    // XmlConvert.ToDateTime parses on load. The DATETIME marker is what restores
                    // it as a DateTime rather than a string.
                    answerFileNode.Add(new XAttribute(XTF_ID + attribute.ToString(), value));
                    answerFileNode.Add(new XAttribute(XTF_ID + attribute.ToString() + OBJECT_TYPE, DATETIME));
                }
                else if (value != null)
                {
                    // Every other non-null value is written as text and read back as a string, so numeric
                    // or boolean attributes lose their type on a save and load round trip.
                    answerFileNode.Add(new XAttribute(XTF_ID + attribute.ToString(), value));
                }
            }

        }

        /// <summary>
        /// Reads the answer file node, when the wizard is loaded.
        /// </summary>
        /// <param name="answerFileNode">The answer file node.</param>
        /// <param name="props">The control properties.</param>
        public virtual void ReadAnswerFileNode(XElement answerFileNode, CustomQuestionProperties props)
        {
            foreach (XAttribute a in answerFileNode.Attributes())
            {
                Guid inputType;
                string name = a.Name.ToString();

                // Only the two-character "ID" prefix is stripped, so an attribute named "ID<guid>"
                // yields the bare Guid. The companion "ID<guid>Object_Type" attribute keeps its
                // suffix, fails Guid.TryParse and is skipped as a value.
                if (name.StartsWith(XTF_ID, StringComparison.Ordinal)) //Check if it is an answer node
                    name = name.Substring(2);

                // Attributes whose names are not a Guid after stripping the prefix are ignored, so
                // other attributes on the answer node pass through untouched.
                if (Guid.TryParse(name, out inputType))
                {
                    // The type marker is looked up by rebuilding the name from the parsed Guid, so
                    // it must use the same formatting as FillAnswerFileNode. Guid.ToString() gives
                    // the lowercase hyphenated form in both places.
                    var valueType = answerFileNode.Attribute(XTF_ID + inputType.ToString() + OBJECT_TYPE);
                    // Without a type marker the value is restored as the raw attribute string, so
                    // only byte[] and DateTime come back with their original type.
                    if (valueType == null)
                    {
                        props.UpdateAttribute(inputType, a.Value);
                    }
                    else if (valueType.Value == BINARY)
                    {
                        props.UpdateAttribute(inputType, Convert.FromBase64String(a.Value));
                    }
                    else if (valueType.Value == DATETIME)
                    {
                        // RoundtripKind keeps the DateTimeKind that was written, so a UTC value
                        // saved by FillAnswerFileNode is read back as UTC rather than converted to
                        // local time.
                        props.UpdateAttribute(inputType, XmlConvert.ToDateTime(a.Value, XmlDateTimeSerializationMode.RoundtripKind));
                    }
                    else
                    {
                        // An unrecognised type marker falls back to the string value rather than
                        // failing the load.
                        props.UpdateAttribute(inputType, a.Value);
                    }
                }
            }
        }

        /// <summary>
        /// Updates the control attributes from any properties, ready to be rendered
        /// </summary>
        /// <param name="controlPrefix">The control prefix (for use with <c>props.GetControlName()</c>.</param>
        /// <param name="postedFormValues">The posted form values.</param>
        /// <param name="props">The properties.</param>
        public abstract void UpdateAttributes(string controlPrefix, NameValueCollection postedFormValues, CustomQuestionProperties props);

        /// <summary>
        /// Determines whether this extension is licensed for use
        /// </summary>
        /// <returns>true, if licensed. Otherwise, false.</returns>
        public virtual bool IsLicensed(Guid businessUnitGuid)
        {
            // An extension with no ModuleId counts as licensed for every business unit. Only a
            // non-empty ModuleId triggers the per-unit check.
            if (!String.IsNullOrEmpty(ExtensionIdentity.ModuleId)
                && !LicenseController.HasModule(businessUnitGuid, ExtensionIdentity.ModuleId))
            {
                return false;
            }
            return true;
        }

    }
}
