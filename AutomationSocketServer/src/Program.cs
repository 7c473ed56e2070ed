/*
 * Runs a TCP server that takes XML snapshots of sensor or relay readings, sent as ASCII text
 * ending in "<EOF>", and stores each row through business objects. It also answers two query forms
 * with XML. Main loads five settings, starts a 4-second timer that imports snapshot files dropped
 * into a folder, may start a reload timer, then blocks in the accept loop. Accept, read and send
 * run as chained asynchronous callbacks that share one StateObject per connection. When EndProgram
 * closes the listener, the accept loop ends and Main starts an external process, passing
 * EndDescription as its argument.
 */
using System;
using System.Net.Sockets;
using System.Net;
using System.Text;
using System.Threading;
using System.Data;
using System.IO;
using AutomationClassLibrary.BusinessObjects;
using alphaFrameWork;
using System.Windows.Forms;
using bhtaFramework;


namespace AutomationSocketServer
{
    class Program
    {

        /// <summary>
        /// Read state for one connection. The buffer is reused for every BeginReceive on that
        /// socket, and sb collects the decoded text across receives, because one message may arrive
        /// in several 1024-byte pieces.
        /// </summary>
        public class StateObject
        {
            public Socket workSocket = null;
            public const int BufferSize = 1024;
            public byte[] buffer = new byte[BufferSize];
            public StringBuilder sb = new StringBuilder();
        }  

        /// <summary>
        /// All members are static, so the timers, the accept loop and every socket callback share
        /// the same settings, listener and EndDescription.
        /// </summary>
        public class socketServerClass
        {

            /// <summary>
            /// Argument for the process started when Main returns. WriteData overwrites it with
            /// error text naming the failing row before it stops the server, so this default value
            /// marks a stop that had no insert or update error.
            /// </summary>
            private static string EndDescription = "Normal_Restart_!";

            /// <summary>
            /// Start time of the process. loadIpPort moves it forward by reloadmin minutes, so
            /// Waitting can show the time left until the reload timer fires.
            /// </summary>
            private static DateTime Startdt = System.DateTime.Now;
            /// <summary>
            /// Relative to the working directory. loadIpPort reads it as five lines: ip, port,
            /// reload minutes, command mode and the application flag.
            /// </summary>
            private static string Path = "customization\\socketserver.ini";
            private static System.Timers.Timer ManualSensorsSnapsTimer;
            /// <summary>
            /// Relative folder polled by the manual import. Its backup subfolder receives each file
            /// once it has been stored.
            /// </summary>
            private static string ManualSensorsSnapsPath = "SocketServer\\SensorsSnaps";
            private static System.Timers.Timer timerEnd;
            /// <summary>
            /// Kept in a field so EndProgram can close it from a timer thread or a socket callback.
            /// </summary>
            private static Socket listener;

            /// <summary>
            /// Order matters: settings must be loaded before initializeEnd reads reloadmin and
            /// before StartListening reads ip and Port. StartListening returns only after an
            /// exception, normally the one caused by EndProgram closing the listener.
            /// </summary>
            public static void Main()
            {
                loadIpPort();
                initializeManual();
                initializeEnd();
                StartListening();
                // Reached only once the server has stopped. The started process receives
                // EndDescription, which tells a normal stop apart from one caused by a failed row.
                System.Diagnostics.Process _process;
                _process = new System.Diagnostics.Process();
                _process.StartInfo.FileName = "reload.exe";
                _process.StartInfo.Arguments = EndDescription; 
                _process.Start();
            }

            /// <summary>
            /// Redraws the whole status screen. It is called before each logged request and reply,
            /// so the latest message is shown beneath current status.
            /// </summary>
            private static void Waitting()
            {
                Console.Clear();
                Console.WriteLine("ΜέγαSoft Automation Server !!");
                Console.WriteLine("");
                Console.WriteLine("IP:" + ip + " Port:" + Port);
                // Startdt already holds the planned reload time, so subtracting now gives the time
                // left. For example, with reloadmin 60 and 15 minutes elapsed, this shows 45, then
                // the seconds part, then the configured 60.
                string ReloadMins = "Reload min: " + ((int)Startdt.Subtract(System.DateTime.Now).TotalMinutes).ToString() + "(" + (Startdt.Subtract(System.DateTime.Now).Seconds % 60) + "/" + reloadmin + ")";
                Console.WriteLine(ReloadMins);
                Console.WriteLine("Command: " + Command);
                Console.WriteLine("Application from node: " + ApplicationFrom);
                Console.WriteLine("\nwww.talvino.cc\\automation");
                Console.WriteLine("\nWaiting ...");
            }
            
