using Cybevex.Common.Resources;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace Cybevex.Common
{
    public static class XmlHelper
    {
        public static string GetString(string value)
        {
            // XML doesn't allow null control characters 
            // Look here for more details http://www.w3.org/TR/REC-xml/#charsets
            string strVal;
            try
            {
                // If every character is valid, the string is returned unchanged.
                strVal = XmlConvert.VerifyXmlChars(value);
            }
            catch
            {
                // The filter works per UTF-16 unit and excludes D800–DFFF. When any other
                // character triggers this path, valid surrogate pairs are dropped as well. A null
                // value throws here.
                strVal = new string((value.Cast<char>().Where(ch =>
                    ch == 0x9 /*== '\t'*/          ||
                    ch == 0xA /*== '\n'*/          ||
                    ch == 0xD /*== '\r'*/          ||
                    (ch >= 0x20   && ch <= 0xD7FF) ||
                    (ch >= 0xE000 && ch <= 0xFFFD)
                )).ToArray());
            }
            return strVal;
        }

        /// <summary>
        /// Returns all comment nodes in a docucment
        /// </summary>
        public static IEnumerable<XElement> GetAnswerFileCommentNodes(XDocument answerXml)
        {
            // The element name is matched only in the empty namespace.
            return answerXml.Descendants(XName.Get("ct"));
        }

        /// <summary>
        /// Returns all comment tracker nodes in a document
        /// </summary>
        public static IEnumerable<XElement> GetAnswerFileCommentViewNodes(XDocument answerXml)
        {
            return answerXml.Descendants(XName.Get("cv"));
        }

        public static void RemoveAllCommentsLastViewedInAnswerFile(XDocument answerXml)
        {
            var viewTracker = GetAnswerFileCommentViewNodes(answerXml);
            if (viewTracker == null)
                return;
            // Remove on a sequence copies the elements before detaching them, so the removal does
            // not disturb the query.
            viewTracker.Remove();
        }

        /// <summary>
        /// Removes from comments from an answer file that have been deleted and removes the "new" markers
        /// </summary>
        /// <param name="answerXml">XDocument containing the answer file to remove comments and new markers from</param>
        public static void RemoveDeletedCommentsAndNewMarkers(XDocument answerXml)
        {
            var comments = GetAnswerFileCommentNodes(answerXml);
            // Removal is deferred because detaching elements while enumerating the lazy
            // Descendants query would disturb the traversal.
            var deletedComments = new List<XElement>();
            if(comments != null)
            {
                foreach (var comment in comments)
                {
                    var deletedFlag = comment.Attribute(XName.Get("d"));
                    // Only the exact value "1" marks a comment as deleted. Deleted comments keep
                    // "nw", since they are removed anyway.
                    if (deletedFlag != null && deletedFlag.Value == 1.ToString())
                    {
                        deletedComments.Add(comment);
                        continue;
                    }

                    // Setting an attribute value to null removes the attribute.
                    comment.SetAttributeValue(XName.Get("nw"), null);
                }
                foreach(var comment in deletedComments)
                {
                    comment.Remove();
                }
            }
            
        }
        
        /// <summary>
        ///  Remove the comments from non archived templates
        /// </summary>
        /// <param name="answerXml"></param>
        /// <param name="deleteFlagDates"></param>
        /// <param name="validComments">if null all comments will be allowed</param>
        public static void PurgeNonArchivedComments(XDocument answerXml, bool deleteFlagDates = false, List<XAttribute> validComments = null)
        {
            var comments = GetAnswerFileCommentNodes(answerXml);
            var invalidComments = new List<XElement>();
            if (comments != null)
            {
                foreach (var comment in comments)
                {
                    
                    // When a list is given, every comment must have a "cid" attribute, or this
                    // throws. A comment is valid if any entry's value equals its cid.
                    if(validComments != null)
                    {
                        bool isValid = false;
                        
                        foreach (var vc in validComments.Where(c => c.Value == comment.Attribute(XName.Get("cid")).Value))
                        {
                            isValid = true;
                        }

                        if (!isValid)
                        {
                            invalidComments.Add(comment);
                        }
                    }
                    
                    var keyFlag = comment.Attribute(XName.Get("k"));
                    // A comment survives only if it is valid and has a "k" attribute whose value
                    // is not "0".
                    if (keyFlag == null || keyFlag.Value == 0.ToString())
                    {
                        // This check keeps a comment that already failed the cid test from being
                        // added twice.
                        if(invalidComments.Contains(comment) == false)
                        {
                            invalidComments.Add(comment);
                            continue;
                        }
                    }

                    // Clear cleared on comment as well
                    if(deleteFlagDates)
                        comment.SetAttributeValue(XName.Get("kfd"), null);
                    
                }

                // The removal is deferred for the same reason as in
                // RemoveDeletedCommentsAndNewMarkers.
                foreach (var comment in invalidComments)
                {
                    comment.Remove();
                }
            }          
        }


    }
}
