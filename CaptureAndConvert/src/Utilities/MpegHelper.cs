using System;
using System.IO;

namespace CaptureAndConvert.Utilities
{
    /// <summary>Tells MPEG files (program stream pack headers or transport stream packets) by their first bytes.</summary>
    public static class MpegHelper
    {
        private const int TS_PACKET_SIZE = 188;
        private const byte TS_SYNC_BYTE = 0x47;
        private const int TS_PACKETS_TO_CHECK = 3;

        public static bool IsMpegFile(string path)
        {
            if (String.IsNullOrEmpty(path) || !File.Exists(path))
                return false;
            byte[] header = new byte[TS_PACKET_SIZE * TS_PACKETS_TO_CHECK];
            int read;
            using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                read = fs.Read(header, 0, header.Length);
            }
            // MPEG program stream: pack start code 00 00 01 BA.
            if (read >= 4 && header[0] == 0 && header[1] == 0 && header[2] == 1 && header[3] == 0xBA)
                return true;
            // MPEG transport stream: a sync byte at the start of every 188-byte packet.
            if (read < TS_PACKET_SIZE + 1)
                return false;
            for (int offset = 0; offset < read; offset += TS_PACKET_SIZE)
            {
                if (header[offset] != TS_SYNC_BYTE)
                    return false;
            }
            return true;
        }
    }
}