            /// <summary>
            /// Passes the snapshot folder and its backup subfolder names to chkeckfolders before
            /// the timer starts, because the timer handler lists the first folder and moves files
            /// into the second.
            /// </summary>
            private static void initializeManual()
            {
                new AlphaFramework().chkeckfolders("SensorsSnaps", "SocketServer");
                new AlphaFramework().chkeckfolders("backup", "SocketServer\\SensorsSnaps");
                ManualSensorsSnapsTimer = new System.Timers.Timer(4000);
                ManualSensorsSnapsTimer.Elapsed += new System.Timers.ElapsedEventHandler(ManualSensorsSnapsTimer_Elapsed);
                ManualSensorsSnapsTimer.Start();
            }

            private static void ManualSensorsSnapsTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
            {
                // System.Timers.Timer raises Elapsed on a pool thread. Stopping the timer here and
                // restarting it at the end keeps a slow import from overlapping the next 4-second
                // tick.
                ManualSensorsSnapsTimer.Stop();
                try
                {
                    // GetFiles returns each name with the folder prefix given here, so file is a
                    // relative path that File.Move can use directly.
                    string[] allfiles = Directory.GetFiles(LocalPath(ManualSensorsSnapsPath));
                    int i = 0;
                    foreach (string file in allfiles)
                    {
                        i++;
                        // The banner is printed only before the first file, so an empty folder
                        // produces no output at all.
                        if (i == 1)
                            Console.Write("\nManual Input Sensors Snaps.\nPlease Wiat....\ndo not Stop the program !!!!\n");


                        // A file is imported only if it is also found under the application's
                        // startup folder. Any other file is skipped silently and stays in place.
                        if (System.IO.File.Exists(LocalPath(Application.StartupPath + "\\" + file)))
                        {
                            Console.Write(i + " - " + file);
                            string FileName = LocalPath(Application.StartupPath + "\\" + file);
                            string m_Contents = File.ReadAllText(FileName, Encoding.Default);
                            // Each file holds bare row elements. Wrapping them in one root element
                            // lets DataSet.ReadXml read several sibling rows as one table.
                            m_Contents = "<DocumentElement>" + m_Contents + "</DocumentElement>";
                            // If WriteData fails, the file stays in the folder and is tried again
                            // on every tick.
                            bool retdata = WriteData(m_Contents);
                            if (retdata)
                            {
                                try
                                {
                                    // A fresh GUID as the target name means two files with the
                                    // same name can never collide in the backup folder.
                                    File.Move(file, LocalPath(ManualSensorsSnapsPath + "\\backup\\" + Guid.NewGuid().ToString()));
                                    Console.Write(" ok..\n");
                                }
                                catch
                                {
                                    Console.Write(" Error Moving File ****\n");
                                    // If the move fails, the stored file would be imported again
                                    // on the next tick, so the server is stopped instead.
                                    EndProgram();
                                }
                            }
                            else
                                Console.Write(" Error Input *****\n");
                        }
                        if (i == allfiles.Length)
                            Console.Write("end of manual process !\n\n");
                    }
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("\n");
                    Console.WriteLine(ex.Message);
                }
                // Restarted even after an exception, so one unreadable folder listing does not end
                // polling.
                ManualSensorsSnapsTimer.Start();
            }

            // System.IO on Mono takes a backslash as part of a name; this makes it the platform's separator.
            private static string LocalPath(string path)
            {
                return path.Replace('\\', System.IO.Path.DirectorySeparatorChar);
            }

            /// <summary>
            /// Converts the reload minutes to a one-shot stop. For example, 30 minutes gives
            /// 1,800,000 ms. Since reloadmin comes from an Int16, the largest value, 32767 × 60000
            /// = 1,966,020,000, still fits in an int. If the value is zero or negative, no timer is
            /// created and the server runs until something else stops it.
            /// </summary>
            private static void initializeEnd()
            {
                if (reloadmin > 0)
                {
                    try
                    {
                        timerEnd = new System.Timers.Timer(reloadmin * 60000);
                        timerEnd.Elapsed += new System.Timers.ElapsedEventHandler(TimerEnd_Elapsed);
                        timerEnd.Start();
                    }
                    catch
                    {
                        timerEnd = null;
                    }
                }
                else
                {
                    timerEnd = null;
                }
            }
            /// <summary>
            /// AutoReset is left on, but EndProgram stops this timer, so it ends the server only
            /// once.
            /// </summary>
            private static void TimerEnd_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
            {
                EndProgram();
            }

