using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCaching
{
    public class OpfsTests
    {
        [Fact]
        public void PagesRoundTripThroughTheirBytes()
        {
            var root = OpfsHeader.Create(OpfsHeader.CreateNew(123456, 16384).GetBytes());
            Assert.Equal((123456ul, 16384, 2u, 1u, 2u), (root.MaxSize, root.DataBlockSize, root.LastUsedBlock, root.FirstBitmapPage, root.FirstFilePage));

            var bitmap = new OpfsBitmapPage(1, 7);
            bitmap.Bitmap.Set(0, true);
            bitmap.Bitmap.Set(OpfsBitmapPage.BitCount - 1, true);
            bitmap.SetLeftPage(new OpfsBitmapPage(0, 1));
            bitmap = OpfsBitmapPage.Create(bitmap.GetBytes());
            Assert.Equal((1, 7u, 1u), (bitmap.Index, bitmap.PageId, bitmap.Left.PageId));
            Assert.True(bitmap.Right.IsEmpty);
            Assert.Equal(1, bitmap.Bitmap.FindFirstClear(0, OpfsBitmapPage.BitCount));
            Assert.True(bitmap.Bitmap.Get(OpfsBitmapPage.BitCount - 1));

            var index = new OpfsIndexFilePage(2, 9, 4096);
            index.CreateFile(2 * 203 + 5).Size = 77;
            index = OpfsIndexFilePage.Create(index.GetBytes(), 4096);
            Assert.Equal(77, index.GetFile(2 * 203 + 5).Size);
            Assert.False(index.HasFile(2 * 203 + 6));
            Assert.Throws<OpfsException>(() => index.CreateFile(5));

            var extents = new OpfsExtentPage(1, 40, 4096);
            extents.CreateExtent(3, 100).BlockCount = 4;
            extents = OpfsExtentPage.Create(extents.GetBytes(), 4096);
            Assert.Equal((3u, 100u, 6u, 103u), (extents.Extents[0].StartObjectBlockIndex, extents.Extents[0].StartBlock, extents.Extents[0].EndObjectBlockIndex, extents.Extents[0].EndBlock));

            var header = new OpfsDataHeader(12) { Length = 5000 };
            header.CreateExtent(header.GetNextDataBlock(), 30);
            header.SetRightPage(header.CreateNextPage(4096));
            header = OpfsDataHeader.Create(header.GetBytes());
            Assert.Equal((12u, 5000L, 2u, 2u), (header.FileId, header.Length, header.TotalDataBlocks, header.Right.PageId));
            Assert.Equal(30u, header.Extents.Single().StartBlock);

            Assert.Throws<OpfsException>(() => OpfsHeader.Create(new byte[4096]));
        }

        [Fact]
        public async Task BlockStoreAddressesBlocksFromItsOffset()
        {
            using (var temp = new TempFolder())
            {
                var file = temp.Combine("sub", "blocks");
                using (var store = new BlockStore(file, 512, FileMode.Create, 100))
                {
                    Assert.Equal(3 * 512 + 100, store.GetBlockPosition(3));
                    var bytes = Enumerable.Repeat((byte)7, 512).ToArray();
                    await store.WriteBlockAsync(3, bytes, 0);
                    Assert.Equal(bytes, await store.ReadBlockAsync(3));
                    Assert.Equal(new byte[512], await store.ReadBlockAsync(9));
                }

                var raw = File.ReadAllBytes(file);
                Assert.Equal(3 * 512 + 100 + 512, raw.Length);
                Assert.Equal(7, raw[3 * 512 + 100]);
                Assert.Equal(0, raw[3 * 512 + 99]);
            }
        }

        [Fact]
        public async Task PageWriterServesDirtyPagesUntilTheyAreWritten()
        {
            using (var temp = new TempFolder())
            using (var store = new BlockStore(temp.Combine("pages"), 512, FileMode.Create))
            {
                var writer = new PageWriter(store);
                var data = Enumerable.Range(0, 512).Select(i => (byte)i).ToArray();
                writer.SetDirty(OpfsDataPage.Create(4, 0, data, 0, 512, 512));

                var buffer = new byte[512];
                Assert.True(writer.TryReadDirtyData(4, typeof(OpfsDataPage), buffer, 512));
                Assert.Equal(data, buffer);
                Assert.False(writer.TryReadDirtyData(4, typeof(OpfsExtentPage), buffer, 512));
                Assert.Equal(0, store.Length);

                await writer.WriteDirty();
                Assert.False(writer.TryReadDirtyData(4, typeof(OpfsDataPage), buffer, 512));
                Assert.Equal(data, await store.ReadBlockAsync(4));
            }
        }

        [Fact]
        public async Task FragmentedFilesChainExtentPagesAndSurviveARemount()
        {
            using (var temp = new TempFolder())
            {
                await Opfs.Create(new CreateOptions { Path = temp.Path, MaxSize = 1000 * 512, BlockSize = 512 }, NullLoggerFactory.Instance);
                var a = FileServer.Content(400 * 512, 1);
                var b = FileServer.Content(400 * 512, 2);
                uint idA, idB;
                using (var fs = await Opfs.Mount(temp.Path, NullLoggerFactory.Instance))
                {
                    idA = await fs.FileCreate();
                    idB = await fs.FileCreate();
                    using (var fileA = await fs.FileOpen(idA, CancellationToken.None))
                    using (var fileB = await fs.FileOpen(idB, CancellationToken.None))
                    {
                        // Written a block at a time in turns, so each block of a file is an extent of its own.
                        for (var i = 0; i < 400; i++)
                        {
                            await fileA.WriteAsync(i * 512, a, i * 512, 512);
                            await fileB.WriteAsync(i * 512, b, i * 512, 512);
                        }
                    }

                    Assert.True(fs.GetStats().BytesUsed > 800 * 512);
                }

                using (var fs = await Opfs.Mount(temp.Path, NullLoggerFactory.Instance))
                {
                    Assert.Equal(2, fs.GetStats().ObjectCount);
                    using (var fileA = await fs.FileOpen(idA, CancellationToken.None))
                    {
                        var read = new byte[a.Length];
                        Assert.Equal(a.Length, await fileA.ReadAsync(0, read, 0, read.Length));
                        Assert.Equal(a, read);
                    }

                    var used = fs.GetStats().BytesUsed;
                    await fs.FileDelete(idB);
                    Assert.False(await fs.FileExists(idB));
                    Assert.True(fs.GetStats().BytesUsed < used - 400 * 512);
                    await Assert.ThrowsAsync<ElvaRia.LocalCache.Caching.Exceptions.FileNotFoundException>(() => fs.FileOpen(idB, CancellationToken.None));
                }
            }
        }
    }
}
