using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using Xunit;

namespace CSharpTests
{
    public class CardConnectPluginTests
    {
        [Fact]
        public void TestCredentialsPassForTheMerchantAndFailForABadPassword()
        {
            string good = Host.CardConnectCenter("CCGOOD");
            string bad = Host.CardConnectCenter("CCBAD", "wrong");
            Assert.Contains(Host.Plugin(good).ExportSettings(), s => s.DetailID == "CardConURL");
            Host.Plugin(good).TestCredentials(Host.Settings(good));
            Assert.ThrowsAny<System.Exception>(() => Host.Plugin(bad).TestCredentials(Host.Settings(bad)));
        }
    }
}
