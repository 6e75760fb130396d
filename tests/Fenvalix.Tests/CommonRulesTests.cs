using Fenvalix.Common;
using Xunit;

namespace Fenvalix.Tests
{
    public class CommonRulesTests
    {
        [Fact]
        public void EarlyCensusIsKnownByItsTemplateCode()
        {
            Assert.True(CensusHelpers.IsEarlyCensus(50922030587953652));
            Assert.False(CensusHelpers.IsEarlyCensus(50922030587953653));
        }
    }
}
