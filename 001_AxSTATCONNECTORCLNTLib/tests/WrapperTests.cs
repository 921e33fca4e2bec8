/*
 * Checks both wrapper controls with no control attached. Colours and a font set beforehand come
 * back from the AxHost base. Members that need the control throw InvalidActiveXStateException
 * naming themselves.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using AxSTATCONNECTORCLNTLib;
using Xunit;

namespace AxSTATCONNECTORCLNTLib.Tests
{
    // The controls are created with no ActiveX control attached, as under Mono.
    public class WrapperTests
    {
        [Fact]
        public void ColoursAndFontSetBeforeAttachmentAreReadBackFromTheHost()
        {
            var device = new AxStatConnectorGraphicsDevice();
            var font = new Font(FontFamily.GenericSansSerif, 13f);

            device.BackColor = Color.Navy;
            device.ForeColor = Color.Yellow;
            device.Font = font;

            Assert.Equal(Color.Navy, device.BackColor);
            Assert.Equal(Color.Yellow, device.ForeColor);
            Assert.Equal(font, device.Font);
        }

        [Fact]
        public void MembersThatNeedTheControlThrowNamingTheMember()
        {
            // Neither control is put on a form, so each ocx field stays null and every call below
            // takes the throwing branch.
            var characterDevice = new AxStatConnectorCharacterDevice();
            var graphicsDevice = new AxStatConnectorGraphicsDevice();

            AssertThrowsNaming("WriteString", () => characterDevice.WriteString("x"));
            AssertThrowsNaming("Caption", () => graphicsDevice.Caption = "plot");
            // A bare property read isn't a valid statement, so the getter is assigned to a discard
            // local inside the lambda.
            AssertThrowsNaming("BorderColor", () => { var c = graphicsDevice.BorderColor; });
            AssertThrowsNaming("GetGFX", () => graphicsDevice.GetGFX());
        }

        private static void AssertThrowsNaming(string member, Action call)
        {
            var ex = Assert.Throws<AxHost.InvalidActiveXStateException>(call);
            // The member name is given to the exception's constructor, so it is looked for in
            // ToString, which includes the message.
            Assert.Contains(member, ex.ToString());
        }
    }
}
