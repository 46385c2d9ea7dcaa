/*
 * An index-file page maps file ids straight to slots. The page with chain index i holds ids i *
 * maxFiles up to (i + 1) * maxFiles - 1, and slot = id % maxFiles. In memory a free slot is null;
 * on disk it holds the OpfsIndexFile.Empty sentinel, and every slot is written so the layout stays
 * fixed. With a 4096 block, 203 files fit, so file 450 lives in page 2 at slot 44.
 */
using System;
using System.IO;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public class OpfsIndexFilePage : OpfsLinkedPage
    {
        public const int HeaderLength = 32;
        //(block size - header) / file size 
        private readonly int _maxFiles;
        private OpfsIndexFile[] Files { get; set; }
        public bool IsFull => FileCount == _maxFiles;
        public ushort FileCount { get; set; }

        public override int PageSize { get; }

        public OpfsIndexFilePage(ushort index, uint pageId, int blockSize) : base(index, pageId)
        {
            PageSize = blockSize;
            _maxFiles = GetMaxFilesPerPage(blockSize);
            Files = new OpfsIndexFile[_maxFiles];
        }
        
        /// <summary>
        /// Test with HasFile first. This reads the slot's FileId directly and throws OpfsException
        /// when another id is there.
        /// </summary>
        public OpfsIndexFile GetFile(uint fileId)
        {
            var file = Files[GetFileIndex(fileId)];
            if (file.FileId != fileId)
                throw new OpfsException("FileId does not match");
            return file;
        }
        
        /// <summary>
        /// True when the file id's slot holds that file (a free slot is null).
        /// </summary>
        public bool HasFile(uint fileId) => Files[GetFileIndex(fileId)]?.FileId == fileId;

        /// <summary>
        /// Does not check that the slot held fileId before lowering FileCount. Confirm with HasFile
        /// first.
        /// </summary>
        public void ClearFile(uint fileId)
        {
            Files[GetFileIndex(fileId)] = null;
            FileCount--;
        }

        public OpfsIndexFile CreateFile(uint fileId)
        {
            if (IsFull) throw new OpfsException("Too many files");
            // The id must belong to this page: 450 / 203 = 2, so only the page with Index 2
            // accepts it. Size starts at 0.
            if (fileId / _maxFiles != Index) throw new OpfsException("File is being created in the wrong page");
            
            var file = new OpfsIndexFile
            {
                FileId = fileId,
                Page = this
            };
            Files[GetFileIndex(fileId)] = file;
            
            FileCount++;
            return file;
        }

        public override byte[] GetBytes()
        {
            var bytes = new byte[PageSize];
            var writer = new ByteWriter(bytes);
            
            writer.Write(Constants.MagicNumbers.OpfsIndexFilePage);
            writer.Write(Index);
            writer.Write(PageId);
            
            writer.Write(Left.GetBytes());
            writer.Write(Right.GetBytes());

            // FileCount is stored, not recomputed from the slots when loading.
            writer.Write(FileCount);
            writer.Seek(HeaderLength, SeekOrigin.Begin);
            // All slots are written, so 4096-byte pages take 32 + 203 * 20 = 4092 bytes.
            WriteFiles(writer, Files);

            return bytes;
        }
        
        public static int GetMaxFilesPerPage(int blockSize)
        {
            return (blockSize - HeaderLength) / OpfsIndexFile.Length;
        }
        
        public static OpfsIndexFilePage Create(byte[] bytes, int blockSize)
        {
            var reader = new ByteReader(bytes);
            var type = reader.ReadUInt32();
            if (type != Constants.MagicNumbers.OpfsIndexFilePage)
                throw new OpfsException("Invalid Block Header in OpfsIndexFilePage");

            var page = new OpfsIndexFilePage(reader.ReadUInt16(), reader.ReadUInt32(), blockSize)
            {
                Left = new PageIndex(reader.ReadBytes(6)),
                Right = new PageIndex(reader.ReadBytes(6)),

                FileCount = reader.ReadUInt16()
            };

            reader.Seek(HeaderLength, SeekOrigin.Begin);
            
            page.Files = ReadFiles(reader, page);
            
            return page;
        }

        /// <summary>
        /// Reads every slot at 20 bytes each. Sentinel slots stay null, so HasFile reports them
        /// free.
        /// </summary>
        private static OpfsIndexFile[] ReadFiles(ByteReader reader, OpfsIndexFilePage page)
        {
            var maxFiles = page._maxFiles;
            var files = new OpfsIndexFile[maxFiles];
            for (var i = 0; i < maxFiles; i++)
            {
                var file = OpfsIndexFile.Create(reader.ReadBytes(20));
                if (!file.IsEmpty)
                {
                    file.Page = page;
                    files[i] = file;
                }
            }
            
            return files;
        }
        
        private static void WriteFiles(ByteWriter writer, OpfsIndexFile[] files)
        {
            var emptyArray = OpfsIndexFile.Empty.GetBytes();

            for (var i = 0; i < files.Length; i++)
            {
                var file = files[i];
                if (file != null)
                {
                    writer.Write(file.GetBytes());
                }
                else
                {
                    writer.Write(emptyArray);
                }
            }
        }

        /// <summary>
        /// Converts a <paramref name="fileId"></paramref> to the index within this page
        /// </summary>
        /// <param name="fileId">File Id</param>
        private int GetFileIndex(uint fileId)
        {
            // Example: with 203 slots, id 450 gives 450 % 203 = 44.
            return (int)(fileId % _maxFiles);
        }
    }
}
