/*
 * End-to-end tests of the socket server: each starts a Server, sends controller messages, and
 * checks both the answer text and what the business objects read back from the database
 * afterwards. Readings and relay states go in as XML documents ending with <EOF>, GetParams: and
 * GetRelays: requests are answered with XML, and other tests cover the manual input folder, the
 * timed shutdown with its reload log, and picking a database by application name.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using AutomationClassLibrary.BusinessObjects;
using AutomationClassLibrary.Tests;
using Xunit;

namespace AutomationSocketServer.Tests
{
    public class ServerTests
    {
        const string Eof = "<EOF>";

        /// <summary>
        /// Every message ends with the &lt;EOF&gt; marker, and the expected answers carry it too.
        /// </summary>
        static string Document(params string[] rows)
        {
            return "<DocumentElement>" + string.Concat(rows) + "</DocumentElement>" + Eof;
        }

        /// <summary>
        /// Gives a reading a time relative to now, e.g. At(-2) is two minutes ago.
        /// </summary>
        static string At(int minutes)
        {
            return "<RegDateTime>" + DateTime.Now.AddMinutes(minutes).ToString("yyyy-MM-dd HH:mm:ss") + "</RegDateTime>";
        }

        [Fact]
        public void ServerStartsWithItsSettingsAndMakesItsFolders()
        {
            using (var server = new Server(command: "Insert"))
            {
                Assert.Contains("IP:127.0.0.1 Port:" + server.Port, server.Output);
                Assert.Contains("Command: Insert", server.Output);
                Assert.True(Directory.Exists(Path.Combine(server.Folder, "SocketServer", "SensorsSnaps", "backup")));
            }
        }

        [Fact]
        public void ReadingsAreRecordedAndDecisionsRun()
        {
            var plant = new Plant();
            string relation = "Decision " + Guid.NewGuid();
            var decision = new ProData();
            // The decision's code inserts an Auxiliary row with a unique relation, so finding that
            // row later proves the server ran the decision.
            decision.Fields.CodeC = "public class TalviNoClass { public string main(double v) { var a = new AutomationClassLibrary.BusinessObjects.Auxiliary(); a.Fields.Relation = \"" + relation + "\"; return a.Insert(); } }";
            decision.Fields.DefStatus = "1";
            Plant.Ok(decision.Insert());
            try
            {
                // Both readings go in one document, and the whole document gets a single "True"
                // answer.
                using (var server = new Server())
                    Assert.Equal("True" + Eof, server.Send(Document(Server.Row("SensorsSnaps", plant.Id, plant.Pin, "215.5", At(-2)), Server.Row("SensorsSnaps", plant.Id, plant.Pin, "321", At(-1)))));
                Assert.Equal(2, new Sensors().GetSensorStats(plant.Id, plant.Pin).Rows[0]["CountId"]);
                // The raw 215.5 is expected back as 21.55, so what is stored is the calibrated
                // value, not the raw text.
                Assert.Equal(21.55, new Sensors().GetSensorStats(plant.Id, plant.Pin).Rows[0]["MinValue"]);
                Assert.Equal(1, new SensorsSnap().ReadMax(plant.Id, plant.Pin, Alarm: true));
                Plant.Ok(new Auxiliary().ReadFromRelation(relation));
                // A reading for an unknown controller gets no answer at all.
                using (var server = new Server())
                    Assert.Equal("", server.Send(Document(Server.Row("SensorsSnaps", "none", plant.Pin, "1"))));
            }
            finally
            {
                // The decision is removed even when an assertion fails.
                Plant.Ok(new ProData().Delete(decision.Fields.Id));
            }
        }

        [Fact]
        public void RelayStatesAreInsertedOrUpdatedAndReadBack()
        {
            var plant = new Plant();
            string controller = plant.Id;
            using (var server = new Server())
            {
                Assert.Equal("True" + Eof, server.Send(Document(Server.Row("RelaysSnaps", controller, "D1", "1"), Server.Row("RelaysSnaps", controller, "D2", "0"))));
                // The Command element makes this row an update of D2, so both relays then read 1
                // and, below, D2 still has a single row.
                Assert.Equal("True" + Eof, server.Send(Document(Server.Row("RelaysSnaps", controller, "D2", "1", "<Command>Update</Command>"))));
                Assert.Equal("<DocumentElement>  <Params>    <Command>D1</Command>    <Value>1</Value>  </Params>  <Params>    <Command>D2</Command>    <Value>1</Value>  </Params></DocumentElement>" + Eof,
                    server.Send("GetRelays:" + controller + Eof));
            }
            Assert.Equal(1, new RelaysSnaps().ReadSnaps(DateTime.Now, controller, "D2", 10).Rows.Count);
        }

        [Fact]
        public void ParametersOfAControllerAreAnswered()
        {
            var controller = new Controllers();
            controller.Fields.InterValP = 60;
            controller.Fields.InterValR = 2.5;
            controller.Fields.Comments = "RESET";
            Plant.Ok(controller.Insert());
            using (var server = new Server())
            {
                Assert.Equal("<Record><InterValP>60</InterValP><InterValA>0</InterValA><InterValD>0</InterValD><InterValR>2.5</InterValR><Command>RESET</Command></Record>" + Eof,
                    server.Send("GetParams:" + controller.Fields.Id + Eof));
                // An unknown controller still gets a record, with zeros and an empty command.
                Assert.Equal("<Record><InterValP>0</InterValP><InterValA>0</InterValA><InterValD>0</InterValD><InterValR>0</InterValR><Command></Command></Record>" + Eof,
                    server.Send("GetParams:none" + Eof));
                // Each of the next three exchanges could wait 10 seconds; finishing all within 5
                // shows the server closes these connections itself.
                var watch = Stopwatch.StartNew();
                Assert.Equal("", server.Send("not xml" + Eof, 10000));
                Assert.Equal("", server.Send("Hi" + Eof, 10000));
                using (var client = new TcpClient("127.0.0.1", server.Port))
                {
                    // Closing the sending side without any message must also be answered by a
                    // close, so Read returns 0 bytes.
                    client.Client.Shutdown(SocketShutdown.Send);
                    client.ReceiveTimeout = 10000;
                    Assert.Equal(0, client.GetStream().Read(new byte[1], 0, 1));
                }
                Assert.InRange(watch.ElapsedMilliseconds, 0, 5000);
            }
        }

        [Fact]
        public void ManualInputFilesAreRecordedAndMovedToBackup()
        {
            var plant = new Plant();
            using (var server = new Server())
            {
                string input = Path.Combine(server.Folder, "SocketServer", "SensorsSnaps");
                Directory.Delete(input, true);
                Thread.Sleep(5000);
                Directory.CreateDirectory(Path.Combine(input, "backup"));
                File.WriteAllText(Path.Combine(input, "readings"), Server.Row("SensorsSnaps", plant.Id, plant.Pin, "150"));
                // The file vanishing, within about 20 seconds, shows the server has picked it up;
                // it must then be the only file in backup.
                for (int i = 0; i < 100 && File.Exists(Path.Combine(input, "readings")); i++) Thread.Sleep(200);
                Assert.Single(Directory.GetFiles(Path.Combine(input, "backup")));
            }
            // The raw 150 is expected to be stored as 15.
            Assert.Equal(15, new SensorsSnap().ReadMax(plant.Id, plant.Pin));
        }

        [Fact]
        public void ServerClosesAfterItsMinutesAndStartsReload()
        {
            using (var server = new Server(reloadMinutes: 1))
            {
                // With reload set to one minute, the process must exit by itself within 100
                // seconds.
                Assert.True(server.Process.WaitForExit(100000));
                string log = Path.Combine(server.Folder, "reload.log");
                // The log may appear a little after the exit, so it is polled for up to 10 seconds
                // before its text is checked.
                for (int i = 0; i < 50 && !(File.Exists(log) && File.ReadAllText(log).Length > 0); i++) Thread.Sleep(200);
                Assert.Contains("Normal_Restart_!", File.ReadAllText(log));
            }
        }

        [Fact]
        public void ApplicationNamedInTheRequestOrRowPicksItsDatabase()
        {
            // A random name gives this test a database of its own, apart from the default one.
            string application = "App" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var controller = new Controllers();
            controller.Fields.InterValP = 7;
            Plant.Ok(controller.Insert(application));
            string id = controller.Fields.Id;
            using (var server = new Server(applicationFrom: "True"))
            {
                Assert.StartsWith("<Record><InterValP>7</InterValP>", server.Send("GetParams:" + id + "&Application=" + application + Eof));
                // Without &Application= the default database is used, where this controller does
                // not exist, so the zero record comes back.
                Assert.StartsWith("<Record><InterValP>0</InterValP>", server.Send("GetParams:" + id + Eof));
                Assert.Equal("True" + Eof, server.Send(Document(Server.Row("RelaysSnaps", id, "D1", "1", "<Application>" + application + "</Application>"))));
                Assert.Contains("<Command>D1</Command>", server.Send("GetRelays:" + id + "&Application=" + application + Eof));
            }
            Assert.Equal("1", new RelaysSnaps().ReadMax(id, "D1", null, false, application));
            // The relay row went only to the named application's database; the default one has
            // none for this controller.
            Assert.Equal("", new RelaysSnaps().ReadMax(id, "D1"));
        }
    }
}
