/*
 * Tests two record types: Auxiliary settings, which hold a relation text and typed values and can
 * be found by that relation, and ProData decision scripts, which run only while their status is
 * active. Each test writes, reads back, lists and deletes its record, with a GUID in the relation
 * so rows from other runs can't match.
 */
using System;
using System.Data;
using System.Linq;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace AutomationClassLibrary.Tests
{
    public class RecordsTests
    {
        [Fact]
        public void AuxiliaryRecordIsAddedChangedFoundByRelationListedAndRemoved()
        {
            string relation = "Relation " + Guid.NewGuid();
            var record = new Auxiliary();
            record.Fields.Description = "Setting";
            record.Fields.Relation = relation;
            record.Fields.ValueNumber = 4;
            record.Fields.ValueDateTime = new DateTime(2026, 5, 6, 7, 8, 9);
            Plant.Ok(record.Insert());
            record.Fields.ValueString = "text";
            record.Fields.ValueNumber = 2.5;
            Plant.Greek(() => Plant.Ok(record.Update()));

            var read = new Auxiliary();
            Plant.Ok(read.Read(record.Fields.Id));
            Assert.Equal("text", read.Fields.ValueString);
            Assert.Equal(2.5, read.Fields.ValueNumber);
            Assert.Equal(new DateTime(2026, 5, 6, 7, 8, 9), read.Fields.ValueDateTime);
            var related = new Auxiliary();
            // ReadFromRelation fills the record whose Relation text matches, so its Id equals the
            // inserted one.
            Plant.Ok(related.ReadFromRelation(relation));
            Assert.Equal(record.Fields.Id, related.Fields.Id);
            // Single fails the test if the listing holds no row or more than one row with this Id.
            DataRow listed = new Auxiliary("%").ReadZoom("").Rows.Cast<DataRow>().Single(r => r["Id"].ToString() == record.Fields.Id);
            // The listing splits the stored date and time into a day/month/year column and an
            // hours:minutes:seconds column.
            Assert.Equal("06/05/2026", listed["ValueDate"]);
            Assert.Equal("07:08:09", listed["ValueTime"]);

            Plant.Ok(new Auxiliary().Delete(record.Fields.Id));
            Assert.Equal(Plant.NotFound, new Auxiliary().Read(record.Fields.Id));
            Assert.Equal(Plant.NotFound, new Auxiliary().ReadFromRelation(relation));
        }

        [Fact]
        public void ActiveDecisionScriptsRunAndInactiveOnesDoNot()
        {
            string relation = "Decision " + Guid.NewGuid();
            var decision = new ProData();
            decision.Fields.Description = "Note " + relation;
            decision.Fields.CodeC = "public class TalviNoClass { public string main(double v) { var a = new AutomationClassLibrary.BusinessObjects.Auxiliary(); a.Fields.Relation = \"" + relation + "\" + new string('*', 3); return a.Insert(); } }";
            // Status "1" makes the script active, so ReadZoomExec includes its code.
            decision.Fields.DefStatus = "1";
            decision.Fields.Serial = "1";
            Plant.Ok(decision.Insert());
            var read = new ProData();
            Plant.Ok(read.Read(decision.Fields.Id));
            Assert.Equal(decision.Fields.CodeC, read.Fields.CodeC);
            Assert.Contains(decision.Fields.CodeC, new ProData().ReadZoomExec());
            Assert.Contains(decision.Fields.Description, new ProData().ReadZoomDescription());
            Assert.Single(new ProData("%").ReadZoom("").Select("Id = '" + decision.Fields.Id + "'"));

            // Runs the active scripts, given the path of the assembly that defines ProData, the
            // library whose Auxiliary type the script uses.
            new ProData().ExecDesition("", typeof(ProData).Assembly.Location, "");
            Plant.Ok(new Auxiliary().ReadFromRelation(relation + "***"));

            // Status "0" makes the script inactive, and its code drops out of ReadZoomExec.
            decision.Fields.DefStatus = "0";
            Plant.Ok(decision.Update());
            Assert.DoesNotContain(decision.Fields.CodeC, new ProData().ReadZoomExec());
            Plant.Ok(new ProData().Delete(decision.Fields.Id));
            Assert.Equal(Plant.NotFound, new ProData().Read(decision.Fields.Id));
        }
    }
}