            /// <summary>
            /// Closing the listener completes the pending BeginAccept. AcceptCallback sets allDone
            /// before EndAccept throws, so the loop then calls BeginAccept on the closed socket,
            /// which throws and returns control to Main. The manual import timer is not stopped
            /// here.
            /// </summary>
            private static void EndProgram()
            {
                if (timerEnd != null)
                    timerEnd.Stop();
                listener.Close();
            }

            /// <summary>
            /// Each setting is assigned in turn, and any exception leaves the rest at their
            /// defaults. For example, a file with only two lines sets ip and Port, then line index
            /// 2 throws, so reloadmin stays 0 and no reload timer is created. A reload value
            /// outside -32768..32767 fails in the same way.
            /// </summary>
            private static void loadIpPort()
            {
                try
                {
                    string[] allLines = File.ReadAllLines(Path);
                    ip = allLines[0];
                    Port = Convert.ToInt32(allLines[1]);
                    reloadmin = Convert.ToInt16(allLines[2]);
                    Startdt = Startdt.AddMinutes(reloadmin);
                    Command = allLines[3];
                    ApplicationFrom = allLines[4];
                }
                catch
                {
                }
            }

            // Thread signal.  
            private static ManualResetEvent allDone = new ManualResetEvent(false);
            /// <summary>
            /// Used when the settings file gives no port.
            /// </summary>
            private static int Port = 8170;
            /// <summary>
            /// Empty by default, which matches no host address, so StartListening falls back to the
            /// last address in the host list.
            /// </summary>
            private static string ip = "";
            private static int reloadmin = 0;
            /// <summary>
            /// Only the exact value "Insert" lets rows be inserted. Any other value sends every row
            /// down the update path.
            /// </summary>
            private static string Command = "Insert";
            /// <summary>
            /// Only the exact, case-sensitive text "True" makes WriteData and the query readers
            /// pass an application id to the business objects.
            /// </summary>
            private static string ApplicationFrom = "False";


            public static void StartListening()
            {
                try
                {
                    //GET LOCAL ADDRESS 

                    IPHostEntry ipHostInfo = Dns.Resolve(Dns.GetHostName());
                    // Starts from the last address of the host. The loop replaces it with any
                    // entry whose text equals the configured ip, and if several match, the last
                    // one wins. The socket is created for IPv4 only, so an IPv6 choice makes Bind
                    // throw.
                    IPAddress ipAddress = ipHostInfo.AddressList[ipHostInfo.AddressList.Length - 1];
                    for (int ii = 0; ii < ipHostInfo.AddressList.Length; ii++)
                    {
                        if (ipHostInfo.AddressList[ii].ToString().Equals(ip))
                            ipAddress = ipHostInfo.AddressList[ii];
                    }
                    // The host's address list leaves out the loopback address, which the setting may name.
                    if (ip.Equals(IPAddress.Loopback.ToString()))
                        ipAddress = IPAddress.Loopback;
                    IPEndPoint localEndPoint = new IPEndPoint(ipAddress, Port);

                    listener = new Socket(AddressFamily.InterNetwork,
                        SocketType.Stream, ProtocolType.Tcp);
                    Waitting();
                    // Bind the socket to the local endpoint and listen for incoming connections.  
                    listener.Bind(localEndPoint);
                    // Up to 100 connections can wait in the queue while earlier ones are being
                    // accepted.
                    listener.Listen(100);

                    // Keeps only one BeginAccept pending at a time. The thread waits on allDone
                    // until AcceptCallback signals, then posts the next accept. The loop ends only
                    // through an exception.
                    while (true)
                    {
                        // Set the event to nonsignaled state.  
                        allDone.Reset();

                        // Start an asynchronous socket to listen for connections.  
                        listener.BeginAccept(
                            new AsyncCallback(AcceptCallback), listener);

                        // Wait until a connection is made before continuing.  
                        allDone.WaitOne();
                    }

                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("\n");
                    Console.WriteLine(ex.Message);
                }
            }

