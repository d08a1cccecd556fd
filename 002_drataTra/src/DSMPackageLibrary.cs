/*
 * Loads every .dsm file in \Windows into a hashtable keyed by each package's file-name GUID.
 */
using System.Collections;
using System.IO;

namespace drataTra
{
    public class DSMPackageLibrary
    {
        private Hashtable h_htDSMs;
        public Hashtable htDSMs
        {
            get { return h_htDSMs; }
            set { h_htDSMs = value; }
        }
        internal DSMPackageLibrary()
        {
            htDSMs = new Hashtable();
        }
        public static DSMPackageLibrary loadAllPackagesinWindowsDir()
        {
            DirectoryInfo diWindows = new DirectoryInfo("\\Windows");
            FileInfo[] fDSMs = diWindows.GetFiles("*.dsm");
            DSMPackageLibrary thisLib = new DSMPackageLibrary();
            DSMPackage dsm;
            foreach (FileInfo fi in fDSMs)
            {
                dsm = DSMPackage.DSMfromFile(fi.FullName);
                // Hashtable.Add throws on a duplicate key, and DSMfromFile throws on a non-GUID
                // file name; either one ends the whole load.
                thisLib.htDSMs.Add(dsm.guid, dsm);
            }
            return thisLib;
        }
    }
}
