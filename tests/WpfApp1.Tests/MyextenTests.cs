/*
 * Checks the Myexten string, object and DataTable extension helpers with independent xUnit facts,
 * each asserting exact outputs for typical, edge, null and DBNull inputs. No test shares state or
 * depends on call order. Numeric parsing is tested with values formatted in the current culture,
 * so formatting and parsing agree.
 */
using System;
using System.Data;
using WpfApp1;
using Xunit;

namespace WpfApp1.Tests
{
    // One test per rule of Myexten; helpers that share a rule are checked together.
    public class MyextenTests
    {
        // ---- Left / Right / Mid ----

        [Fact]
        public void Left_takes_from_the_start_and_Right_from_the_end()
        {
            Assert.Equal("ab", "abcdef".Left(2));
            Assert.Equal("ef", "abcdef".Right(2));
        }

        [Fact]
        public void Left_and_Right_clamp_a_count_longer_than_the_text()
        {
            // A count beyond the length returns the whole text instead of throwing: 5 > 3, so both
            // give "abc".
            Assert.Equal("abc", "abc".Left(5));
            Assert.Equal("abc", "abc".Right(5));
        }

        [Fact]
        public void Mid_with_a_length_takes_that_many_chars_from_a_zero_based_start()
        {
            // Start is zero-based: index 1 is 'b', and three chars from there give "bcd".
            Assert.Equal("bcd", "abcdef".Mid(1, 3));
        }

        [Fact]
        public void Mid_without_a_length_takes_the_rest_from_the_start()
        {
            Assert.Equal("cdef", "abcdef".Mid(2));
        }

        [Fact]
        public void Mid_with_a_start_past_the_text_returns_the_whole_text()
        {
            // A start at or past the length returns the original text, not an empty string,
            // whatever length is passed.
            Assert.Equal("abc", "abc".Mid(3));
            Assert.Equal("abc", "abc".Mid(5, 5));
            Assert.Equal("abc", "abc".Mid(5, 1));
        }

        [Fact]
        public void Mid_clamps_a_length_reaching_past_the_end()
        {
            // From index 4 only two chars remain, so a length of 5 is cut to "ef".
            Assert.Equal("ef", "abcdef".Mid(4, 5));
        }

        // ---- Dn* conversions ----

        [Fact]
        public void DBNull_gives_the_empty_value()
        {
            // Every converter, Addsq included, turns DBNull into its empty result: "", zero or
            // false.
            object dbNull = DBNull.Value;
            Assert.Equal("", dbNull.Dnt());
            Assert.Equal(0f, dbNull.Dnfloat());
            Assert.Equal(0d, dbNull.Dnval());
            Assert.Equal(0, dbNull.Dnint());
            Assert.False(dbNull.Dnbool());
            Assert.Equal("", dbNull.Addsq());
        }

        [Fact]
        public void Null_gives_the_empty_number_or_false()
        {
            // A plain null gives zero or false from the number and bool converters; Dnt is not
            // checked with null here.
            object none = null;
            Assert.Equal(0f, none.Dnfloat());
            Assert.Equal(0d, none.Dnval());
            Assert.Equal(0, none.Dnint());
            Assert.False(none.Dnbool());
        }

        [Fact]
        public void Numeric_strings_are_parsed()
        {
            // Formatted with the current culture, which is the one TryParse reads.
            Assert.Equal(1.5f, 1.5f.ToString().Dnfloat());
            Assert.Equal(2.5d, 2.5d.ToString().Dnval());
            // No decimal separator is involved, so "42" parses the same in any culture.
            Assert.Equal(42, "42".Dnint());
        }

        [Fact]
        public void Unparsable_strings_give_zero()
        {
            // A failed parse falls back to 0 instead of throwing.
            Assert.Equal(0f, "abc".Dnfloat());
            Assert.Equal(0d, "abc".Dnval());
            Assert.Equal(0, "abc".Dnint());
        }

        [Fact]
        public void Other_values_are_converted()
        {
            // Non-string values are converted by type: int 42 to "42", int 3 to 3f, decimal 2.5m
            // to 2.5d, long 7L to 7, and 1 to true.
            Assert.Equal("42", ((object)42).Dnt());
            Assert.Equal(3f, ((object)3).Dnfloat());
            Assert.Equal(2.5d, ((object)2.5m).Dnval());
            Assert.Equal(7, ((object)7L).Dnint());
            Assert.True(((object)1).Dnbool());
        }

        // ---- null input ----

        [Fact]
        public void Null_text_gives_an_empty_string()
        {
            string none = null;
            Assert.Equal("", none.Addsq());
            Assert.Equal("", none.ext());
            Assert.Equal("", none.linetrim());
            Assert.Equal("", none.StripTag());
        }

        // ---- SplitSS ----

        [Fact]
        public void SplitSS_splits_on_the_whole_separator_and_keeps_empty_entries()
        {
            // "::" matches only as a pair: the four colons between b and c leave one empty piece,
            // and the single colon in "c:d" does not split.
            Assert.Equal(new[] { "a", "b", "", "c:d" }, "a::b::::c:d".SplitSS("::"));
        }

        // ---- GulFindOut ----

        [Fact]
        public void GulFindOut_returns_the_text_between_the_two_words()
        {
            // The two delimiter words are left out of the result.
            Assert.Equal("ab", "x<<ab>>y".GulFindOut("<<", ">>"));
        }

