/*
 * Tests the pin lookup lists: FilPin records, which get an id prefix by their type, and ParPin
 * fixed lists, which are read by position. The Lists helper searches a listing DataTable by its id
 * column, so each ReadZoom can be checked for the record inserted earlier.
 */
using System.Data;
using System.Linq;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    public class FilPinTests
    {
        /// <summary>
        /// True when any row's id column, as text, equals id.
        /// </summary>
        static bool Lists(DataTable list, string id)
        {
            return list.Rows.Cast<DataRow>().Any(r => r["id"].ToString() == id);
        }

        [Fact]
        public void LookupRecordsGetTheirTypesPrefixAndAreChangedListedAndRemoved()
        {
            var pin = new FilPin();
            pin.Fields.name = "A0";
            Plant.Ok(pin.Insert(FilPin.TypeOfPin.Pins));
            // A Pins record gets an id of PI followed by four digits.
            Assert.Matches("^PI[0-9]{4}$", pin.Fields.id);
            var next = new FilPin();
            Plant.Ok(next.Insert(FilPin.TypeOfPin.Pins));
            // Ids of one type grow: the next insert's id sorts after the first under ordinal
            // comparison.
            Assert.True(string.CompareOrdinal(next.Fields.id, pin.Fields.id) > 0);
            var user = new FilPin();
            user.Fields.id = "x" + next.Fields.id;
            // A preset id keeps its text and gets the Users prefix in front, so "x" + id becomes
            // "USx" + id.
            Plant.Ok(user.Insert(FilPin.TypeOfPin.Users));
            Assert.Equal("USx" + next.Fields.id, user.Fields.id);

            var read = new FilPin();
            Plant.Ok(read.Read(pin.Fields.id));
            Assert.Equal("A0", read.Fields.name);
            read.Fields.name = "A1";
            read.Fields.flag0 = true;
            // flag0 is set along with the name so the read back checks both a text and a boolean
            // column.
            Plant.Ok(read.Update());
            var changed = new FilPin();
            Plant.Ok(changed.Read(pin.Fields.id));
            Assert.Equal("A1", changed.Fields.name);
            Assert.True(changed.Fields.flag0);

            Assert.True(Lists(new FilPin().ReadZoom(FilPin.TypeOfPin.Pins), pin.Fields.id));
            Assert.True(Lists(new FilPin().ReadZoom(FilPin.TypeOfPin.Pins, 6), pin.Fields.id));
            // Listings are kept per type: the Pins record is absent from the Users listing.
            Assert.False(Lists(new FilPin().ReadZoom(FilPin.TypeOfPin.Users), pin.Fields.id));
            Assert.Equal("Users", new FilPin().ReadTitle(FilPin.TypeOfPin.Users));
            Assert.Equal("List", new FilPin().ReadTitle(FilPin.TypeOfPin.Pins));

            Plant.Ok(new FilPin().Delete(pin.Fields.id));
            Assert.Equal(Plant.NotFound, new FilPin().Read(pin.Fields.id));
        }

        [Fact]
        public void FixedListsAreReadByPosition()
        {
            var par = new ParPin();
            // Position 6 of the block list gives id 07 and name "Block 07", as the asserts below
            // expect.
            par.Read(ParPin.TypeOfPar.BlockValue, 6);
            Assert.Equal("07", par.Fields.id);
            Assert.Equal("Block 07", par.Fields.name);
            par.Read(ParPin.TypeOfPar.GaugeValue, 1);
            Assert.Equal("Linear", par.Fields.name);
            // The block list has 99 entries and the theme list 9.
            Assert.Equal(99, par.ReadZoom(ParPin.TypeOfPar.BlockValue).Rows.Count);
            Assert.Equal(9, par.ReadZoom(ParPin.TypeOfPar.ThemeStyle).Rows.Count);
            Assert.Equal("Web", par.ReadZoom(ParPin.TypeOfPar.web).Rows[1]["name"]);
            Assert.Equal("Local data !", par.ReadZoom(ParPin.TypeOfPar.Status).Rows[1]["name"]);
        }
    }
}
