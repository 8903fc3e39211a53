/*
 * Tests ProgramConfiguration and TemplateConfiguration against configuration files that
 * WriteConfiguration writes into the base folder. Before each test, the constructor points the
 * configuration path at that folder. Each test uses its own program ID, so the file one test
 * writes does not change what another test reads.
 */
using System;
using System.IO;
using Xunit;

namespace BRIDATOR.Configuration.Tests
{
    public class ConfigurationTests
    {
        // As the driver does (015 ITSSchemeHandlerFactory): the program's configuration files sit in the base folder.
        public ConfigurationTests()
        {
            // PROGRAM_CONFIGURATION_PATH is static, so this setting holds for every test in the
            // process; it is set before any lookup in the test runs.
            ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;
        }

        static void WriteConfiguration(long programId, string body)
        {
            // For ID 5 this writes configuration_5.inc with Program "prog5"; the Program text is
            // what templates later get in place of %program%.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configuration_" + programId + ".inc"),
                "<configuration><Program>prog" + programId + "</Program>" + body + "</configuration>");
        }

        [Fact]
        public void ProgramSettingIsReadFromTheProgramsConfigurationFile()
        {
            WriteConfiguration(5, "<VELTADOR><ForcedTestOptions>7</ForcedTestOptions></VELTADOR>");
            Assert.Equal("7", ProgramConfiguration.GetProgramConfiguration(5, "ForcedTestOptions", true));
            // A missing setting gives empty text when the third argument is true and throws a
            // plain Exception when it is false.
            Assert.Equal("", ProgramConfiguration.GetProgramConfiguration(5, "MetaIE", true));
            Assert.Throws<Exception>(() => ProgramConfiguration.GetProgramConfiguration(5, "MetaIE", false));
        }

        [Fact]
        public void FormAndPlatformSettingOverridesTheProgramSetting()
        {
            WriteConfiguration(6, "<VELTADOR><HtmlStrict>0</HtmlStrict><Tests><Test Name='C1'><Forms>" +
                "<Form Names='F0,F1'><HtmlStrict Platform='Mac'>2</HtmlStrict><HtmlStrict Platform='Win'>1</HtmlStrict></Form>" +
                "</Forms></Test></Tests></VELTADOR>");
            // F1 is named in Names='F0,F1' and the platform is Win, so the form's Win value 1 wins
            // over the program-level 0; F2 is in no form list, so the lookup falls back to 0.
            Assert.Equal("1", ProgramConfiguration.GetProgramConfiguration(6, "HtmlStrict", true, "C1", "F1", "Win"));
            Assert.Equal("0", ProgramConfiguration.GetProgramConfiguration(6, "HtmlStrict", true, "C1", "F2", "Win"));
        }

        [Fact]
        public void FrameworkTemplateIsBuiltFromTheProgramsTemplateFiles()
        {
            WriteConfiguration(7, "<Framework Type='Main' Filename='frame.inc'>" +
                "<Component Variable='%head%' Value='H' /><Component Variable='%body%' Filename='body.inc' /></Framework>");
            // Template files are read from templates/prog7 relative to the current directory, so
            // that folder is created here.
            string folder = Path.GetFullPath(Path.Combine("templates", "prog7"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "frame.inc"), "<html>%head%|%body%|%page%</html>");
            File.WriteAllText(Path.Combine(folder, "body.inc"), "%program% body");

            string template = TemplateConfiguration.GetFrameworkTemplate(7, "Main");

            // %head% is filled from its Value, and %body% from body.inc with %program% replaced by
            // prog7; %page% has no component and stays. A trailing HTML comment follows, and the
            // test does not fix its text.
            Assert.StartsWith("<html>H|prog7 body|%page%</html><!--", template);
        }
    }
}
