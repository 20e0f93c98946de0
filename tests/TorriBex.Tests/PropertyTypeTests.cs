using System.Globalization;
using System.Threading;
using TorriBex.Data;
using Xunit;

namespace TorriBex.Tests
{
    public class PropertyTypeTests
    {
        [Fact]
        public void FilePathTypesWithAndWithoutMimeListStayApart()
        {
            var images = (FilePathPropertyType)DevicePropertyType.Parse("FilePath(.png,.jpeg)");
            var any = (FilePathPropertyType)DevicePropertyType.Parse("FilePath");

            Assert.Equal(new[] { ".png", ".jpeg" }, images.MimeTypes);
            Assert.Empty(any.MimeTypes);
        }

        [Fact]
        public void DecimalTypeStringsReadTheSameUnderACommaDecimalCulture()
        {
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                var list = (ListPropertyType)DevicePropertyType.Parse("List(1,2.5,4)");
                var real = (RealPropertyType)DevicePropertyType.Parse("Real(0.5,10)");

                Assert.Equal(new[] { 1m, 2.5m, 4m }, list.Values);
                Assert.Equal(list.Values, ListPropertyType.Parse(list.ToString()).Values);
                Assert.Equal(0.5m, real.Min);
                Assert.Equal(real.Min, RealPropertyType.Parse(real.ToString()).Min);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
