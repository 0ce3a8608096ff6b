/*
 * Turns a form definition and its stored answer files into nested DataTables, and can render a
 * filled table as JSON. The schema step walks the definition's pages and layout and fills two
 * lists that every later step shares. The first holds the tables, with the top-level submission
 * table at index 0 and each repeat or fragment table named by its guid. The second holds one
 * ResultFragment per form, listing that form's answer columns. The populate step must run after
 * the schema step, because it finds columns through those ResultFragments and clones child tables
 * from the list by name.
 */
using Cybevex.Common;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using System.Data.SqlClient;
using System.Data.Common;

namespace Cybevex.Controller
{
    /// <summary>
    /// All members are static, and each public entry point creates its own table and fragment
    /// lists, so results built by one call are never shared with another.
    /// </summary>
    public static class ProjectResults
    {
        /// <summary>
        /// JSON keys. FORMGUID, FORM, INSTANCENAME, INSTANCEGUID and REPEATTITLE also key the
        /// ExtendedProperties of schema tables, and so does TITLE, whose value is written under
        /// NAME. Renaming one therefore changes both the stored metadata and the output.
        /// </summary>
        private const string SUBMISSIONS = "submissions";
        private const string TITLE = "title";
        private const string REPEATTITLE = "repeatTitle";
        /// <summary>
        /// Used only as an ExtendedProperties marker; the JSON writer checks for this key to tell
        /// fragment tables from repeat tables.
        /// </summary>
        private const string ISFRAGMENT = "isFragment";
        private const string FORMGUID = "formGuid";
        private const string FORM = "form";
        private const string INSTANCENAME = "instanceName";
        private const string INSTANCEGUID = "instanceGuid";
        private const string STATEPARAM = "@State";
        
        /// <summary>
        /// JSON property names for the kinds of result entry (answer, fragment, repeat, data
        /// selection, geolocation) and for the id, name and value fields inside them.
        /// </summary>
        private const string ID = "id";
        private const string NAME = "name";
        private const string VALUE = "value";
        private const string ANSWER = "answer";
        private const string FRAGMENT = "fragment";
        private const string REPEAT = "repeat";
        private const string RESULTS = "results";
        private const string DATASELECTION = "dataSelection";
        private const string UNIQUEFIELD = "uniqueField";
        private const string GEOLOCATION = "geolocation";

        /// <summary>
        /// Anchored at both ends with only digits after _q, so it matches the bare geolocation
        /// column Latitude_q7 but not an answer column such as Latitude_q7.1, which contains a dot.
        /// </summary>
        private static Regex LATITUDE = new Regex("^Latitude_q[0-9]*$");
        /// <summary>
        /// The two geolocation columns share a question guid, and ReadAnswerFileSection uses this
        /// pattern and LATITUDE to tell them apart when it splits a location value.
        /// </summary>
        private static Regex LONGITUDE = new Regex("^Longitude_q[0-9]*$");
        /// <summary>
        /// Matches column names ending in a question id such as "_q12.3". The dot is unescaped and
        /// so matches any character.
        /// </summary>
        private static Regex ENDSWITHQID = new Regex("_q[0-9]*.[0-9]*$");

        #region Data Set Schema
        /// <summary>
        /// Builds the schema only, with no rows. Index 0 of the table list is always the top-level
        /// submission table, and every repeat or fragment table is added after it.
        /// </summary>
        public static async Task<DataTable> GetProjectResultsSchemaAsync(Project project, Guid businessUnitGuid, SchemaType schemaType)
        {
            // The tenant key is needed to read each project definition, including those of
            // embedded fragments, so it is passed through every recursive call.
            var tenantKey = BusinessUnitController.GetTenantKey(businessUnitGuid);

            // Both lists are shared across the whole walk: every repeat and fragment table built
            // at any depth is appended to resultTableList, and each distinct fragment form gets
            // one entry in resultFragmentList.
            var resultTableList = new List<DataTable>();
            var resultFragmentList = new List<ResultFragment>();

            var dtResults = new DataTable();
            // These six fixed columns come first and in this order. GetSubmissionJSON skips the
            // first six columns by position, so adding or moving one changes which columns it
            // treats as answers. GetProjectResultsAsync and GetProjectResultAsync build the same
            // set.
            dtResults.Columns.Add("_Username");
            dtResults.Columns.Add("_Completion_Time_UTC", typeof(DateTime));
            dtResults.Columns.Add("_Completed", typeof(bool));
            dtResults.Columns.Add("_WorkflowInProgress", typeof(bool));
            dtResults.Columns.Add("_CurrentState");
            dtResults.Columns.Add("_RunID", typeof(Guid));
            resultTableList.Add(dtResults);

            // The top-level form's entry has a null project guid. AddColumn finds it by matching a
            // null fragmentGuid, and ReadAnswerFileSection takes it as index 0 outside fragments.
            resultFragmentList.Add(new ResultFragment(null, project.Name));

            await GetProjectResultsSchemaRecursive(project, null, null, dtResults, resultTableList, resultFragmentList, schemaType, tenantKey);

            // Only the top-level table is returned. The repeat and fragment tables in the list are
            // dropped, and the returned table names them only through its DataTable-typed columns.
            return resultTableList[0];
        }

