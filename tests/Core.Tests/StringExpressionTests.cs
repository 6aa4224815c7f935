/*
 * Tests for the GetParameter and SetParameter string extensions on lines of name:=value pairs
 * separated by semicolons.
 */
using belnetor.Shared.FromSage;
using Xunit;

namespace Core.Tests
{
    public class StringExpressionTests
    {
        /// <summary>
        /// Values are trimmed (" 12 " gives 12) and spaces before := are allowed. A missing key, or
        /// a segment without :=, yields the default.
        /// </summary>
        [Theory]
        [InlineData("Lager:=L1;Platz:= 12 ;Modus:=A", "Platz", "12")]
        [InlineData("Lager:=L1;Modus:=A", "Modus", "A")]
        [InlineData("Lager:=L1", "Platz", "default")]
        [InlineData("Lager L1;Lager:=P", "Lager", "P")]
        [InlineData("MaxLager:=9;Lager:=L1", "Lager", "9")]
        [InlineData("Lager  :=L2", "Lager", "L2")]
        [InlineData("Lager:=L1;Platz", "Platz", "default")]
        public void GetParameter(string line, string name, string expected) => Assert.Equal(expected, line.GetParameter(name, "default"));

        [Fact]
        public void GetParameter_WithoutDefault_IsEmpty() => Assert.Equal(string.Empty, "A:=1".GetParameter("B"));

        /// <summary>
        /// SetParameter replaces an existing value rather than adding a duplicate, and it appends a
        /// key that is absent.
        /// </summary>
        [Fact]
        public void SetParameter_ReplacesAndAppends()
        {
            var line = "A:=1;B:=2".SetParameter("A", "7");
            Assert.Equal("7", line.GetParameter("A", null));
            Assert.Equal("2", line.GetParameter("B", null));
            Assert.Equal("3", line.SetParameter("C", "3").GetParameter("C", null));
        }

        [Fact]
        public void SetParameter_NamePartOfAnotherKey_IsAdded() => Assert.Equal("MaxLager:=9;Lager:=5", "MaxLager:=9".SetParameter("Lager", "5"));
    }
}
