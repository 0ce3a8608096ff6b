/*
 * Keeps the rows of a repeat (a page or section) in step with the rows of another source that
 * drives it: a datasource question's selected indexes or output values, or the rows of another
 * page or section repeat. CreateDefaultRows resolves that driver once through FindDataDriver,
 * which can follow fragment inputs and child-fragment outputs recursively, and caches it on the
 * repeat. It then subscribes to the driver's change events, so later changes re-run the alignment
 * unless the session is generating. The alignment removes, inserts and, for QA repeaters, reorders
 * rows. SetDefaultRepeatData first aligns the rows, then restores saved per-row data from XML
 * through a caller-supplied delegate, and PresentValue records one driver value and the row it
 * currently occupies.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard.Extensions
{
    /// <summary>
    /// Links a DatasourceQuestion to a Repeat
    /// to allow for the number of Rows to
    /// be aligned to the number of Datasource
    /// rows.
    /// </summary>
    [Serializable]
    public class RepeatRowHelper
    {
        /// <summary>
        /// The repeat being driven; all row changes go through its add, remove and move methods,
        /// and it caches the resolved driver in ParentRepeatSource.
        /// </summary>
        private IRepeatSource m_CurrentNode;
        private WizardFragment m_WizardFragment;
        /// <summary>
        /// The driven repeat's row list, read live for counts and positions, so each loop that
        /// removes rows runs from the end and keeps the positions it has not yet visited valid.
        /// </summary>
        private RepeatRows m_Rows;

        /// <summary>
        /// Only stores the three references; no rows change until CreateDefaultRows is called.
        /// </summary>
        public RepeatRowHelper(IRepeatSource currentNode,
                               WizardFragment wizardFragment,
                               RepeatRows rows)
        {
            this.m_CurrentNode = currentNode;
            this.m_WizardFragment = wizardFragment;
            this.m_Rows = rows;
        }

        /// <summary>
        /// Aligns the repeat entries with the rows of the repeat source,
        /// creating or removing entries as required.
        /// </summary>
        internal void CreateDefaultRows(bool listenForChanges = true)
        {
            // Set for editable driven repeats; it later suppresses the QA-repeater reordering
            // pass.
            bool isEditableRepeat = false;
            // Repeats with no external source skip all alignment and only reach the
            // minimum-repeats handling in the final else branch.
            if (this.m_CurrentNode.RepeatSourceType != RepeatSourceType.None) // Only drive repeats from external sources
            {
                int minimumRows;
                // For an editable page, minimumRows of 1 stops the removal loop before index 0, so
                // the template row survives, and the top-up after alignment recreates it if it is
                // missing; editable sections keep no such row.
                if (this.m_CurrentNode is Page
                    && ((Page)this.m_CurrentNode).PageModel.IsEditableDrivenRepeat)
                {
                    // The first row is the template row
                    minimumRows = 1;
                    isEditableRepeat = true;
                }
                else if (this.m_CurrentNode is Section
                    && ((Section)this.m_CurrentNode).SectionModel.IsEditableDrivenRepeat)
                {
                    minimumRows = 0;
                    isEditableRepeat = true;
                }
                else
                {
                    minimumRows = 0;
                }

                // The driver lookup is done once and cached, so re-runs triggered by events reuse
                // ParentRepeatSource instead of searching again.
                if (this.m_CurrentNode.ParentRepeatSource == null)
                {
                    // Find our data driver.
                    this.m_CurrentNode.ParentRepeatSource = FindDataDriver(m_WizardFragment,
                                                                           m_CurrentNode.RepeatSourceType,
                                                                           m_CurrentNode.RepeatSourceGuid,
                                                                           m_CurrentNode.RepeatSourceAttributeGuid,
                                                                           m_CurrentNode.LayoutRepeatParent);
                }

                // If no driver was found, ds is null, both selectedIndexes and presentValues stay
                // null, and only the minimum-row top-up and the TunnelActiveChanged call take
                // effect.
                IRepeatSource ds = this.m_CurrentNode.ParentRepeatSource;

                bool isQARepeater = false;
                List<string> selectedIndexes = null;
                List<PresentValue> presentValues = null;

                DatasourceQuestion datasource = ds as DatasourceQuestion;
                if (datasource != null)
                {
                    // Only the first call passes true; event-driven re-runs pass false, so each
                    // handler is attached once and one change does not trigger several re-runs.
                    if (listenForChanges)
                    {
                        // The realtime flag is set only when the driver question sits on the same
                        // page as this repeat.
                        if (m_CurrentNode.FindPage() == datasource.FindPage())
                        {
                            datasource.IsRealtimeParentQuestion = true;
                        }

                        datasource.IsParentQuestion = true;

                        datasource.ValueChanged += new ValueChangedEventHandler(this.CreateDefaultRowsIfNotGenerating);
                    }

                    isQARepeater = datasource.DatasourceQuestionModel.IsQARepeater;

                    // A single "None" entry is turned into an empty list, which later empties the
                    // repeat; an empty selection means every datasource row is used, e.g. RowCount
                    // 3 gives "0", "1", "2".
                    selectedIndexes = datasource.SelectedIndices;
                    if (selectedIndexes.Count == 1 && selectedIndexes[0] == "None")
                    {
                        selectedIndexes = new List<string>();
                    }
                    else if (selectedIndexes.Count == 0)
                    {
                        selectedIndexes =
                            Enumerable.Range(0, datasource.DataSource.RowCount(false))
                                      .Select(i => i.ToString())
                                      .ToList();
                    }

                    // Output values are paired with selectedIndexes by position; if anything in
                    // the block throws, including a value past the end of selectedIndexes,
                    // presentValues falls back to null and the index-based path below runs
                    // instead.
                    if (!string.IsNullOrEmpty(datasource.DatasourceQuestionModel.ValueField))
                    {
                        try
                        {
                            var values = datasource.OutputValues(datasource.DatasourceQuestionModel.ValueField, true);
                            presentValues = new List<PresentValue>();
                            for (int i = 0; i < values.Count; i++)
                            {
                                // DBNull is turned into the string "{NULL}", so that value can
                                // still be compared as a string with a row's DataValue, which is
                                // stored from this same SelectedValue when a row is inserted.
                                presentValues.Add(
                                        new PresentValue(
                                            values[i] == DBNull.Value ? "{NULL}" : values[i].ToString(),
                                            Convert.ToInt32(selectedIndexes[i])
                                        ));
                            }
                        }
                        catch
                        {
                            // Query can fail for at least one row being the None row, as QD_x column doesn't exist.
                            presentValues = null;
                        }
                    }
                }
                else
                {
                    // A page or section driver contributes one value per row: its InstanceId
                    // string and its position, so this repeat mirrors the other repeat's rows by
                    // identity and order; any other driver type leaves repeat null and adds
                    // nothing.
                    RepeatRows repeat = null;
                    if (ds is Page)
                    {
                        repeat = ((Page)ds).Rows;
                    }
                    else if (ds is Section)
                    {
                        repeat = ((Section)ds).Rows;
                    }

                    if (repeat != null)
                    {
                        if (listenForChanges)
                        {
                            // Both added/removed rows and moved rows in the driving repeat re-run
                            // the alignment.
                            repeat.ModifiedRows += new RowsModifiedEventHandler(this.CreateDefaultRowsIfNotGenerating);
                            repeat.RowMoved += new RowMovedEventHandler(this.CreateDefaultRowsIfNotGenerating);
                        }

                        presentValues = new List<PresentValue>();

                        int index = 0;
                        foreach (RepeatRow row in repeat)
                        {
                            presentValues.Add(new PresentValue(row.InstanceId.ToString(), index));
                            index++;
                        }
                    }
                }

                // For example, a "None" selection gives an empty selectedIndexes, and a page
                // driver with no rows gives an empty presentValues; either case empties the
                // repeat.
                bool noRowsRequired = (selectedIndexes != null && selectedIndexes.Count == 0) ||
                                      (presentValues != null && presentValues.Count == 0);

                // if no rows necessary, ensure repeat is empty.
                if (noRowsRequired)
                {
                    // Only data rows are removed, and only down to minimumRows, so non-data rows
                    // and an editable page's template row are kept.
                    for (int i = m_Rows.Count - 1; i >= minimumRows; i--)
                    {
                        if (m_Rows[i].IsDataRow)
                        {
                            this.m_CurrentNode.RemoveRepeatedInstance(i);
                        }
                    }
                }
                // Add or remove rows until the count is correct.
                else if (presentValues == null && selectedIndexes != null)
                {
                    // First drops every data row whose DataIndex is no longer among the selected
                    // indexes.
                    for (int i = m_Rows.Count - 1; i >= 0; i--)
                    {
                        if (m_Rows[i].IsDataRow &&
                            !selectedIndexes.Contains(m_Rows[i].DataIndex.ToString()))
                        {
                            m_CurrentNode.RemoveRepeatedInstance(i);
                        }
                    }

                    // Records the insert positions so that one OnRowsAdded call can report them
                    // all after the silent inserts.
                    List<int> rows = new List<int>();
                    for (int i = 0; i < selectedIndexes.Count; i++)
                    {
                        bool rowExists = false;
                        int rowNumber = -1;
                        // Each missing index is inserted before the first data row with a higher
                        // DataIndex, which keeps rows ordered by index. With DataIndex values [0,
                        // 2, 5], selecting 3 inserts at position 2, and selecting 7 finds no
                        // higher row, so j ends at Count and the row is appended.
                        var repeatValue = int.Parse(selectedIndexes[i]);
                        int j = 0;
                        for (; j < m_Rows.Count; j++)
                        {
                            if (m_Rows[j].IsDataRow && m_Rows[j].DataIndex == repeatValue)
                            {
                                rowExists = true;
                                break;
                            }

                            // Find the next highest repeat row for the next row to be inserted
                            if (rowNumber == -1 & m_Rows[j].IsDataRow && m_Rows[j].DataIndex > repeatValue)
                            {
                                rowNumber = j;
                            }
                        }

                        if (!rowExists)
                        {
                            if (rowNumber > -1)
                            {
                                j = rowNumber;
                            }
                            rows.Add(j);
                            m_CurrentNode.AddRepeatedInstanceNoEvents(j, repeatValue, null);
                        }
                    }

                    // Have to fire row added event manually because we added with
                    // no events.
                    m_Rows.OnRowsAdded(rows);
                }
                else if (presentValues != null)
                {
                    // The value-based path matches existing data rows to driver values by the
                    // DataValue string. A matched row takes the driver's current SelectedIndex,
                    // and its position is recorded in RowNumber. Data rows with no matching value,
                    // or with no value at all, are removed. When two driver values are equal,
                    // FindIndex returns the first, so only that entry is ever matched.
                    for (int i = m_Rows.Count - 1; i >= 0; i--)
                    {
                        if (m_Rows[i].IsDataRow)
                        {
                            if (m_Rows[i].DataValue != null)
                            {
                                int index = presentValues.FindIndex(pv => pv.SelectedValue.ToString() == m_Rows[i].DataValue.ToString());
                                if (index != -1)
                                {
                                    m_Rows[i].DataIndex = presentValues[index].SelectedIndex;
                                    presentValues[index].RowNumber = i;
                                }
                                else
                                {
                                    m_CurrentNode.RemoveRepeatedInstance(i);
                                }
                            }
                            else
                            {
                                m_CurrentNode.RemoveRepeatedInstance(i);
                            }
                        }
                    }

                    // Values still at RowNumber -1 have no row yet and must be inserted.
                    List<PresentValue> insertPresentValues = presentValues.Where(pv => pv.RowNumber == -1).ToList();
                    List<RepeatRow> rows = null;
                    if (insertPresentValues.Count > 0)
                    {
                        // When no existing row matched, the values are simply appended in driver
                        // order.
                        if (presentValues.Count == insertPresentValues.Count)
                        {
                            rows = new List<RepeatRow>(insertPresentValues.Count);
                            foreach (var newValue in insertPresentValues)
                            {
                                m_CurrentNode.AddRepeatedInstanceNoEvents(m_Rows.Count, newValue.SelectedIndex, newValue.SelectedValue);
                                rows.Add(m_Rows[m_Rows.Count - 1]);
                            }
                        }
                        else
                        {
                            rows = new List<RepeatRow>();
                            foreach (var newValue in insertPresentValues)
                            {
                                // The entry is located by reference equality. Its row goes just
                                // after the row of the previous entry, or at 0 for the first
                                // entry. Because insertPresentValues keeps presentValues order,
                                // the previous entry is always placed by then. Example: A at row
                                // 0, B unplaced, C at row 1; B goes to 1 and C shifts to 2.
                                var presentValueIndex = presentValues.IndexOf(presentValues.First(pv => pv == newValue));
                                int rowPosition = presentValueIndex;
                                if (rowPosition > 0)
                                {
                                    rowPosition = presentValues[rowPosition - 1].RowNumber + 1;
                                }

                                m_CurrentNode.AddRepeatedInstanceNoEvents(rowPosition, newValue.SelectedIndex, newValue.SelectedValue);
                                // Unlike the index path, this path collects the inserted RepeatRow
                                // objects themselves for OnRowsAdded.
                                rows.Add(m_Rows[rowPosition]);

                                // Increment existing rows.
                                presentValues[presentValueIndex].RowNumber = rowPosition;
                                // The insert pushes every later row down by one, so each other
                                // value whose row is at or after the insert position gets its
                                // RowNumber shifted to match.
                                for (int i = 0; i < presentValues.Count; i++)
                                {
                                    if (i != presentValueIndex && presentValues[i].RowNumber >= rowPosition)
                                    {
                                        presentValues[i].RowNumber += 1;
                                    }
                                }
                            }
                        }
                    }

                    if (rows != null)
                    {
                        m_Rows.OnRowsAdded(rows);
                    }

                    // For non-editable QA repeaters whose first value has a row, each row is moved
                    // so that row order follows driver order. Rows [B, A] with values [A, B]: at
                    // i=0, A is found at j=1 and moved to 0; at i=1, B is already at 1, so the
                    // loop breaks.
                    if (isQARepeater && !isEditableRepeat &&
                        presentValues.Count > 0 &&
                        presentValues[0].RowNumber != -1)
                    {
                        for (int i = 0; i < presentValues.Count; i++)
                        {
                            for (int j = i; j < m_Rows.Count(); j++)
                            {
                                if (m_Rows[j].DataValue != null && presentValues[i].SelectedValue == m_Rows[j].DataValue.ToString())
                                {
                                    if (i == j)
                                    {
                                        break;
                                    }

                                    m_CurrentNode.MoveRepeatedInstance(j, i);
                                    presentValues[i].RowNumber = i;
                                    break;
                                }
                            }
                        }
                    }
                }

                // After an emptying pass no rows are added back. Otherwise the repeat is topped up
                // to minimumRows using the event-raising AddRepeatedInstance.
                if (!noRowsRequired)
                {
                    while (m_Rows.Count < minimumRows)
                    {
                        m_CurrentNode.AddRepeatedInstance(m_Rows.Count);
                    }
                }

                // Runs after every driven alignment, including event-driven re-runs, and reports
                // only whether the repeat ended with zero rows.
                if (m_Rows.Count == 0)
                {
                    this.m_CurrentNode.TunnelActiveChanged(true);
                }
                else
                {
                    this.m_CurrentNode.TunnelActiveChanged(false);
                }
            }
            else
            {
                // Without a driver, rows are touched only when the model asks for minimum repeats
                // and MinimumRepeats is 0. In that case every row is removed, data row or not;
                // otherwise the existing rows are left as they are.
                bool createMinimumRepeats = false;
                if (m_CurrentNode is Page)
                {
                   createMinimumRepeats = 
                        ((Page)m_CurrentNode).PageModel.CreateMinimumRepeats &&
                        ((Page)m_CurrentNode).MinimumRepeats == 0;
                }
                else if (m_CurrentNode is Section)
                {
                    createMinimumRepeats =
                        ((Section)m_CurrentNode).SectionModel.CreateMinimumRepeats &&
                        ((Section)m_CurrentNode).MinimumRepeats == 0;
                }

                if (createMinimumRepeats)
                {
                    // ensure repeat is empty and return.
                    for (int i = m_Rows.Count - 1; i >= 0; i--)
                    {
                        this.m_CurrentNode.RemoveRepeatedInstance(i);
                    }

                    this.m_CurrentNode.TunnelActiveChanged(true);
                }
            }
        }

        /// <summary>
        /// Restores a repeat's saved rows from defaultInfo's XML. It aligns the rows first, matches
        /// saved elements to driven rows, pads editable repeats, and reorders rows to the saved
        /// order. Each row gets its data through setDefaultsInternal while defaultInfo.XmlNode
        /// temporarily points at that row's element, and the original node is put back before the
        /// method returns.
        /// </summary>
        internal void SetDefaultRepeatData(
            DefaultInfo defaultInfo,
            Guid repeatGuid,
            Action<Page, RepeatRow, DefaultInfo> setDefaultsInternal,
            Action<int> addRepeatedInstance,
            Action<int> removeRepeatedInstance,
            bool isEditableRepeat,
            Page currentPage)
        {
            XElement defaultRepeat = null;
            // Runs with listenForChanges true, so the driver's change handlers are also attached
            // here.
            CreateDefaultRows();

            // The first descendant repeat element whose guid attribute equals repeatGuid's string
            // form is used, wherever it sits in the tree.
            if (defaultInfo.XmlNode != null)
            {
                //Find the proper repeat defaults for this instance.
                defaultRepeat = defaultInfo.XmlNode.Descendants("repeat")
                                     .FirstOrDefault(r => (string)r.Attribute("guid") == repeatGuid.ToString());
            }

            if (defaultRepeat != null)
            {
                // The c attribute is required and is read as the number of saved repeats; if it is
                // missing, .Value throws on null.
                int repeatCount = Convert.ToInt32(defaultRepeat.Attribute("c").Value);
                bool datasourceRepeatData = false;
                bool hasValueAttributes = false;
                var sortOrderIdentifier = new Dictionary<int, object>();

                // An editable repeat saved with no rows is cleared outright, and no row receives
                // defaults.
                if (isEditableRepeat && repeatCount == 0)
                {
                    m_Rows.Clear();
                    return;
                }

                List<RepeatRow> restoredRepeats = new List<RepeatRow>();
                // For driven repeats, qs elements that carry dataIndex are matched to the already
                // aligned rows: by the dv attribute against DataValue when dv is present,
                // otherwise by DataIndex.
                if (m_CurrentNode.RepeatSourceType != RepeatSourceType.None)
                {
                    XElement parentNode = defaultInfo.XmlNode;
                    foreach (XElement repeatData in defaultRepeat.Elements("qs"))
                    {
                        XAttribute position = repeatData.Attribute("dataIndex");
                        if (position != null)
                        {
                            defaultInfo.XmlNode = repeatData;
                            datasourceRepeatData = true;

                            //Find the relevant datasource row
                            RepeatRow targetRow = null;
                            XAttribute valueMarkup = repeatData.Attribute("dv");
                            if (valueMarkup != null)
                            {
                                // Once set, hasValueAttributes stays true for the rest of the loop
                                // and later makes the reorder pass match by value.
                                hasValueAttributes = true;
                                targetRow = m_Rows.FirstOrDefault(r => r.IsDataRow 
                                                                        && r.DataValue?.ToString() == valueMarkup.Value);
                            }
                            else
                            {
                                targetRow = m_Rows.FirstOrDefault(r => r.IsDataRow
                                                              && r.DataIndex == Convert.ToInt32(position.Value));
                            }

                            if (targetRow != null)
                            {
                                if (hasValueAttributes)
                                {
                                    // Maps each saved row position i to the row's key for the
                                    // reorder pass; Dictionary.Add throws if two elements carry
                                    // the same i.
                                    sortOrderIdentifier.Add(Convert.ToInt32(repeatData.Attribute("i").Value), valueMarkup.Value);
                                }
                                else
                                {
                                    sortOrderIdentifier.Add(Convert.ToInt32(repeatData.Attribute("i").Value), Convert.ToInt32(position.Value));
                                }

                                if (repeatData.Attribute("guid") != null)
                                {
                                    // Restores the saved instance guid so that the row keeps its
                                    // identity.
                                    targetRow.InstanceId = new Guid(repeatData.Attribute("guid").Value);
                                }

                                restoredRepeats.Add(targetRow);
                                setDefaultsInternal(currentPage, targetRow, defaultInfo);
                            }
                        }
                    }
                    // Puts back the repeat-level node that was replaced for each matched element.
                    defaultInfo.XmlNode = parentNode;

                    // For editable driven repeats with saved data, rows that matched no saved
                    // element are removed through the caller's delegate.
                    if (isEditableRepeat && datasourceRepeatData)
                    {
                        for (int i = m_Rows.Count - 1; i >= 0; i--)
                        {
                            if (!restoredRepeats.Contains(m_Rows[i]))
                            {
                                removeRepeatedInstance(i);
                            }
                        }
                    }
                }

                // Pads an editable repeat up to the saved count by appending rows. For example, a
                // count of 3 with 1 row adds two rows. The added rows count as restored, so the
                // cleanup loop below does not give them cleared defaults.
                if (isEditableRepeat)
                {
                    for (int r = 1; r <= repeatCount; r++)
                    {
                        if (m_Rows.Count < r)
                        {
                            addRepeatedInstance(m_Rows.Count);
                            restoredRepeats.Add(m_Rows[m_Rows.Count - 1]);
                        }
                    }
                }

                // Swap pass: each position i that has a saved key gets the row with that key
                // swapped in; other positions swap with the last row. With keys {0:"B", 1:"A"} and
                // rows [A, B], i=0 swaps B into 0, and i=1 finds A already there.
                if (isEditableRepeat && datasourceRepeatData)
                {
                    ////SWAP
                    for (int i = 0; i < m_Rows.Count; i++)
                    {
                        RepeatRow oldRow = m_Rows[i];

                        if (sortOrderIdentifier.ContainsKey(i))
                        {
                            RepeatRow newRow = null;
                            if (hasValueAttributes)
                            {
                                newRow = m_Rows.FirstOrDefault(r => r.IsDataRow
                                                                 && r.DataValue.ToString() == sortOrderIdentifier[i].ToString());
                            }
                            else
                            {
                                newRow = m_Rows.FirstOrDefault(r => r.IsDataRow
                                                                 && r.DataIndex == (int)sortOrderIdentifier[i]);
                            }

                            int newIndex = m_Rows.IndexOf(newRow);

                            m_Rows[i] = newRow;
                            m_Rows[newIndex] = oldRow;
                        }
                        else
                        {
                            m_Rows[i] = m_Rows[m_Rows.Count - 1];
                            m_Rows[m_Rows.Count - 1] = oldRow;
                        }
                    }
                }

                // Second pass over the saved elements, restoring rows by their saved position i
                // rather than by data.
                List<int> rows = new List<int>();
                XElement nodeStore = defaultInfo.XmlNode;

                //Iterate through repeat instances in XML.
                foreach (XElement repeatData in defaultRepeat.Elements("qs"))
                {
                    XAttribute rowPosition = repeatData.Attribute("i");

                    //Skip repeat data already restored from the data source.
                    if ((datasourceRepeatData
                         && repeatData.Attribute("dataIndex") != null))
                    {
                        continue;
                    }

                    defaultInfo.XmlNode = repeatData;
                    // The i attribute indexes m_Rows directly, so it must be a valid position in
                    // the current rows.
                    RepeatRow targetRow = m_Rows[Convert.ToInt32(rowPosition.Value)];

                    var instanceGuid = repeatData.Attribute("guid");
                    if (instanceGuid != null)
                    {
                        targetRow.InstanceId = new Guid(instanceGuid.Value);
                    }

                    //Set the row's default data.
                    setDefaultsInternal(currentPage, targetRow, defaultInfo);
                    // These positions are reported together through OnRowsAdded after all rows are
                    // set.
                    rows.Add(Convert.ToInt32(rowPosition.Value));
                    restoredRepeats.Add(targetRow);
                }

                // With a null node, setDefaultsInternal gives each row that has no saved element
                // its defaults without any saved data; the original node is put back afterwards.
                defaultInfo.XmlNode = null;
                //Clear any remaining repeats which don't have an XML node.
                for (int i = m_Rows.Count - 1; i >= 0; i--)
                {
                    if (!restoredRepeats.Contains(m_Rows[i]))
                    {
                        //Set the default row data using the clear node.
                        setDefaultsInternal(currentPage, m_Rows[i], defaultInfo);
                    }
                }
                defaultInfo.XmlNode = nodeStore;
                // Only the positions restored by i in the second pass are reported.
                m_Rows.OnRowsAdded(rows);
            }
            else
            {
                // With no saved repeat element, every current row gets defaults from defaultInfo
                // unchanged.
                for (int i = 0; i < m_Rows.Count; i++)
                {
                    setDefaultsInternal(currentPage, m_Rows[i], defaultInfo);
                }
            }
        }

        /// <summary>
        /// This overload and the next match the two event-handler signatures used for subscription;
        /// both just forward to the parameterless method.
        /// </summary>
        private void CreateDefaultRowsIfNotGenerating(object sender, EventArgs e)
        {
            CreateDefaultRowsIfNotGenerating();
        }

        private void CreateDefaultRowsIfNotGenerating(RepeatModifiedEventArgs args)
        {
            CreateDefaultRowsIfNotGenerating();
        }

        private void CreateDefaultRowsIfNotGenerating()
        {
            // Re-aligns only outside generation, and passes false so the re-run adds no further
            // handlers.
            if (!this.m_WizardFragment.WizardSession.IsGenerating)
            {
                this.CreateDefaultRows(false);
            }
        }

        /// <summary>
        /// Hunt down the RepeatSource.
        /// </summary>
        /// <param name="wizardFragment">The wizard fragment that all repeat sources live on.</param>
        /// <param name="repeatSourceType">The type of the repeat source</param>
        /// <param name="repeatSourceGuid">The current repeat source guid, or null if feeding off Parent answer.</param>
        /// <param name="repeatSourceAttributeGuid">The destination repeat source guid for an inputs fragment, or null if feeding off Parent answer.</param>
        /// <param name="layoutRepeatParent">The repeat parent if this is a layout cell.</param>
        /// <returns>The IRepeatSource (DatasourceQuestion, Page or repeater).</returns>
        public static IRepeatSource FindDataDriver(WizardFragment wizardFragment, RepeatSourceType repeatSourceType, Guid repeatSourceGuid, Guid repeatSourceAttributeGuid, RepeatRow layoutRepeatParent)
        {
            // Each known type uses its own lookup; Unknown tries a repeater, then a fragment
            // input, then a child-fragment output. The DataSource cast throws if the found
            // question is not a DatasourceQuestion. Page looks only at the fragment's direct
            // Children and does not use layoutRepeatParent.
            IRepeatSource source;
            switch (repeatSourceType)
            {
                case RepeatSourceType.DataSource:
                    DatasourceQuestion question = (DatasourceQuestion)wizardFragment.FindQuestion(repeatSourceGuid, layoutRepeatParent);
                    return question;
                case RepeatSourceType.Page:
                    Page repeatSourcePage = wizardFragment.Children.FirstOrDefault(p => p.PageGuid == repeatSourceGuid);
                    return repeatSourcePage;
                case RepeatSourceType.Section:
                    IRepeatSource repeat = wizardFragment.FindRepeater(repeatSourceGuid, layoutRepeatParent);
                    return repeat;
                case RepeatSourceType.Unknown:
                    source = wizardFragment.FindRepeater(repeatSourceGuid, layoutRepeatParent);
                    if (source != null)
                    {
                        return source;
                    }

                    if (TryFindInputDriver(wizardFragment, repeatSourceGuid, out source))
                    {
                        return source;
                    }

                    return FindFragmentDriver(wizardFragment, repeatSourceGuid, repeatSourceAttributeGuid, layoutRepeatParent);
                case RepeatSourceType.Input:
                    TryFindInputDriver(wizardFragment, repeatSourceGuid, out source);
                    return source;
                case RepeatSourceType.FragmentOutput:
                    return FindFragmentDriver(wizardFragment, repeatSourceGuid, repeatSourceAttributeGuid, layoutRepeatParent);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Follows a question input of the fragment to the repeat source of its parent fragment.
        /// </summary>
        /// <returns>True if a question input matched the repeat source guid.</returns>
        private static bool TryFindInputDriver(WizardFragment wizardFragment, Guid repeatSourceGuid, out IRepeatSource source)
        {
            // The first input whose routing guid matches ends the search. Only a data-question
            // input is followed into the parent fragment, as Unknown, and it returns true even if
            // that lookup yields null. Any other source type returns false.
            source = null;
            foreach (var input in wizardFragment.Inputs)
            {
                if (input.RoutingOptionGuid == repeatSourceGuid)
                {
                    if (input.SourceType == Cybevex.Model.RoutingSourceType.DataQuestion)
                    {
                        source = FindDataDriver(wizardFragment.ParentFragment, RepeatSourceType.Unknown, input.QuestionGuid, input.AnswerGuid, wizardFragment.LayoutRepeatParent);
                        return true;
                    }
                    break;
                }
            }

            return false;
        }

        /// <summary>
        /// Follows an output of a child fragment to its repeat source.
        /// </summary>
        private static IRepeatSource FindFragmentDriver(WizardFragment wizardFragment, Guid repeatSourceGuid, Guid repeatSourceAttributeGuid, RepeatRow layoutRepeatParent)
        {
            // Finds the child fragment, then the output whose routing guid matches
            // repeatSourceAttributeGuid, and resolves that output's question inside the child
            // using the child's own LayoutRepeatParent. It returns null when either lookup fails.
            WizardFragment repeatSourceFragment = wizardFragment.FindFragment(repeatSourceGuid, layoutRepeatParent);
            if (repeatSourceFragment != null)
            {
                foreach (var option in repeatSourceFragment.WizardModel.AvailableOutputs)
                {
                    if (option.RoutingOptionGuid == repeatSourceAttributeGuid)
                    {
                        return FindDataDriver(repeatSourceFragment, RepeatSourceType.Unknown, option.QuestionGuid, option.AnswerGuid, repeatSourceFragment.LayoutRepeatParent);
                    }
                }
            }
            return null;
        }
    }

    /// <summary>
    /// One driver value: the string compared against row DataValue, the driver index stored on the
    /// row, and the row's current position, which is -1 until it is matched or inserted.
    /// </summary>
    internal class PresentValue
    {
        public string SelectedValue { get; set; }
        public int SelectedIndex { get; set; }
        public int RowNumber { get; set; }

        public PresentValue(string selectedValue, int selectedIndex, int rowNumber = -1)
        {
            SelectedValue = selectedValue;
            SelectedIndex = selectedIndex;
            RowNumber = rowNumber;
        }
    }
}