        /// <summary>
        /// Walks the pages of a form definition and adds columns to currentTable. Repeated pages
        /// and embedded fragments get their own tables, appended to resultTableList. A non-empty
        /// fragmentInstanceGuid means this project is being walked as a fragment, and its answer
        /// columns are then recorded under that fragment's ResultFragment.
        /// </summary>
        public static async Task GetProjectResultsSchemaRecursive(Project project, string fragmentInstanceGuid, string fragmentInstanceName, DataTable currentTable, List<DataTable> resultTableList, List<ResultFragment> resultFragmentList, SchemaType schemaType, byte[] tenantKey)
        {
            // At the top level these stay null, so AddColumn files the columns under the top-level
            // ResultFragment, whose guid is null.
            string fragmentName = null;
            string fragmentGuid = null;

            if (!string.IsNullOrEmpty(fragmentInstanceGuid))
            {
                // The form's own guid, not the instance guid, keys the ResultFragment, so every
                // instance of one fragment form shares one list of answer columns.
                fragmentGuid = project.ProjectGuid.ToString();
                fragmentName = project.Name;
            }

            // Each BookmarkGroup under Cybevex_TemplateFile/WizardInfo is one page. If either
            // parent element is absent, Element returns null and the chain throws.
            var xdoc = XDocument.Parse(ProjectController.GetProjectDefinition(project.ProjectGuid, tenantKey));

            foreach (XElement pageNode in xdoc.Element("Cybevex_TemplateFile")
                .Element("WizardInfo")
                .Elements("BookmarkGroup"))
            {
                // A ProjectGuid attribute marks a page that embeds another form instead of holding
                // its own questions.
                var projectGuidAttribute = pageNode.Attribute("ProjectGuid");
                if (projectGuidAttribute != null)
                {
                    // Fragment pages only contribute columns to JSON schemas. The other schema
                    // types skip them entirely.
                    if (schemaType == SchemaType.Json)
                    {
                        // When GetProject gives null, the page is skipped and adds no column.
                        var fragment = ProjectController.GetProject(new Guid(projectGuidAttribute.Value));
                        if (fragment != null)
                        {
                            // The page's Guid and Name attributes must be present, or Value
                            // throws. The Guid becomes both the instance key and the parent's
                            // column name.
                            var fragmentPageInstanceGuid = pageNode.Attribute("Guid").Value;
                            var fragmentPageInstanceName = pageNode.Attribute("Name").Value;

                            // A fragment form used more than once gets its table built only once,
                            // keyed by its project guid. Each use still adds its own instance
                            // column to the parent, holding a copy of that table.
                            if (AddResultFragment(resultFragmentList, fragment.ProjectGuid.ToString(), fragment.Name, fragmentPageInstanceGuid, fragmentPageInstanceName))
                            {
                                // The table is named by the fragment form's guid, which is how
                                // ReadFragmentNode and ReadAnswerLabels find it again to clone it.
                                var fragmentPageTable = new DataTable(fragment.ProjectGuid.ToString());
                                // ISFRAGMENT makes the JSON writer emit this table as a fragment
                                // object rather than as a repeat.
                                fragmentPageTable.ExtendedProperties.Add(ISFRAGMENT, true);
                                fragmentPageTable.ExtendedProperties.Add(FORMGUID, fragment.ProjectGuid.ToString());
                                fragmentPageTable.ExtendedProperties.Add(FORM, fragment.Name);
                                // Only the first use of a form reaches this block, so the instance
                                // name and guid stored here are those of that first use.
                                fragmentPageTable.ExtendedProperties.Add(INSTANCENAME, fragmentPageInstanceName);
                                fragmentPageTable.ExtendedProperties.Add(INSTANCEGUID, fragmentPageInstanceGuid);

                                // The fragment's own pages are walked with its instance guid, so
                                // its question columns land in this table and in the fragment's
                                // ResultFragment.
                                await GetProjectResultsSchemaRecursive(fragment, fragmentPageInstanceGuid, fragmentPageInstanceName, fragmentPageTable, resultTableList, resultFragmentList, schemaType, tenantKey);
                                // The child is added after recursing, so nested tables land in the
                                // list before their parents.
                                resultTableList.Add(fragmentPageTable);
                            }
                            // The column is named by the instance guid. ReadFragmentNode later
                            // stores the filled copy of the fragment table in the column whose
                            // name equals the answer file's fid.
                            currentTable.Columns.Add(fragmentPageInstanceGuid, typeof(DataTable));
                        }
                    }
                }
                else
                {
                    var repeatedAttribute = pageNode.Attribute("Repeated");
                    // The comparison is exact and case-sensitive, so only the text True marks a
                    // repeated page.
                    if (repeatedAttribute != null && repeatedAttribute.Value == "True")
                    {
                        var pageInstanceGuid = pageNode.Attribute("Guid").Value;
                        var pageName = pageNode.Attribute("Name").Value;

                        // The repeat table is named by the page's guid. The answer file's repeat
                        // element carries the same guid, and ReadAnswerFileSection uses it to find
                        // both the parent column and this schema table.
                        var repeatTable = new DataTable(pageInstanceGuid);

                        // TITLE is always set for repeated pages, and the JSON writer emits it as
                        // the repeat's name.
                        repeatTable.ExtendedProperties.Add(TITLE, pageName);

                        var pageRepeatTitleDisplayAttribute = pageNode.Attribute("RepeatTitle");
                        if (pageRepeatTitleDisplayAttribute != null && !string.IsNullOrEmpty(pageRepeatTitleDisplayAttribute.Value))
                        {
                            repeatTable.ExtendedProperties.Add(REPEATTITLE, pageRepeatTitleDisplayAttribute.Value);
                        }


                        // RowId is the first column of every repeat table. ReadAnswerFileSection
                        // fills it with the repeat instance guid, GetJsonResultsRecursive emits it
                        // on the row, and the flattening loops skip it.
                        repeatTable.Columns.Add("RowId", typeof(Guid));
                        // The page element itself is passed as the question source, so Control
                        // lookups search only this page's questions.
                        GetLayoutResultsSchemaRecursive(pageNode, pageNode.Element("Layout"), repeatTable, resultTableList, resultFragmentList, fragmentGuid, fragmentName, fragmentInstanceGuid, fragmentInstanceName, schemaType, tenantKey);
                        // Added after its columns and nested tables are built, so a nested
                        // repeat's table comes before its parent's table in the list.
                        resultTableList.Add(repeatTable);

                        // How a repeated page is shown depends on the schema type. Produce and
                        // JSON nest a child table column keyed by the page guid, while
                        // Denormalized encodes the title and guid in the column name. Any other
                        // type flattens the repeat's columns onto the top-level table.
                        if (schemaType == SchemaType.Produce || schemaType == SchemaType.Json)
                        {
                            currentTable.Columns.Add(pageInstanceGuid, typeof(DataTable));
                        }
                        else if (schemaType == SchemaType.Denormalized)
                        {
                            // For page Items with guid G this gives [RepeatedPage] Items (G), and
                            // the column name becomes ChildTableNameAndGuid.[RepeatedPage] Items
                            // (G).EndChildTableG.
                            var repeatPageTitle = string.Format("[RepeatedPage] {0} ({1})", pageName, pageInstanceGuid);
                            var repeatColumnIdentifier = "ChildTableNameAndGuid." + repeatPageTitle + ".EndChildTable" + pageInstanceGuid;

                            currentTable.Columns.Add(repeatColumnIdentifier, typeof(DataTable));


                            // When the repeat sits below the top level, the top-level table also
                            // records a column naming both the child table and its parent table.
                            if (currentTable != resultTableList[0])
                            {
                                // For the same example under parent table P, the name reads
                                // ChildTableNameGuidAndParent.[RepeatedPage] Items
                                // (G)StartChildTable.G.EndChildTableP, with no dot before
                                // StartChildTable.
                                resultTableList[0].Columns.Add("ChildTableNameGuidAndParent." + repeatPageTitle
                                    + "StartChildTable." + pageInstanceGuid + ".EndChildTable" + currentTable.TableName, typeof(DataTable));
                            }
                        }
                        else
                        {
                            foreach (DataColumn column in repeatTable.Columns)
                            {
                                // Only plain value columns are copied, and nested DataTable
                                // columns and RowId stay on the repeat table. The new name is
                                // built from the parent table's name, not the repeat's, followed
                                // by the column name.
                                if (column.DataType != typeof(DataTable) && column.ColumnName != "RowId")
                                {
                                    resultTableList[0].Columns.Add("StartChildTable."
                                        + currentTable.TableName + ".EndChildTable" + column.ColumnName, column.DataType);
                                }
                            }
                        }
                    }
                    else
                    {
                        // A page that is neither embedded nor repeated adds its columns straight
                        // to the current table.
                        GetLayoutResultsSchemaRecursive(pageNode,
                                                        pageNode.Element("Layout"),
                                                        currentTable,
                                                        resultTableList,
                                                        resultFragmentList,
                                                        fragmentGuid,
                                                        fragmentName,
                                                        fragmentInstanceGuid,
                                                        fragmentInstanceName,
                                                        schemaType,
                                                        tenantKey);
                    }
                }
            }
        }

