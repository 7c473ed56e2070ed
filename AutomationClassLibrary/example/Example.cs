// Sets up a block, a controller, a sensor type, a sensor and a relay, records readings and a relay
// state, prints the latest values and statistics, and writes the dashboard picture to dashboard.png.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using AutomationClassLibrary.BusinessObjects;

static class Example
{
    /// <summary>
    /// Same as the tests' helper: PNG bytes of a single-colour bitmap.
    /// </summary>
    static byte[] Picture(int width, int height, Color colour)
    {
        using (var bitmap = new Bitmap(width, height))
        using (var g = Graphics.FromImage(bitmap))
        using (var ms = new MemoryStream())
        {
            g.Clear(colour);
            bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
            return ms.ToArray();
        }
    }

    static void Check(string result)
    {
        // The library reports success with an empty string, so any text stops the example with
        // that message.
        if (result.Length > 0) throw new Exception(result);
    }

    static void Main()
    {
        var block = new FilPin();
        block.Fields.name = "Greenhouse";
        block.Fields.picture = Picture(640, 400, Color.White);
        // Each record is inserted before the records that store its id: block, pins, controller,
        // sensor type, sensor, relay.
        Check(block.Insert(FilPin.TypeOfPin.BlockType));
        var pin = new FilPin();
        pin.Fields.name = "A0";
        Check(pin.Insert(FilPin.TypeOfPin.Pins));
        var relayPin = new FilPin();
        relayPin.Fields.name = "D5";
        Check(relayPin.Insert(FilPin.TypeOfPin.Pins));

        var controller = new Controllers();
        controller.Fields.Description = "Greenhouse controller";
        controller.Fields.Block.id = block.Fields.id;
        controller.Fields.InterValP = 60;
        Check(controller.Insert());

        var type = new SensorType();
        type.Fields.Description = "Temperature";
        type.Fields.Gauge.id = "0";
        // Stores raw/10, so 215 becomes 21.5.
        type.Fields.Calibration = "public class TalviNoClass { public double main(double value, double ms) { return value / 10; } }";
        Check(type.Insert());

        var sensor = new Sensors();
        sensor.Fields.Description = "Air";
        sensor.Fields.Controller.Id = controller.Fields.Id;
        sensor.Fields.SensorType.Id = type.Fields.Id;
        // The sensor links to its pin by id, while the readings below address it by the name "A0".
        sensor.Fields.Pin.id = pin.Fields.id;
        sensor.Fields.Theme.id = "1";
        sensor.Fields.SLeft = 20; sensor.Fields.STop = 40; sensor.Fields.SWidth = 200; sensor.Fields.SHeight = 100;
        // Raises the alarm for a calibrated value above 30.
        sensor.Fields.Alarm = "public class TalviNoClass { public string main(double value) { return value > 30 ? \"true\" : \"false\"; } }";
        Check(sensor.Insert());

        var relay = new Relays();
        relay.Fields.Description = "Fan";
        relay.Fields.Controller.Id = controller.Fields.Id;
        relay.Fields.Pin.id = relayPin.Fields.id;
        relay.Fields.SLeft = 300; relay.Fields.STop = 40; relay.Fields.SWidth = 64; relay.Fields.SHeight = 64;
        relay.Fields.pictureOn = Picture(64, 64, Color.Green);
        relay.Fields.pictureOff = Picture(64, 64, Color.Gray);
        Check(relay.Insert());

        foreach (double raw in new double[] { 215, 248, 321 })
        {
            var reading = new SensorsSnap();
            reading.Fields.Controller.Id = controller.Fields.Id;
            reading.Fields.Pin = "A0";
            reading.Fields.IOTValue = raw;
            // Offsets of raw − 400 seconds put 215, 248 and 321 at 185, 152 and 79 seconds ago, so
            // the readings are in time order and the latest is 321.
            reading.Fields.RegDateTime = DateTime.Now.AddSeconds(raw - 400);
            Check(reading.Insert());
        }
        var state = new RelaysSnaps();
        state.Fields.Controller.Id = controller.Fields.Id;
        state.Fields.Pin = "D5";
        state.Fields.Value = "1";
        // No RegDateTime is set for the state.
        Check(state.Insert());

        var snaps = new SensorsSnap();
        // With the scripts above the latest value is 32.1 and its alarm is 1, since 32.1 > 30.
        Console.WriteLine("Latest A0: " + snaps.ReadMax(controller.Fields.Id, "A0") + ", alarm " + snaps.ReadMax(controller.Fields.Id, "A0", Alarm: true));
        Console.WriteLine("Latest D5: " + new RelaysSnaps().ReadMax(controller.Fields.Id, "D5"));
        DataTable stats = new Sensors().GetSensorStats(controller.Fields.Id, "A0");
        // Statistics over 21.5, 24.8 and 32.1: count 3, min 21.5, average 78.4 / 3 ≈ 26.13, max
        // 32.1.
        Console.WriteLine("Readings " + stats.Rows[0]["CountId"] + ", min " + stats.Rows[0]["MinValue"] + ", average " + stats.Rows[0]["AvgValue"] + ", max " + stats.Rows[0]["MaxValue"]);
        // Writes the picture to dashboard.png in the current directory.
        File.WriteAllBytes("dashboard.png", new DashBoard().GetAutomationDashBoardImage("", block.Fields.id, true));
        Console.WriteLine("Dashboard written to dashboard.png");
    }
}
