using SRWebview;
using Xunit;

namespace SRWebview.Tests
{
    public class ProductTypeTests
    {
        [Fact]
        public void ListedCodeInAnotherCaseMapsToItsCodeAndIcon()
        {
            Assert.Equal(PRODUCT_TYPE.RMRD, PRODUCT_TYPE.Parse("rmrd00"));
            Assert.Equal("pack://application:,,,/Resources/IRISServ_RMM.ico", PRODUCT_TYPE.ToIconPath("rmrd00"));
        }

        [Fact]
        public void UnlistedCodeFallsBackToStb()
        {
            Assert.Equal(PRODUCT_TYPE.STB, PRODUCT_TYPE.Parse("XYZ99"));
            Assert.Equal("pack://application:,,,/Resources/IRISServ_Biz.ico", PRODUCT_TYPE.ToIconPath("XYZ99"));
        }
    }
}
