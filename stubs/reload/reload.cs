// Stand-in for reload.exe, the program that restarts the socket server, which these files don't hold.
// It records the reason that it was started with in reload.log beside it, and restarts nothing.
using System;
using System.IO;

static class Reload
{
    static void Main(string[] args)
    {
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "reload.log"),
            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + string.Join(" ", args) + Environment.NewLine);
    }
}
