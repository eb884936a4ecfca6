// Stand-in for the Windows shell (explorer.exe), which this machine does not have. Under Mono,
// Process.Start("explorer.exe", ...) runs this program from the working directory; it prints what
// it was asked to open or select, and appends the same line to explorer.log there.
using System;
using System.IO;

static class Explorer
{
    static void Main(string[] args)
    {
        string line = "explorer " + string.Join(" ", args);
        Console.WriteLine(line);
        File.AppendAllText("explorer.log", line + Environment.NewLine);
    }
}
