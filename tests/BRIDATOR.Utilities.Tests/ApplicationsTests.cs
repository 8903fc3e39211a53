/*
 * Registers an application name through Applications.Register against a SqlServer test database
 * whose APPS_RegisterApplication procedure returns a two-row table. The test expects 42, the ID on
 * the VELTADOR row and not the first row's ID.
 */
using System.Data;
using BRIDATOR.Utilities;
using Xunit;

namespace BRIDATOR.Utilities.Tests
{
    public class ApplicationsTests
    {
        [Fact]
        public void Register_ReturnsTheIdTheDatabaseGives()
        {
            DataTable applications = new DataTable();
            applications.Columns.Add("ApplicationName", typeof(string));
            applications.Columns.Add("ApplicationID", typeof(long));
            applications.Rows.Add("OBVOTIX", 3L);
            applications.Rows.Add("VELTADOR", 42L);

            using (SqlServer.StandIn.SqlServer database = new SqlServer.StandIn.SqlServer())
            {
                database.AddProcedure("dbo.APPS_RegisterApplication", applications);

                Assert.Equal(42L, Applications.Register("VELTADOR", database.ConnectionString));
            }
        }
    }
}
