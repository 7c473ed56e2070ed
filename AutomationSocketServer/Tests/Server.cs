/*
 * Starts a fresh copy of the built socket server under mono and talks to it over TCP. The
 * constructor copies the binaries, writes the server's settings, starts the process and blocks
 * until the port accepts a connection; Send and Row build and deliver controller messages, Output
 * collects the console text, and Dispose stops the process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace AutomationSocketServer.Tests
{
    /// <summary>
    /// The built socket server, run as a process in a folder of its own with its settings file, on a
    /// port of its own; it keeps its database in the tests' Data folder, so the tests read it back.
    /// </summary>
    sealed class Server : IDisposable
    {
        /// <summary>
        /// Each instance takes the next port, so servers created one after another in a run never
        /// share one.
        /// </summary>
        static int _nextPort = 8171;
        public readonly int Port = _nextPort++;
        public readonly string Folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server");
        public readonly Process Process;
        readonly StringBuilder _output = new StringBuilder();

        public Server(int reloadMinutes = 0, string command = "Insert", string applicationFrom = "False")
        {
            string built = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "src", "bin", "Debug");
            // Anything left in the folder by an earlier server is removed first.
            if (Directory.Exists(Folder)) Directory.Delete(Folder, true);
            Directory.CreateDirectory(Path.Combine(Folder, "customization"));
            foreach (string file in Directory.GetFiles(built, "*.*").Where(f => f.EndsWith("exe") || f.EndsWith("dll") || f.EndsWith("config") || f.EndsWith("sql")))
                File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)));
            // Five lines: address, port, reload minutes, command, and whether the application is
            // taken from the request.
            File.WriteAllText(Path.Combine(Folder, "customization", "socketserver.ini"),
                "127.0.0.1\n" + Port + "\n" + reloadMinutes + "\n" + command + "\n" + applicationFrom + "\n");
            string config = Path.Combine(Folder, "AutomationSocketServer.exe.config");
            // Pointing Data one folder up keeps the database outside the folder that is wiped on
            // every start.
            File.WriteAllText(config, File.ReadAllText(config).Replace("value=\"Data\"", "value=\"../Data\""));

            var start = new ProcessStartInfo("mono", "AutomationSocketServer.exe")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process = Process.Start(start);
            // Output lines arrive on another thread, hence the lock shared with the Output
            // property.
            Process.OutputDataReceived += (sender, e) => { lock (_output) _output.AppendLine(e.Data); };
            Process.BeginOutputReadLine();
            // Up to 100 tries 200 ms apart, about 20 seconds; the first successful connection
            // means the server is listening. If the process exits or the port never opens, the
            // exception carries the output gathered so far.
            for (int i = 0; i < 100 && !Process.HasExited; i++)
            {
                try { using (new TcpClient("127.0.0.1", Port)) return; }
                catch (SocketException) { Thread.Sleep(200); }
            }
            throw new Exception("The server did not start: " + Output);
        }

        public string Output
        {
            get { lock (_output) return _output.ToString(); }
        }

        /// <summary>Sends a message as a controller does and gives back what came until the server closed, or the time was up.</summary>
        public string Send(string message, int milliseconds = 30000)
        {
            using (var client = new TcpClient("127.0.0.1", Port))
            {
                NetworkStream stream = client.GetStream();
                byte[] bytes = Encoding.ASCII.GetBytes(message);
                stream.Write(bytes, 0, bytes.Length);
                // The timeout is set after writing; a read that times out throws IOException,
                // which ends the loop and returns whatever arrived.
                client.ReceiveTimeout = milliseconds;
                var answer = new StringBuilder();
                var buffer = new byte[1024];
                try
                {
                    int read;
                    while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
                        answer.Append(Encoding.ASCII.GetString(buffer, 0, read));
                }
                catch (IOException) { }
                return answer.ToString();
            }
        }

        public static string Row(string table, string controller, string pin, string value, string more = "")
        {
            // ms is always 100; the optional extra elements go after Value, inside the row
            // element.
            return "<" + table + "><Controller>" + controller + "</Controller><Pin>" + pin + "</Pin><ms>100</ms><Value>" + value + "</Value>" + more + "</" + table + ">";
        }

        public void Dispose()
        {
            if (!Process.HasExited) Process.Kill();
            Process.WaitForExit();
        }
    }
}
