/*
 * Tests SafetyGUI's catalog and project model against the catalog in SafetyGUI's build output. It
 * covers schema-checked loading, lookup by module code and version, defaults and validation into a
 * safe image, logged validation errors, opening a project whose module is missing, and taking
 * values from an uploaded image. The constructor creates a temporary folder, loads the catalog
 * with a FakeMainForm that records every log message, and finds SM100 1.2 in it; Dispose deletes
 * the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using SafetyGUI;
using Xunit;

public class SafetyDocumentTests : IDisposable
{
    // bin/<Configuration> of SafetyGUI's build, this build's configuration; MainForm finds the catalog at <exe folder>/../Catalog.
    internal static readonly string BinDir = Path.Combine(CsTests.StandIn.Root, "001_SafetyGUI", "src", "bin",
        Path.GetFileName(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))));
    static readonly string CatalogDir = Path.Combine(BinDir, "Catalog");
    /// <summary>
    /// xUnit creates a new instance for each test, so every test gets its own folder.
    /// </summary>
    readonly string _tmp = Path.Combine(Path.GetTempPath(), "SafetyDocumentTests-" + Guid.NewGuid().ToString("N"));
    readonly FakeMainForm _form = new FakeMainForm();
    readonly Catalog _catalog;
    readonly PreConfigFile _sm100;

    public SafetyDocumentTests()
    {
        Directory.CreateDirectory(_tmp);
        _catalog = new Catalog(CatalogDir, _form);
        // The file name is given relative to the catalog folder.
        _sm100 = _catalog.FindByFilename(Path.Combine("SM100", "SM100_1.2.pcf.xml"));
    }

    public void Dispose() => Directory.Delete(_tmp, true);

    class FakeMainForm : IMainForm
    {
        /// <summary>
        /// Keeps each message together with its data, so a test can find the message logged for a
        /// given ParamValue.
        /// </summary>
        public readonly List<(string Msg, object Data)> Logs = new List<(string, object)>();
        public void UpdateTitle(string filename, bool modifiedFlag) { }
        public void Log(string msg, object data = null) => Logs.Add((msg, data));
        public void AddFilenameToMRU(string filename) { }
        public void OnChangeLogEntryAdded() { }
    }

    /// <summary>
    /// Gathers the values of all safety functions in order, keeps those with the name, and takes
    /// match number sub; sub 3 is the fourth. ElementAt throws if there are fewer.
    /// </summary>
    ParamValue Value(Project prj, string name, int sub = 0) =>
        prj.preConfigFile.safetyFunctions.SelectMany(f => prj.GetAllValuesInFunction(f, true)).Where(v => v.Name == name).ElementAt(sub);

    /// <summary>
    /// Saving must be allowed and must succeed; the file is then opened again with the same form
    /// and catalog.
    /// </summary>
    Project SaveAndOpen(Project prj, string name = "plant.scf")
    {
        string file = Path.Combine(_tmp, name);
        Assert.True(prj.CanSave() && prj.Serialize(file));
        return Project.Deserialize(file, _form, _catalog);
    }

    [Fact]
    public void Catalog_LoadsXmlWithSchemaAndSmpc_SkipsBrokenFile()
    {
        foreach (string file in Directory.GetFiles(CatalogDir, "*", SearchOption.AllDirectories))
        {
            // Copies keep their paths relative to the catalog, so the SM100 and SM200 subfolders
            // stay.
            string copy = Path.Combine(_tmp, file.Substring(CatalogDir.Length + 1));
            Directory.CreateDirectory(Path.GetDirectoryName(copy));
            File.Copy(file, copy);
        }
        // Only the schema rejects this version; XmlSerializer alone would take it.
        File.WriteAllText(Path.Combine(_tmp, "Broken.pcf.xml"),
            File.ReadAllText(Path.Combine(_tmp, "SM100", "SM100_1.2.pcf.xml")).Replace("version=\"1.2\"", "version=\"1.x\""));

        var catalog = new Catalog(_tmp, _form);

        // Three files load, and the broken copy is reported by name in a log message instead.
        Assert.Equal(3, catalog.PreConfigFiles.Count);
        Assert.Contains(_form.Logs, l => l.Msg.Contains("Broken.pcf.xml"));
        PreConfigFile xml = catalog.FindByFilename(Path.Combine("SM200", "SM200_2.0.pcf.xml"));
        PreConfigFile smpc = catalog.FindByFilename(Path.Combine("SM200", "SM200_2.0.smpc"));
        // The XML and .smpc forms of SM200 2.0 describe the same module, so their CRCs match.
        Assert.Equal(xml.CRC, smpc.CRC);
        Assert.Equal(12u, smpc.SafeFileSize);
        Assert.Equal(24u, _sm100.SafeFileSize);
        // Offset 11 is the word where the project image stores its CRC, as checked in the next
        // tests.
        Assert.Equal(11, _sm100.CRCObjectOffset);
    }

    [Fact]
    public void Catalog_FindsModuleByCodeAndVersion()
    {
        // The numeric version 0x0102ABCD finds SM100 1.2, so only the upper 16 bits take part in
        // the match.
        Assert.Same(_sm100, _catalog.FindByCodeAndVersion(1001, 0x0102ABCDu));
        Assert.Equal("SM200", _catalog.FindByCodeAndVersion(1002, "2.0").name);
        Assert.Null(_catalog.FindByCodeAndVersion(1001, "1.3"));
        Assert.Null(_catalog.FindByCodeAndVersion(1002, 0x01020000u));
    }

    [Fact]
    public void NewProject_HoldsDefaults_AndValidatesIntoSafeFile()
    {
        var prj = new Project(_form, _sm100);

        // Before validation the CRC is still 0.
        Assert.Equal(0u, prj.GetCRC());
        Assert.Equal(new[] { "True", "100", "Manual" }, prj.GetAllValuesInFunction(_sm100.safetyFunctions[0], true).Select(v => v.Value));
        Assert.Equal("-10", Value(prj, "SLS tolerance").Value);
        Assert.Equal("3", Value(prj, "SLS speed limit", 3).FormattedSubIdx);

        Assert.True(prj.Validate(validateOutput: false));
        uint[] image = prj.GetSafeFileContents();
        // The 24 words are 12 of values with the CRC at 11, then their inverted copy, so word 23
        // is the inverted CRC.
        Assert.Equal(24, image.Length);
        Assert.NotEqual(0u, prj.GetCRC());
        Assert.Equal(prj.GetCRC(), image[11]);
        Assert.Equal(~prj.GetCRC(), image[23]);
        // The default -10 is stored as its two's complement, 0xFFFFFFF6.
        Assert.Equal(unchecked((uint)-10), image[7]);
    }

    [Theory]
    [InlineData("SLS speed limit", "3001", "Current value: 3001. Allowed values: from -3000 to 3000.")]
    [InlineData("STO delay", "1002", "Current value: 1002. Allowed values: from 0 to 1000.")]
    [InlineData("STO restart", "7", "Expected value: Manual, Automatic, Disabled. Current value: 7.")]
    [InlineData("STO delay", "101", "Invalid value for parameter 'STO delay'. Only even values are accepted.")]
    [InlineData("SLS filter", "4", "Invalid value for parameter 'SLS filter'. Only odd values are accepted.")]
    public void Validate_ReportsTheInvalidValue(string name, string value, string expected)
    {
        var prj = new Project(_form, _sm100);
        // For SLS speed limit the third entry is changed; for the other names, the first.
        ParamValue par = Value(prj, name, name == "SLS speed limit" ? 2 : 0);
        par.Value = value;

        Assert.False(prj.Validate(validateOutput: false));
        // Single requires exactly one message tied to the changed value.
        Assert.Contains(expected, _form.Logs.Single(l => l.Data == par).Msg);
        Assert.Equal("Parameters validation failed", _form.Logs.Last().Msg);
        // Building the image of an invalid project throws Crypter's exception instead of returning
        // data.
        Assert.Throws<Crypter.InvalidValueException>(() => prj.GetSafeFileContents());
    }

    [Fact]
    public void Open_FailsWhenTheModuleIsNotInTheCatalog()
    {
        string file = SaveAndOpen(new Project(_form, _sm100)).Filename;
        string otherCatalog = Path.Combine(_tmp, "cat");
        Directory.CreateDirectory(otherCatalog);
        // The other catalog holds only the schema and SM200, so SM100 cannot be found and the
        // message names its file.
        File.Copy(Path.Combine(CatalogDir, "PreConfigFile.xsd"), Path.Combine(otherCatalog, "PreConfigFile.xsd"));
        File.Copy(Path.Combine(CatalogDir, "SM200", "SM200_2.0.pcf.xml"), Path.Combine(otherCatalog, "SM200_2.0.pcf.xml"));

        var e = Assert.Throws<FileNotFoundException>(() => Project.Deserialize(file, _form, new Catalog(otherCatalog, _form)));
        Assert.Contains("SM100_1.2.pcf.xml", e.Message);
    }

    [Fact]
    public void LoadSafeFileValuesFromBuf_TakesUploadedValues_AndRefusesBadImage()
    {
        var source = new Project(_form, _sm100);
        Value(source, "STO delay").Value = "400";
        Value(source, "SLS speed limit", 3).Value = "-1000";
        // The image is taken without an explicit Validate call.
        uint[] image = source.GetSafeFileContents();

        var prj = new Project(_form, _sm100);
        prj.LoadSafeFileValuesFromBuf(image);
        // Loading values marks the project modified.
        Assert.True(prj.ModifiedFlag);
        Assert.Equal("400", Value(prj, "STO delay").Value);
        Assert.Equal("-1000", Value(prj, "SLS speed limit", 3).Value);
        Assert.True(prj.Validate(validateOutput: false));
        Assert.Equal(source.GetCRC(), prj.GetCRC());

        // Word 1 is a value in the first half, and word 13 is its inverted copy (1 + 12). Damaging
        // either one, with the other restored, must be refused.
        image[1] ^= 2;
        Assert.Throws<InvalidOperationException>(() => prj.LoadSafeFileValuesFromBuf(image));
        image[1] ^= 2;
        image[13] ^= 2;
        Assert.Throws<InvalidOperationException>(() => prj.LoadSafeFileValuesFromBuf(image));
    }
}
