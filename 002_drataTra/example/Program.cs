using System;
using System.Collections;
using drataTra;

namespace drataTraExample
{
    // A caller of drataTra: lists the packages whose manifests are in \Windows, by name, with their
    // version, their files and their dependencies, and whether each of those is present.
    class Program
    {
        static void Main()
        {
            ArrayList packages = new ArrayList(DSMPackageLibrary.loadAllPackagesinWindowsDir().htDSMs.Values);
            packages.Sort();
            foreach (DSMPackage package in packages)
            {
                Console.WriteLine(package + " " + package.header.PackageVersion);
                foreach (DSMFile file in package.fileEntries)
                {
                    file.checkPresence();
                    Console.WriteLine("  file " + file + ": " + file.present);
                }
                foreach (DSMDependency dependency in package.dependentEntries)
                {
                    dependency.checkPresence();
                    Console.WriteLine("  needs " + dependency + " " + dependency.dvi + ": " + dependency.present);
                }
            }
        }
    }
}
