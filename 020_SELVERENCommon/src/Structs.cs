/*
 * Value layouts passed to native calls: BlendFunction holds the four blend bytes for AlphaBlend,
 * and MsgQOptions configures a queue for CreateMsgQueue.
 */
namespace SELVEREN.Common
{
    internal struct BlendFunction
    {
        public byte BlendOp;
        public byte BlendFlags;
        public byte SourceConstantAlpha;
        public byte AlphaFormat;
    }

    internal struct MsgQOptions
    {
        public uint dwSize;
        public uint dwFlags;
        public uint dwMaxMessages;
        public uint cbMaxMessage;
        public bool bReadAccess;
    }
}
