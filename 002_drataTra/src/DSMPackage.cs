/*
 * Reads a binary .dsm package manifest into a DSMPackage: a fixed-size header, then the package
 * name, file list, dependency list and shadow GUID list, each found by seeking to an offset stored
 * in the header. The header's counts and offsets drive every later read, so the header must be
 * read first and in exactly its stored order. DSMFile and DSMDependency hold the parsed entries.
 * Each can check whether a matching file exists in the \Windows directory and records the outcome
 * in its own presence state, which stays Unknown until checked.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections.Generic;

namespace drataTra
{
    /// <summary>
    /// Mirrors the on-disk header field by field, and DSMfromFile fills it in declaration order: 15
    /// uints (60 bytes), three versions (24 bytes) and two GUIDs (32 bytes) make a 116-byte header.
    /// </summary>
    public struct DSMHeader
    {
        public uint dwStructSize;
        public uint dwPackageFlags;
        public uint dwProcessorID;
        public uint dwOSVersion;
        public uint dwPlatformID;
        public uint dwNameLength;
        public uint dwNameOffset;
        public uint dwDependentCount;
        public uint dwDependentOffset;
        public uint dwShadowCount;
        public uint dwShadowOffset;
        public uint dwFileCount;
        public uint dwFileListOffset;
        public uint cbCERTData;
        public uint dwCERTDataOffset;
        public DSMVersionInfo PackageVersion;
        public DSMVersionInfo PrevPkgVersion;
        public DSMVersionInfo InterfaceVersion;
        public Guid PackageGuid;
        public Guid InterfaceGuid;
    }
    public struct DSMVersionInfo
    {
        /// <summary>
        /// Stored on disk in this field order, each as a 16-bit value.
        /// </summary>
        public ushort Major, Minor, QFELevel, BuildNumber;
        public override string ToString()
        {
            return Major + "." + Minor + "." + BuildNumber + "." + QFELevel;
        }
    }
    public class DSMPackage : IComparable
    {
        /// <summary>
        /// DSMfromFile assigns the parts of this struct field in place.
        /// </summary>
        public DSMHeader header;
        /// <summary>
        /// Taken from the file name in DSMfromFile, not from header.PackageGuid, and used as the
        /// key in DSMPackageLibrary.
        /// </summary>
        private Guid h_guid;
        public Guid guid
        {
            get { return h_guid; }
            set { h_guid = value; }
        }

        public byte[] certBytes;
        public List<DSMDependency> dependentEntries;
        public List<DSMFile> fileEntries;

        public string filename;
        public string name;
        public List<Guid> shadowEntries;


        internal DSMPackage()
        {
        }

        /// <summary>
        /// The GUID comes from the file name before the file is opened, so a name that isn't a GUID
        /// throws out of this method. Any exception while reading the file is caught, and the
        /// package is returned with whatever fields were filled before it.
        /// </summary>
        public static DSMPackage DSMfromFile(string filename)
        {
            DSMPackage thisDSM = new DSMPackage();
            thisDSM.filename = filename;

            FileInfo fiDSM = new FileInfo(filename);

            // Greedy capture of everything before ".dsm": for "X.dsm" the group is "X". A name the
            // pattern doesn't match gives an empty group, which the Guid constructor rejects.
            Regex guidinFilename = new Regex(@"(?<guid>.*)\.dsm");

            string sguid = guidinFilename.Match(fiDSM.Name).Groups["guid"].Value;
            thisDSM.guid = new Guid(sguid);

            BinaryReader br = null;
            try
            {
                // Encoding.Unicode makes ReadChars consume two bytes per character, so the name
                // lengths below count characters, not bytes.
                br = new BinaryReader(new System.IO.FileStream(fiDSM.FullName, System.IO.FileMode.Open,
                                FileAccess.Read), Encoding.Unicode);

                int guidLength = 0;
                thisDSM.header.dwStructSize = br.ReadUInt32();
                thisDSM.header.dwPackageFlags = br.ReadUInt32();
                thisDSM.header.dwProcessorID = br.ReadUInt32();
                thisDSM.header.dwOSVersion = br.ReadUInt32();
                thisDSM.header.dwPlatformID = br.ReadUInt32();
                thisDSM.header.dwNameLength = br.ReadUInt32();
                thisDSM.header.dwNameOffset = br.ReadUInt32();
                thisDSM.header.dwDependentCount = br.ReadUInt32();
                thisDSM.header.dwDependentOffset = br.ReadUInt32();
                thisDSM.header.dwShadowCount = br.ReadUInt32();
                thisDSM.header.dwShadowOffset = br.ReadUInt32();
                thisDSM.header.dwFileCount = br.ReadUInt32();
                thisDSM.header.dwFileListOffset = br.ReadUInt32();
                thisDSM.header.cbCERTData = br.ReadUInt32();
                thisDSM.header.dwCERTDataOffset = br.ReadUInt32();

                thisDSM.header.PackageVersion.Major = br.ReadUInt16();
                thisDSM.header.PackageVersion.Minor = br.ReadUInt16();
                thisDSM.header.PackageVersion.QFELevel = br.ReadUInt16();
                thisDSM.header.PackageVersion.BuildNumber = br.ReadUInt16();

                thisDSM.header.PrevPkgVersion.Major = br.ReadUInt16();
                thisDSM.header.PrevPkgVersion.Minor = br.ReadUInt16();
                thisDSM.header.PrevPkgVersion.QFELevel = br.ReadUInt16();
                thisDSM.header.PrevPkgVersion.BuildNumber = br.ReadUInt16();

                thisDSM.header.InterfaceVersion.Major = br.ReadUInt16();
                thisDSM.header.InterfaceVersion.Minor = br.ReadUInt16();
                thisDSM.header.InterfaceVersion.QFELevel = br.ReadUInt16();
                thisDSM.header.InterfaceVersion.BuildNumber = br.ReadUInt16();

                // A GUID is 16 bytes. guidLength keeps that length for the later dependency and
                // shadow GUID reads.
                byte[] buf = new byte[Guid.Empty.ToByteArray().Length];
                guidLength = buf.Length;

                br.Read(buf, 0, guidLength);
                thisDSM.header.PackageGuid = new Guid(buf);

                br.Read(buf, 0, guidLength);
                thisDSM.header.InterfaceGuid = new Guid(buf);


                // Counts are cast to int for capacity. A count above int.MaxValue becomes negative
                // and makes the List constructor throw, which the catch below absorbs, leaving
                // these lists null.
                thisDSM.shadowEntries = new List<Guid>((int)thisDSM.header.dwShadowCount);
                thisDSM.dependentEntries = new List<DSMDependency>((int)thisDSM.header.dwDependentCount);
                thisDSM.fileEntries = new List<DSMFile>((int)thisDSM.header.dwFileCount);
                uint curOffset = thisDSM.header.dwNameOffset;
                uint curExeBase = 0;
                long jumpBack;


                // Parse the Package Name
                br.BaseStream.Seek(thisDSM.header.dwNameOffset, SeekOrigin.Begin);
                // Reads dwNameLength characters: for example, a length of 5 consumes 10 bytes
                // starting at dwNameOffset.
                char[] chars = br.ReadChars((int)thisDSM.header.dwNameLength);
                thisDSM.name = new string(chars);

                // Parse the File list
                br.BaseStream.Seek(thisDSM.header.dwFileListOffset, SeekOrigin.Begin);
                // Each entry is 20 bytes: name length, flags, name offset, file size and exe base.
                // The name itself is stored elsewhere, at the given offset.
                for (int i = 0; i < thisDSM.header.dwFileCount; i++)
                {
                    uint namelen = br.ReadUInt32();
                    uint flags = br.ReadUInt32();
                    curOffset = br.ReadUInt32();
                    uint filesize = br.ReadUInt32();
                    curExeBase = br.ReadUInt32();

                    // Saves the position after the entry, so after the detour to read the name the
                    // next iteration resumes at the following 20-byte entry.
                    jumpBack = br.BaseStream.Position;
                    br.BaseStream.Seek(curOffset, SeekOrigin.Begin);
                    string MODfilename = new string(br.ReadChars((int)namelen));
                    thisDSM.fileEntries.Add(new DSMFile(MODfilename, flags, curExeBase, filesize));
                    br.BaseStream.Seek(jumpBack, SeekOrigin.Begin);
                }

                // Parse the Dependency List
                br.BaseStream.Seek(thisDSM.header.dwDependentOffset, SeekOrigin.Begin);
                for (int i = 0; i < thisDSM.header.dwDependentCount; i++)
                {
                    // Each dependency entry is 28 bytes read in place: a size, a four-part version
                    // and a 16-byte GUID. There is no detour, so no seek back is needed.
                    DSMDependency thisDep = new DSMDependency();
                    thisDep.size = br.ReadUInt32();
                    thisDep.dvi.Major = br.ReadUInt16();
                    thisDep.dvi.Minor = br.ReadUInt16();
                    thisDep.dvi.QFELevel = br.ReadUInt16();
                    thisDep.dvi.BuildNumber = br.ReadUInt16();
                    // ReadBytes returns fewer than 16 bytes at end of stream, and the Guid
                    // constructor then throws, which ends the parse through the catch.
                    thisDep.thisGUID = new Guid(br.ReadBytes(guidLength));
                    thisDSM.dependentEntries.Add(thisDep);
                }

                // Shadow GUIDs, 16 bytes each.
                br.BaseStream.Seek(thisDSM.header.dwShadowOffset, SeekOrigin.Begin);
                for (int i = 0; i < thisDSM.header.dwShadowCount; i++)
                {
                    Guid shadowEntry = new Guid(br.ReadBytes(guidLength));
                    thisDSM.shadowEntries.Add(shadowEntry);
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                if (br != null) br.Close();
            }
            // Reached both after a full parse and after a caught exception; in the latter case the
            // lists may be null or shorter than their header counts.
            return thisDSM;
        }

        public override string ToString()
        {
            return this.name;
        }

        #region IComparable Members

        /// <summary>
        /// Orders packages by name with string.CompareTo, which is culture-sensitive. Null or any
        /// other type throws ArgumentException, and a null name on this package throws
        /// NullReferenceException.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj is DSMPackage)
            {
                DSMPackage rhs = (DSMPackage)obj;
                return name.CompareTo(rhs.name);
            }
            throw new ArgumentException("object is not a DSMPackage");
        }

        #endregion
    }

    /// <summary>
    /// One file listed by a package, holding the values read from its file-list entry.
    /// </summary>
    public class DSMFile
    {
        public enum PresenceState
        {
            Present,
            NotPresent,
            Unknown
        }
        public PresenceState present = PresenceState.Unknown;

        private string h_name;
        public string name
        {
            get { return h_name; }
            set { h_name = value; }
        }
        private uint h_flags;
        public uint flags
        {
            get { return h_flags; }
            set { h_flags = value; }
        }
        private uint h_exeBase;
        public uint exeBase
        {
            get { return h_exeBase; }
            set { h_exeBase = value; }
        }
        private uint h_filesize;
        public uint filesize
        {
            get { return h_filesize; }
            set { h_filesize = value; }
        }

        public DSMFile(string name, uint flags, uint exeBase, uint filesize)
        {
            this.name = name;
            this.flags = flags;
            this.exeBase = exeBase;
            this.filesize = filesize;
        }

        /// <summary>
        /// Uses the file name as a search pattern in \Windows. Any match sets Present and none sets
        /// NotPresent. An IOException, such as a missing directory, also counts as NotPresent,
        /// while other exceptions propagate.
        /// </summary>
        public void checkPresence()
        {
            DirectoryInfo diWindows = new DirectoryInfo("\\Windows");
            try
            {
                FileInfo[] candidate = diWindows.GetFiles(this.name);
                if (candidate.Length == 0)
                {
                    this.present = PresenceState.NotPresent;
                }
                else
                {
                    this.present = PresenceState.Present;
                }
            }
            catch (IOException)
            {
                this.present = PresenceState.NotPresent;
            }
        }

        public override string ToString()
        {
            return this.name;
        }

    }
    public class DSMDependency
    {
        public enum PresenceState
        {
            Present,
            NotPresent,
            Unknown
        }
        public PresenceState present = PresenceState.Unknown;
        private Guid h_thisGUID;
        public Guid thisGUID
        {
            get { return h_thisGUID; }
            set { h_thisGUID = value; }
        }

        /// <summary>
        /// Read from the dependency entry in the same field order as the header versions.
        /// </summary>
        public DSMVersionInfo dvi;

        private uint h_size;
        public uint size
        {
            get { return h_size; }
            set { h_size = value; }
        }
        public DSMDependency()
        {
        }

        public override string ToString()
        {
            return this.thisGUID.ToString();
        }

        /// <summary>
        /// Looks for "&lt;guid&gt;.dsm" in \Windows, with the GUID in its default hyphenated
        /// format, and maps the result to the presence state as DSMFile.checkPresence does.
        /// </summary>
        public void checkPresence()
        {
            DirectoryInfo diWindows = new DirectoryInfo("\\Windows");
            try
            {
                FileInfo[] candidate = diWindows.GetFiles(this.thisGUID + ".dsm");
                if (candidate.Length == 0)
                {
                    this.present = PresenceState.NotPresent;
                }
                else
                {
                    this.present = PresenceState.Present;
                }
            }
            catch (IOException)
            {
                this.present = PresenceState.NotPresent;
            }
        }
    }
}
