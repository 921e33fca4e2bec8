// Stand-in for the character device interface of the statistics connector's type library (an outside COM server that can't be had here).
namespace STATCONNECTORCLNTLib
{
    public interface IStatConnectorCharacterDevice
    {
        void WriteString(string bstrLine);
        void WriteStringLevel(string bstrLine, int lLevel);
        void Clear();
    }
}
