using System.IO;
using System.Security.Cryptography;
using System.Text;
using ElvaRiaPackageUtil;

namespace ElvaRia.Tests.ExchangeComponents
{
    /// <summary>Writes a one-chapter .clk package in ClkFormat's layout (signature, header length, header, data).</summary>
    internal static class ClkFile
    {
        public static string Write(string path, string title, byte[] chapter)
        {
            string checksum;
            using (var md5 = MD5.Create())
                checksum = System.BitConverter.ToString(md5.ComputeHash(chapter)).Replace("-", "");
            string header = "<ClkPackage Title=\"" + title + "\" Package_Type=\"1\"><Chapter Number=\"1\" Title=\"One\" Extension=\".mp4\" Time=\"60\" Location=\"{L}\" Size=\""
                + chapter.Length + "\" Checksum=\"" + checksum + "\" /></ClkPackage>";
            int length = Encoding.UTF8.GetByteCount(header.Replace("{L}", "0000000000"));
            header = header.Replace("{L}", (8 + length).ToString("D10"));
            using (var writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write(Encoding.ASCII.GetBytes(ClkFormat.Signature));
                writer.Write(length);
                writer.Write(Encoding.UTF8.GetBytes(header));
                writer.Write(chapter);
            }
            return checksum;
        }
    }
}
