/*
 * Checks the quoting helpers without a server. crea_IN builds the text that replaces @IN: " IS NOT
 * NULL " for an empty list, an equality for one value and IN (...) for several. añade_comilla
 * joins the values as quoted literals. Both double an embedded quote, as SQL literals require.
 */
using System.Collections.Generic;
using Xunit;

namespace GarvaLia.Tests
{
    public class SqlTextTests
    {
        [Fact]
        public void crea_IN_builds_the_filter_for_none_one_and_several_values()
        {
            Assert.Equal(" IS NOT NULL ", SqlBase.crea_IN(new List<string>()));
            Assert.Equal(" = 'a' ", SqlBase.crea_IN(new List<string> { "a" }));
            Assert.Equal(" IN ('a','b','c')", SqlBase.crea_IN(new List<string> { "a", "b", "c" }));
            Assert.Equal(" IN ('O''Neil','b')", SqlBase.crea_IN(new List<string> { "O'Neil", "b" }));
        }

        [Fact]
        public void añade_comilla_quotes_each_value()
        {
            var sql = new SqlBase();
            Assert.Equal(" IS NOT NULL ", sql.añade_comilla(new List<string>()));
            Assert.Equal("'a'", sql.añade_comilla(new List<string> { "a" }));
            Assert.Equal("'a','b'", sql.añade_comilla(new List<string> { "a", "b" }));
            Assert.Equal("'d''Or'", sql.añade_comilla(new List<string> { "d'Or" }));
        }
    }
}
