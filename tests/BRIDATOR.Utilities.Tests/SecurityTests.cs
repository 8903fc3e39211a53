/*
 * Checks that a code from GenerateCode validates only for a Security object holding the same
 * values. For fixes string2 and Factor2, so only the candidate text and the number vary. A failed
 * validation sets ErrCode 2 and an error description.
 */
using BRIDATOR.Utilities;
using Xunit;

namespace BRIDATOR.Utilities.Tests
{
    public class SecurityTests
    {
        private static Security For(string candidate, double number)
        {
            return new Security { string1 = candidate, string2 = "EXAM-7", Number1 = number, Factor2 = 3 };
        }

        [Fact]
        public void GeneratedCode_ValidatesForTheSameValues()
        {
            string code = For("Ann Lee", 12).GenerateCode();

            Security check = For("Ann Lee", 12);
            // ErrDescription is the assertion message, so a failure shows why the code was
            // rejected.
            Assert.True(check.ValidateCode(code, 5), check.ErrDescription);
            Assert.Equal(0, check.ErrCode);
        }

        [Fact]
        public void GeneratedCode_FailsForOtherValues()
        {
            string code = For("Ann Lee", 12).GenerateCode();

            Security check = For("Ann Lea", 12);
            Assert.False(check.ValidateCode(code, 5));
            Assert.Equal(2, check.ErrCode);
            Assert.Equal("Security code is invalid.", check.ErrDescription);

            // A number differing only in its first digit is another result too.
            Assert.False(For("Ann Lee", 70431).ValidateCode(For("Ann Lee", 80431).GenerateCode(), 5));
        }

        [Fact]
        public void EmptyCode_IsInvalid()
        {
            Security check = For("Ann Lee", 12);

            // An empty code gives the same ErrCode 2 as a wrong code instead of throwing.
            Assert.False(check.ValidateCode("", 5));
            Assert.Equal(2, check.ErrCode);
        }
    }
}