        [Fact]
        public void GulFindOut_looks_for_the_last_word_only_from_the_first_word_on()
        {
            // The "]" at index 1 comes before "[" at index 2, so the search for "]" starts after
            // "[" and finds the one at index 5, giving "a".
            Assert.Equal("a", "b]x[a]".GulFindOut("[", "]"));
        }

        [Fact]
        public void GulFindOut_with_the_same_word_twice_returns_everything_from_it()
        {
            // With equal words the result runs from the first "|" to the end of the text.
            Assert.Equal("|b|c", "a|b|c".GulFindOut("|", "|"));
            Assert.Equal("|b|", "|b|".GulFindOut("|", "|"));
        }

        [Fact]
        public void GulFindOut_gives_empty_when_a_word_is_missing()
        {
            // A missing closing or opening word gives "".
            Assert.Equal("", "x[ab".GulFindOut("[", "]"));
            Assert.Equal("", "xab]".GulFindOut("[", "]"));
        }

        // ---- linetrim ----

        [Fact]
        public void Linetrim_removes_tabs_and_carriage_returns()
        {
            // Tabs and '\r' are removed; '\n' stays as the line separator.
            Assert.Equal("ab\nc", "a\tb\r\nc".linetrim());
        }

        [Fact]
        public void Linetrim_drops_blank_lines()
        {
            // Lines holding only spaces or tabs count as blank, and leading or trailing newlines
            // leave no empty line.
            Assert.Equal("a\nb", "a\n\n \t \nb".linetrim());
            Assert.Equal("a", "\na\n".linetrim());
        }

        [Fact]
        public void Linetrim_trims_the_kept_lines_only_with_SideTrim()
        {
            // Without the flag, spaces around the kept lines stay; passing true trims each line.
            Assert.Equal(" a \n b ", " a \n b ".linetrim());
            Assert.Equal("a\nb", " a \n b ".linetrim(true));
        }

        // ---- StripTag ----

        [Fact]
        public void StripTag_returns_text_without_angle_brackets_unchanged()
        {
            // With no angle bracket present, "&nbsp;" is left as it is, unlike the conversion
            // checked below.
            Assert.Equal("a&nbsp;b", "a&nbsp;b".StripTag());
        }

        [Fact]
        public void StripTag_removes_tags()
        {
            Assert.Equal("link and bold", "<a href='x'>link</a> and <b>bold</b>".StripTag());
            // A '>' with no '<' before it stays as text; only the "<b>" tag is removed.
            Assert.Equal("x>yz", "x>y<b>z".StripTag());
        }

        [Fact]
        public void StripTag_turns_br_and_p_into_newlines_and_nbsp_into_a_space()
        {
            // br and p are matched in both lower and upper case.
            Assert.Equal("a\nb\nc\nd\ne f", "a<br>b<p>c<BR>d<P>e&nbsp;f".StripTag());
        }

        [Fact]
        public void StripTag_drops_only_a_lone_open_bracket_itself()
        {
            // Only the '<' itself is dropped, so the spaces on both sides remain and give two
            // spaces.
            Assert.Equal("a  b", "a < b".StripTag());
        }

        // ---- SharpTrim ----

        [Fact]
        public void SharpTrim_keeps_the_trimmed_text_before_the_first_sharp()
        {
            // The text is cut at the first '#', then trimmed.
            Assert.Equal("key = 1", "  key = 1  # note # more".SharpTrim());
        }

        [Fact]
        public void SharpTrim_returns_text_without_sharp_untrimmed()
        {
            // Without a '#' no trimming is done.
            Assert.Equal("  a  ", "  a  ".SharpTrim());
        }

        // ---- SpaceDobuleTrim ----

        [Fact]
        public void SpaceDobuleTrim_collapses_any_run_of_spaces_to_one()
        {
            Assert.Equal("a b", "a    b".SpaceDobuleTrim());
        }

        [Fact]
        public void SpaceDobuleTrim_trims_the_ends()
        {
            Assert.Equal("a", " a ".SpaceDobuleTrim());
        }

        // ---- Addsq ----

        [Fact]
        public void Addsq_doubles_single_quotes()
        {
            // Each single quote is doubled, for a string and for an object holding a string.
            Assert.Equal("O''Neil", "O'Neil".Addsq());
            Assert.Equal("it''s", ((object)"it's").Addsq());
        }

        // ---- ColExistAdd ----

        [Fact]
        public void ColExistAdd_adds_a_missing_column_with_the_given_type()
        {
            var table = new DataTable();
            table.ColExistAdd("Age", typeof(int));
            Assert.Equal(typeof(int), table.Columns["Age"].DataType);
        }

        [Fact]
        public void ColExistAdd_leaves_an_existing_column_as_it_is()
        {
            var table = new DataTable();
            table.Columns.Add("Name", typeof(string));
            // An existing column is neither replaced nor retyped; Single confirms no second column
            // was added.
            table.ColExistAdd("Name", typeof(int));
            Assert.Single(table.Columns);
            Assert.Equal(typeof(string), table.Columns["Name"].DataType);
        }

        // ---- ext ----

        [Fact]
        public void Ext_is_the_lowercased_extension_with_its_dot()
        {
            // The directory part is ignored, the extension is lowercased and its dot is kept.
            Assert.Equal(".jpg", "dir/Photo.JPG".ext());
        }
    }
}
