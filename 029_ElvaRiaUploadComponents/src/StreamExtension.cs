/*
 * Stream copying helpers. Two single-byte loops stop at end of stream or at a requested count.
 * SaveToFile copies a whole stream into a newly created file in 1 KB chunks, tolerating a limited
 * number of zero-byte reads.
 */
namespace ElvaRia.Upload.Components {
    using System.IO;

    public static class StreamExtension {
        private const int BUFFER_SIZE = 1024;
        private const int MAX_READ_TRY = 5;

        /// <summary>
        /// Stores bytes one ReadByte at a time and returns how many were stored; this is fewer than
        /// count only at end of stream. A count of zero or less returns -1, not 0.
        /// </summary>
        public static int ReadByByte(this Stream source, byte[] buffer, int offset, int count) {
            if (count <= 0) {
                return -1;
            }

            int newOffset = offset;
            int bytesRead = 0;
            while (bytesRead < count) {
                int byteRead = source.ReadByte();
                if (byteRead < 0) {
                    break;
                }

                bytesRead++;
                buffer[newOffset] = (byte)byteRead;
                newOffset++;
            }

            return bytesRead;
        }

        /// <summary>
        /// Copies up to length bytes and returns the number copied; with length 10 and 4 bytes left
        /// in source, it returns 4.
        /// </summary>
        public static long WriteByByte(this Stream source, Stream destination, long length) {
            if (length <= 0) {
                return 0;
            }

            long written = 0;
            int byteRead = -1;
            for (; written < length; written++) {
                byteRead = source.ReadByte();
                if (byteRead < 0) {
                    break;
                }

                destination.WriteByte((byte)byteRead);
            }

            return written;
        }

        public static void SaveToFile(this Stream source, string filePath) {
            using (var fs = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)) {
                int bytesRead = 0;
                // readTry is never reset, so the five retries form one budget for the whole copy.
                // Once the budget is spent, a zero-byte read gets only one more Read before the
                // copy ends.
                int readTry = 0;
                byte[] buffer = new byte[BUFFER_SIZE];
                bytesRead = source.Read(buffer, 0, BUFFER_SIZE);
                while (bytesRead == 0) {
                    bytesRead = source.Read(buffer, 0, BUFFER_SIZE);
                    readTry++;
                    if (readTry >= MAX_READ_TRY) {
                        break;
                    }
                }

                while (bytesRead > 0) {
                    fs.Write(buffer, 0, bytesRead);
                    bytesRead = source.Read(buffer, 0, BUFFER_SIZE);
                    while (bytesRead == 0) {
                        bytesRead = source.Read(buffer, 0, BUFFER_SIZE);
                        readTry++;
                        if (readTry >= MAX_READ_TRY) {
                            break;
                        }
                    }
                }
            }
        }
    }
}
