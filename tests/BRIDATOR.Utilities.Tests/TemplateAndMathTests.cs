/*
 * Covers placeholder replacement in TemplateHelper, the failure result of
 * Email.UpdateEmailTemplate, and rounding in BRIDATORMath.
 */
using System;
using System.Text;
using BRIDATOR.Utilities;
using Xunit;

namespace BRIDATOR.Utilities.Tests
{
    public class TemplateAndMathTests
    {
        [Fact]
        public void ReplaceVariable_FillsEveryPlaceholderOfTheName()
        {
            StringBuilder template = new StringBuilder("Dear %firstname%, your score is %score%. Bye %firstname%.");

            // The name works bare or with its percent signs, and every occurrence is replaced
            // inside the same StringBuilder.
            TemplateHelper.ReplaceVariable(template, "firstname", "Ann");
            TemplateHelper.ReplaceVariable(template, "%score%", "87");

            Assert.Equal("Dear Ann, your score is 87. Bye Ann.", template.ToString());
        }

        [Fact]
        public void UpdateEmailTemplate_ThatFails_IsNotReportedAsOneRowChanged()
        {
            // The tests set no main connection string, so the update cannot reach a database.
            Assert.Equal(-1, Email.UpdateEmailTemplate(5, "exams@example.org", "Exams", "<p>Hi</p>", "Hi", "Hello", 1, 0, "", 7));
        }

        [Fact]
        public void Round_RoundsHalfAwayFromZero()
        {
            // 1.25 gives 1.3 and -2.5 gives -3, where banker's rounding would give 1.2 and -2; the
            // last argument is the number of decimal places Assert.Equal compares.
            Assert.Equal(1.3, BRIDATORMath.Round(1.25, 1), 10);
            Assert.Equal(-3.0, BRIDATORMath.Round(-2.5), 10);
        }

        [Fact]
        public void Round_NegativeDecimals_IsRejected()
        {
            Assert.Throws<ArgumentException>(() => BRIDATORMath.Round(1.5, -1));
        }
    }
}
