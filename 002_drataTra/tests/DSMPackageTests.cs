/*
 * Checks the manifest reader against manifests that WriteDsm builds byte by byte, so each offset
 * and value checked is one the test chose. The tests cover one manifest, a cut-short manifest, the
 * library over all of \Windows and the presence checks, and all of them share the real \Windows
 * folder that the constructor empties first.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

namespace drataTra.Tests
{
    public class DSMPackageTests
    {
        static readonly Guid Zeta = new Guid("11111111-2222-3333-4444-555555555555");
        static readonly Guid Alpha = new Guid("66666666-7777-8888-9999-aaaaaaaaaaaa");
        static readonly Guid Gone = new Guid("bbbbbbbb-cccc-dddd-eeee-ffffffffffff");

        /// <summary>
        /// xUnit makes a new instance for each test, so no .dsm or .dll file from another test is
        /// left behind; the library test's count of 2 depends on this.
        /// </summary>
        public DSMPackageTests()
        {
            Directory.CreateDirectory(@"\Windows");
            foreach (string file in Directory.GetFiles(@"\Windows", "*.dsm").Concat(Directory.GetFiles(@"\Windows", "*.dll")))
                File.Delete(file);
        }

        // Writes a manifest into \Windows byte by byte: the header, gap bytes, the file entries, the
        // dependencies, the shadow GUIDs, then the UTF-16 names they point at.
        static string WriteDsm(Guid guid, string name, string[] files, Guid[] dependencies, Guid[] shadows, int gap = 0)
        {
            string path = @"\Windows\" + guid + ".dsm";
            // The header is 15 uints, 12 ushorts and two GUIDs, 116 bytes; file entries take 20
            // bytes, dependencies 28 and shadows 16. Two files, one dependency, one shadow and no
            // gap put dependencies at 156, shadows at 184 and names at 200.
            uint dependenciesAt = (uint)(116 + gap + 20 * files.Length), shadowsAt = (uint)(dependenciesAt + 28 * dependencies.Length);
            uint namesAt = (uint)(shadowsAt + 16 * shadows.Length);
            using (BinaryWriter w = new BinaryWriter(File.Create(path), Encoding.Unicode))
            {
                // The order the test reads back is struct size, flags, processor, OS version,
                // platform, name length and name offset, then count and offset pairs for
                // dependencies, shadows and files.
                foreach (uint value in new uint[] { 116, 7, 2577, 0x50000, 3, (uint)name.Length, namesAt, (uint)dependencies.Length,
                    dependenciesAt, (uint)shadows.Length, shadowsAt, (uint)files.Length, (uint)(116 + gap), 0, 0 })
                    w.Write(value);
                foreach (ushort value in new ushort[] { 1, 2, 3, 4, 1, 1, 0, 9, 5, 0, 0, 1 })
                    w.Write(value);
                w.Write(guid.ToByteArray());
                w.Write(Gone.ToByteArray());
                w.Write(new byte[gap]);
                // UTF-16 names take two bytes a character, so the first file name follows the
                // package name, at 200 + 2 * 4 = 208 for Zeta.
                uint at = namesAt + 2 * (uint)name.Length;
                foreach (string file in files)
                {
                    // The fields are name length in characters, flags, name offset, file size and
                    // exe base; a size of 1000 plus the name length gives 1008 for zeta.dll.
                    foreach (uint value in new uint[] { (uint)file.Length, 2, at, 1000 + (uint)file.Length, 0x10000 })
                        w.Write(value);
                    at += 2 * (uint)file.Length;
                }
                foreach (Guid dependency in dependencies)
                {
                    w.Write(28u);
                    foreach (ushort value in new ushort[] { 6, 0, 2, 8 })
                        w.Write(value);
                    w.Write(dependency.ToByteArray());
                }
                foreach (Guid shadow in shadows)
                    w.Write(shadow.ToByteArray());
                w.Write((name + string.Concat(files)).ToCharArray());
            }
            return path;
        }

        [Fact]
        public void DSMfromFile_ReadsHeaderNameFilesDependenciesAndShadows()
        {
            DSMPackage package = DSMPackage.DSMfromFile(WriteDsm(Zeta, "Zeta", new[] { "zeta.dll", "zeta.exe" }, new[] { Alpha }, new[] { Gone }));

            Assert.Equal(Zeta, package.guid);
            Assert.Equal(new uint[] { 116, 7, 2577, 0x50000, 3, 2, 1, 1 }, new[] { package.header.dwStructSize, package.header.dwPackageFlags,
                package.header.dwProcessorID, package.header.dwOSVersion, package.header.dwPlatformID, package.header.dwFileCount,
                package.header.dwDependentCount, package.header.dwShadowCount });
            Assert.Equal("1.2.4.3 1.1.9.0 5.0.1.0", package.header.PackageVersion + " " + package.header.PrevPkgVersion + " " + package.header.InterfaceVersion);
            Assert.Equal(new[] { Zeta, Gone }, new[] { package.header.PackageGuid, package.header.InterfaceGuid });
            Assert.Equal("Zeta", package.name);
            Assert.Equal(new[] { "zeta.dll 2 65536 1008", "zeta.exe 2 65536 1008" },
                package.fileEntries.Select(f => f.name + " " + f.flags + " " + f.exeBase + " " + f.filesize));
            Assert.Equal(Alpha + " 28 6.0.8.2", string.Join(",", package.dependentEntries.Select(d => d + " " + d.size + " " + d.dvi)));
            Assert.Equal(new[] { Gone }, package.shadowEntries);

            // A gap of 8 moves the file entries to 124, so the reader has to follow the offset in
            // the header rather than assume the entries come right after it.
            DSMPackage moved = DSMPackage.DSMfromFile(WriteDsm(Alpha, "Alpha", new[] { "alpha.dll" }, new[] { Zeta }, new[] { Gone }, 8));
            DSMFile file = moved.fileEntries.Single();
            Assert.Equal("alpha.dll 65536 1009 " + Zeta + " " + Gone, string.Join(" ", file.name, file.exeBase, file.filesize,
                moved.dependentEntries.Single(), moved.shadowEntries.Single()));
        }

        [Fact]
        public void DSMfromFile_ReturnsWhatWasReadBeforeTheFileEndedAndThrowsOnANameThatIsNoGuid()
        {
            string path = WriteDsm(Zeta, "Zeta", new[] { "zeta.dll" }, new[] { Alpha, Gone }, new Guid[0]);
            byte[] whole = File.ReadAllBytes(path);
            // This keeps the header, the one file entry, the first dependency and 10 bytes of the
            // second, and none of the names.
            File.WriteAllBytes(path, whole.Take(116 + 20 + 28 + 10).ToArray());

            DSMPackage package = DSMPackage.DSMfromFile(path);

            // The file entry's numbers still come through, and only the whole first dependency is
            // kept; the cut second one is dropped without an exception.
            Assert.Equal(1008u, package.fileEntries.Single().filesize);
            Assert.Equal(new[] { Alpha }, package.dependentEntries.Select(d => d.thisGUID));
            Assert.Empty(package.shadowEntries);

            File.WriteAllBytes(@"\Windows\notaguid.dsm", whole);
            // The same bytes under a name that is not a GUID throw, since the package GUID is
            // taken from the file name.
            Assert.Throws<FormatException>(() => DSMPackage.DSMfromFile(@"\Windows\notaguid.dsm"));
        }

        [Fact]
        public void Library_LoadsEveryManifestInWindowsKeyedByItsFileName_AndSortsThemByName()
        {
            WriteDsm(Zeta, "Zeta", new string[0], new[] { Alpha }, new Guid[0]);
            WriteDsm(Alpha, "Alpha", new string[0], new Guid[0], new Guid[0]);

            Hashtable packages = DSMPackageLibrary.loadAllPackagesinWindowsDir().htDSMs;
            ArrayList sorted = new ArrayList(packages.Values);
            sorted.Sort();

            Assert.Equal(new[] { "Alpha", "Zeta" }, sorted.Cast<DSMPackage>().Select(p => p.name));
            // Zeta's GUID sorts before Alpha's, so this name order shows that packages compare by
            // name, while the table is keyed by GUID.
            Assert.Equal("Zeta", ((DSMPackage)packages[Zeta]).name);
            Assert.Equal(2, packages.Count);
        }

        [Fact]
        public void CheckPresence_LooksForTheFileOrTheDependencysManifestInWindows()
        {
            File.WriteAllText(@"\Windows\here.dll", "");
            DSMPackage zeta = DSMPackage.DSMfromFile(WriteDsm(Zeta, "Zeta", new[] { "here.dll", "gone.dll" }, new[] { Alpha, Gone }, new Guid[0]));
            WriteDsm(Alpha, "Alpha", new string[0], new Guid[0], new Guid[0]);

            zeta.fileEntries.ForEach(f => f.checkPresence());
            zeta.dependentEntries.ForEach(d => d.checkPresence());

            // here.dll exists and Alpha's manifest is written before the checks run; neither
            // gone.dll nor a manifest for Gone exists.
            Assert.Equal("Present NotPresent", string.Join(" ", zeta.fileEntries.Select(f => f.present)));
            Assert.Equal("Present NotPresent", string.Join(" ", zeta.dependentEntries.Select(d => d.present)));
        }
    }
}
