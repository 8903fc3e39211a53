/*
 * Holds two public string fields with no behaviour; the constructor sets nothing.
 */
namespace FACETS
{
    public class UserData
    {
        public string mhClient;
        public string mhPwd;

        public UserData()
        {
            
        }

    }
}
