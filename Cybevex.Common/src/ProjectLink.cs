/*
 * Holds the data for one project link and renders it as an HTML anchor or a bare URL. The
 * constructor stores the base produce URL, business unit number, template group Guid, optional
 * workflow Guid and answer file id. ProduceUrl adds the business unit segment. ToString(options)
 * builds the final link from these values, and pipe-separated options can override the URL, link
 * text, state name and project name.
 */
using Cybevex.Common.Resources;
using System;

namespace Cybevex.Common
{
    [Serializable]
    public class ProjectLink
    {
        private int m_BusinessUnitIdentifier;
        private Guid m_TemplateGroupGuid;
        private int? m_AnswerFileId;

        #region Constructors
        public ProjectLink(string produceUrl, int businessUnitIdentifier, Guid templateGroupGuid, string projectName, Guid? workflowGuid, string stateName, int? answerFileId)
        {
            ProduceUrlWithoutBU = produceUrl;
            m_BusinessUnitIdentifier = businessUnitIdentifier;
            m_TemplateGroupGuid = templateGroupGuid;
            this.WorkflowId = workflowGuid;
            m_AnswerFileId = answerFileId;
            ProjectName = projectName;
            StateName = stateName;
        }
        #endregion

        public string ProjectName { get; set; }

        public string StateName { get; set; }

        public string ProduceUrlWithoutBU
        {
            get;
            private set;
        }

        public Guid? WorkflowId { get; set; }

        #region Display

        /// <summary>
        /// options is split on '|', and each token is matched by a case-insensitive prefix, with
        /// its value taken after the first '='. Unknown tokens are ignored, and a repeated key
        /// keeps its last value. A null options throws on Split.
        /// </summary>
        public string ToString(string options)
        {
            var produceUrl = ProduceUrl;
            var projectName = ProjectName;
            var stateName = StateName;
            string linkText = null;
            string url = null;
            string linkUrl = null;

            foreach (string toks in options.Split('|'))
            {
                if (toks.StartsWith("ProduceUrl=", StringComparison.OrdinalIgnoreCase))
                {
                    // A ProduceUrl override gets a trailing slash so that the "wizard/" segment
                    // below joins cleanly; for example "p" becomes "p/".
                    produceUrl = toks.Substring(toks.IndexOf('=') + 1);
                    if (!produceUrl.EndsWith("/"))
                        produceUrl = produceUrl + "/";
                }
                if (toks.StartsWith("LinkUrl=", StringComparison.OrdinalIgnoreCase))
                {
                    linkUrl = toks.Substring(toks.IndexOf('=') + 1);
                }
                if (toks.StartsWith("LinkText=", StringComparison.OrdinalIgnoreCase))
                {
                    linkText = toks.Substring(toks.IndexOf('=') + 1);
                }
                if (toks.StartsWith("StateName=", StringComparison.OrdinalIgnoreCase))
                {
                    stateName = toks.Substring(toks.IndexOf('=') + 1);
                }
                if (toks.StartsWith("ProjectName=", StringComparison.OrdinalIgnoreCase))
                {
                    projectName = toks.Substring(toks.IndexOf('=') + 1);
                }
            }

            // Without a LinkUrl the link points at the wizard for the template group. If there is
            // no produce URL either, the resource message is returned instead of a link.
            if (string.IsNullOrEmpty(linkUrl))
            {
                if (string.IsNullOrEmpty(produceUrl))
                    return Strings.NoProduceUrl;

                url = produceUrl + "wizard/" + m_TemplateGroupGuid.ToString() + "/";
            }
            else
            {
                url = linkUrl;
            }

            // A workflow id takes precedence over an answer file id, and an empty Guid counts as
            // no workflow.
            if (this.WorkflowId.HasValue && this.WorkflowId != Guid.Empty)
            {
                url = url + "?workflowId=" + this.WorkflowId.ToString();
            }
            else if (m_AnswerFileId.HasValue)
            {
                url = url + "?AnswerFileId=" + m_AnswerFileId.ToString();
            }

            // Only a custom LinkUrl gets projectGroupId. It is joined with & when a query string
            // is already present, so "u?workflowId=g" becomes "u?workflowId=g&projectGroupId=...".
            if (!string.IsNullOrEmpty(linkUrl))
            {
                url = url + (url.Contains("?") ? "&" : "?") + "projectGroupId=" + m_TemplateGroupGuid.ToString();
            }

            // An explicit LinkText, even an empty one, skips this default. For project "A" and
            // state "B" the text is "A - B", and the separator is left out when either part is
            // empty.
            if (linkText == null)
            {
                linkText = projectName;
                if (!string.IsNullOrEmpty(projectName) && !string.IsNullOrEmpty(stateName))
                    linkText += " - ";
                linkText += stateName;
            }

            // Empty link text yields the plain URL rather than an empty anchor.
            if (string.IsNullOrEmpty(linkText))
                return url;

            return string.Format("<a href=\"{0}\">{1}</a>", url, Functions.HtmlEncode(linkText));
        }

        public string ProduceUrl
        {
            get
            {
                if (string.IsNullOrEmpty(ProduceUrlWithoutBU))
                    return "";

                var produceUrl = ProduceUrlWithoutBU;

                // A business unit of 0 adds nothing. Otherwise the segment is appended directly
                // with no separator added, so base "p/" with unit 7 gives "p/b/7/".
                if (m_BusinessUnitIdentifier != 0)
                    produceUrl = produceUrl + string.Format("b/{0}/", m_BusinessUnitIdentifier);

                return produceUrl;
            }
        }
        #endregion
    }
}
