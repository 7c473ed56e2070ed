/*
 * Tests sensor types and sensors built by Plant, whose calibration divides raw readings by ten.
 * The first test checks a type's round trip and its dashboard summary over recorded readings. The
 * second checks a sensor's joined read, its listings by type, block and controller, and the
 * dashboard rows. The third checks the statistics together with the times of the lowest and
 * highest value. Row finds the one row whose given column matches an id, or null when none does.
 */
using System;
using System.Data;
using System.Linq;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    public class SensorTests
    {
        static DataRow Row(DataTable list, string column, string id)
        {
            // SingleOrDefault throws if two rows match, so a duplicate id fails the test.
            return list.Rows.Cast<DataRow>().SingleOrDefault(r => r[column].ToString() == id);
        }

        [Fact]
        public void SensorTypeIsAddedChangedListedSummedAndRemoved()
        {
            var plant = new Plant();
            // Raw 200 and 400 are stored as 20 and 40 after calibration.
            Plant.Ok(plant.Record(200, DateTime.Now.AddMinutes(-2)));
            Plant.Ok(plant.Record(400, DateTime.Now.AddMinutes(-1)));

            var type = new SensorType();
            Plant.Ok(type.Read(plant.Type.Fields.Id));
            Assert.Equal("Digital", type.Fields.Gauge.name);
            type.Fields.MaxValue = 99.5;
            Plant.Ok(type.Update());
            Plant.Ok(type.Read(plant.Type.Fields.Id));
            Assert.Equal(99.5, type.Fields.MaxValue);
            Assert.NotNull(Row(new SensorType("%").ReadZoom(""), "id", plant.Type.Fields.Id));

            // Summary of the block's readings for this type: min 20, average (20 + 40) / 2 = 30,
            // max 40.
            DataRow summary = Row(new SensorType().ReadZoomDashboard("", plant.Block.Fields.id), "Id", plant.Type.Fields.Id);
            Assert.Equal(20.0, summary["MinValue"]);
            Assert.Equal(30.0, summary["AVGValue"]);
            Assert.Equal(40.0, summary["MaxValue"]);

            Plant.Ok(new SensorType().Delete(plant.Type.Fields.Id));
            Assert.Equal(Plant.NotFound, new SensorType().Read(plant.Type.Fields.Id));
        }

        [Fact]
        public void SensorIsAddedReadListedAndRemoved()
        {
            var plant = new Plant();
            var sensor = new Sensors();
            Plant.Ok(sensor.Read(plant.Sensor.Fields.Id));
            // The test expects this comment text on a sensor that Plant inserted without setting
            // it.
            Assert.Equal("@Caption=Value; @Visible=True;", sensor.Fields.Comments);
            Assert.Equal(plant.Controller.Fields.Description, sensor.Fields.Controller.Description);
            Assert.Equal(plant.Type.Fields.Description, sensor.Fields.SensorType.Description);
            Assert.Equal(plant.Pin, sensor.Fields.Pin.name);
            Assert.Equal("Blue", sensor.Fields.Theme.name);
            sensor.Fields.Description = "Changed";
            sensor.Fields.Filter = 0.5;
            Plant.Ok(sensor.Update());
            Plant.Ok(sensor.Read(plant.Sensor.Fields.Id));
            Assert.Equal(0.5, sensor.Fields.Filter);

            var byType = new Sensors("%");
            byType.Fields.SensorType.Id = plant.Type.Fields.Id;
            Assert.Equal("Changed", Row(byType.ReadZoom(""), "id", plant.Sensor.Fields.Id)["Description"]);
            var byBlock = new Sensors("%");
            byBlock.Fields.Controller.Block.id = plant.Block.Fields.id;
            // The block holds only this plant, so exactly one sensor is listed.
            Assert.Equal(1, byBlock.ReadZoom("").Rows.Count);
            var byController = new Sensors("%");
            byController.Fields.Controller.Id = plant.Id;
            Assert.Equal(plant.Pin, byController.ReadZoom("").Rows[0]["PinDescription"]);

            var dashboard = new Sensors();
            dashboard.Fields.Controller.Block.id = plant.Block.Fields.id;
            // Dashboard rows carry the sensor's rectangle, whose left edge Plant set to 20.
            Assert.Equal(20, dashboard.ReadZoomDashBoard().Rows[0]["SLeft"]);
            // With true the rows carry a sensor count, one here.
            Assert.Equal(1, dashboard.ReadZoomDashBoard("", true).Rows[0]["SensorsCount"]);
            Assert.Equal(plant.Sensor.Fields.Id, new Sensors().getIdFromPin(plant.Id + "'" + plant.Pin));

            Plant.Ok(new Sensors().Delete(plant.Sensor.Fields.Id));
            Assert.Equal(Plant.NotFound, new Sensors().Read(plant.Sensor.Fields.Id));
        }

        [Fact]
        public void StatisticsOfASensorTellWhenMinAndMaxCame()
        {
            var plant = new Plant();
            // The lowest and highest readings come at these two times.
            DateTime low = new DateTime(2026, 3, 1, 13, 0, 5), high = new DateTime(2026, 3, 2, 14, 0, 6);
            Plant.Ok(plant.Record(250, new DateTime(2026, 3, 1, 12, 0, 0)));
            Plant.Ok(plant.Record(100, low));
            Plant.Ok(plant.Record(315, high));
            // Calibrated, the readings are 25, 10 and 31.5: three of them, min 10, max 31.5 and
            // average 66.5 / 3 ≈ 22.1667.
            DataRow stats = new Sensors().GetSensorStats(plant.Id, plant.Pin).Rows[0];
            Assert.Equal(3, stats["CountId"]);
            Assert.Equal(10.0, stats["MinValue"]);
            Assert.Equal(22.1667, (double)stats["AvgValue"], 4);
            Assert.Equal(31.5, stats["MaxValue"]);
            // Times are formatted as two-digit day/month/year, an HTML line break, then
            // hours:minutes.seconds.
            Assert.Equal("01/03/26</br>13:00.05", stats["MinDateTime"]);
            Assert.Equal("02/03/26</br>14:00.06", stats["MaxDateTime"]);
            // A pin without readings gives an empty table, not a row of zeros.
            Assert.Equal(0, new Sensors().GetSensorStats(plant.Id, "none").Rows.Count);
        }
    }
}
