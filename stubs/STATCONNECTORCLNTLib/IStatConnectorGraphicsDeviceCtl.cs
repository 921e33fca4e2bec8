// Stand-in for the graphics device control interface of the statistics connector's type library (an outside COM server that can't be had here).
using StatConnectorCommonLib;

namespace STATCONNECTORCLNTLib
{
    public interface IStatConnectorGraphicsDeviceCtl
    {
        uint BackColor { get; set; }
        uint BorderColor { get; set; }
        uint FillColor { get; set; }
        uint ForeColor { get; set; }
        stdole.IFontDisp Font { get; set; }
        string Caption { get; set; }
        ISGFX GetGFX();
    }
}