            /// <summary>
            /// Sets allDone first, so the main thread can post the next accept while this
            /// connection is still being read. Each connection gets its own StateObject.
            /// </summary>
            public static void AcceptCallback(IAsyncResult ar)
            {
                try
                {
                    // Signal the main thread to continue.  
                    allDone.Set();

                    // Get the socket that handles the client request.  
                    Socket listener = (Socket)ar.AsyncState;
                    Socket handler = listener.EndAccept(ar);

                    // Create the state object.  
                    StateObject state = new StateObject();
                    state.workSocket = handler;
                    handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0,
                        new AsyncCallback(ReadCallback), state);
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("\n");
                    Console.WriteLine(ex.Message);
                }
            }

            /// <summary>
            /// A request ends at "&lt;EOF&gt;". The first ten characters choose the action, and the
            /// text between them and the tag is the id. For example,
            /// "GetParams:12&amp;Application=abc&lt;EOF&gt;" gives the id "12&amp;Application=abc".
            /// Any other text is treated as an XML snapshot for WriteData.
            /// </summary>
            public static void ReadCallback(IAsyncResult ar)
            {
                try
                {
                    String content = String.Empty;

                    // Retrieve the state object and the handler socket  
                    // from the asynchronous state object.  
                    StateObject state = (StateObject)ar.AsyncState;
                    Socket handler = state.workSocket;

                    // Read data from the client socket.   
                    int bytesRead = handler.EndReceive(ar);

                    // Zero bytes means the client closed its side before sending "<EOF>", so the
                    // socket is closed with no reply.
                    if (bytesRead > 0)
                    {
                        // There  might be more data, so store the data received so far.  
                        state.sb.Append(Encoding.ASCII.GetString(
                            state.buffer, 0, bytesRead));

                        // Check for end-of-file tag. If it is not there, read
                        // more data.  
                        content = state.sb.ToString();
                        // The search runs over all text gathered so far, so a tag split across two
                        // receives is still found.
                        if (content.IndexOf("<EOF>") > -1)
                        {
                            string id = "";
                            try
                            {
                                // If "<EOF>" starts before index 10, Substring throws and the id
                                // becomes empty. For XML snapshots the id is computed but never
                                // used.
                                id = content.Substring(10, content.IndexOf("<EOF>") - 10);
                            }
                            catch
                            {
                                id = "";
                            }
                            content = content.Replace("<EOF>", "").Replace(Environment.NewLine, "");
                            Waitting();
                            Console.WriteLine("\n" + content);

                            // Content shorter than ten characters, such as "abc<EOF>", makes
                            // Substring throw. The catch below then closes the socket without a
                            // reply.
                            if (content.Substring(0, 10).Equals("GetParams:"))
                                Send(handler, ReadParams(id));
                            else
                            if (content.Substring(0, 10).Equals("GetRelays:"))
                                Send(handler, ReadMaxRelaysSnaps(id).Replace(Environment.NewLine, ""));
                            else
                                     if (WriteData(content))
                            { Send(handler, "True<EOF>"); }
                            else
                            { handler.Shutdown(SocketShutdown.Both); handler.Close(); }


                        }
                        else
                        {
                            // Not all data received. Get more.  
                            handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0,
                            new AsyncCallback(ReadCallback), state);
                        }
                    }
                    else
                    { handler.Shutdown(SocketShutdown.Both); handler.Close(); }
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("\n");
                    Console.WriteLine(ex.Message);
                    // Nothing was sent: the connection is closed.
                    ((StateObject)ar.AsyncState).workSocket.Close();
                }
            }

            /// <summary>
            /// Encoding.ASCII turns every character above 127 into '?', so the reply must be plain
            /// ASCII to arrive unchanged. The socket is closed in SendCallback, so each connection
            /// carries exactly one request and one reply.
            /// </summary>
            private static void Send(Socket handler, String data)
            {
                try
                {
                    // Convert the string data to byte data using ASCII encoding.  
                    byte[] byteData = Encoding.ASCII.GetBytes(data);

                    // Begin sending the data to the remote device.  
                    handler.BeginSend(byteData, 0, byteData.Length, 0,
                        new AsyncCallback(SendCallback), handler);
                    Waitting();
                    Console.WriteLine("\n" + data);
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("\n");
                    Console.WriteLine(ex.Message);
                }
            }

