/*
 * Builds a complete automation setup for tests: a block with a white 640×400 picture, two pins, a
 * controller on the block, a sensor type with a calibration script, a sensor and a relay. They are
 * inserted in that order because each later record stores the ids of earlier ones. An
 * eight-character tag cut from a new GUID goes into every name, so plants made by different tests
 * don't collide on pin names. Record and State then add sensor readings and relay states for the
 * plant's controller, addressing pins by name, while Ok, Greek and Picture are helpers shared by
 * the test classes.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    /// <summary>
    /// A block with its picture, a controller, a sensor type, a sensor and a relay, on pins whose names
    /// no other plant uses.
    /// </summary>
    class Plant
    {
        /// <summary>
        /// Calibration script: a raw reading of 215 is stored as 21.5.
        /// </summary>
        public const string Tenth = "public class TalviNoClass { public double main(double value, double ms) { return value / 10; } }";
        /// <summary>
        /// Alarm script: a calibrated value above 30, such as 32.1, raises the alarm; 30 itself
        /// does not.
        /// </summary>
        public const string Over30 = "public class TalviNoClass { public string main(double value) { return value > 30 ? \"true\" : \"false\"; } }";
        /// <summary>
        /// Text that Read answers with in these tests for an id that is absent or deleted.
        /// </summary>
        public const string NotFound = "Unable to read registration! \n\nThis record does not exist or is deleted!";

        public FilPin Block = new FilPin(), SensorPin = new FilPin(), RelayPin = new FilPin();
        public Controllers Controller = new Controllers();
        public SensorType Type = new SensorType();
        public Sensors Sensor = new Sensors();
        public Relays Relay = new Relays();

        /// <summary>
        /// The plant's controller id, the key that readings and states are filed under.
        /// </summary>
        public string Id { get { return Controller.Fields.Id; } }
        /// <summary>
        /// Readings name their pin by its name, not its id, so this is what Record sends.
        /// </summary>
        public string Pin { get { return SensorPin.Fields.name; } }

        /// <summary>
        /// calibration replaces the sensor type's script, filter sets the sensor's filter, and
        /// block lets several plants share one block so the dashboard draws them together.
        /// </summary>
        public Plant(string calibration = Tenth, double filter = 0, FilPin block = null)
        {
            string tag = Guid.NewGuid().ToString("N").Substring(0, 8);
            // Only a missing block is created; a passed one is used as is and not inserted again.
            if (block == null)
            {
                Block.Fields.name = "Block " + tag;
                Block.Fields.picture = Picture(640, 400, Color.White);
                Ok(Block.Insert(FilPin.TypeOfPin.BlockType));
            }
            else Block = block;
            SensorPin.Fields.name = "S" + tag;
            Ok(SensorPin.Insert(FilPin.TypeOfPin.Pins));
            RelayPin.Fields.name = "R" + tag;
            Ok(RelayPin.Insert(FilPin.TypeOfPin.Pins));

            Controller.Fields.Description = "Controller " + tag;
            // The controller is inserted after the block because it stores the block's id.
            Controller.Fields.Block.id = Block.Fields.id;
            Controller.Fields.InterValP = 60;
            Ok(Controller.Insert());

            Type.Fields.Description = "Type " + tag;
            // Gauge "0" reads back with the name "Digital".
            Type.Fields.Gauge.id = "0";
            Type.Fields.Calibration = calibration;
            Ok(Type.Insert());

            Sensor.Fields.Description = "Sensor " + tag;
            Sensor.Fields.Controller.Id = Id;
            Sensor.Fields.SensorType.Id = Type.Fields.Id;
            Sensor.Fields.Pin.id = SensorPin.Fields.id;
            // Theme "1" reads back as "Blue".
            Sensor.Fields.Theme.id = "1";
            Sensor.Fields.Filter = filter;
            Sensor.Fields.Alarm = Over30;
            // The rectangle at 20,40 sized 200×100 is where the dashboard test samples the
            // sensor's colour.
            Sensor.Fields.SLeft = 20; Sensor.Fields.STop = 40; Sensor.Fields.SWidth = 200; Sensor.Fields.SHeight = 100;
            Ok(Sensor.Insert());

            Relay.Fields.Description = "Relay " + tag;
            Relay.Fields.Controller.Id = Id;
            Relay.Fields.Pin.id = RelayPin.Fields.id;
            // The relay's 64×64 square at 300,40 lies to the right of the sensor's rectangle.
            Relay.Fields.SLeft = 300; Relay.Fields.STop = 40; Relay.Fields.SWidth = 64; Relay.Fields.SHeight = 64;
            Relay.Fields.pictureOn = Picture(64, 64, Color.Green);
            Relay.Fields.pictureOff = Picture(64, 64, Color.Blue);
            Ok(Relay.Insert());
        }

        /// <summary>Records a raw reading of the sensor's pin; the answer of SensorsSnap.Insert.</summary>
        public string Record(double raw, DateTime when, string pin = null)
        {
            // A new SensorsSnap per call, so each call inserts one reading.
            var reading = new SensorsSnap();
            reading.Fields.Controller.Id = Id;
            // A pin name other than the plant's lets a test address an unknown pin or another
            // plant's pin.
            reading.Fields.Pin = pin ?? Pin;
            reading.Fields.IOTValue = raw;
            reading.Fields.RegDateTime = when;
            // The answer is returned instead of checked, so tests can assert refusals such as a
            // calibration error.
            return reading.Insert();
        }

        public void State(string value, DateTime when)
        {
            var state = new RelaysSnaps();
            state.Fields.Controller.Id = Id;
            state.Fields.Pin = RelayPin.Fields.name;
            state.Fields.Value = value;
            state.Fields.RegDateTime = when;
            // Unlike Record, a relay state is expected to be accepted, so it is checked here.
            Ok(state.Insert());
        }

        public static void Ok(string result)
        {
            // The business objects report success with an empty string and failure with a message,
            // so a failure's message shows in the assert.
            Assert.Equal("", result);
        }

        /// <summary>Runs the action under the Greek culture, whose decimal separator is a comma.</summary>
        public static void Greek(Action action)
        {
            CultureInfo culture = CultureInfo.CurrentCulture;
            // el-GR formats 2.5 as "2,5", which tests that numbers are saved correctly under a
            // comma separator.
            CultureInfo.CurrentCulture = new CultureInfo("el-GR");
            // The finally restores the previous culture even if the action's assert throws, so
            // later tests keep it.
            try { action(); }
            finally { CultureInfo.CurrentCulture = culture; }
        }

        public static byte[] Picture(int width, int height, Color colour)
        {
            // Returns PNG bytes of a bitmap filled with one colour; the dashboard test finds these
            // colours by pixel.
            using (var bitmap = new Bitmap(width, height))
            using (var g = Graphics.FromImage(bitmap))
            using (var ms = new MemoryStream())
            {
                g.Clear(colour);
                bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                // ToArray copies the stream's content before the using blocks dispose it.
                return ms.ToArray();
            }
        }
    }
}
