/*
 * Finishes an install when started with exactly the argument "/finishInstall": it reads the
 * install folder from a per-user registry value, hides the "SDK Installer" subfolder there, then
 * asks the shell to open the install folder. A wrong argument, a missing key or value, or a
 * missing folder ends the program silently.
 */
namespace PostInstall
{
    using System;
    using System.IO;
    using System.Windows.Forms;
    using System.Runtime.InteropServices;
    using Microsoft.Win32;

    public class Form1 : System.Windows.Forms.Form
    {
        //
        // Used for the ShellExecute SDK based call
        //
        [DllImport("shell32.dll")]
        public static extern int ShellExecute(IntPtr hwnd, string lpOperation, string lpFile, string lpParameters, string lpDirectory, int nShowCmd);
        public static int SW_SHOWNA = 8;

        static string strKeyName = @"Software\Microsoft\Windows XP Media Center SDK";
        static string strValueName = "InstallationLocation";
        static string strHiddenDirName = "SDK Installer";
        static string strValidArg = "/finishInstall";

        [STAThread]
        static void Main(String [] strArgs)
        {
            // String.Compare is case-sensitive here, so "/FinishInstall" also exits.
            if (strArgs == null || strArgs.Length != 1 || (String.Compare(strValidArg, strArgs[0]) != 0))
            {
                return;
            }

            RegistryKey cuKeyName;
            String strPath = null;

            try
            {
                // A missing key makes OpenSubKey return null, so the next line throws, and the
                // catch below exits.
                cuKeyName = Registry.CurrentUser.OpenSubKey(strKeyName);
                // A value that is not a string, such as a DWORD, becomes null here.
                strPath = cuKeyName.GetValue(strValueName) as String;
                cuKeyName.Close();
            }
            catch (Exception)
            {
                return;
            }

            if (String.IsNullOrEmpty(strPath))
            {
                return;
            }

            DirectoryInfo diThisDirectory = new DirectoryInfo(strPath);
            if (!diThisDirectory.Exists)
            {
                return;
            }

            //
            // Make the hidden folder invisible
            //
            DirectoryInfo[] arrDirs = diThisDirectory.GetDirectories();
            for (int i=0; i<arrDirs.Length; i++)
            {
                // An exact, case-sensitive name match.
                if (String.Compare(strHiddenDirName, arrDirs[i].Name) == 0)
                {
                    // The OR keeps the folder's other attributes.
                    arrDirs[i].Attributes |= FileAttributes.Hidden;
                    break;
                }
            }

            //
            // Open up the installation folder
            //
            ShellExecute(IntPtr.Zero, "open", diThisDirectory.FullName, null, null, SW_SHOWNA);
        }
    }
}
