// Stand-in for Betterblox.exe, the game's client, which is not part of this project.
// It only records the arguments it was started with: on its console, and as a line
// appended to Betterblox.args.txt in its own folder.
using System;
using System.IO;

namespace Betterblox
{
    class Program
    {
        static void Main(string[] args)
        {
            string line = string.Join(" ", args);
            Console.WriteLine(line);
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Betterblox.args.txt"), line + Environment.NewLine);
        }
    }
}
