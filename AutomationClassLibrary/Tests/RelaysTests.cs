/*
 * Tests relays and their recorded states. The first test checks a relay made by Plant: its read
 * with joined pin and controller data, an update, listings by controller and by block, and lookup
 * by a key of controller id, apostrophe and pin name. The second records three states out of time
 * order and checks that reads, listings, time sampling, averages and statistics go by time. States
 * of another controller or another application stay out of this plant's results.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    public class RelaysTests
    {
        [Fact]
        public void RelayIsAddedReadListedAndRemoved()
        {
            var plant = new Plant();
            var relay = new Relays();
            Plant.Ok(relay.Read(plant.Relay.Fields.Id));
            // The picture bytes must come back unchanged.
            Assert.Equal(plant.Relay.Fields.pictureOff, relay.Fields.pictureOff);
            Assert.Equal(plant.RelayPin.Fields.name, relay.Fields.Pin.name);
            Assert.Equal(plant.Controller.Fields.Description, relay.Fields.Controller.Description);
            relay.Fields.OnClick = "it's on";
            Plant.Ok(relay.Update());
            Plant.Ok(relay.Read(plant.Relay.Fields.Id));
            Assert.Equal("it's on", relay.Fields.OnClick);

            var byController = new Relays("%");
            byController.Fields.Controller.Id = plant.Id;
            // A listing with Controller.Id set holds only this plant's relay, whose pin name is in
            // PinDescription.
            Assert.Equal(plant.RelayPin.Fields.name, byController.ReadZoom("").Rows[0]["PinDescription"]);
            var byBlock = new Relays();
            // Filtering by block goes through the relay's controller, which belongs to the plant's
            // block.
            byBlock.Fields.Controller.Block.id = plant.Block.Fields.id;
            Assert.Equal(plant.Controller.Fields.Description, byBlock.ReadZoom("").Rows[0]["ControllerDescription"]);
            // The key is the controller id, an apostrophe, then the pin name.
            Assert.Equal(plant.Relay.Fields.Id, new Relays().getIdFromPin(plant.Id + "'" + plant.RelayPin.Fields.name));

            Plant.Ok(new Relays().Delete(plant.Relay.Fields.Id));
            Assert.Equal(Plant.NotFound, new Relays().Read(plant.Relay.Fields.Id));
        }

        [Fact]
        public void RelayStatesAreRecordedAndReadBack()
        {
            var plant = new Plant();
            string pin = plant.RelayPin.Fields.name;
            DateTime now = DateTime.Now;
            // Inserted out of order: by time the states are 0 at −3 min, 1 at −2 min and 1 at −1
            // min.
            plant.State("1", now.AddMinutes(-2));
            plant.State("0", now.AddMinutes(-3));
            plant.State("1", now.AddMinutes(-1));
            var states = new RelaysSnaps();
            // ReadMax takes the latest state by time, the −1 min one, not the last one inserted.
            Assert.Equal("1", states.ReadMax(plant.Id, pin));
            // With a time limit of −2.5 min only the −3 min state qualifies, giving 0.
            Assert.Equal("0", states.ReadMax(plant.Id, pin, now.AddMinutes(-2.5)));
            string latest = states.ReadMaxId(plant.Id, pin);
            // With true as the last argument ReadMax answers with the Id of that latest state
            // instead of its value.
            Assert.Equal(latest, states.ReadMax(plant.Id, pin, now, true));

            var update = new RelaysSnaps();
            Plant.Ok(update.Read(latest));
            Assert.Equal(plant.Controller.Fields.Description, update.Fields.Controller.Description);
            update.Fields.Value = "0";
            update.Fields.ms = 2.5;
            // ms of 2.5 is written under a comma culture; the update sets the latest state to 0,
            // so by time the states are now 0, 1, 0.
            Plant.Greek(() => Plant.Ok(update.Update()));
            Assert.Equal("0", states.ReadMax(plant.Id, pin));
            var other = new RelaysSnaps();
            // A state for another controller on the same pin name must not show in this plant's
            // results below.
            other.Fields.Controller.Id = "other";
            other.Fields.Pin = pin;
            other.Fields.Value = "1";
            other.Fields.RegDateTime = now.AddMinutes(-1);
            Plant.Ok(other.Insert());
            // Only one row comes back for this controller, holding the updated value 0.
            Assert.Equal(0, Convert.ToInt16(Assert.Single(states.ReadZoomMaxFromController(plant.Id, "").Rows.Cast<DataRow>())["Value"]));
            Assert.Equal(pin, Assert.Single(states.ReadZoomMax(plant.Block.Fields.id, now).Rows.Cast<DataRow>())["Pin"]);

            // Up to 5 states, newest first; only three exist: 0 at −1 min, 1 at −2 min, 0 at −3
            // min.
            Assert.Equal(new double[] { 0, 1, 0 }, states.ReadSnaps(now, plant.Id, pin, 5).Rows.Cast<DataRow>().Select(r => (double)r["Value"]));
            // Three samples 60 seconds apart starting 30 seconds ago; the expected 0, 1, 0 are the
            // states at or before −0.5, −1.5 and −2.5 min.
            Assert.Equal(new double[] { 0, 1, 0 }, states.ReadSnapsTime(now.AddSeconds(-30), plant.Id, pin, 60, 3).Rows.Cast<DataRow>().Select(r => (double)r["Value"]));
            DataTable averages = states.ReadSnapsAvr(now, plant.Id, pin, 60, 3);
            // The mean of 0, 1 and 0 is 1/3.
            Assert.Equal(1 / 3.0, (double)averages.Rows[0]["Value"], 6);
            Assert.Equal(1 / 3.0, (double)averages.Rows[1]["Value"], 6);
            // With one 60-second period only the latest state, 0, is averaged.
            Assert.Equal(0, (double)states.ReadSnapsAvr(now, plant.Id, pin, 60, 1).Rows[1]["Value"]);
            DataTable stats = states.ReadSnapsAvg(now, plant.Id, new List<string> { pin }, 60, 3);
            Assert.Equal(new[] { "Average Median (1th value)", "Average Mode (more often value)", "Average range (Max - Min)", "Max", "Min" },
                stats.Rows.Cast<DataRow>().Select(r => r["Description"].ToString()));
            // Median 0, mode 0, range 1 − 0 = 1, max 1, min 0.
            Assert.Equal(new double[] { 0, 0, 1, 1, 0 }, stats.Rows.Cast<DataRow>().Select(r => (double)r["Period"]));
            Assert.Equal(1, (double)states.ReadSnapsAvg(now, plant.Id, new List<string> { pin }, 60, 2).Rows[0]["Period"]);

            string application = "App" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var failed = new RelaysSnaps();
            failed.Fields.Id = Guid.NewGuid().ToString();
            failed.Fields.Controller.Id = plant.Id;
            failed.Fields.Pin = pin;
            failed.Fields.Value = "1";
            failed.Fields.ms = double.NaN;
            // A NaN ms is refused with a message; the same record with ms 100 is then accepted
            // into the separate application.
            Assert.NotEqual("", failed.Insert(application));
            failed.Fields.ms = 100;
            Plant.Ok(failed.Insert(application));

            var list = new RelaysSnaps("%");
            list.Fields.Controller.Id = plant.Id;
            // The state kept under the other application isn't counted, so three states of the
            // default one remain.
            Assert.Equal(3, list.ReadZoom("").Rows.Count);
            // Rows come oldest first, dated day/month/year.
            Assert.Equal(now.AddMinutes(-3).ToString("dd/MM/yyyy"), list.ReadZoom("").Rows[0]["RegDate"]);
            Plant.Ok(new RelaysSnaps().Delete(latest));
            Assert.Equal(Plant.NotFound, new RelaysSnaps().Read(latest));
        }
    }
}
