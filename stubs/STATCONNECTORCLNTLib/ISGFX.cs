// Stand-in for the graphics interface of the statistics connector's common type library (an outside COM server that can't be had here).
namespace StatConnectorCommonLib
{
    public interface ISGFX
    {
    }
}
