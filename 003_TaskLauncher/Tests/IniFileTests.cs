/*
 * Unit tests for IniFile and for the return-code texts in Func. They load job text and read it
 * back with case-insensitive names and defaults, write a Result section, then reload it and
 * compare. They also check that text that isn't INI is rejected and leaves the object empty.
 */
using System;
using System.Linq;
using Utils;
using Xunit;

namespace TaskLauncher.Tests
{
    public class IniFileTests
    {
        [Fact]
        public void Job_QueryIsReadAndResultReadsBack()
        {
            var ini = new IniFile();
            // Each line ends in \r\n, and splitting on '\n' then trimming removes the '\r'. The
            // leading ';' line is skipped, and only the first '=' splits a line, so the path keeps
            // its own '='.
            Assert.True(ini.LoadFromString("; job\r\n[Query]\r\nVerb = ColorBWPagesCount\r\n" +
                "Filepath=C:\\in\\a=b.docx\r\nTimeout=60000\r\nPageRange=2-3\r\n"));
            // Section and key names match regardless of case, and the spaces around '=' were
            // trimmed.
            Assert.Equal("ColorBWPagesCount", ini.GetString("query", "VERB", ""));
            Assert.Equal("C:\\in\\a=b.docx", ini.GetString("Query", "Filepath", ""));
            Assert.Equal(60000, ini.GetInt("Query", "Timeout", 270000));
            Assert.Equal("2-3", ini.GetString("Query", "PageRange", "all"));
            // A key that is absent gives back the passed default.
            Assert.Equal("*all*", ini.GetString("Query", "ExcelWorksheetName", "*all*"));

            ini.Clear();
            ini.SetInt("Result", "Retcode", (int)Const.ERetcode.rc_Ok);
            ini.SetInt("Result", "PagesCount", 3);
            ini.SetInt("Result", "ColorPagesCount", 1);
            ini.SetInt("Result", "GrayPagesCount", 2);
            ini.SetInt("Result", "AttachmentsCount", 0);

            var reply = new IniFile();
            Assert.True(reply.LoadFromString(ini.ToString()));
            // Clear dropped the Query section, so only Result survives the round trip.
            Assert.Equal("", reply.GetString("Query", "Verb", ""));
            Assert.Equal(0, reply.GetInt("Result", "Retcode", -1));
            Assert.Equal(3, reply.GetInt("Result", "PagesCount", -1));
            Assert.Equal(1, reply.GetInt("Result", "ColorPagesCount", -1));
            Assert.Equal(2, reply.GetInt("Result", "GrayPagesCount", -1));
            Assert.Equal(0, reply.GetInt("Result", "AttachmentsCount", -1));
            // Writing the reloaded content again gives identical text.
            Assert.Equal(reply.ToString(), ini.ToString());
        }

        [Fact]
        public void GetInt_NotANumberGivesDefault()
        {
            var ini = new IniFile();
            Assert.True(ini.LoadFromString("[Query]\nTimeout=soon"));
            // "soon" fails int parsing, so the default comes back.
            Assert.Equal(270000, ini.GetInt("Query", "Timeout", 270000));
        }

        [Theory]
        [InlineData("")]
        [InlineData("PagesCount C:\\a.pdf")]
        [InlineData("Verb=PagesCount\n[Query]")]
        [InlineData("[Query]\nVerb=PagesCount\njunk")]
        public void LoadFromString_RejectsNonIniText(string text)
        {
            var ini = new IniFile();
            ini.SetInt("Result", "Retcode", 1);
            // A failed load must also discard what the object held before it.
            Assert.False(ini.LoadFromString(text));
            Assert.Equal("", ini.ToString());
        }

        [Fact]
        public void GetErrorCodeString_KnowsEveryCode()
        {
            var texts = Enum.GetValues(typeof(Const.ERetcode)).Cast<Const.ERetcode>()
                .Select(Func.GetErrorCodeString).ToList();
            Assert.Equal(texts.Count, texts.Distinct().Count());
            Assert.DoesNotContain(texts, t => t.StartsWith("Unknown return code"));
            Assert.StartsWith("Unknown return code", Func.GetErrorCodeString((Const.ERetcode)(-1)));
        }
    }
}
