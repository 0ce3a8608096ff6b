// Stand-in for Aspose.Pdf.Forms: the form fields of a PDF, read and filled through PDFsharp's
// AcroForm objects. Values are written as field values and the form asks the viewer to redraw
// the fields.
using System;
using System.Collections.Generic;
using System.Linq;
using PdfSharp.Pdf;
using PdfSharp.Pdf.AcroForms;

namespace Aspose.Pdf.Forms
{
    public class Form
    {
        private readonly Document m_Owner;

        internal Form(Document owner)
        {
            m_Owner = owner;
        }

        /// <summary>Every terminal field of the form (a radio group is one field), or none.</summary>
        public Field[] Fields
        {
            get
            {
                if (!m_Owner.Pdf.Internals.Catalog.Elements.ContainsKey("/AcroForm")) return new Field[0];
                var form = m_Owner.Pdf.AcroForm;
                var result = new List<Field>();
                Collect(form.Fields, result);
                return result.ToArray();
            }
        }

        private void Collect(PdfAcroField.PdfAcroFieldCollection fields, List<Field> result)
        {
            for (int i = 0; i < fields.Count; i++)
            {
                var f = fields[i];
                if (f is PdfRadioButtonField radio) result.Add(new RadioButtonField(radio, m_Owner));
                else if (f is PdfCheckBoxField check) result.Add(new CheckboxField(check, m_Owner));
                else if (f.HasKids && f.Fields.Count > 0 && f.Fields[0].Elements.ContainsKey("/T")) Collect(f.Fields, result);
                else result.Add(new Field(f, m_Owner));
            }
        }
    }

    public class Field
    {
        internal readonly PdfAcroField Acro;
        private readonly Document m_Owner;

        internal Field(PdfAcroField field, Document owner)
        {
            Acro = field;
            m_Owner = owner;
        }

        /// <summary>The field's name with its parents' names, joined by dots.</summary>
        public string FullName
        {
            get
            {
                var parts = new List<string>();
                for (PdfDictionary d = Acro; d != null; d = d.Elements.GetDictionary("/Parent"))
                {
                    var t = d.Elements.GetString("/T");
                    if (!string.IsNullOrEmpty(t)) parts.Insert(0, t);
                }
                return string.Join(".", parts);
            }
        }

        public virtual string Value
        {
            get
            {
                var v = Acro.Elements["/V"];
                return v is PdfName n ? n.Value.TrimStart('/') : Acro.Elements.GetString("/V");
            }
            set
            {
                Acro.Elements.SetString("/V", value ?? "");
                NeedAppearances();
            }
        }

        protected void NeedAppearances()
        {
            if (m_Owner.Pdf.Internals.Catalog.Elements.ContainsKey("/AcroForm"))
                m_Owner.Pdf.AcroForm.Elements.SetBoolean("/NeedAppearances", true);
        }
    }

    public class CheckboxField : Field
    {
        private readonly PdfCheckBoxField m_Check;

        internal CheckboxField(PdfCheckBoxField field, Document owner) : base(field, owner)
        {
            m_Check = field;
        }

        /// <summary>The number of widgets (boxes) of the field.</summary>
        public int Count => m_Check.HasKids ? m_Check.Fields.Count : 1;

        public bool Checked
        {
            get { return m_Check.Checked; }
            set { m_Check.Checked = value; }
        }

        /// <summary>Sets the state name, which picks the box of that name among the widgets.</summary>
        public override string Value
        {
            get { return base.Value; }
            set
            {
                Acro.Elements.SetName("/V", "/" + value);
                NeedAppearances();
            }
        }
    }

    public class Option
    {
        internal Option(string name)
        {
            Name = name;
            Value = name;
        }

        public string Name { get; private set; }
        public string Value { get; private set; }
    }

    /// <summary>The options of a radio group, numbered from 1.</summary>
    public class OptionCollection
    {
        private readonly List<Option> m_Items;

        internal OptionCollection(List<Option> items)
        {
            m_Items = items;
        }

        public int Count => m_Items.Count;
        public Option this[int index] => m_Items[index - 1];
    }

    public class RadioButtonField : Field
    {
        private readonly PdfRadioButtonField m_Radio;

        internal RadioButtonField(PdfRadioButtonField field, Document owner) : base(field, owner)
        {
            m_Radio = field;
        }

        private List<string> OptionNames()
        {
            var names = new List<string>();
            var kids = m_Radio.Elements.GetArray("/Kids");
            if (kids == null) return names;
            foreach (var item in kids.Elements)
            {
                var kid = (item as PdfSharp.Pdf.Advanced.PdfReference)?.Value as PdfDictionary ?? item as PdfDictionary;
                var states = kid?.Elements.GetDictionary("/AP")?.Elements.GetDictionary("/N");
                names.Add(states?.Elements.Keys.FirstOrDefault(k => k != "/Off")?.TrimStart('/') ?? "");
            }
            return names;
        }

        public OptionCollection Options => new OptionCollection(OptionNames().Select(n => new Option(n)).ToList());

        /// <summary>The chosen option, numbered from 1; 0 when none is chosen.</summary>
        public int Selected
        {
            get { return m_Radio.SelectedIndex + 1; }
            set { m_Radio.SelectedIndex = value - 1; NeedAppearances(); }
        }

        /// <summary>Choosing by value picks the option of that name, ignoring case.</summary>
        public override string Value
        {
            get { return base.Value; }
            set
            {
                int i = OptionNames().FindIndex(n => string.Equals(n, value, StringComparison.OrdinalIgnoreCase));
                if (i >= 0) Selected = i + 1;
            }
        }
    }

    /// <summary>One option of a radio group; the form lists the group as a whole.</summary>
    public class RadioButtonOptionField : Field
    {
        internal RadioButtonOptionField(PdfAcroField field, Document owner, RadioButtonField parent) : base(field, owner)
        {
            Parent = parent;
        }

        public Field Parent { get; private set; }
    }
}
