using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using Evsator.SecureStorage;
using Xunit;

namespace EvsatorSecureStorage.Tests
{
    public class ContainerTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "ss-tests-" + Guid.NewGuid().ToString("N"));
        private readonly string _keyFile;

        public ContainerTests()
        {
            Directory.CreateDirectory(_dir);
            _keyFile = NewKeyFile("main.key");
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        private string NewKeyFile(string name)
        {
            var path = Path.Combine(_dir, name);
            File.WriteAllBytes(path, new CryptoProvider().ToByteArray(false));
            return path;
        }

        private string Path2(string name)
        {
            return Path.Combine(_dir, name);
        }

        [Fact]
        public void ManyObjectsSurviveReopen()
        {
            var file = Path2("many.bin");
            var rand = new Random(1);
            var blobs = Enumerable.Range(0, 100).Select(i => { var b = new byte[rand.Next(1, 10000)]; rand.NextBytes(b); return b; }).ToArray();
            using (var c = ObjectContainer.Create(file, _keyFile, 200, false))
            {
                for (int i = 0; i < blobs.Length; i++)
                {
                    Assert.True(c.StoreObject("obj" + i, blobs[i]));
                }
                Assert.True(c.StoreObject("text", "héllo"));
            }
            // a copy under a new path is opened with the key from the key file, not a cached one
            var copy = Path2("many-copy.bin");
            File.Copy(file, copy);
            using (var c = ObjectContainer.Open(copy, _keyFile))
            {
                for (int i = 0; i < blobs.Length; i++)
                {
                    Assert.Equal(blobs[i], c.RetrieveBinaryObject("OBJ" + i));
                }
                Assert.Equal("héllo", c.RetrieveStringObject("text"));
                Assert.Equal(ObjectType.Text, c.GetContainerDirectory()["text"].Type);
                Assert.False(c.StoreObject("text", "other", false));
            }
            // the data is not in the file in clear
            Assert.DoesNotContain("héllo", System.Text.Encoding.UTF8.GetString(File.ReadAllBytes(file)));
        }

        [Fact]
        public void DeletedSpaceIsReused()
        {
            var file = Path2("reuse.bin");
            using (var c = ObjectContainer.Create(file, _keyFile, 32, false))
            {
                c.StoreObject("a", new byte[3 * 4096]);
                c.StoreObject("b", new byte[100]);
                long length = new FileInfo(file).Length;
                var firstBlock = c.GetContainerDirectory()["a"].InitialBlock;
                c.RemoveObject("a", PredicateOperation.Equal);
                Assert.Null(c.RetrieveBinaryObject("a"));
                var data = Enumerable.Range(0, 5000).Select(i => (byte)i).ToArray();
                c.StoreObject("c", data);
                Assert.Equal(firstBlock, c.GetContainerDirectory()["c"].InitialBlock);
                Assert.Equal(length, new FileInfo(file).Length);
                Assert.Equal(data, c.RetrieveBinaryObject("c"));
                // growing an object past its pages moves it and keeps its contents
                var big = Enumerable.Range(0, 20000).Select(i => (byte)(i * 7)).ToArray();
                c.StoreObject("b", big);
                Assert.Equal(big, c.RetrieveBinaryObject("b"));
            }
        }

        [Fact]
        public void RenameAndPredicateSearch()
        {
            var file = Path2("names.bin");
            using (var c = ObjectContainer.Create(file, _keyFile, 32, false))
            {
                foreach (var n in new[] { "audit.1", "audit.2", "config.x", "user.audit" })
                {
                    c.StoreObject(n, n);
                }
                Assert.True(c.RenameObject("config.x", "config.y"));
                Assert.False(c.RenameObject("missing", "z"));
                // a name that another object holds, in any case, is not taken over
                Assert.False(c.RenameObject("audit.1", "AUDIT.2"));
                Assert.Equal("config.x", c.RetrieveStringObject("config.y"));
                Assert.Null(c.RetrieveStringObject("config.x"));

                Assert.Equal(new[] { "audit.1", "audit.2" }, c.GetContainerDirectory("AUDIT.", PredicateOperation.StartsWith).Keys.OrderBy(k => k));
                Assert.Equal(new[] { "user.audit" }, c.GetContainerDirectory("audit", PredicateOperation.EndsWith).Keys);
                Assert.Equal(3, c.GetContainerDirectory("audit", PredicateOperation.Has).Count);
                Assert.Equal(3, c.GetContainerDirectory("config.y", PredicateOperation.NotEqual).Count);
                c.RemoveObject("audit", PredicateOperation.Has);
                Assert.Equal(new[] { "config.y" }, c.GetContainerDirectory().Keys);
                // NotEqual, as every other lookup, ignores case
                Assert.Empty(c.GetContainerDirectory("CONFIG.Y", PredicateOperation.NotEqual));
                c.RemoveObject("CONFIG.Y", PredicateOperation.NotEqual);
                Assert.Equal(new[] { "config.y" }, c.GetContainerDirectory().Keys);
            }
        }

        [Fact]
        public void WrongKeyIsRefused()
        {
            var file = Path2("key.bin");
            using (var c = ObjectContainer.Create(file, _keyFile, 32, false))
            {
                c.StoreObject("secret", "value");
            }
            var copy = Path2("copy.bin");
            File.Copy(file, copy);
            Assert.ThrowsAny<CryptographicException>(() => ObjectContainer.Open(copy, NewKeyFile("other.key")));
            File.WriteAllBytes(Path2("notacontainer.bin"), new byte[8192]);
            Assert.Throws<ApplicationException>(() => ObjectContainer.Open(Path2("notacontainer.bin"), _keyFile));
        }
    }
}
