/*
 * Tests sensor readings, each of which passes the sensor type's calibration script, the sensor's
 * filter and its alarm script before it is saved. With Plant's default scripts a reading is stored
 * as raw/10 and raises the alarm above 30. The tests record raw values for a plant's pin, then
 * check the latest value and alarm, refusals, reads by count and by time steps, averages and
 * statistics. They also check dashboard listings with an Auxiliary filter and the block's
 * dashboard picture. Values pulls one column of a table as doubles in row order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    public class SensorsSnapTests
    {
        static double[] Values(DataTable table, string column = "Value")
        {
            return table.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[column])).ToArray();
        }

        [Fact]
        public void ReadingIsCalibratedFilteredAlarmedAndSaved()
        {
            var plant = new Plant(filter: 1);
            var snaps = new SensorsSnap();
            Plant.Ok(plant.Record(215, DateTime.Now.AddMinutes(-3)));
            Assert.Equal(21.5, snaps.ReadMax(plant.Id, plant.Pin));
            // Alarm: true answers with the alarm state, 0 because 21.5 is not above 30.
            Assert.Equal(0, snaps.ReadMax(plant.Id, plant.Pin, Alarm: true));

            DateTime inBand = DateTime.Now.AddMinutes(-2);
            Plant.Ok(plant.Record(224, inBand));
            // 224 becomes 22.4, only 0.9 from the saved 21.5 with filter 1; Record still answers
            // with success, yet no reading exists at that time.
            Assert.Equal(0, snaps.ReadSnapExist(plant.Id, plant.Pin, inBand, ""));

            Plant.Ok(plant.Record(321, DateTime.Now.AddMinutes(-1)));
            Assert.Equal(32.1, snaps.ReadMax(plant.Id, plant.Pin));
            // 32.1 is above 30, so the alarm is 1.
            Assert.Equal(1, snaps.ReadMax(plant.Id, plant.Pin, Alarm: true));

            var update = new SensorsSnap();
            // The latest reading's Id; the update gives it raw 100, so 10 and no alarm.
            update.Fields.Id = snaps.ReadMaxId(plant.Id, plant.Pin, DateTime.Now);
            update.Fields.Controller.Id = plant.Id;
            update.Fields.Pin = plant.Pin;
            update.Fields.IOTValue = 100;
            Plant.Ok(update.Update());
            Assert.Equal(10, snaps.ReadMax(plant.Id, plant.Pin));
            Assert.Equal(0, snaps.ReadMax(plant.Id, plant.Pin, Alarm: true));
        }

        [Fact]
        public void ReadingOfAnUnknownPinOrWithABadFormulaIsRefused()
        {
            var plant = new Plant("public class TalviNoClass { public double main(double value, double ms) { return value } }");
            // This calibration script does not compile, so the reading is refused with this text
            // and nothing is stored.
            Assert.Equal("Error Calibration", plant.Record(1, DateTime.Now));
            // An unknown pin is answered with the not-found text.
            Assert.Equal(Plant.NotFound, plant.Record(1, DateTime.Now, "none"));
            Assert.Equal(0, new Sensors().GetSensorStats(plant.Id, plant.Pin).Rows.Count);

            var text = new Plant("public class TalviNoClass { public string main(double value, double ms) { return \"n/a\"; } }");
            // A calibration script that answers with text instead of a number is refused the same
            // way.
            Assert.Equal("Error Calibration", text.Record(1, DateTime.Now));
            Assert.Equal(0, new Sensors().GetSensorStats(text.Id, text.Pin).Rows.Count);
        }

        [Fact]
        public void ReadingsAreReadBack()
        {
            var plant = new Plant();
            // now is set one second back so that readings at whole-minute offsets from it are
            // already in the past.
            DateTime now = DateTime.Now.AddSeconds(-1), first = now.AddMinutes(-3);
            Plant.Ok(plant.Record(200, first));
            Plant.Ok(plant.Record(350, now.AddMinutes(-2)));
            Plant.Ok(plant.Record(250, now.AddMinutes(-1)));
            var snaps = new SensorsSnap();
            // Raw 200, 350 and 250 at −3, −2 and −1 min are stored as 20, 35 and 25; the latest is
            // 25.
            Assert.Equal(25, snaps.ReadMax(plant.Id, plant.Pin));
            Assert.Equal(now.AddMinutes(-1).ToString("yyyy-MM-dd HH:mm:ss"), snaps.ReadMaxDateTime(plant.Id, plant.Pin).ToString("yyyy-MM-dd HH:mm:ss"));
            Assert.Equal(new double[] { 25 }, Values(snaps.ReadZoomMax(plant.Block.Fields.id, now)));
            // ReadBlockAlarm is 1 at −1.5 min, where the latest reading is 35, and 0 at now, where
            // it is 25.
            Assert.Equal(1, snaps.ReadBlockAlarm(plant.Block.Fields.id, now.AddMinutes(-1.5)));
            Assert.Equal(0, snaps.ReadBlockAlarm(plant.Block.Fields.id, now));
            Assert.Equal(1, snaps.ReadSnapExist(plant.Id, plant.Pin, first, ""));

            // The two newest readings, newest first.
            Assert.Equal(new double[] { 25, 35 }, Values(snaps.ReadSnaps(now, plant.Id, plant.Pin, 2)));
            // Sampling at −0.5, −1.5 and −2.5 min, 60 seconds apart, gives 25, 35 and 20.
            Assert.Equal(new double[] { 25, 35, 20 }, Values(snaps.ReadSnapsTime(now.AddSeconds(-30), plant.Id, plant.Pin, 60, 3)));
            Assert.Equal(3, snaps.ReadDates(plant.Block.Fields.id, now).Rows.Count);
            // The first day row is the day of the first reading, with the sensor's description and
            // the day's highest value 35.
            DataRow day = snaps.ReadDatesDistinct(60, plant.Pin).Rows[0];
            Assert.Equal(first.ToString("yyyy-MM-dd"), day["YearMonthDay"]);
            Assert.Equal(plant.Sensor.Fields.Description, day["Description"]);
            Assert.Equal(35.0, day["MaxValue"]);

            var filter = new Auxiliary();
            filter.Fields.Relation = "Filter-" + plant.Pin;
            // The Auxiliary whose relation is "Filter-" plus the pin name adds its text as a
            // condition on that pin's dashboard values.
            filter.Fields.ValueString = "Value > 22 And";
            Plant.Ok(filter.Insert());
            Assert.Equal(new double[] { 35, 25 }, Values(snaps.ReadValuesFromSensorsSnapsDashboard(now, "10", "Controller = '" + plant.Id + "'", "", plant.Pin)));
            Assert.Equal(new double[] { 20, 35, 25 }, Values(snaps.ReadValuesFromSensorsSnapsDashboard(now, "10", "Controller = '" + plant.Id + "'")));

            DataTable averages = snaps.ReadSnapsAvr(now, plant.Id, plant.Pin, 60, 3);
            Assert.InRange((double)averages.Rows[0]["Value"], 20, 35);
            Assert.Equal(80 / 3.0, (double)averages.Rows[1]["Value"], 6);
            Assert.Equal(25, (double)snaps.ReadSnapsAvr(now, plant.Id, plant.Pin, 60, 1).Rows[1]["Value"]);
            // Median 25, mode 35, range 35 − 20 = 15, max 35, min 20.
            Assert.Equal(new double[] { 25, 35, 15, 35, 20 }, Values(snaps.ReadSnapsAvg(now, plant.Id, new List<string> { plant.Pin }, 60, 3), "Period"));
            Assert.Equal(35, (double)snaps.ReadSnapsAvg(now, plant.Id, new List<string> { plant.Pin }, 60, 2).Rows[0]["Period"]);

            string id = snaps.ReadMaxId(plant.Id, plant.Pin, now);
            var read = new SensorsSnap();
            Plant.Ok(read.Read(id));
            Assert.Equal(250, read.Fields.IOTValue);
            var list = new SensorsSnap("%");
            list.Fields.Controller.Id = plant.Id;
            Assert.Equal(3, list.ReadZoom("").Rows.Count);
            // Deleting the reading of 25 leaves 20 and 35.
            Plant.Ok(new SensorsSnap().Delete(id));
            Assert.Equal(Plant.NotFound, new SensorsSnap().Read(id));

            // With a new 20 the values are 20, 35, 20, so the most frequent value, the mode in row
            // 1, is 20.
            Plant.Ok(plant.Record(200, now.AddMinutes(-0.5)));
            Assert.Equal(20, (double)snaps.ReadSnapsAvg(now, plant.Id, new List<string> { plant.Pin }, 60, 3).Rows[1]["Period"]);
            var other = new Plant();
            // The second plant's sensor is moved onto this plant's pin, and a reading of 500 is
            // recorded for the second controller under that pin name.
            other.Sensor.Fields.Pin.id = plant.SensorPin.Fields.id;
            Plant.Ok(other.Sensor.Update());
            Plant.Ok(other.Record(500, now.AddMinutes(-0.5), plant.Pin));
            // The block's latest value is still this plant's 20, because the other controller's
            // reading belongs to another block.
            Assert.Equal(new double[] { 20 }, Values(snaps.ReadZoomMax(plant.Block.Fields.id, now)));
        }

        [Fact]
        public void DashboardShowsTheBlocksSensorsAndRelays()
        {
            var plant = new Plant();
            // The second plant shares the first plant's block, so one dashboard draws both.
            var second = new Plant(block: plant.Block);
            // Moved below the first plant's items: sensor at 20,200 and relay at 300,200.
            second.Sensor.Fields.SLeft = 20;
            second.Sensor.Fields.STop = 200;
            Plant.Ok(second.Sensor.Update());
            second.Relay.Fields.STop = 200;
            Plant.Ok(second.Relay.Update());
            Plant.Ok(plant.Record(350, DateTime.Now.AddSeconds(-2)));
            Plant.Ok(second.Record(120, DateTime.Now.AddSeconds(-2)));
            plant.State("1", DateTime.Now.AddSeconds(-2));
            second.State("0", DateTime.Now.AddSeconds(-2));

            // The dashboard picture is drawn on the block's 640×400 background.
            byte[] picture = new DashBoard().GetAutomationDashBoardImage("", plant.Block.Fields.id, true);
            using (var bitmap = new Bitmap(new MemoryStream(picture)))
            {
                Assert.Equal(new Size(640, 400), bitmap.Size);
                // Inside the first sensor's rectangle (x 20–220, y 40–140): 35 is above 30, so
                // red.
                Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(200, 130).ToArgb());
                // Inside the second sensor's rectangle (x 20–220, y 200–300): 12 raises no alarm,
                // so light blue.
                Assert.Equal(Color.LightBlue.ToArgb(), bitmap.GetPixel(200, 290).ToArgb());
                // This pixel and the next lie inside the relays' 64×64 squares at 300,40 and
                // 300,200; the expected colours are those of Plant's relay pictures.
                Assert.Equal(Color.Blue.ToArgb(), bitmap.GetPixel(360, 100).ToArgb());
                Assert.Equal(Color.Green.ToArgb(), bitmap.GetPixel(360, 260).ToArgb());
                // Outside every rectangle the white block picture shows.
                Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(600, 380).ToArgb());
            }
        }
    }
}
