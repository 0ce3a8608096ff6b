/*
 * Fills the repeating product section of DataForm.xtf with four rows and checks the data questions
 * that pick from it. A single pick yields the chosen row's columns, and a multiple pick joins one
 * column of its rows with a pipe. A separate case checks that an afternoon time keeps its 24-hour
 * value when a date is turned into text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.QAWizard;
using Xunit;

namespace Cybevex.Controller.Tests
{
    /// <summary>
    /// A data question's answers (DataForm.xtf) read the rows picked from the form's own repeating
    /// section, through the data source Produce binds.
    /// </summary>
    public class DataAnswerTests
    {
        [Fact]
        public void SinglePickGivesItsRowAndMultiplePickJoinsItsRows()
        {
            new Cybevex.Common.Web.ServiceModule().Bind(typeof(IDataSource), typeof(Cybevex.Common.Web.TalrarixDataSource));
            var session = FormEngine.Start(FormEngine.Xtf("DataForm.xtf"));
            var products = session.Pages[0].Children.OfType<Section>().Single();
            var rows = new[] { "P-100 Copper pipe", "P-200 Oak dowel", "P-300 Steel bracket", "P-400 Brass hinge" };
            for (int i = 0; i < rows.Length; i++)
            {
                if (i > 0) products.AddRepeatedInstance(i);
                var cells = products.Rows[i].GetAllNonRepeatingQuestions().ToList();
                // Each text is split at fixed positions: the first five characters are the code
                // and the rest after the space is the name, for example "P-300" and "Steel
                // bracket".
                cells[0].Value = rows[i].Substring(0, 5);
                cells[1].Value = rows[i].Substring(6);
            }
            var product = (DatasourceQuestion)FormEngine.Question(session, 3);
            var extras = (DatasourceQuestion)FormEngine.Question(session, 4);

            // Indices are zero-based: 2 is the third row, P-300, and "1" and "3" are Oak dowel and
            // Brass hinge.
            product.SelectedIndex = 2;
            extras.SelectedIndices = new List<string> { "1", "3" };

            // Answer 0 reads the name column and answer 1 reads the code column.
            Assert.Equal("Steel bracket", product.Answers[0].OutputValue(false));
            Assert.Equal("P-300", product.Answers[1].OutputValue(false));
            Assert.Equal("Oak dowel|Brass hinge", extras.Answers[0].OutputValue(false));
        }

        [Fact]
        public void DateWithAfternoonTimeKeepsItsHour()
        {
            Assert.Equal("2020-05-01 15:30:00", DatasourceAnswer.ConvertValueToString(new DateTime(2020, 5, 1, 15, 30, 0)));
        }
    }
}
