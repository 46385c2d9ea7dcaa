using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.License;
using ElvaRia.License.Validator;
using ElvaRiaPackageUtil;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.LicenseValidator
{
    /// <summary>
    /// The local licence validator on a temporary library folder: the library-server database path is
    /// seeded in the (Mono-emulated) registry, so activation.cvlic is looked for beside it. No activation
    /// or licence file that passes is made: the gate's refusals are run, and what lies before or beside it.
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class LicenseValidatorTests : IDisposable
    {
        const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        readonly object _savedDatabasePath;
        readonly string _root = Path.Combine(Path.GetTempPath(), "lv_" + Guid.NewGuid().ToString("N"));
        readonly string _library;

        public LicenseValidatorTests()
        {
            _library = Path.Combine(_root, "Library");
            Directory.CreateDirectory(_library);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(LibraryKey))
            {
                _savedDatabasePath = key.GetValue("DatabasePath");
                key.SetValue("DatabasePath", Path.Combine(_library, "CVDB.mdb"));
            }
        }

        public void Dispose()
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(LibraryKey))
            {
                if (_savedDatabasePath == null) key.DeleteValue("DatabasePath", false); else key.SetValue("DatabasePath", _savedDatabasePath);
            }
            Directory.Delete(_root, true);
        }

        string Activation => Path.Combine(_library, "activation.cvlic");

        static ElvaRiaVideo Library()
        {
            var ds = new ElvaRiaVideo { EnforceConstraints = false };
            var category = ds.CV_Categories.NewCV_CategoriesRow();
            category.ID = 1;
            ds.CV_Categories.AddCV_CategoriesRow(category);
            foreach (var v in new[] { new { ID = 1, Type = 1, Category = 1, Ref = 0L }, new { ID = 2, Type = 2, Category = 1, Ref = 0L },
                new { ID = 3, Type = 1, Category = 9, Ref = 0L }, new { ID = 4, Type = 1, Category = 1, Ref = 4 * 8379L * 3 },
                new { ID = 5, Type = 1, Category = 1, Ref = 5 * 8379L + 1 } })
            {
                var row = ds.CV_Videos.NewCV_VideosRow();
                row.ID = v.ID;
                row.ObjectTypeID = v.Type;
                row.CategoryID = v.Category;
                row.LocationRef = v.Ref;
                row.ItemCode = "CV000" + v.ID;
                ds.CV_Videos.AddCV_VideosRow(row);
            }
            return ds;
        }

        static Exception RunContentValidator(ElvaRiaVideo data, CustomInfo licensee, ILicenceRepository repository, List<string> events)
        {
            Exception aborted = null;
            var validator = new LocalContentValidator { DataSource = data, Licensee = licensee, LicenceRepository = repository };
            validator.ProcessStarted += (s, e) => events.Add("started");
            validator.ProcessAborted += (s, e) => { events.Add("aborted"); aborted = e.Exception; };
            validator.ProcessCompleted += (s, e) => events.Add("completed");
            validator.Run();
            return aborted;
        }

        [Fact]
        public void ContentValidation_StopsAtTheActivationGateWithoutAnActivationFile()
        {
            var events = new List<string>();

            Exception refusal = RunContentValidator(Library(), new CustomInfo(), new LocalLicenceRepository(), events);

            Assert.Equal(new[] { "started", "aborted" }, events);
            Assert.IsType<LicenseException>(refusal);
            Assert.StartsWith("Could not find the activation data.", refusal.Message);
            Assert.IsType<FileNotFoundException>(refusal.InnerException);
        }

        [Theory]
        [InlineData("<licenses xmlns=\"urn:elvaria-com-au:license\" checksum=\"0123456789ABCDEF0123456789ABCDEF\"><custom key=\"0000ABCD\" /></licenses>", "The activation data is not valid.", typeof(LicenseException))]
        [InlineData("this is no licence file", "The activation data is corrupted.", typeof(System.Xml.XmlException))]
        public void ContentValidation_RefusesAnActivationFileThatDoesNotLoad(string content, string message, Type inner)
        {
            File.WriteAllText(Activation, content);

            Exception refusal = RunContentValidator(Library(), new CustomInfo(), new LocalLicenceRepository(), new List<string>());

            Assert.IsType<LicenseException>(refusal);
            Assert.StartsWith(message, refusal.Message);
            Assert.IsType(inner, refusal.InnerException);
        }

        [Fact]
        public void Validators_WantTheirInputsBeforeTheGate()
        {
            var repository = new LocalLicenceRepository();
            var product = new LocalProductValidator { LicenceRepository = repository };
            Exception productRefusal = null;
            product.ProcessAborted += (s, e) => productRefusal = e.Exception;
            product.Run();

            Assert.Contains("No library data", RunContentValidator(null, new CustomInfo(), repository, new List<string>()).Message);
            Assert.Contains("No licensee", RunContentValidator(Library(), null, repository, new List<string>()).Message);
            Assert.Contains("No licence repository", RunContentValidator(Library(), new CustomInfo(), null, new List<string>()).Message);
            Assert.IsType<ArgumentException>(productRefusal);
            Assert.Contains("No licensee", productRefusal.Message);
        }

        [Fact]
        public void ProductValidation_StopsAtTheActivationGate()
        {
            var validator = new LocalProductValidator { Licensee = new CustomInfo(), LicenceRepository = new LocalLicenceRepository() };
            ProductValidationEventArgs aborted = null;
            bool completed = false;
            validator.ProcessAborted += (s, e) => aborted = e;
            validator.ProcessCompleted += (s, e) => completed = true;

            validator.Run();

            Assert.False(completed);
            Assert.IsType<LicenseException>(aborted.Exception);
            Assert.Null(aborted.Results);
        }

        [Fact]
        public void GetLicensedRecordList_LeavesOutOtherTypesRecordsWithoutCategoryAndLicensedRecords()
        {
            Assert.Equal(new[] { 1, 5 }, LocalLicenceRepository.GetLicensedRecordList(Library()).Select(r => r.ID));
        }

        [Fact]
        public void LicenceExpired_WithoutLicenceOrPastItsDate()
        {
            Assert.True(new ContentValidationResult().LicenceExpired);
            Assert.True(new ContentValidationResult { Licence = new ContentLicense { ExpireDate = DateTime.Now.AddDays(-1) } }.LicenceExpired);
            Assert.True(new ProductValidationResult().LicenceExpired);
            Assert.True(new ProductValidationResult { Licence = new ProductLicense { ExpireDate = DateTime.Now.AddDays(-1) } }.LicenceExpired);
        }

        [Fact]
        public void LicenceRepository_ListsTheLicenceFilesAndSortsOutTheOnesThatDoNotLoad()
        {
            string contentLicences = Path.Combine(_library, "Licences", "Content Licences");
            Directory.CreateDirectory(Path.Combine(contentLicences, "Primary"));
            File.WriteAllText(Activation, "<licenses checksum=\"00\" />");
            File.WriteAllText(Path.Combine(contentLicences, "primary.cvlic"), "not xml");
            File.WriteAllText(Path.Combine(contentLicences, "notes.txt"), "not a licence");
            var repository = new LocalLicenceRepository();

            List<ActivateData> loaded = repository.GetActivationData().ToList();

            Assert.Equal(new[] { "activation.cvlic", "primary.cvlic" }, repository.GetFullLicenceFileList().Select(Path.GetFileName).OrderBy(n => n));
            Assert.Empty(loaded);
            Assert.Equal(new[] { "primary.cvlic" }, repository.CorruptedLicenceFiles.Select(Path.GetFileName));
            Assert.Equal(new[] { Path.GetFullPath(Activation) }, repository.InvalidLicenceFiles);
        }

        [Fact]
        public void ContentLicenser_WantsALicenceKey()
        {
            Assert.Throws<ArgumentException>(() => LocalContentLicenser.LicenseContent("", Library()).ToList());
            Assert.False(LocalContentLicenser.IsOldLicenceValid(null, 3, 0, null));
            Assert.False(LocalContentLicenser.IsOldLicenceValid("", 3, 9138L * 3, "1234"));
        }
    }
}
