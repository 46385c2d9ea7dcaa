/*
 * Holds a video's width, height, length, checksum and extension; the checksum keys its cache
 * record.
 */
namespace ElvaRia.Upload.Components.Controller.Database {
    public class VideoFileInfo {
        public int Width { get; set; }
        public int Height { get; set; }
        public long Length { get; set; }
        public string Checksum { get; set; }
        public string Extension { get; set; }
    }
}
