/*
 * Upgrades an XTF XML document step by step, from the version its root declares up to 2.5.0. Each
 * step whose target version is above the current one runs in ascending order. A step applies
 * embedded XSLT resources through TransformDom, and some steps also edit formulas, answers, action
 * inputs or template links directly with LINQ to XML. Each transform is loaded once per resource
 * name and shared by the whole process, so concurrent upgrades take turns on each transformer.
 * Documents newer than 2.5.0 raise XtfVersionException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.Upgrade.Packaging
{
    public class UpgradePackage
    {
        /// <summary>
        /// Transforms are cached per resource path and shared by all callers. Reads and writes
        /// happen under a lock.
        /// </summary>
        static Dictionary<string, IXmlTransform> m_TransformCache = new Dictionary<string, IXmlTransform>();

        /// <summary>
        /// Returns the input unchanged when it is null, empty or already contains the text
        /// version="2.5.0". That check is a plain substring search, not a parse. Any other input is
        /// parsed, upgraded without a merge-datasource lookup source unless one is given, and
        /// serialized again.
        /// </summary>
        public static string UpgradeXtf(string xtf, Func<Guid, DataObject> getDataObject)
        {
            if (string.IsNullOrEmpty(xtf) || xtf.Contains("version=\"2.5.0\""))
            {
                return xtf;
            }

            // XDocument.Parse throws on malformed XML, so bad input fails here before any upgrade
            // step runs.
            XDocument xtfXml = XDocument.Parse(xtf);
            UpgradeXtf(ref xtfXml, getDataObject);
            // The result is re-serialized from the tree, so its whitespace and layout can differ
            // from the input text.
            return xtfXml.ToString();
        }

        /// <summary>
        /// Passing null as the lookup makes the 2.5.0 merge-datasource step do nothing. The
        /// server-node removal transform runs only after the full upgrade, so it always sees a
        /// 2.5.0-shaped document.
        /// </summary>
        public static void UpgradeXtf(ref XDocument xmlDOM, bool removeServerBasedNodes)
        {
            UpgradeXtf(ref xmlDOM, null);

            if (removeServerBasedNodes)
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.RemoveServerBasedNodes.xslt");
            }
        }

        /// <summary>
        /// The document is passed by ref because transform steps can hand back a different
        /// XDocument instance. Callers should read the variable after the call rather than a
        /// reference saved before it.
        /// </summary>
        public static void UpgradeXtf(ref XDocument xmlDOM, Func<Guid, DataObject> getDataObject)
        {
            // System.Version parses the root's version attribute. A missing attribute or
            // non-numeric text throws here, before the document is changed.
            Version xtfVersion = new Version(xmlDOM.Root.Attribute("version").Value);
            // Versions above the newest supported one are rejected rather than downgraded.
            if (xtfVersion > new Version("2.5.0"))
            {
                throw new XtfVersionException("2.5.0", xtfVersion.ToString());
            }

            // Each block runs only when the current version is below its target, then raises the
            // version to that target, so later blocks run in order. For example, a 2.3.1 document
            // skips everything through 2.3.1 and then runs 2.3.2, 2.3.3, 2.3.4, 2.3.5, 2.4.0,
            // 2.4.1, 2.4.2, 2.4.3 and 2.5.0. A 2.5.0 document runs nothing.
            if (xtfVersion < new Version(1, 6, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert160.xslt");
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert160b.xslt");
                UpgradeReplaceFormulaGuids(xmlDOM);

                // Without this assignment, the following comparisons would still see the old
                // version, although the outcome here would be the same because each check only
                // compares against the next target.
                xtfVersion = new Version(1, 6, 0);
            }
            if (xtfVersion < new Version(1, 7, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert170.xslt");

                xtfVersion = new Version(1, 7, 0);
            }
            if (xtfVersion < new Version(2, 0, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert200.xslt");

                xtfVersion = new Version(2, 0, 0);
            }
            if (xtfVersion < new Version(2, 0, 1))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert201.xslt");
                xtfVersion = new Version(2, 0, 1);
            }
            if (xtfVersion < new Version(2, 0, 2))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert202.xslt");
                xtfVersion = new Version(2, 0, 2);
            }
            if (xtfVersion < new Version(2, 1, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert210.xslt");
                xtfVersion = new Version(2, 1, 0);
            }
            if (xtfVersion < new Version(2, 1, 1))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert211.xslt");
                xtfVersion = new Version(2, 1, 1);
            }
            if (xtfVersion < new Version(2, 2, 0))
            {
                // The missing answers are added on the document as it stands before the two 2.2.0
                // transforms run.
                UpgradeFixAutoAnswerFieldReferences(xmlDOM);
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert220.xslt");
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert220b.xslt");
                xtfVersion = new Version(2, 2, 0);
            }
            if (xtfVersion < new Version(2, 3, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert230.xslt");
                xtfVersion = new Version(2, 3, 0);
            }
            if (xtfVersion < new Version(2, 3, 1))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert231.xslt");
                xtfVersion = new Version(2, 3, 1);
            }
            if (xtfVersion < new Version(2, 3, 2))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert232.xslt");
                xtfVersion = new Version(2, 3, 2);
            }
            if (xtfVersion < new Version(2, 3, 3))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert233.xslt");
                xtfVersion = new Version(2, 3, 3);
            }
            if (xtfVersion < new Version(2, 3, 4))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert234.xslt");
                xtfVersion = new Version(2, 3, 4);
            }
            if (xtfVersion < new Version(2, 3, 5))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert235.xslt");
                xtfVersion = new Version(2, 3, 5);
            }
            if (xtfVersion < new Version(2, 4, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert240.xslt");
                xtfVersion = new Version(2, 4, 0);
            }
            if (xtfVersion < new Version(2, 4, 1))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert241.xslt");
                xtfVersion = new Version(2, 4, 1);
            }
            if (xtfVersion < new Version(2, 4, 2))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert242.xslt");
                xtfVersion = new Version(2, 4, 2);
            }
            if (xtfVersion < new Version(2, 4, 3))
            {
                // The three action-input rewrites run before the 2.4.3 transform, so the transform
                // sees the split inputs.
                ConvertSqlActionParameters(xmlDOM);
                ConvertWebhookActionParameters(xmlDOM);
                ConvertRestActionParameters(xmlDOM);
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert243.xslt");
                xtfVersion = new Version(2, 4, 3);
            }
            if (xtfVersion < new Version(2, 5, 0))
            {
                TransformDom(ref xmlDOM, @"Cybevex.Upgrade.Packaging.Convert250.xslt");
                // The merge-datasource links are added after the 2.5.0 transform has run.
                ConvertMergeDatasources(xmlDOM, getDataObject);
                xtfVersion = new Version(2, 5, 0);
            }
        }

        /// <summary>
        /// Applies the embedded XSLT resource named transformPath to the document, loading and
        /// caching the transformer on first use of that name.
        /// </summary>
        private static void TransformDom(ref XDocument xmlDom, string transformPath)
        {
            IXmlTransform transformer;
            // The existence check and the Add happen under one lock, so two threads cannot both
            // load the same path. Dictionary.Add would throw on the second insert.
            lock (m_TransformCache)
            {
                if (!m_TransformCache.ContainsKey(transformPath))
                {
                    // The transformer comes from the common service locator, which must be
                    // configured before the first upgrade.
                    transformer = ServiceLocator.Current.GetInstance<IXmlTransform>();

                    // transformPath is a manifest resource name in this assembly, written with
                    // dots rather than as a file path.
                    using (Stream transformstream = typeof(UpgradePackage).GetTypeInfo().Assembly.GetManifestResourceStream(transformPath))
                    {
                        transformer.LoadTemplate(transformstream);
                    }

                    m_TransformCache.Add(transformPath, transformer);
                }

                // A cached transformer instance is shared, so concurrent calls on the same path use
                // the same object, one at a time.
                transformer = m_TransformCache[transformPath];
            }

            lock (transformer)
            {
                transformer.Transform(ref xmlDom);
            }
        }

        /// <summary>
        /// Rewrites GUID references in [Formula] answers into bookmark IDs, then renames the [Guid
        /// prefix to [Q.
        /// </summary>
        private static void UpgradeReplaceFormulaGuids(XDocument qaDom)
        {
            // The pattern matches any 8-4-4-4-12 group of hex digits anywhere in the formula text,
            // with or without braces around it.
            var regEx = new Regex("([0-9a-fA-F]){8}-([0-9a-fA-F]){4}-([0-9a-fA-F]){4}-([0-9a-fA-F]){4}-([0-9a-fA-F]){12}");
            try
            {
                //Find formulas that have not been upgraded
                foreach (var answerFormula in qaDom.Descendants("Answer").Where(a => (string)a.Attribute("FieldName") == "[Formula]"))
                {
                    // The matches are taken from the formula value before any replacement, and
                    // each Replace swaps every occurrence of that GUID text.
                    foreach (System.Text.RegularExpressions.Match match in regEx.Matches(answerFormula.Attribute("Formula").Value))
                    {
                        // The bookmark lookup compares Guid attributes by exact string, so the
                        // casing must match. First throws when nothing matches, and this catch
                        // then leaves that GUID unchanged.
                        try
                        {
                            //Update them in place (overwrite)
                            answerFormula.Attribute("Formula").Value =
                                answerFormula.Attribute("Formula").Value.Replace(match.Value, qaDom.Descendants("BookmarkGroup").Descendants()
                                .Where(x => (string)x.Attribute("Guid") == match.Value).First().Attribute("ID").Value);

                        }
                        catch { }
                    }
                    // The prefix is replaced case-insensitively. For example, [Guid followed by a
                    // GUID whose bookmark ID is 7 becomes [Guid7] after the loop and then [Q7].
                    answerFormula.Attribute("Formula").Value = Regex.Replace(answerFormula.Attribute("Formula").Value, @"\[guid", @"[Q", RegexOptions.IgnoreCase);
                }

            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// For each DynamicParent with a non-empty ParentFieldName whose parent element has TypeId
        /// "3", ensures that the question named by ParentQuestionGuid has an Answer with that
        /// FieldName, creating one if needed.
        /// </summary>
        private static void UpgradeFixAutoAnswerFieldReferences(XDocument qaDom)
        {
            int maxId = 0;

            //find all of the autoanswers where they have a field name
            try
            {
                foreach (var autoNode in qaDom.Descendants("DynamicParent")
                    .Where(dp => dp.Attribute("ParentFieldName") != null && dp.Attribute("ParentFieldName").Value != "" && dp.Parent.Attribute("TypeId").Value == "3"))
                {
                    // Questions are matched by exact Guid string, and a reference to an unknown
                    // question is skipped.
                    var question = qaDom.Descendants("Question").Where(q => q.Attribute("Guid").Value == autoNode.Attribute("ParentQuestionGuid").Value).FirstOrDefault();

                    if (question != null)
                    {
                        //if there is not an answer matching the formula's field name then add one
                        XElement answer = question.Elements("Answer").Where(a => (string)a.Attribute("FieldName") == autoNode.Attribute("ParentFieldName").Value).FirstOrDefault();

                        if (answer == null)
                        {
                            // The document-wide maximum is computed lazily, only when the first
                            // answer has to be created. Later answers continue from the running
                            // counter.
                            if (maxId == 0)
                            {
                                maxId = GetMaxAnswerId(qaDom);
                            }

                            // IDs continue from the highest existing one. For example, with a
                            // maximum of 41, the new answers get 42, 43 and so on.
                            maxId++;

                            // The new answer uses the field name as both its Name and FieldName,
                            // and it gets a fresh random Guid.
                            answer = new XElement("Answer");
                            answer.Add(new XAttribute("ID", maxId.ToString()));
                            answer.Add(new XAttribute("Guid", Guid.NewGuid().ToString()));
                            answer.Add(new XAttribute("Name", autoNode.Attribute("ParentFieldName").Value));
                            answer.Add(new XAttribute("FieldName", autoNode.Attribute("ParentFieldName").Value));

                            question.Add(answer);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Scans every Answer in the document and returns its highest integer ID, or 0 when there
        /// are no answers or no positive IDs.
        /// </summary>
        private static int GetMaxAnswerId(XDocument qaDom)
        {
            IEnumerable<XAttribute> ids = qaDom.Descendants("Answer")
                    .Select(a => a.Attribute("ID"));

            int maxId = 0;

            foreach (var id in ids)
            {
                // int.Parse throws when an Answer has no ID attribute or a non-numeric one. The
                // exception propagates to the caller.
                if (int.Parse(id.Value) > maxId)
                {
                    maxId = int.Parse(id.Value);
                }
            }
            return maxId;
        }

        /// <summary>
        /// Remove SQL Action ConnectionInformation action input and convert into multiple action inputs for each parameter/value.
        /// </summary>
        /// <param name="qaDom"></param>
        private static void ConvertSqlActionParameters(XDocument qaDom)
        {
            //convert SQL query action
            try
            {
                // The query is copied to a list because matched inputs are removed and siblings
                // are inserted while the loop runs. Only inputs with this attribute ID, a
                // non-empty fixed value and source type "2" qualify.
                foreach (var ai in qaDom.Descendants("ActionInput")
                    .Where(ai => ai.Attribute("ActionAttributeId") != null && ai.Attribute("ActionAttributeId").Value == "df33399f-f148-450e-ac23-004634aaf41a"
                    && ai.Attribute("ActionAttributeFixedValue") != null && ai.Attribute("ActionAttributeFixedValue").Value != ""
                    && ai.Attribute("ActionAttributeSourceTypeId").Value == "2").ToList())
                {
                    try
                    {
                        XElement prevInput = ai;
                        string parameterValues = ai.Attribute("ActionAttributeFixedValue").Value;
                        // Each new input reuses the original GUID with its last byte replaced by a
                        // counter starting at 0, which gives values that differ from one another
                        // within a single input.
                        byte[] guidBytes = new Guid(ai.Attribute("ActionInputGuid").Value).ToByteArray();
                        byte inc = 0;
                        // The first character, the leading @, is dropped, and the text is split on
                        // a newline followed by @. For example, "@a=1\r\n@b=2" yields "a=1\r" and
                        // "b=2", which become @a = 1 and @b = 2 after trimming.
                        foreach (string parameterValueSet in parameterValues.Substring(1).Split(new string[] { "\r@", "\n@" }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            if (!string.IsNullOrEmpty(parameterValueSet))
                            {
                                guidBytes[guidBytes.Length - 1] = inc;
                                inc++;
                                // The name is the text before the first '='; everything after it,
                                // including any further '=', is the value.
                                string parameter = "@" + parameterValueSet.Substring(0, parameterValueSet.IndexOf('=')).Trim();
                                string value = parameterValueSet.Substring(parameterValueSet.IndexOf('=') + 1, parameterValueSet.Length - parameterValueSet.IndexOf('=') - 1).Trim();

                                // Each clone is a deep copy of the original, so it keeps every
                                // other attribute and child. Only the GUID, key and value are
                                // overwritten.
                                var newActionInput = new XElement(ai);
                                newActionInput.SetAttributeValue("ActionInputGuid", new Guid(guidBytes).ToString());
                                newActionInput.SetAttributeValue("ActionAttributeKey", parameter);
                                newActionInput.SetAttributeValue("ActionAttributeFixedValue", value);

                                // Each clone is inserted after the previous one, so the parameters
                                // keep their original order next to where the source input stood.
                                prevInput.AddAfterSelf(newActionInput);

                                prevInput = newActionInput;
                            }
                        }

                        // The combined input is removed only after all its parameters have been
                        // inserted.
                        ai.Remove();
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Remove Save To URL as HTTP connection information action input and convert into multiple action inputs for each parameter/value.
        /// </summary>
        /// <param name="qaDom"></param>
        private static void ConvertWebhookActionParameters(XDocument qaDom)
        {
            //convert save to url action
            try
            {
                // Works like the SQL conversion, but matches a different attribute ID and stores
                // the key without an @ prefix.
                foreach (var ai in qaDom.Descendants("ActionInput")
                    .Where(ai => ai.Attribute("ActionAttributeId") != null && ai.Attribute("ActionAttributeId").Value == "f5187711-3db5-4597-b454-e6d02234c510"
                    && ai.Attribute("ActionAttributeFixedValue") != null && ai.Attribute("ActionAttributeFixedValue").Value != ""
                    && ai.Attribute("ActionAttributeSourceTypeId").Value == "2").ToList())
                {
                    try
                    {
                        XElement prevInput = ai;
                        string parameterValues = ai.Attribute("ActionAttributeFixedValue").Value;
                        byte[] guidBytes = new Guid(ai.Attribute("ActionInputGuid").Value).ToByteArray();
                        byte inc = 0;
                        foreach (string parameterValueSet in parameterValues.Substring(1).Split(new string[] { "\r@", "\n@" }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            if (!string.IsNullOrEmpty(parameterValueSet))
                            {
                                guidBytes[guidBytes.Length - 1] = inc;
                                inc++;
                                string key = parameterValueSet.Substring(0, parameterValueSet.IndexOf('=')).Trim();
                                string value = parameterValueSet.Substring(parameterValueSet.IndexOf('=') + 1, parameterValueSet.Length - parameterValueSet.IndexOf('=') - 1).Trim();

                                var newActionInput = new XElement(ai);
                                newActionInput.SetAttributeValue("ActionInputGuid", new Guid(guidBytes).ToString());
                                newActionInput.SetAttributeValue("ActionAttributeKey", key);
                                newActionInput.SetAttributeValue("ActionAttributeFixedValue", value);

                                prevInput.AddAfterSelf(newActionInput);

                                prevInput = newActionInput;
                            }
                        }

                        ai.Remove();
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Parse REST header from a single value to an Action Input per Header Key/Value pair.
        /// </summary>
        /// <param name="qaDom"></param>
        private static void ConvertRestActionParameters(XDocument qaDom)
        {
            //convert REST action
            try
            {
                // Unlike the two conversions above, this one does not check the source type, and
                // it rewrites the input in place instead of splitting it.
                foreach (var ai in qaDom.Descendants("ActionInput")
                    .Where(ai => ai.Attribute("ActionAttributeId") != null && ai.Attribute("ActionAttributeId").Value == "024b72ce-c203-44b6-84a3-e181eed5fcfe"
                    && ai.Attribute("ActionAttributeFixedValue") != null && ai.Attribute("ActionAttributeFixedValue").Value != "").ToList())
                {
                    try
                    {
                        string parameter = ai.Attribute("ActionAttributeFixedValue").Value;
                        if (!string.IsNullOrEmpty(parameter))
                        {
                            // The text is split at the first colon. For example, "Content-Type:
                            // text/json" gives the key "Content-Type" and the value "text/json".
                            // Without a colon, Substring throws before anything is set, so the
                            // input is left as it was.
                            string key = parameter.Substring(0, parameter.IndexOf(':')).Trim();
                            string value = parameter.Substring(parameter.IndexOf(':') + 1, parameter.Length - parameter.IndexOf(':') - 1).Trim();

                            ai.SetAttributeValue("ActionAttributeKey", key);
                            ai.SetAttributeValue("ActionAttributeFixedValue", value);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Links unlinked TemplateBinary elements to TypeId "14" questions whose data object is a
        /// merge source. The lookup is supplied by the caller.
        /// </summary>
        private static void ConvertMergeDatasources(XDocument qaDom, Func<Guid, DataObject> getDataObject)
        {
            if (getDataObject == null) return;

            // The attribute is cast to string, so questions without a TypeId are excluded instead
            // of throwing.
            foreach (var question in qaDom.Descendants("Question").Where(q => (string)q.Attribute("TypeId") == "14"))
            {
                var dataServiceGuid = question.Attribute("DataServiceGuid")?.Value;
                var dataObjectGuid = question.Attribute("DataObjectGuid")?.Value;

                // Questions bound to the one listed data service, or without a usable
                // DataObjectGuid, are skipped before the lookup is called.
                if (dataServiceGuid != "6a4af944-0563-4c95-aba1-ddf2da4337b1" && !string.IsNullOrEmpty(dataObjectGuid) && dataObjectGuid != Guid.Empty.ToString())
                {
                    // A DataObjectGuid that is not a valid GUID makes the Guid constructor throw.
                    // Nothing here catches that, so the exception leaves UpgradeXtf.
                    var dataObject = getDataObject(new Guid(dataObjectGuid));
                    if (dataObject != null && dataObject.MergeSource)
                    {
                        // Every TemplateBinary in the document that is not yet linked is linked to
                        // this question, so the first qualifying question wins.
                        var linkedTemplates =
                            qaDom.Descendants("TemplateBinary")
                                .Where(template => template.Attribute("RepeatSourceGuid") == null && template.Attribute("RepeatSourceType") == null)
                                .ToList();

                        foreach (var template in linkedTemplates)
                        {
                            template.Add(new XAttribute("RepeatSourceType", "1"));
                            template.Add(new XAttribute("RepeatSourceGuid", question.Attribute("Guid").Value));
                        }
                    }
                }
            }
        }
    }
}
