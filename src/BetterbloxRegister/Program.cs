/*
 * Registers two custom URI schemes under HKEY_CLASSES_ROOT so that links using them launch
 * executables next to this program. Main first requires Betterblox.exe in the same folder, then
 * calls RegisterProtocol for the join and host schemes, and reports success or any exception in a
 * message box.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Windows.Forms;

namespace BetterbloxRegister
{
    class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                string betterbloxPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Betterblox.exe");
                if (!File.Exists(betterbloxPath))
                {
                    MessageBox.Show("Betterblox.exe not found in this folder. Please place Register.exe in the same folder as Betterblox.exe.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                string joinExePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Join.exe");
                RegisterProtocol("betterblox", joinExePath, "URL:Betterblox Join Protocol");

                string hostExePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Host.exe");
                RegisterProtocol("betterblox-host", hostExePath, "URL:Betterblox Host Protocol");
                MessageBox.Show("Betterblox URI Protocols registered successfully!\n\nYou can now host and join games directly from the website.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                // Any exception from either registration lands here, so the first scheme may
                // remain registered when the second fails.
                MessageBox.Show("Failed to register protocols: " + ex.Message + "\n\nTry running as Administrator.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        static void RegisterProtocol(string protocol, string exePath, string description)
        {
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(protocol))
            {
                key.SetValue("", description);
                // An empty "URL Protocol" value is what marks the key as a URI scheme handler for
                // Windows.
                key.SetValue("URL Protocol", "");

                using (RegistryKey shellKey = key.CreateSubKey("shell"))
                using (RegistryKey openKey = shellKey.CreateSubKey("open"))
                using (RegistryKey commandKey = openKey.CreateSubKey("command"))
                {
                    // Windows replaces %1 with the full clicked URI; quoting both parts keeps
                    // paths and URIs containing spaces as single arguments.
                    commandKey.SetValue("", "\"" + exePath + "\" \"%1\"");
                }
            }
        }
    }
}
