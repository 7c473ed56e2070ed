/*
 * Exercises the Controllers business object against its store: a full insert, read, update, list
 * and delete round trip on a controller made by Plant, refusal of inserts named in a customization
 * file, and records kept under a second application name. Calls answer with an empty string on
 * success, checked through Plant.Ok, and a Read of an absent id answers with the Plant.NotFound
 * text.
 */
using System;
using System.IO;
using System.Linq;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    public class ControllersTests
    {
        [Fact]
        public void ControllerIsAddedChangedListedAndRemoved()
        {
            var plant = new Plant();
            var controller = new Controllers();
            // Read loads the controller that Plant inserted, so its stored interval and block id
            // can be compared with what Plant set.
            Plant.Ok(controller.Read(plant.Id));
            Assert.Equal(60, controller.Fields.InterValP);
            Assert.Equal(plant.Block.Fields.id, controller.Fields.Block.id);

            controller.Fields.Description = "It's changed";
            controller.Fields.InterValA = 2.5;
            Plant.Ok(controller.Update());
            // Lists every controller with the "%" filter, then narrows the DataTable to this id
            // with DataTable.Select; the row carries the joined block name as BlockDescription.
            var list = new Controllers("%").ReadZoom("").Select("id = '" + plant.Id + "'");
            Assert.Equal("It`s changed", list[0]["Description"]);
            Assert.Equal(plant.Block.Fields.name, list[0]["BlockDescription"]);

            Plant.Ok(new Controllers().Delete(plant.Id));
            Assert.Equal(Plant.NotFound, new Controllers().Read(plant.Id));
        }

        [Fact]
        public void RefusedNameComesBackAsCustomizationText()
        {
            // The ini file lists one name per line, and each listed name makes the matching Insert
            // answer with the refusal text instead of storing the record.
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "customization");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "control.ini"), "Controllers_Insert\nSensorsSnap_Insert\n");
            try
            {
                var controller = new Controllers();
                Assert.Equal("Not allowed from customization -> control -> Controllers_Insert !!", controller.Insert());
                // The refused insert leaves the Id empty.
                Assert.Equal("", controller.Fields.Id);
                Assert.Equal("Not allowed from customization -> control -> SensorsSnap_Insert !!", new SensorsSnap().Insert());
            }
            finally
            {
                // Deleting in finally keeps the refusal from reaching later tests that insert
                // controllers or readings.
                File.Delete(Path.Combine(folder, "control.ini"));
            }
        }

        [Fact]
        public void ApplicationsCatalogIsKeptApartFromTheDefaultOne()
        {
            var controller = new Controllers();
            controller.Fields.Description = "Second application";
            // The record goes into the "Second" application, so a plain Read misses it and only
            // Read with the same name finds it.
            Plant.Ok(controller.Insert("Second"));
            Assert.Equal(Plant.NotFound, new Controllers().Read(controller.Fields.Id));
            var read = new Controllers();
            Plant.Ok(read.Read(controller.Fields.Id, "Second"));
            Assert.Equal("Second application", read.Fields.Description);
        }
    }
}
