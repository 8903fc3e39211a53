namespace BRIDATOR.BrowserInformation
{
    /// <summary>
    /// The location of an IP address as read from the location database; Success stays true
    /// unless the lookup fails.
    /// </summary>
    public class GeoInfo
    {
        public string City;
        public string RegionCode;
        public string RegionName;
        public string CountryCode;
        public string CountryName;
        public string ContinentCode;
        public string ContinentName;
        public string Zipcode;
        public bool Success = true;
    }
}
