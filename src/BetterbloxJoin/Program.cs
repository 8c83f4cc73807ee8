/*
 * Takes a custom-scheme link as the first command-line argument, strips the scheme prefix and
 * trailing slashes, and splits the rest into host and port. It checks both values, then starts the
 * game executable found beside this program with them as -ip and -port arguments. Errors inside
 * the try block are shown in a message box.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;

namespace BetterbloxJoin
{
    class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            if (args.Length == 0)
            {
                MessageBox.Show("This utility is launched from the Betterblox website to join games.", "Betterblox Join", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else
            {
                try
                {
                    string url = args[0];
                    
                    string ipPort = url.Replace("betterblox://", "").TrimEnd('/');
                    
                    string exePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Betterblox.exe");
                    
                    if (!File.Exists(exePath))
                    {
                        MessageBox.Show("Betterblox.exe not found!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    
                    // One of the branches below always overwrites the host default, but the port
                    // default is kept only when the text has no colon.
                    string ip = "127.0.0.1";
                    string port = "53640";
                    
                    if (ipPort.Contains(":"))
                    {
                        // Only the first two colon-separated segments are used, so "host:1:2"
                        // gives host "host" and port "1".
                        string[] parts = ipPort.Split(':');
                        ip = parts[0];
                        port = parts[1];
                    }
                    else
                    {
                        ip = ipPort;
                    }
                    
                    // Whitespace or a double quote would split a value into extra arguments on the
                    // command line built below, so both values are rejected if they contain
                    // either.
                    if (!IsSafeArgument(ip) || !IsSafeArgument(port))
                    {
                        MessageBox.Show("Invalid server address!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    
                    Process.Start(exePath, $"-ip {ip} -port {port}");
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error joining game: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Returns false on the first whitespace or double-quote character; an empty string passes.
        /// </summary>
        static bool IsSafeArgument(string value)
        {
            foreach (char c in value)
            {
                if (char.IsWhiteSpace(c) || c == '"')
                {
                    return false;
                }
            }
            return true;
        }
    }
}