        /// <summary>
        /// This runs synchronously, so any fragment recursion inside it has finished before the
        /// caller continues.
        /// </summary>
        private static void GetLayoutResultsSchemaRecursive(XElement questionsNode, XElement layoutNode, DataTable currentTable, List<DataTable> resultTableList, List<ResultFragment> resultFragmentList, string fragmentGuid, string fragmentName, string fragmentInstanceGuid, string fragmentInstanceName, SchemaType schemaType, byte[] tenantKey)
        {
            // A page without a Layout element falls back to every Question under the page, in
            // document order.
            if (layoutNode != null)
            {
                foreach (XElement child in layoutNode.Elements())
                {
                    // The element name picks the case. Control, Section and Fragment are handled,
                    // and any other element is treated as a container and searched recursively.
                    var nodeType = child.Name.ToString();
                    switch (nodeType)
                    {
                        case "Control":
                            // Every Control in the layout must match a Question with the same
                            // Guid; otherwise First throws.
                            var controlQuestion = questionsNode.Descendants("Question")
                                .First(q => q.Attribute("Guid").Value == child.Attribute("Guid").Value);
                            // Columns follow the layout's order, not the order of questions in the
                            // definition.
                            AddColumn(currentTable, controlQuestion, fragmentGuid, fragmentName, fragmentInstanceGuid, fragmentInstanceName, resultFragmentList, schemaType, resultTableList);
                            break;
                        case "Section":
                            var repeatAttribute = child.Attribute("Repeated");
                            if (repeatAttribute != null && repeatAttribute.Value == "True")
                            {
                                // The section's Guid names both its table and the answer file's
                                // repeat element that fills it. A missing attribute makes Value
                                // throw.
                                var repeatedSectionInstanceGuid = child.Attribute("Guid").Value;
                                var repeatTable = new DataTable(repeatedSectionInstanceGuid);
                                repeatTable.Columns.Add("RowId", typeof(Guid));

                                // The section's columns are filled in before any of the branches
                                // below copy them to the parent table.
                                GetLayoutResultsSchemaRecursive(questionsNode, child, repeatTable, resultTableList, resultFragmentList, fragmentGuid, fragmentName, fragmentInstanceGuid, fragmentInstanceName, schemaType, tenantKey);

                                // Titles are read after the recursion, so they go on this
                                // section's table only. An empty Title or RepeatName adds no
                                // property.
                                var repeatTitleAttribute = child.Attribute("Title");
                                if (repeatTitleAttribute != null && !string.IsNullOrEmpty(repeatTitleAttribute.Value))
                                {
                                    repeatTable.ExtendedProperties.Add(TITLE, repeatTitleAttribute.Value);
                                }

                                var repeatTitleDisplayAttribute = child.Attribute("RepeatName");
                                if (repeatTitleDisplayAttribute != null && !string.IsNullOrEmpty(repeatTitleDisplayAttribute.Value))
                                {
                                    repeatTable.ExtendedProperties.Add(REPEATTITLE, repeatTitleDisplayAttribute.Value);
                                }

                                // Appended after its own nested tables, as for repeated pages.
                                resultTableList.Add(repeatTable);

                                if (schemaType == SchemaType.Produce || schemaType == SchemaType.Json)
                                {
                                    currentTable.Columns.Add(repeatedSectionInstanceGuid, typeof(DataTable));
                                }
                                else if (schemaType == SchemaType.Denormalized)
                                {
                                    string repeatSectionTitle;
                                    repeatSectionTitle = repeatTable.ExtendedProperties.ContainsKey(REPEATTITLE) ? repeatTable.ExtendedProperties[REPEATTITLE].ToString() : string.Empty;
                                    // When both are present, the Title attribute takes precedence
                                    // over RepeatName for the Denormalized column name.
                                    repeatSectionTitle = repeatTable.ExtendedProperties.ContainsKey(TITLE) ? repeatTable.ExtendedProperties[TITLE].ToString() : repeatSectionTitle;
                                    // With Title Items and guid G this gives [RepeatedSection]
                                    // Items (G). With no title at all it gives [RepeatedSection]
                                    // (G), with no extra space.
                                    repeatSectionTitle = "[RepeatedSection] " + (string.IsNullOrEmpty(repeatSectionTitle) ? string.Empty : repeatSectionTitle + " ") + "(" + repeatedSectionInstanceGuid + ")";
                                    var repeatColumnIdentifier = "ChildTableNameAndGuid." + repeatSectionTitle + ".EndChildTable" + repeatedSectionInstanceGuid;

                                    currentTable.Columns.Add(repeatColumnIdentifier, typeof(DataTable));

                                    // For a section inside a repeated page or another repeated
                                    // section, currentTable is that repeat's table, so its
                                    // TableName (a page or section guid) names the parent in this
                                    // extra top-level column.
                                    if (currentTable != resultTableList[0])
                                    {
                                        resultTableList[0].Columns.Add("ChildTableNameGuidAndParent." + repeatSectionTitle
                                            + "StartChildTable." + repeatedSectionInstanceGuid + ".EndChildTable" + currentTable.TableName, typeof(DataTable));
                                    }

                                }
                                else
                                {
                                    // Same flattening as for repeated pages: value columns are
                                    // copied to the top-level table under the parent table's name,
                                    // leaving out RowId and nested tables.
                                    foreach (DataColumn column in repeatTable.Columns)
                                    {
                                        if (column.DataType != typeof(DataTable) && column.ColumnName != "RowId")
                                        {
                                            resultTableList[0].Columns.Add("StartChildTable."
                                                + currentTable.TableName + ".EndChildTable" + column.ColumnName, column.DataType);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // A section that does not repeat is transparent, and its controls
                                // add columns to the same table.
                                GetLayoutResultsSchemaRecursive(questionsNode, child, currentTable, resultTableList, resultFragmentList, fragmentGuid, fragmentName, fragmentInstanceGuid, fragmentInstanceName, schemaType, tenantKey);
                            }
                            break;
                        case "Fragment":
                            if (schemaType == SchemaType.Json)
                            {
                                // A fragment placed in the layout is handled like a fragment page,
                                // but only for JSON. Its ProjectGuid attribute must be present.
                                var fragment = ProjectController.GetProject(new Guid(child.Attribute("ProjectGuid").Value));
                                if (fragment != null)
                                {
                                    // Here the instance guid comes from FragmentGuid, whereas a
                                    // fragment page uses its Guid attribute.
                                    var fragmentPortionInstanceGuid = child.Attribute("FragmentGuid").Value;
                                    var fragmentPortionInstanceName = child.Attribute("Name").Value;

                                    if (AddResultFragment(resultFragmentList, fragment.ProjectGuid.ToString(), fragment.Name, fragmentPortionInstanceGuid, fragmentPortionInstanceName))
                                    {
                                        var fragmentPortionTable = new DataTable(fragment.ProjectGuid.ToString());
                                        fragmentPortionTable.ExtendedProperties.Add(ISFRAGMENT, true);
                                        fragmentPortionTable.ExtendedProperties.Add(FORMGUID, fragment.ProjectGuid.ToString());
                                        fragmentPortionTable.ExtendedProperties.Add(FORM, fragment.Name);
                                        fragmentPortionTable.ExtendedProperties.Add(INSTANCENAME, fragmentPortionInstanceName);
                                        fragmentPortionTable.ExtendedProperties.Add(INSTANCEGUID, fragmentPortionInstanceGuid);

                                        // GetResult blocks until the fragment's walk ends and
                                        // rethrows any exception from it unwrapped, so the nested
                                        // tables are appended before this fragment table.
                                        GetProjectResultsSchemaRecursive(fragment, fragmentPortionInstanceGuid, fragmentPortionInstanceName, fragmentPortionTable, resultTableList, resultFragmentList, schemaType, tenantKey).GetAwaiter().GetResult();
                                        resultTableList.Add(fragmentPortionTable);
                                    }
                                    // Each placement adds its own instance column, even when the
                                    // form's table already exists from an earlier use.
                                    currentTable.Columns.Add(fragmentPortionInstanceGuid, typeof(DataTable));
                                }
                            }
                            break;
                        default:
                            // Container elements pass the same table down, so their descendant
                            // controls add columns to it.
                            GetLayoutResultsSchemaRecursive(questionsNode, child, currentTable, resultTableList, resultFragmentList, fragmentGuid, fragmentName, fragmentInstanceGuid, fragmentInstanceName, schemaType, tenantKey);
                            break;
                    }

                }
            }
            else
            {
                // Reached only when a page has no Layout, since the recursive calls always pass an
                // existing child element.
                foreach (XElement questionNode in questionsNode.Descendants("Question"))
                {
                    AddColumn(currentTable, questionNode, fragmentGuid, fragmentName, fragmentInstanceGuid, fragmentInstanceName, resultFragmentList, schemaType, resultTableList);
                }
            }
        }

        /// <summary>
        /// Only the question types listed below produce columns, and all other types are ignored.
        /// The ResultFragment for fragmentGuid must already exist (null means the top-level form),
        /// or First throws.
        /// </summary>
        private static void AddColumn(DataTable table, XElement questionElement, string fragmentGuid, string fragmentName, string fragmentInstanceGuid, string fragmentInstanceName, List<ResultFragment> resultFragmentList, SchemaType schemaType, List<DataTable> resultTableList)
        {
            // TypeId is parsed as an integer and cast to the enum. A missing attribute throws, and
            // a number outside the listed cases simply adds no column.
            var questionType = (Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum)Convert.ToInt32(questionElement.Attribute("TypeId").Value);
            switch (questionType)
            {
                // All listed types share one body, which branches on the type for its extra
                // question-level columns.
                case QAWizard.Design.QuestionType.QuestionTypeEnum.GroupLogic:
                case QAWizard.Design.QuestionType.QuestionTypeEnum.SimpleLogic:
                case QAWizard.Design.QuestionType.QuestionTypeEnum.Numeric:
                case QAWizard.Design.QuestionType.QuestionTypeEnum.Variable:
                case QAWizard.Design.QuestionType.QuestionTypeEnum.UserPrompt:
                case QAWizard.Design.QuestionType.QuestionTypeEnum.Datasource:
                case QAWizard.Design.QuestionType.QuestionTypeEnum.Geolocation:

                    // The column suffix "_q<ID>" ties answer columns back to their question.
                    var questionNameAndId = "_q" + questionElement.Attribute("ID").Value;
                    // First throws if no entry matches, which happens only if AddResultFragment
                    // has not registered this fragment's guid before its walk.
                    var currentFragment = resultFragmentList.First(r => r.ProjectGuid == fragmentGuid);

                    // Datasource and Geolocation questions get extra question-level columns and
                    // still run the answer loop below, so they can also have answer columns.
                    if (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.Datasource)
                    {
                        var valueFieldAttribute = questionElement.Attribute("ValueField");
                        if (valueFieldAttribute != null)
                        {
                            // With ValueField Code and question ID 7 this gives Unique
                            // Field_Code_q7, a string column keyed by the question guid.
                            var columnNameUniqueField = "Unique Field_" + valueFieldAttribute.Value + questionNameAndId;
                            table.Columns.Add(columnNameUniqueField);
                            currentFragment.AnswerColumnList.Add(new AnswerColumn(questionElement.Attribute("Guid").Value, columnNameUniqueField, null, questionType));
                        }
                    }
                    else if (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.Geolocation)
                    {
                        var columnNameLatitude = "Latitude" + questionNameAndId;
                        var columnNameLongitude = "Longitude" + questionNameAndId;

                        table.Columns.Add(columnNameLatitude);
                        // The type is set right after Add. DataType can still change here because
                        // the schema table has no rows yet.
                        table.Columns[columnNameLatitude].DataType = typeof(decimal);
                        table.Columns.Add(columnNameLongitude);
                        table.Columns[columnNameLongitude].DataType = typeof(decimal);

                        // Both columns share the question guid and sit next to each other,
                        // latitude first. GetSubmissionJSON relies on that order when it reads the
                        // longitude from the column after a latitude.
                        currentFragment.AnswerColumnList.Add(new AnswerColumn(questionElement.Attribute("Guid").Value, columnNameLatitude, null, questionType));
                        currentFragment.AnswerColumnList.Add(new AnswerColumn(questionElement.Attribute("Guid").Value, columnNameLongitude, null, questionType));
                    }

                    // Answer columns take the form "<Name>_q<ID>.<answer ID>".
                    questionNameAndId = questionNameAndId + ".";

                    foreach (XElement answerNode in questionElement.Elements("Answer"))
                    {
                        var saveToAnswerFileAttribute = answerNode.Attribute("SaveToAnswerFile");
                        // Only answers flagged to be saved to the answer file become columns.
                        if (saveToAnswerFileAttribute != null && saveToAnswerFileAttribute.Value == "True")
                        {
                            // The answer's Name and ID attributes must be present. Two answers
                            // that yield the same name in one table make Columns.Add throw a
                            // DuplicateNameException.
                            var columnName = answerNode.Attribute("Name").Value + questionNameAndId + answerNode.Attribute("ID").Value;
                            table.Columns.Add(columnName);
                            // ValidationType belongs to the question, so it is the same for every
                            // answer of it.
                            var validationType = questionElement.Attribute("ValidationType")?.Value;
                            // For validation type "5", the method returns after adding the first
                            // saved answer's column. That column keeps the string type and is
                            // never registered as an AnswerColumn, and the question's remaining
                            // answers are skipped.
                            if (validationType != null && validationType == "5")
                            {
                                return;
                            }
                            // Numeric answers are always decimal. UserPrompt answers are decimal
                            // for validation types 2 and 6 and DateTime for 1. GroupLogic answers
                            // are bool, and every other case keeps the string type.
                            if (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.Numeric
                                || (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.UserPrompt && validationType == "2")
                                || (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.UserPrompt && validationType == "6"))
                            {
                                table.Columns[columnName].DataType = typeof(decimal);
                            }
                            else if (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.UserPrompt && validationType == "1")
                            {
                                table.Columns[columnName].DataType = typeof(DateTime);

                            }
                            else if (questionType == QAWizard.Design.QuestionType.QuestionTypeEnum.GroupLogic)
                            {
                                table.Columns[columnName].DataType = typeof(bool);

                            }
                            // The answer's guid keys the column, and ReadAnswerFileSection matches
                            // it against each answer element's aid attribute.
                            AnswerColumn answerColumn = new AnswerColumn(answerNode.Attribute("Guid").Value, columnName, null, questionType);
                            var saveToAnswerFileBy = answerNode.Attribute("SaveToAnswerFileBy");
                            // Label mode "1" lets the answer also be filled from the AnswerLabels
                            // section by label name.
                            if (saveToAnswerFileBy != null && saveToAnswerFileBy.Value == "1")
                            {
                                // In label mode the AnswerFileLabel attribute must exist, or Value
                                // throws.
                                answerColumn.Label = answerNode.Attribute("AnswerFileLabel").Value;
                            }
                            currentFragment.AnswerColumnList.Add(answerColumn);

                            // For Denormalized, an answer column in a child table is mirrored onto
                            // the top-level table as a string column. In table G, Red_q12.3 gives
                            // StartChildTable.G.EndChildTableRed_q12.3.
                            if (table != resultTableList[0] && schemaType == SchemaType.Denormalized)
                            {
                                resultTableList[0].Columns.Add("StartChildTable."
                                    + table.TableName + ".EndChildTable" + columnName);
                            }
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Returns true only the first time a fragment project is seen. Each instance guid is
        /// recorded on that fragment, and a duplicate instance guid throws, since Dictionary.Add
        /// rejects repeated keys.
        /// </summary>
        private static bool AddResultFragment(List<ResultFragment> resultFragmentList, string fragmentGuid, string fragmentName, string fragmentInstanceGuid, string fragmentInstanceName)
        {
            var addedFragment = false;
            // Fragments are matched by form guid, so the second placement of a form finds the
            // existing entry and the method returns false.
            if (resultFragmentList.FirstOrDefault(f => f.ProjectGuid == fragmentGuid) == null)
            {
                resultFragmentList.Add(new ResultFragment(fragmentGuid, fragmentName));
                addedFragment = true;
            }
            if (fragmentInstanceGuid != null)
            {
                // InstanceNames maps instance guid to instance name. ReadAnswerFileSection and
                // ReadFragmentNode search every fragment for the one that holds a given instance
                // guid.
                resultFragmentList.First(f => f.ProjectGuid == fragmentGuid).InstanceNames.Add(fragmentInstanceGuid, fragmentInstanceName);
            }
            return addedFragment;
        }

        /// <summary>
        /// One entry for the top-level form, with a null guid, and one per distinct fragment form.
        /// Its AnswerColumnList is filled once, on the form's first walk, and all instances of the
        /// form share it.
        /// </summary>
        public class ResultFragment
        {
            public ResultFragment(string projectGuid, string projectName)
            {
                ProjectName = projectName;
                ProjectGuid = projectGuid;
                AnswerColumnList = new List<AnswerColumn>();
                InstanceNames = new Dictionary<string, string>();
            }

            public string ProjectName { get; set; }
            
            public string ProjectGuid { get; set; }

            /// <summary>
            /// Keyed by instance guid. Its count tells ReadAnswerLabels whether the form is placed
            /// more than once.
            /// </summary>
            public Dictionary<string, string> InstanceNames { get; set; }

            /// <summary>
            /// Spans the form's columns across all of its tables, which is why SetResultValue
            /// checks that a column exists in the current table before writing.
            /// </summary>
            public List<AnswerColumn> AnswerColumnList { get; set; }
        }

        /// <summary>
        /// Links one column to the guid the answer file uses to address it, and optionally to a
        /// label.
        /// </summary>
        public class AnswerColumn
        {
            public AnswerColumn(string guid, string name, string label, Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum questionType)
            {
                Guid = guid;
                Name = name;
                Label = label;
                QuestionType = questionType;
            }

            /// <summary>
            /// Holds the answer guid for answer columns, but the question guid for Unique Field and
            /// geolocation columns.
            /// </summary>
            public string Guid { get; set; }
            public string Name { get; set; }
            /// <summary>
            /// Set only in label mode. ReadAnswerLabels uses it as a lookup key and requires it to
            /// be unique across forms.
            /// </summary>
            public string Label { get; set; }
            public Cybevex.QAWizard.Design.QuestionType.QuestionTypeEnum QuestionType { get; set; }

            /// <summary>
            /// For "Red_q12.3" this returns "q12". It is null when the name does not end in a
            /// question id.
            /// </summary>
            public string GetQuestionID
            {
                get
                {
                    // Latitude_q7 also matches, because the unescaped dot can consume the 7, and
                    // it yields q7.
                    if (ENDSWITHQID.IsMatch(Name))
                    {
                        // LastIndexOf finds the final _q, the +1 drops the underscore, and
                        // splitting on the dot drops the answer id.
                        return Name.Substring(Name.LastIndexOf("_q") + 1).Split('.')[0];
                    }
                    return null;
                }
            }

        }
        #endregion
        /// <summary>
        /// Loads one form's submissions with optional filters and converts them into result rows.
        /// The state is always passed as a parameter. Status "1" keeps completed submissions, "2"
        /// keeps those with a workflow in progress, and any other value applies no status filter.
        /// </summary>
        public static async Task<DataTable> GetSubmissions(Project project, DateTime? startDateUtc, DateTime? endDateUtc, string status, string state, SchemaType schemaType)

        {
            // The connection string comes from the service locator's configuration. The finally
            // block closes the connection whether the query or the conversion throws.
            var conn = new SqlConnection(ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection"));
            try
            {
                await conn.OpenAsync();
                SqlCommand cmd = new SqlCommand();
                cmd.Connection = conn;
                cmd.CommandTimeout = 60; //seconds
                // The view must supply the columns read later: _Username, Log_Guid,
                // _Completion_Time_UTC, _Completed, _WorkflowInProgress and _CurrentState.
                cmd.CommandText = "SELECT * FROM vwSubmissions WHERE Template_ID = @TemplateId";
                cmd.Parameters.AddWithValue("@TemplateId", project.ProjectId);

                if (startDateUtc.HasValue)
                {
                    // A null completion time compares as the empty-string date, so open
                    // submissions fall before any start date.
                    cmd.CommandText += " AND ISNULL(_Completion_Time_UTC, '') >= @StartDateUtc";
                    cmd.Parameters.AddWithValue("@StartDateUtc", startDateUtc.Value);
                }
                if (endDateUtc.HasValue)
                {
                    // Both bounds are inclusive. Rows with no completion time compare as the
                    // earliest date, so they pass this bound.
                    cmd.CommandText += " AND ISNULL(_Completion_Time_UTC, '') <= @EndDateUtc";
                    cmd.Parameters.AddWithValue("@EndDateUtc", endDateUtc.Value);
                }

                switch (status)
                {
                    // Completed
                    case "1":
                        // A null flag is replaced before comparing, so such rows never equal 1 and
                        // are left out.
                        cmd.CommandText += " AND ISNULL(_Completed, '') = 1";
                        break;
                    // InProgress
                    case "2":
                        cmd.CommandText += " AND ISNULL(_WorkflowInProgress, '') = 1";
                        break;
                    // All
                    case "0":
                    default:
                        break;
                }

                if (!string.IsNullOrEmpty(state))
                {
                    // The comparison is against a null-mapped value, so a non-empty state never
                    // matches a row without one. The text ends with a semicolon, so nothing may be
                    // appended after it.
                    cmd.CommandText += " AND ISNULL(_CurrentState, '') = @State;";
                    var parameter = new SqlParameter(STATEPARAM, state);
                    cmd.Parameters.Add(parameter);
                }

                var submissions = new DataTable();
                // The reader is disposed once the rows are loaded, but the connection stays open
                // until the conversion below finishes.
                using (var dr = await cmd.ExecuteReaderAsync())
                {
                    submissions.Load(dr);
                }

                // Here the tenant key comes from the project's own business unit.
                return await GetProjectResultsAsync(project, project.BusinessUnitGuid, submissions, schemaType);
            }
            finally
            {
                if (conn != null)
                {
                     conn.Close();
                }
            }
        }

        #region Results 

        /// <summary>
        /// Builds the schema exactly as GetProjectResultsSchemaAsync does, then adds one row per
        /// submission whose log exists and whose answer file is non-empty.
        /// </summary>
        public static async Task<DataTable> GetProjectResultsAsync(Project project, Guid businessUnitGuid, DataTable submissions, SchemaType schemaType)
        {
            var tenantKey = BusinessUnitController.GetTenantKey(businessUnitGuid);

            var resultTableList = new List<DataTable>();
            var resultFragmentList = new List<ResultFragment>();

            var dtResults = new DataTable();
            dtResults.Columns.Add("_Username");
            dtResults.Columns.Add("_Completion_Time_UTC", typeof(DateTime));
            dtResults.Columns.Add("_Completed", typeof(bool));
            dtResults.Columns.Add("_WorkflowInProgress", typeof(bool));
            dtResults.Columns.Add("_CurrentState");
            dtResults.Columns.Add("_RunID", typeof(Guid));
            resultTableList.Add(dtResults);

            resultFragmentList.Add(new ResultFragment(null, project.Name));

            await GetProjectResultsSchemaRecursive(project, null, null, dtResults, resultTableList, resultFragmentList, schemaType, tenantKey);
            // Clone copies only the schema, so results start with no rows while the schema tables
            // stay untouched for cloning child tables.
            var results = resultTableList[0].Clone();

            // Each submission row must carry Log_Guid. A missing or malformed value makes the Guid
            // constructor throw and stops the whole call.
            foreach (DataRow submission in submissions.Rows)
            {
                // A DBNull username turns into an empty string through ToString, so this column
                // never holds DBNull.
                var username = string.IsNullOrEmpty(submission["_Username"].ToString()) ? string.Empty : submission["_Username"].ToString();

                // Submissions without a stored log are skipped.
                var log = ProjectLogController.GetProjectLog(new Guid(submission["Log_Guid"].ToString()), tenantKey);
                if (log != null)
                {
                    // The as cast yields null for DBNull. That is passed on as default(DateTime)
                    // and cleared below.
                    var completionTime = submission["_Completion_Time_UTC"] as DateTime?;
                    // The count is taken first because ProcessSubmission adds no row for an empty
                    // answer file, and only a newly added row may be cleared.
                    var rowCount = results.Rows.Count;
                    // DBNull flags become false. The state is passed as text, so DBNull becomes an
                    // empty string, which ProcessSubmission stores as null.
                    ProcessSubmission(results, resultTableList, resultFragmentList, username, completionTime ?? default(DateTime), submission["_Completed"] != DBNull.Value && Convert.ToBoolean(submission["_Completed"]), submission["_WorkflowInProgress"] != DBNull.Value && Convert.ToBoolean(submission["_WorkflowInProgress"]), submission["_CurrentState"].ToString(), log.AnswerFile);
                    if (completionTime == null && results.Rows.Count > rowCount)
                    {
                        // The default DateTime placeholder is replaced, so an open submission
                        // shows no completion time instead of the minimum date.
                        results.Rows[results.Rows.Count - 1]["_Completion_Time_UTC"] = DBNull.Value;
                    }
                }
            }
            return results;
        }

        /// <summary>
        /// Converts one answer file passed in directly, with no database read, and returns a table
        /// with at most one row.
        /// </summary>
        public static async Task<DataTable> GetProjectResultAsync(Project project, Guid businessUnitGuid, string username, DateTime completionDate, bool completed, bool workflowInProgress, string currentState, string answerFile, SchemaType schemaType)
        {
            var tenantKey = BusinessUnitController.GetTenantKey(businessUnitGuid);

            var resultTableList = new List<DataTable>();
            var resultFragmentList = new List<ResultFragment>();

            var dtResults = new DataTable();
            dtResults.Columns.Add("_Username");
            dtResults.Columns.Add("_Completion_Time_UTC", typeof(DateTime));
            dtResults.Columns.Add("_Completed", typeof(bool));
            dtResults.Columns.Add("_WorkflowInProgress", typeof(bool));
            dtResults.Columns.Add("_CurrentState");
            dtResults.Columns.Add("_RunID", typeof(Guid));
            resultTableList.Add(dtResults);

            resultFragmentList.Add(new ResultFragment(null, project.Name));

            await GetProjectResultsSchemaRecursive(project, null, null, dtResults, resultTableList, resultFragmentList, schemaType, tenantKey);
            // No Clone here: the schema table itself receives the row, which works because the
            // list is built for this call only.
            var results = resultTableList[0];
            ProcessSubmission(results, resultTableList, resultFragmentList, username, completionDate, completed, workflowInProgress, currentState, answerFile);
            // Lists the guids of the fragments used, leaving out the top-level entry, whose guid
            // is null.
            results.ExtendedProperties.Add(  "fragmentList", resultFragmentList.Select(f => f.ProjectGuid).Where(f => !string.IsNullOrEmpty(f)).ToList());
            return results;
        }

        /// <summary>
        /// Adds one row only when answerFile is non-empty. The completion flags are stored as 0 or
        /// 1 into bool columns.
        /// </summary>
        public static void ProcessSubmission(DataTable results, List<DataTable> resultTableList, List<ResultFragment> resultFragmentList, string username, DateTime completionDate, bool completed, bool workflowInProgress, string currentState, string answerFile)
        {
            
                if (!string.IsNullOrEmpty(answerFile))
                {
                    DataRow currentRow = results.NewRow();
                    // The row joins the table before its values are set, so an exception while
                    // parsing leaves it in the table partly filled.
                    results.Rows.Add(currentRow);

                    currentRow["_Username"] = username;

                    currentRow["_Completion_Time_UTC"] = completionDate; 
                    currentRow["_Completed"] = Convert.ToInt32(completed);
                    currentRow["_WorkflowInProgress"] = Convert.ToInt32(workflowInProgress);
                    // An empty state is stored as null, and GetSubmissionJSON then leaves out
                    // currentState.
                    currentRow["_CurrentState"] = string.IsNullOrEmpty(currentState) ? null : currentState;

                    // Parse throws on malformed XML. A root named anything other than AnswerFile
                    // gives null, and the row then keeps only the fixed fields.
                    var xAnswerFile = XDocument.Parse(answerFile).Element("AnswerFile");

                    if (xAnswerFile != null)
                    {
                        XElement headerInfoNode = xAnswerFile.Element("HeaderInfo");
                        if (headerInfoNode != null)
                        {
                            XElement templateInfoNode = headerInfoNode.Element("TemplateInfo");
                            if (templateInfoNode != null)
                            {
                                XAttribute runId = templateInfoNode.Attribute("RunId");
                                if (runId != null)
                                {
                                    // RunId is copied only when HeaderInfo, TemplateInfo and the
                                    // attribute all exist; otherwise _RunID stays DBNull.
                                    currentRow["_RunID"] = runId.Value;
                                }
                            }
                        }
                        // Labels are read after the pages, so a labelled value overwrites any
                        // value already written to the same cell.
                        ReadAnswerFilePsNode(xAnswerFile, results, currentRow, resultTableList, resultFragmentList, null);
                        XElement answerLabelsNode = xAnswerFile.Element("AnswerLabels");
                        if (answerLabelsNode != null)
                        {
                            ReadAnswerLabels(answerLabelsNode, results, currentRow, resultTableList, resultFragmentList);
                        }
                    }
                } 
        }

        /// <summary>
        /// A label must be unique across all fragments, or the method throws before any value is
        /// read. Labels that name no column are ignored.
        /// </summary>
        private static void ReadAnswerLabels(XElement answerLabelsNode, DataTable results, DataRow currentRow, List<DataTable> resultTableList, List<ResultFragment> resultFragmentList)
        { 
            // Maps each label to the guid of the form that owns it, with null for the top-level
            // form.
            var answerLabels = new Dictionary<string, string>();
            foreach (var fragment in resultFragmentList)
            {
                foreach (var answerColumn in fragment.AnswerColumnList.Where(a => !string.IsNullOrEmpty(a.Label)))
                {
                    if (!answerLabels.ContainsKey(answerColumn.Label))
                    {
                        answerLabels.Add(answerColumn.Label, fragment.ProjectGuid);
                    }
                    else
                    {
                        throw new Exception("Duplicate answer label '" + answerColumn.Label + "' detected.");
                    }
                }
            }

            // Each label starts again from the submission row and table, because a fragment label
            // moves currentRow into the fragment's table.
            var submissionRow = currentRow;
            foreach (var labeledAnswerNode in answerLabelsNode.Elements("Label"))
            {
                var answerLabel = labeledAnswerNode.Attribute(NAME);
                // Labels without a Name attribute, or with a name that no column carries, are
                // skipped.
                if (answerLabel != null && answerLabels.ContainsKey(answerLabel.Value))
                {
                    var resultFragment = resultFragmentList.FirstOrDefault(r => r.ProjectGuid == answerLabels[answerLabel.Value]);
                    if (resultFragment != null)
                    {
                        var currentTable = results;
                        currentRow = submissionRow;
                        // Top-level labels write straight into the submission row. Fragment labels
                        // first move into the fragment's nested table.
                        if (!string.IsNullOrEmpty(resultFragment.ProjectGuid))
                        {
                            // A labelled answer inside a fragment is only allowed when that
                            // fragment is used once, because the target instance would otherwise
                            // be ambiguous.
                            if (resultFragment.InstanceNames.Count > 1) { throw new Exception("Duplicate answer label '" + answerLabel.Value + "' detected in fragment " + resultFragment.ProjectName + "."); }
                            // Only the top-level table's columns are searched for the instance
                            // column. If none is found, currentTable stays the top-level table,
                            // which lacks the fragment's columns, so SetResultValue writes
                            // nothing.
                            foreach (DataColumn dataColumn in currentTable.Columns)
                            {
                                if (dataColumn.DataType == typeof(DataTable) && resultFragment.InstanceNames.Keys.Contains(dataColumn.ColumnName))
                                {
                                    // The fragment table is created on demand with a single row,
                                    // and the label's value goes into that row.
                                    if (currentRow[dataColumn] == DBNull.Value)
                                    {
                                        // The copy is taken from the schema table named by the
                                        // fragment's form guid.
                                        currentRow[dataColumn] = resultTableList.First(t => t.TableName == resultFragment.ProjectGuid).Clone();
                                    }
                                    currentTable = (DataTable)currentRow[dataColumn];
                                    if (currentTable.Rows.Count == 0)
                                    {
                                        currentTable.Rows.Add(currentTable.NewRow());
                                    }
                                    currentRow = currentTable.Rows[0];
                                    break;
                                }
                            }
                        }
                        // This always finds a column, since the label was collected from this
                        // fragment's own list.
                        var answerColumn = resultFragment.AnswerColumnList.FirstOrDefault(a => a.Label == answerLabel.Value);
                        // A Values child means the label holds values by row, reached through
                        // nested repeat tables. Otherwise the element's text is the single value.
                        if (labeledAnswerNode.Element("Values") != null)
                        {
                            ReadRepeatAnswerLabelRecursive(labeledAnswerNode, currentTable, answerColumn, resultTableList);
                        }
                        else
                        {
                            SetResultValue(answerColumn, labeledAnswerNode.Value, currentTable, currentRow);
                        }
                    }
                }
            }
        }

        #endregion

        #region Json
        /// <summary>
        /// Emits one object per row of the given table, in row order. The table is expected to
        /// start with the six fixed submission columns.
        /// </summary>
        public static async Task<JObject> GetJsonResult(Guid projectGuid, string projectName, DataTable dataSet)
        {
            JArray submissions = new JArray();

            foreach (DataRow dr in dataSet.Rows)
            {
                // Rows are converted one after another, each awaited before the next starts.
                submissions.Add(await GetSubmissionJSON(dr));
            }

            JObject json = new JObject();
            json.Add(FORMGUID, projectGuid);
            json.Add(FORM, projectName);
            json.Add(SUBMISSIONS, submissions);
            return json;
        }

        private static async Task<JObject> GetSubmissionJSON(DataRow submissionRow)
        {
            JObject submission = new JObject();
            submission.Add("username", submissionRow["_Username"].ToString());
            submission.Add("completionTimeUTC", JToken.FromObject(submissionRow["_Completion_Time_UTC"]));
            submission.Add("completed", JToken.FromObject(submissionRow["_Completed"]));
            submission.Add("workflowInProgress", JToken.FromObject(submissionRow["_WorkflowInProgress"]));
            // An empty or DBNull state leaves out currentState instead of writing an empty string.
            if (!string.IsNullOrEmpty(submissionRow["_CurrentState"].ToString()))
            {
                submission.Add("currentState", submissionRow["_CurrentState"].ToString());
            }
            // runId is always written, and a DBNull run id becomes an empty string.
            submission.Add("runId", submissionRow["_RunID"].ToString());

            JArray results = new JArray();

            // The first six columns are the fixed submission fields (_Username through _RunID),
            // which the header already emits; answers start at index 6.
            int i = 6; //Ignore row details
            // A while loop is used because the latitude branch advances i itself to consume the
            // longitude column.
            while (i < submissionRow.Table.Columns.Count)
            {
                JObject result = new JObject();
                DataColumn column = submissionRow.Table.Columns[i];
                var columnName = column.ColumnName.Trim();

                // DBNull cells produce no entry, so unanswered questions and unset nested tables
                // leave nothing in the output.
                if (submissionRow[column] != DBNull.Value)
                {
                    if (column.DataType == typeof(DataTable))
                    {
                        var nestedTable = (DataTable)submissionRow[column];

                        // The nested table is converted row by row first, and the branch below
                        // decides whether it is shown as a fragment or as a repeat.
                        var nestedResults = await GetJsonResultsRecursive(nestedTable);

                        // Fragment tables hold a single row, so only the first row's value list is
                        // emitted, under the fragment's metadata.
                        if (nestedTable.ExtendedProperties.ContainsKey(ISFRAGMENT))
                        {
                            JObject fragment = new JObject();
                            fragment.Add(FORMGUID, (string)nestedTable.ExtendedProperties[FORMGUID]);
                            fragment.Add(FORM, (string)nestedTable.ExtendedProperties[FORM]);
                            fragment.Add(INSTANCENAME, (string)nestedTable.ExtendedProperties[INSTANCENAME]);
                            fragment.Add(INSTANCEGUID, (string)nestedTable.ExtendedProperties[INSTANCEGUID]);

                            // An empty fragment table emits the metadata without a value.
                            if (nestedResults.HasValues)
                            {
                                // HasValues is false when the fragment row had no values, since
                                // GetJsonResultsRecursive drops empty rows.
                                fragment.Add(VALUE, nestedResults.First[VALUE]);
                            }
                            result.Add(FRAGMENT, fragment);
                        }
                        else
                        {
                            JObject repeat = new JObject();
                            // The repeat's id is its table name, which is the page or section
                            // guid.
                            repeat.Add(ID, nestedTable.TableName);

                            if (nestedTable.ExtendedProperties.ContainsKey(TITLE))
                            {
                                repeat.Add(NAME, (string)nestedTable.ExtendedProperties[TITLE]);
                            }
                            if (nestedTable.ExtendedProperties.ContainsKey(REPEATTITLE))
                            {
                                repeat.Add(REPEATTITLE, (string)nestedTable.ExtendedProperties[REPEATTITLE]);
                            }

                            // Each row object holds its RowId, when set, and its fields under
                            // value.
                            repeat.Add(VALUE, nestedResults);

                            result.Add(REPEAT, repeat);
                        }
                    }
                    else if (columnName.StartsWith("Unique Field_"))
                    {
                        JObject dataselect = new JObject();
                        // Strips the "Unique Field_" prefix. For "Unique Field_Code_q7", the
                        // remaining "Code_q7" yields id "q7" and unique field "Code".
                        columnName = columnName.Substring("Unique Field".Length + 1);
                        dataselect.Add(ID, columnName.Substring(columnName.LastIndexOf('_') + 1));
                        dataselect.Add(UNIQUEFIELD, columnName.Substring(0, columnName.LastIndexOf('_')));
                        dataselect.Add(VALUE, JToken.FromObject(submissionRow[column]));
                        result.Add(DATASELECTION, dataselect);
                    }
                    else if (LATITUDE.IsMatch(columnName))
                    {
                        JObject coords = new JObject();
                        coords.Add(ID, columnName.Substring(columnName.LastIndexOf('_') + 1));
                        coords.Add("Latitude".ToLower(System.Globalization.CultureInfo.InvariantCulture), JToken.FromObject(submissionRow[column]));

                        // The longitude is the column right after the latitude, as AddColumn adds
                        // them. Together with the i++ below, this skips both columns.
                        i = i + 1;

                        column = submissionRow.Table.Columns[i];
                        columnName = column.ColumnName.Trim();

                        coords.Add("Longitude".ToLower(System.Globalization.CultureInfo.InvariantCulture), JToken.FromObject(submissionRow[column]));
                        result.Add(GEOLOCATION, coords);
                    }
                    else
                    {
                        // Ordinary answer columns are named "<answer>_q<question>.<answer id>", so
                        // the text before the last underscore is the name and the text after it is
                        // the id.
                        JObject answer = new JObject();
                        answer.Add(NAME, columnName.Substring(0, columnName.LastIndexOf("_")));
                        // For Red_q12.3 this gives name Red and id q12.3. An answer name that
                        // contains underscores keeps all but the last one.
                        answer.Add(ID, columnName.Substring(columnName.LastIndexOf("_") + 1));
                        answer.Add(VALUE, JToken.FromObject(submissionRow[column]));
                        result.Add(ANSWER, answer);
                    }
                }
                // Entries come only from non-null cells, so empty result objects are not added.
                if (result.Count > 0) { results.Add(result); }
                i++;
            }

            // The results key is left out when every answer column is DBNull.
            if (results.Count > 0) { submission.Add(RESULTS, results); }
            return submission;
        }

        /// <summary>
        /// Unlike GetSubmissionJSON, this reads every column, puts RowId on the row itself and has
        /// no geolocation branch. Latitude and longitude inside nested tables therefore appear as
        /// ordinary answers, such as name Latitude with id q7.
        /// </summary>
        private static async Task<JArray> GetJsonResultsRecursive(DataTable dataSet)
        {
            JArray table = new JArray();

            foreach (DataRow dr in dataSet.Rows)
            {
                JObject row = new JObject();
                JArray fields = new JArray();

                foreach (DataColumn dataColumn in dataSet.Columns)
                {
                    if (dr[dataColumn] != DBNull.Value)
                    {
                        JObject field = new JObject();

                        var columnName = dataColumn.ColumnName.Trim();
                        if (dataColumn.DataType == typeof(DataTable))
                        {
                            var nestedTable = (DataTable)dr[dataColumn];
                            JArray tempArray = await GetJsonResultsRecursive(nestedTable);

                            if (nestedTable.ExtendedProperties.ContainsKey(ISFRAGMENT))
                            {
                                JObject fragment = new JObject();
                                fragment.Add(FORMGUID, (string)nestedTable.ExtendedProperties[FORMGUID]);
                                fragment.Add(FORM, (string)nestedTable.ExtendedProperties[FORM]);
                                fragment.Add(INSTANCENAME, (string)nestedTable.ExtendedProperties[INSTANCENAME]);
                                fragment.Add(INSTANCEGUID, (string)nestedTable.ExtendedProperties[INSTANCEGUID]);
                                if (tempArray.HasValues)
                                {
                                    fragment.Add(VALUE, tempArray.First[VALUE]);
                                }

                                field.Add(FRAGMENT, fragment);
                                fields.Add(field);
                            }
                            else
                            {
                                JObject repeat = new JObject();
                                repeat.Add(ID, nestedTable.TableName);

                                if (nestedTable.ExtendedProperties.ContainsKey(TITLE))
                                {
                                    repeat.Add(NAME, (string)nestedTable.ExtendedProperties[TITLE]);
                                }
                                if (nestedTable.ExtendedProperties.ContainsKey(REPEATTITLE))
                                {
                                    repeat.Add(REPEATTITLE, (string)nestedTable.ExtendedProperties[REPEATTITLE]);
                                }

                                repeat.Add(VALUE, tempArray);

                                field.Add(REPEAT, repeat);
                                fields.Add(field);
                            }
                        }
                        else if (columnName == "RowId")
                        {
                            // RowId is a property of the row object rather than an entry in its
                            // value list.
                            row.Add("RowId", JToken.FromObject(dr[dataColumn]));
                        }
                        else if (columnName.StartsWith("Unique Field_"))
                        {
                            JObject dataselect = new JObject();
                            columnName = columnName.Substring("Unique Field".Length + 1);
                            dataselect.Add(ID, columnName.Substring(columnName.LastIndexOf("_") + 1));
                            dataselect.Add(UNIQUEFIELD, columnName.Substring(0, columnName.LastIndexOf("_")));
                            dataselect.Add(VALUE, JToken.FromObject(dr[dataColumn]));
                            field.Add(DATASELECTION, dataselect);
                            fields.Add(field);
                        }
                        else
                        {
                            JObject answer = new JObject();
                            answer.Add(NAME, columnName.Substring(0, columnName.LastIndexOf("_")));
                            answer.Add(ID, columnName.Substring(columnName.LastIndexOf("_") + 1));
                            answer.Add(VALUE, JToken.FromObject(dr[dataColumn]));
                            field.Add(ANSWER, answer);
                            fields.Add(field);
                        }

                    }
                }

                // The value key appears only when the row has at least one field.
                if (fields.Count > 0) { row.Add(VALUE, fields); }

                // Padded rows added by the populate step hold no RowId and no values, so they are
                // dropped here and later rows move up in the array.
                if (row.Count > 0) { table.Add(row); }
            }

            return table;
        }
        #endregion

        #region Populate
        /// <summary>
        /// Reads the page ("p") nodes first, then the page-level fragment nodes. A
        /// fragmentInstanceGuid of null selects the top-level form's columns.
        /// </summary>
        private static void ReadAnswerFilePsNode(XElement currentNode, DataTable currentTable, DataRow currentRow, List<DataTable> tableSchemas, List<ResultFragment> resultFragmentList, string fragmentInstanceGuid)
        {
            // Without a ps element the node adds nothing.
            XElement psNode = currentNode.Element("ps");
            if (psNode != null)
            {
                foreach (XElement child in psNode.Elements("p"))
                {
                    // A page holding a repeat element is read as a section itself, so its repeat
                    // children are visited. An ordinary page is read through its qs element.
                    if (child.Element(REPEAT) != null)
                    {
                        ReadAnswerFileSection(child, currentTable, currentRow, tableSchemas, resultFragmentList, fragmentInstanceGuid);
                    }
                    else if (child.Element("qs") != null)
                    {
                        ReadAnswerFileSection(child.Element("qs"),
                                              currentTable, currentRow, tableSchemas, resultFragmentList, fragmentInstanceGuid);
                    }
                }

                // Page-level fragments are read after all pages of this node.
                foreach (XElement child in psNode.Elements(FRAGMENT))
                {
                    ReadFragmentNode(child, currentTable, currentRow, tableSchemas, resultFragmentList);
                }
            }
        }

        private static void ReadAnswerFileSection(XElement currentNode, DataTable currentTable, DataRow currentRow, List<DataTable> tableSchemas, List<ResultFragment> resultFragmentList, string fragmentInstanceGuid)
        {
            // On a repeat row's qs element, guid carries that row's instance guid.
            var repeatedSectionInstanceGuidAttribute = currentNode.Attribute("guid");
            if (repeatedSectionInstanceGuidAttribute != null)
            {
                // Only rows of repeat tables have a RowId column, and they take the repeat
                // instance guid from the answer file.
                if (currentRow.Table.Columns.Contains("RowId"))
                {
                    currentRow["RowId"] = repeatedSectionInstanceGuidAttribute.Value;
                }
            }
            // Outside fragments, the top-level form's columns apply.
            var fragment = resultFragmentList[0];

            if (!String.IsNullOrEmpty(fragmentInstanceGuid))
            {
                // Inside a fragment, the columns come from whichever ResultFragment owns this
                // instance guid. If none owns it, this node's questions are skipped.
                fragment = resultFragmentList.FirstOrDefault(r => r.InstanceNames.ContainsKey(fragmentInstanceGuid));
            }

            if (fragment != null)
            {
                foreach (XElement questionNode in currentNode.Elements("q"))
                {
                    var selectedValueAttribute = questionNode.Attribute("SelectedValue");
                    // SelectedValue belongs to a data source question and is matched by question
                    // guid, which finds its Unique Field column.
                    if (selectedValueAttribute != null)
                    {
                        // The q element must carry qid whenever it has SelectedValue or location,
                        // or Value throws.
                        var answerColumn = fragment.AnswerColumnList.FirstOrDefault(a => a.Guid == questionNode.Attribute("qid").Value);

                        if (answerColumn != null)
                        {
                            // SetResultValue ignores the value when the column is not in this
                            // table.
                            SetResultValue(answerColumn, selectedValueAttribute.Value, currentTable, currentRow);
                        }
                    }

                    var location = questionNode.Attribute("location");
                    if (location != null)
                    {
                        // A location is stored as "latitude,longitude", so a value without a comma
                        // makes index 1 throw.
                        var locationSplit = location.Value.Split(',');

                        // Both geolocation columns share the question guid, so the name patterns
                        // decide which column takes which half.
                        var latitude = fragment.AnswerColumnList.FirstOrDefault(a => a.Guid == questionNode.Attribute("qid").Value && LATITUDE.IsMatch(a.Name));
                        if (latitude != null)
                        {
                            SetResultValue(latitude, locationSplit[0], currentTable, currentRow);
                        }
                        var longitude = fragment.AnswerColumnList.FirstOrDefault(a => a.Guid == questionNode.Attribute("qid").Value && LONGITUDE.IsMatch(a.Name));
                        if (longitude != null)
                        {
                            SetResultValue(longitude, locationSplit[1], currentTable, currentRow);
                        }
                    }

                    var answersElement = questionNode.Element("as");
                    if (answersElement != null)
                    {
                        foreach (XElement answerElement in answersElement.Elements("a"))
                        {
                            var answerGuid = answerElement.Attribute("aid");
                            if (answerGuid != null)
                            {
                                // aid is matched against the answer guid registered in AddColumn,
                                // and unknown guids are ignored.
                                var answerColumn = fragment.AnswerColumnList.FirstOrDefault(a => a.Guid == answerGuid.Value);

                                if (answerColumn != null)
                                {
                                    var answerString = answerElement.Attribute("v");

                                    // An answer without v leaves its cell unchanged.
                                    if (answerString != null)
                                    {
                                        SetResultValue(answerColumn, answerString.Value, currentTable, currentRow);
                                    }
                                }

                            }
                        }
                    }
                }
            }

            // Each repeat element fills the child table held in the column named by its guid.
            foreach (XElement repeateSectionNode in currentNode.Elements(REPEAT))
            {
                var repeaterGuidAttribute = repeateSectionNode.Attribute("guid");
                if (repeaterGuidAttribute != null)
                {
                    var repeaterIdentifier = repeaterGuidAttribute.Value;
                    // Only Produce and Json schemas name the child column by the bare guid. For
                    // other schema types this check fails and repeat answers are not read.
                    if (currentTable.Columns.Contains(repeaterIdentifier))
                    {
                        // The child table is created once per row and repeat, and later repeat
                        // elements with the same guid add rows to it.
                        if (currentRow[repeaterIdentifier] == DBNull.Value)
                        {
                            var tableSchema = tableSchemas.FirstOrDefault(dt => dt.TableName == repeaterIdentifier);
                            if (tableSchema == null)
                            {
                                // A repeat with no schema table is skipped, for example one whose
                                // columns were not built for this schema type.
                                continue;
                            }
                            // Clone gives an empty table with the schema's columns, so each
                            // submission row gets its own set of rows.
                            tableSchema = tableSchema.Clone();
                            currentRow[repeaterIdentifier] = tableSchema;
                        }
                        foreach (XElement repeaterValue in repeateSectionNode.Elements("qs"))
                        {
                            var repeaterValueIAttribute = repeaterValue.Attribute("i");
                            if (repeaterValueIAttribute != null)
                            {
                                var currentChildTable = (DataTable)currentRow[repeaterIdentifier];
                                // Rows are padded up to index i. For example, i="2" on an empty
                                // table adds three rows, and skipped indexes stay as blank rows.
                                int repeaterRow = int.Parse(repeaterValueIAttribute.Value);
                                // int.Parse above throws on text that is not a whole number.
                                while (currentChildTable.Rows.Count < repeaterRow + 1)
                                {
                                    currentChildTable.Rows.Add(currentChildTable.NewRow());
                                }

                                // The same instance guid is passed down, so questions in a repeat
                                // inside a fragment still resolve against that fragment's columns.
                                ReadAnswerFileSection(repeaterValue, currentChildTable, currentChildTable.Rows[repeaterRow], tableSchemas, resultFragmentList, fragmentInstanceGuid);
                            }
                        }
                    }
                }

            }
            // Fragments nested in a section are read into columns of the current row.
            foreach (XElement fragmentNode in currentNode.Elements(FRAGMENT))
            {
                ReadFragmentNode(fragmentNode, currentTable, currentRow, tableSchemas, resultFragmentList);
            }
        }

        /// <summary>
        /// Nests a fragment instance as a one-row copy of its schema table in the column named by
        /// the instance guid. A later node with the same fid replaces the earlier table.
        /// </summary>
        private static void ReadFragmentNode(XElement fragmentNode, DataTable currentTable, DataRow currentRow, List<DataTable> tableSchemas, List<ResultFragment> resultFragmentList)
        {
            // fid is the instance guid of the placement.
            var fragmentInstanceIdAttrib = fragmentNode.Attribute("fid");
            if (fragmentInstanceIdAttrib != null)
            {
                // For schema types other than Json no fragment is ever registered, so no entry
                // matches and fragment nodes are ignored.
                var resultFragment = resultFragmentList.FirstOrDefault(f => f.InstanceNames.ContainsKey(fragmentInstanceIdAttrib.Value));
                if (resultFragment != null)
                {
                    // First throws if the fragment's schema table is absent, but that table is
                    // built whenever the fragment is registered.
                    var childTable = tableSchemas.First(t => t.TableName == resultFragment.ProjectGuid).Clone();
                    var row = childTable.NewRow();
                    // The detached row is filled before it joins the table, with fid as the
                    // instance guid so the fragment's columns apply.
                    ReadAnswerFilePsNode(fragmentNode, childTable, row, tableSchemas, resultFragmentList, fragmentInstanceIdAttrib.Value);
                    childTable.Rows.Add(row);
                    // The column named by fid must exist in the current table, or the indexer
                    // throws.
                    currentRow[fragmentInstanceIdAttrib.Value] = childTable;
                }
            }
        }

        /// <summary>
        /// Fills one labelled answer across nested repeats. "Value" children carry row index i,
        /// while "Values" children descend into the child table named by guid, at row i (0 when
        /// absent).
        /// </summary>
        private static void ReadRepeatAnswerLabelRecursive(XElement currentNode, DataTable currentTable, AnswerColumn answerColumn, List<DataTable> resultTableList)
        {
            // Value children set the answer in row i of the current table, padding it with blank
            // rows up to i.
            foreach (XElement child in currentNode.Elements("Value"))
            {
                var iAttribute = child.Attribute("i");
                if(iAttribute != null)
                {
                    // Convert.ToInt32 throws on text that is not a whole number.
                    var i = Convert.ToInt32(iAttribute.Value);
                    while (currentTable.Rows.Count < i + 1)
                    {
                        currentTable.Rows.Add(currentTable.NewRow());
                    }
                    SetResultValue(answerColumn, child.Value, currentTable, currentTable.Rows[i]);
                }
            }

            foreach (XElement child in currentNode.Elements("Values"))
            {
                var repeaterGuidAttribute = child.Attribute("guid");
                if (repeaterGuidAttribute != null)
                {
                    var repeaterGuid = repeaterGuidAttribute.Value;
                    if (currentTable.Columns.Contains(repeaterGuid))
                    {
                        // Without i the first row is used, and that row must already exist.
                        var i = 0;
                        var iAttribute = child.Attribute("i");
                        if (iAttribute != null)
                        {
                            i = Convert.ToInt32(iAttribute.Value);
                            while (currentTable.Rows.Count < i + 1)
                            {
                                currentTable.Rows.Add(currentTable.NewRow());
                            }
                        }

                        DataRow repeatRow = currentTable.Rows[i];

                        // A child table not yet set is cloned from the schema by guid, as in
                        // ReadAnswerFileSection, and a guid with no schema is skipped.
                        if (repeatRow[repeaterGuid] == DBNull.Value)
                        {
                            var tableSchema = resultTableList.FirstOrDefault(dt => dt.TableName == repeaterGuid);
                            if (tableSchema == null)
                            {
                                continue;
                            }
                            tableSchema = tableSchema.Clone();
                            repeatRow[repeaterGuid] = tableSchema;
                        }
                        var currentChildTable = (DataTable)repeatRow[repeaterGuid];
                        // The descent continues with the same answer column, which SetResultValue
                        // writes only into a table that holds it.
                        ReadRepeatAnswerLabelRecursive(child, currentChildTable, answerColumn, resultTableList);
                    }

                }
            }
        }

    /// <summary>
    /// Writes one answer string into its column, converting to the column's type. Nothing is
    /// written when the column is absent from this table or the text does not parse as decimal,
    /// DateTime or Guid, so the cell stays DBNull. String columns take the text unchanged.
    /// </summary>
    private static void SetResultValue(AnswerColumn answerColumn, string answerValue, DataTable currentTable, DataRow currentRow)
    {
        // The lookup is by column name, so one AnswerColumn can be written into any table that
        // carries that name.
        if (currentTable.Columns.Contains(answerColumn.Name))
        {
            if (currentTable.Columns[answerColumn.Name].DataType == typeof(string))
            {
                currentRow[answerColumn.Name] = answerValue;
            }
            else if (currentTable.Columns[answerColumn.Name].DataType == typeof(decimal))
            {
                decimal result;
                // decimal.TryParse uses the current culture, so the decimal separator it accepts
                // depends on the server's settings.
                if (decimal.TryParse(answerValue, out result))
                {
                    currentRow[answerColumn.Name] = result;
                }
            }
            else if (currentTable.Columns[answerColumn.Name].DataType == typeof(DateTime))
            {
                DateTime result;
                // DateTime.TryParse also follows the current culture when reading dates.
                if (DateTime.TryParse(answerValue, out result))
                {
                    currentRow[answerColumn.Name] = result;
                }
            }
            else if (currentTable.Columns[answerColumn.Name].DataType == typeof(bool))
            {
                // For list answers only "1" counts as selected; any other text stores false.
                currentRow[answerColumn.Name] = (answerValue == "1");
                    // Matches every column of the same question, such as "Red_q12.3" and
                    // "Blue_q12.4" for question "q12", so that unset sibling answers become false
                    // rather than staying null.
                    var regExp = new Regex("_" + answerColumn.GetQuestionID + "\\.[0-9]*$"); 
                    // The pattern is built from GetQuestionID, so for Red_q12.3 it is
                    // _q12\.[0-9]*$.
                    var otherAnswerColumnNames = currentTable.Columns.Cast<DataColumn>().Where(c => regExp.IsMatch(c.ColumnName)).Select(c => c.ColumnName).ToList();


                    // Walks the sibling columns in table order, filling nulls with false, and
                    // stops at the first sibling that already holds false.
                    foreach (string colName in otherAnswerColumnNames)
                    {
                        if (currentRow[colName] == DBNull.Value)
                        {
                            currentRow[colName] = false;
                        }
                        else if (!Convert.ToBoolean(currentRow[colName]))
                        {
                            // Example: answering Blue_q12.4 with 1 when nothing else is set makes
                            // Red_q12.3 false and passes over Blue. Answering Red_q12.3 with 0
                            // stops at Red at once and leaves Blue null.
                            break;
                        }
                    }
                }
            else if (currentTable.Columns[answerColumn.Name].DataType == typeof(Guid))
            {
                Guid result;
                if (Guid.TryParse(answerValue, out result))
                {
                    // Only text that parses as a guid is stored.
                    currentRow[answerColumn.Name] = result;
                }
            }
            else
            {
                // Any other column type takes the raw text, and a failed assignment is swallowed
                // so that one bad value does not stop the submission.
                try
                {
                    currentRow[answerColumn.Name] = answerValue;
                }
                catch { }
            }
        }
    }

    #endregion
}
}
