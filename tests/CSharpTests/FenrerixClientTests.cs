using Fenrerix.Wrappers.MiteNo;
using Xunit;

namespace CSharpTests
{
    public class FenrerixClientTests
    {
        [Fact]
        public void UnreachableGatewayLeavesError()
        {
            var client = new Client { URL = "http://127.0.0.1:1", LocationID = "L1" };
            Assert.Null(client.GetLocationInfo());
        }
    }
}
