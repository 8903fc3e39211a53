/*
 * Checks that FACETSWrapper, pointed at a FacetsService running inside the test, returns one
 * "dimension,value" pair per dimension and passes the candidate id through to the service.
 */
using Facets.StandIn;
using FACETS;
using Xunit;

namespace FACETS.Tests
{
    public class FACETSWrapperTests
    {
        [Fact]
        public void CalculateStaticScore_ReturnsThetaPerDimension()
        {
            using (FacetsService service = new FacetsService("client-7", "secret"))
            {
                FACETSWrapper wrapper = new FACETSWrapper(service.EndPointUri, "client-7", "secret");

                string scores = wrapper.CalculateStaticScore("T100", "fra", "cand 42", "A=1,A=0,B=-1.2");

                // A's two inputs, 1 and 0, are expected back as 0.5, and B's single -1.2
                // unchanged.
                Assert.Equal("A,0.5;B,-1.2", scores);
                Assert.Equal("cand 42", service.CandidateId);
            }
        }
    }
}
