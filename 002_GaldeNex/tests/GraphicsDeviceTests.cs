using System;
using Xunit;

namespace GaldeNex.Tests
{
    public class GraphicsDeviceTests
    {
        // There is no COM under Mono: creating the device through its coclass interface reaches
        // COM activation of GraphicsDeviceClass, which needs ole32.
        [Fact]
        public void CreatingTheDeviceActivatesItsCoclassThroughCom()
        {
            var ex = Assert.Throws<DllNotFoundException>(() => new GraphicsDevice());
            Assert.Contains("ole32", ex.Message);
        }
    }
}