            /// <summary>
            /// Shutdown and Close run only after EndSend returns, so the reply is fully handed to
            /// the socket before the connection ends.
            /// </summary>
            private static void SendCallback(IAsyncResult ar)
            {
                try
                {
                    // Retrieve the socket from the state object.  
                    Socket handler = (Socket)ar.AsyncState;

                    // Complete sending the data to the remote device.  
                    handler.EndSend(ar);

                    handler.Shutdown(SocketShutdown.Both);
                    handler.Close();
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("\n");
                    Console.WriteLine(ex.Message);
                }
            }


            /// <summary>
            /// The name of the first table chooses the path. For example,
            /// "&lt;DocumentElement&gt;&lt;RelaysSnaps&gt;…&lt;/RelaysSnaps&gt;&lt;/DocumentElement&gt;"
            /// gives "RelaysSnaps", and any other name is stored as sensor snapshots. Each column
            /// is read in its own try, so a missing column leaves that field at the object's
            /// default, and RegDateTime falls back to now. Rows are written one by one, so rows
            /// before a failing one stay stored.
            /// </summary>
            private static Boolean WriteData(string content)
            {

                DataTable dt = new DataTable();
                try
                {
                    StringReader sr = new StringReader(content);
                    DataSet ds = new DataSet();
                    ds.ReadXml(sr);
                    // With no row elements, the DataSet has no table, so this throws and the
                    // method returns false.
                    dt = ds.Tables[0];
                }
                catch { return false; }
                //check if relays snaps
                if (dt.TableName == "RelaysSnaps")
                {
                    //ADD RELAYS SNAPS
                    try
                    {
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            RelaysSnaps rSnaps = new RelaysSnaps();
                            // Id stays empty for an insert. The update path replaces it with the
                            // id found by ReadMaxId.
                            rSnaps.Fields.Id = "";
                            try { rSnaps.Fields.Controller.Id = dt.Rows[i]["Controller"].ToString(); }
                            catch { }
                            try { rSnaps.Fields.Pin = dt.Rows[i]["Pin"].ToString(); }
                            catch { }
                            try { rSnaps.Fields.ms = Convert.ToDouble(dt.Rows[i]["ms"]); }
                            catch { }
                            try { rSnaps.Fields.Value = dt.Rows[i]["Value"].ToString(); }
                            catch { }
                            try { rSnaps.Fields.replays = Convert.ToDouble(dt.Rows[i]["replays"]); }
                            catch { }
                            try { rSnaps.Fields.RegDateTime = Convert.ToDateTime(dt.Rows[i]["RegDateTime"]); }
                            catch { rSnaps.Fields.RegDateTime = DateTime.Now; }
                            string ApplicationFromId = "";

                            // When the flag is not "True", an empty application id is passed to
                            // every call, even if the row has an Application column.
                            if (ApplicationFrom == "True")
                            {
                                try { ApplicationFromId = dt.Rows[i]["Application"].ToString(); }
                                catch { }
                            }
                            try { rSnaps.Fields.RegDateTime = Convert.ToDateTime(dt.Rows[i]["RegDateTime"]); }
                            catch { rSnaps.Fields.RegDateTime = DateTime.Now; }

                            string cmd = "Insert";
                            // Upper-casing means "update" and "Update" both match. A row without a
                            // Command column keeps "Insert".
                            try { cmd = dt.Rows[i]["Command"].ToString().ToUpper(); }
                            catch { }
                            // For example, with the setting "Insert", a row saying "update" is
                            // updated and any other row is inserted. With any other setting, every
                            // row is updated.
                            if (Command == "Insert" && cmd != "UPDATE")
                            {
                                // A non-empty returned string counts as failure. The server is
                                // then stopped, and EndDescription carries the row's controller,
                                // pin, ms and value to the next process.
                                if (rSnaps.Insert(ApplicationFromId).Length > 0)
                                {
                                    EndDescription = "Error_insert_data_controller/pin/ms/value:" + rSnaps.Fields.Controller.Id + "/" + rSnaps.Fields.Pin + "/" + rSnaps.Fields.ms + "/" + rSnaps.Fields.Value;
                                    EndProgram();
                                    return false;
                                }
                                new AutomationClassLibrary.BusinessObjects.ProData().ExecDesition(ApplicationFromId, "AutomationClassLibrary.dll", "");
                            }
                            else
                            {
                                // The update goes to the record whose id ReadMaxId returns for
                                // this controller, pin, time and application.
                                rSnaps.Fields.Id = rSnaps.ReadMaxId(rSnaps.Fields.Controller.Id, rSnaps.Fields.Pin, rSnaps.Fields.RegDateTime, ApplicationFromId);
                                if (rSnaps.Update(ApplicationFromId).Length > 0)
                                {
                                    EndDescription = "Error_Update_data_controller/pin/ms/value:" + rSnaps.Fields.Controller.Id + "/" + rSnaps.Fields.Pin + "/" + rSnaps.Fields.ms + "/" + rSnaps.Fields.Value;
                                    EndProgram();
                                    return false;
                                }
                                new AutomationClassLibrary.BusinessObjects.ProData().ExecDesition(ApplicationFromId, "AutomationClassLibrary.dll", "");

                            }
                        }
                    }
                    catch
                    {
                        // Exceptions reach here from parsing or from ExecDesition. They return
                        // false without stopping the server, unlike a failed insert or update.
                        return false;
                    }

                    return true;
                }
                else
                {
                    //ADD SENSORS SNAPS
                    try
                    {
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            SensorsSnap sSnaps = new SensorsSnap();
                            sSnaps.Fields.Id = "";
                            try { sSnaps.Fields.Controller.Id = dt.Rows[i]["Controller"].ToString(); }
                            catch { }
                            try { sSnaps.Fields.Pin = dt.Rows[i]["Pin"].ToString(); }
                            catch { }
                            try { sSnaps.Fields.IOTms = Convert.ToDouble(dt.Rows[i]["ms"]); }
                            catch { }
                            try { sSnaps.Fields.IOTValue = Convert.ToDouble(dt.Rows[i]["Value"].ToString().Replace(".", new bhtaFramework.bhtaFramework().DecimaSeperator)); }
                            catch { }
                            try { sSnaps.Fields.Comments = dt.Rows[i]["Comments"].ToString(); }
                            catch { }
                            try { sSnaps.Fields.RegDateTime = Convert.ToDateTime(dt.Rows[i]["RegDateTime"]); }
                            catch { sSnaps.Fields.RegDateTime = DateTime.Now; }
                            string ApplicationFromId = "";

                            if (ApplicationFrom == "True")
                            {
                                try { ApplicationFromId = dt.Rows[i]["Application"].ToString(); }
                                catch { }
                            }
                            string cmd = "Insert";
                            try { cmd = dt.Rows[i]["Command"].ToString().ToUpper(); }
                            catch { }
                            if (Command == "Insert" && cmd != "UPDATE")
                            {
                                if (sSnaps.Insert(ApplicationFromId).Length > 0)
                                {
                                    EndDescription = "Error_insert_data_controller/pin/ms/value:" + sSnaps.Fields.Controller.Id + "/" + sSnaps.Fields.Pin + "/" + sSnaps.Fields.IOTms + "/" + sSnaps.Fields.IOTValue;
                                    EndProgram();
                                    return false;
                                }
                                new AutomationClassLibrary.BusinessObjects.ProData().ExecDesition(ApplicationFromId, "AutomationClassLibrary.dll", "");
                            }
                            else
                            {
                                sSnaps.Fields.Id = sSnaps.ReadMaxId(sSnaps.Fields.Controller.Id, sSnaps.Fields.Pin, sSnaps.Fields.RegDateTime, ApplicationFromId);
                                if (sSnaps.Update(ApplicationFromId).Length > 0)
                                {
                                    EndDescription = "Error_Update_data_controller/pin/ms/value:" + sSnaps.Fields.Controller.Id + "/" + sSnaps.Fields.Pin + "/" + sSnaps.Fields.IOTms + "/" + sSnaps.Fields.IOTValue;
                                    EndProgram();
                                    return false;
                                }
                                new AutomationClassLibrary.BusinessObjects.ProData().ExecDesition(ApplicationFromId, "AutomationClassLibrary.dll", "");
                            }
                        }
                    }
                    catch
                    {
                        return false;
                    }
                    return true;
                }
            }

            /// <summary>
            /// Returns the text after the last "&amp;Application=". For example,
            /// "12&amp;Application=abc" gives tt = 2, removes "12" and the marker, and returns
            /// "abc". Without the marker, it returns a new GUID string.
            /// </summary>
            private static string ReadApplicationFromId(string idAndapplication)
            {
                int tt = idAndapplication.LastIndexOf("&Application=");
                string strAppl = Guid.NewGuid().ToString();
                if (tt > -1)
                    strAppl = idAndapplication.Replace(idAndapplication.Substring(0, tt), "").Replace("&Application=", "");
                return strAppl;
            }

            /// <summary>
            /// Strips the application part from the id before reading. When the flag is not "True",
            /// the application id is cleared only after stripping, so the id never keeps the
            /// marker. The reply is one Record holding the controller's four intervals, with its
            /// Comments sent as Command, followed by "&lt;EOF&gt;".
            /// </summary>
            private static string ReadParams(string id)
            {
                string strAppl = "";
                if (id.IndexOf("&Application=") > -1)
                    strAppl = ReadApplicationFromId(id);
                id = id.Replace("&Application=" + strAppl, "");
                if (ApplicationFrom != "True")
                    strAppl = "";

                Controllers cont = new Controllers();
                cont.Read(id, strAppl);


                string ss = "<Record>";
                ss = ss + "<InterValP>" + cont.Fields.InterValP.ToString() + "</InterValP>";
                ss = ss + "<InterValA>" + cont.Fields.InterValA.ToString() + "</InterValA>";
                ss = ss + "<InterValD>" + cont.Fields.InterValD.ToString() + "</InterValD>";
                ss = ss + "<InterValR>" + cont.Fields.InterValR.ToString() + "</InterValR>";
                ss = ss + "<Command>" + cont.Fields.Comments + "</Command>";
                ss = ss + "</Record>";
                return ss + "<EOF>";
            }
            /// <summary>
            /// Builds one Params row per relay row: the pin goes to Command and the value to Value.
            /// A value that is not numeric or is outside the Int16 range throws to ReadCallback,
            /// which closes the connection without a reply.
            /// </summary>
            private static string ReadMaxRelaysSnaps(string id)
            {
                string strAppl = "";
                if (id.IndexOf("&Application=") > -1)
                    strAppl = ReadApplicationFromId(id);
                id = id.Replace("&Application=" + strAppl, "");
                if (ApplicationFrom != "True")
                    strAppl = "";
                schema schema = new schema();
                DataTable paramsTable = schema.GetShemaParams();
                DataRow exrow;

                RelaysSnaps expl = new RelaysSnaps();
                DataTable dt = expl.ReadZoomMaxFromController(id, strAppl);
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    exrow = paramsTable.NewRow();
                    exrow["Command"] = dt.Rows[i]["Pin"].ToString();
                    // The Int16 is stored into a string column, so the reply carries the number as
                    // text with no fraction.
                    exrow["Value"] = Convert.ToInt16(dt.Rows[i]["Value"]);
                    paramsTable.Rows.Add(exrow);
                }
                StringWriter sw = new StringWriter();
                // A DataTable outside any DataSet is written under a "DocumentElement" root, and
                // each row becomes a "Params" element.
                paramsTable.WriteXml(sw);
                string ss = sw.ToString().Replace(Environment.NewLine, "") + "<EOF>";
                return ss;
            }


        }
    }

    /// <summary>
    /// Builds empty tables whose column names and table name set the XML element names used on the
    /// wire. Every column is typed as a string.
    /// </summary>
    class schema
    {
        /// <summary>
        /// The table name "Params" becomes the element name of each row in the GetRelays reply.
        /// </summary>
        public DataTable GetShemaParams()
        {
            DataTable dt = new DataTable("Params");
            DataColumn column;
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "Command";
            dt.Columns.Add(column);
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "Value";
            dt.Columns.Add(column);

            return dt;
        }

        /// <summary>
        /// The column names Controller, Pin, ms and Value match those that WriteData reads from
        /// sensor rows.
        /// </summary>
        public DataTable GetShemaSensorsSnaps()
        {
            DataTable dt = new DataTable("SensorsSnaps");
            DataColumn column;
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "Controller";
            dt.Columns.Add(column);
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "Pin";
            dt.Columns.Add(column);
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "ms";
            dt.Columns.Add(column);
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "Value";
            dt.Columns.Add(column);

            return dt;
        }

    }
}
