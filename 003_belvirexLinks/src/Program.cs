/*
 * Moves Start Menu shortcuts into folders listed in "*.nuelinks" files under \Windows. Each such
 * file is read in turn; the first meaningful line names the destination folder, and each later
 * line names a shortcut in \Windows\Start Menu\Programs to move there.
 */
using System;
using System.Runtime.InteropServices;

namespace belvirexLinks
{
    class Program
    {
        [DllImport("coredll.dll")]
        public static extern IntPtr SetCursor(IntPtr hCursor);

        static void Main(string[] args)
        {
            // A null cursor handle hides the cursor while the shortcuts are moved.
            SetCursor(IntPtr.Zero);

            // Create an instance of the directory
            System.IO.DirectoryInfo di = new System.IO.DirectoryInfo(@"\Windows\");
            
            // Retrieve the files matching the search criteria
            System.IO.FileInfo[] fileArray = di.GetFiles("*.nuelinks");

            // Loop through each file and open it to get the link
            foreach (System.IO.FileInfo file in fileArray)
            {
                processnuelinks(file.FullName);
            }
        }

        private static void processnuelinks(string filename)
        {
            string destdir = null, lnkname;
            bool destdirRead = false;

            System.IO.StreamReader sr = new System.IO.StreamReader(new System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read));

            while (!sr.EndOfStream)
            {
                string line = sr.ReadLine();

                // Blank lines and lines starting with ';' are skipped before the folder line is
                // taken, so such lines may come first.
                if (line.Length == 0 || line[0].Equals(';'))
                    continue;

                if (!destdirRead)
                {
                    // For example, "\Windows\Games" then "Solitaire" moves Programs\Solitaire.lnk
                    // to \Windows\Games\Solitaire.lnk.
                    destdir = line;
                    destdirRead = true;
                    continue;
                }

                lnkname = line;

                System.IO.FileInfo fi = new System.IO.FileInfo(@"\Windows\Start Menu\Programs\" + lnkname + ".lnk");

                if (fi.Exists)
                {
                    try
                    {
                        // Attributes are reset before moving; a shortcut that fails to move is
                        // skipped.
                        fi.Attributes = System.IO.FileAttributes.Normal;
                        fi.MoveTo(destdir + "\\" + lnkname + ".lnk");
                    }
                    catch (Exception)
                    {
                        continue;
                    }
                }
            }
            sr.Close();
        }
    }
}
