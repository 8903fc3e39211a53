/*
 * Checks the UserAgent IP lookups against a small known database. Before each test, the
 * constructor copies geoip-test.mmdb from the test output folder onto the path that UserAgent
 * reads. A known address yields its country, region, city and postal code. An address missing from
 * the data, or text that is not an address, yields empty text.
 */
using System.IO;
using BRIDATOR.BrowserInformation;
using Xunit;

namespace BRIDATOR.BrowserInformation.Tests
{
    public class GeoIPTests
    {
        public GeoIPTests()
        {
            // UserAgent reads the database at this fixed Windows path; here it is relative to the
            // current directory.
            string database = Path.GetFullPath("C:/Web Sites/API/GeoCity/dbip-location.mmdb");
            Directory.CreateDirectory(Path.GetDirectoryName(database));
            // Overwrite is true because xUnit builds a new instance for every test, so from the
            // second test on the target file already exists and File.Copy would otherwise throw.
            File.Copy(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "geoip-test.mmdb"), database, true);
        }

        [Fact]
        public void LooksUpCountryRegionCityAndPostalCode()
        {
            Assert.Equal("GB", UserAgent.GetCountryByIP("81.2.69.160"));
            Assert.Equal("England", UserAgent.GetRegionByIP("81.2.69.160"));
            Assert.Equal("London", UserAgent.GetCityByIP("81.2.69.160"));
            Assert.Equal("SW1A", UserAgent.GetPostalCodeByIP("81.2.69.160"));
        }

        [Fact]
        public void UnknownAddress_GivesEmptyText()
        {
            Assert.Equal("", UserAgent.GetCountryByIP("1.1.1.1"));
            Assert.Equal("", UserAgent.GetCityByIP("not an address"));
        }
    }
}
