// Stand-in for DirectShowLib's EventCode values that the graph callbacks report (EC_COMPLETE, EC_STREAMBUFFER_TIMEHOLE).
namespace DirectShowLib
{
    public enum EventCode
    {
        Complete = 0x01,
        StreamBufferTimeHole = 0x0326
    }
}
