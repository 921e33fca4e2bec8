/*
 * Builds both wrapper controls, then sets and prints the graphics device's colours and font. It
 * prints the error, instead of stopping, when a call that needs the attached control fails or when
 * GaldeNex coclass activation fails.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using AxSTATCONNECTORCLNTLib;

namespace Example
{
    // Uses both libraries as a Windows Forms program would; the controls are created but never shown.
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            var characterDevice = new AxStatConnectorCharacterDevice();
            var graphicsDevice = new AxStatConnectorGraphicsDevice();

            graphicsDevice.BackColor = Color.Navy;
            graphicsDevice.ForeColor = Color.Yellow;
            graphicsDevice.Font = new Font(FontFamily.GenericMonospace, 11f);
            // With no control attached, these reads come from the host, which keeps the values set
            // just above.
            Console.WriteLine("BackColor: " + graphicsDevice.BackColor);
            Console.WriteLine("ForeColor: " + graphicsDevice.ForeColor);
            Console.WriteLine("Font: " + graphicsDevice.Font);

            try
            {
                characterDevice.WriteString("summary(x)");
            }
            catch (AxHost.InvalidActiveXStateException ex)
            {
                Console.WriteLine("WriteString threw " + ex.GetType().Name + ": " + ex);
            }

            // Catching Exception rather than one type covers whatever activation throws, such as
            // the DllNotFoundException seen where ole32 is absent.
            try
            {
                GaldeNex.GraphicsDevice device = new GaldeNex.GraphicsDevice();
                Console.WriteLine("GraphicsDevice created: " + device);
            }
            catch (Exception ex)
            {
                Console.WriteLine("GraphicsDevice can't be activated: " + ex.GetType().Name + ": " + ex.Message);
            }
        }
    }
}
