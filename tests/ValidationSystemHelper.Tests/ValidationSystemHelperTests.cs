using Evsator.PIVCheckAPI;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Xunit;

namespace ValidationSystemHelper.Tests
{
    public class ValidationSystemHelperTests
    {
        [Fact]
        public void CreateObjectFindsTheHelperAndGetSystemIdReturnsTheApisSystemId()
        {
            // 008: CStr(CreateObject("ValidationSystemHelper.cValidationSystemHelper").getSystemId())
            object helper = Interaction.CreateObject("ValidationSystemHelper.cValidationSystemHelper");
            object id = NewLateBinding.LateGet(helper, null, "getSystemId", new object[0], null, null, null);
            Assert.Equal(PIVCheckAPICore.SystemID, id);
            Assert.NotEqual("", id);
        }
    }
}
