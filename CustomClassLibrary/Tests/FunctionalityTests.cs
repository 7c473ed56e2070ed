/*
 * Tests that ExecuteFunction runs Clickable_All commands, whose relay states are read back through
 * RelaysSnaps, and that it answers an unknown function with "false" and bad arguments with the
 * exception's message.
 */
using System;
using AutomationClassLibrary.BusinessObjects;
using Xunit;

namespace CustomClassLibrary.Tests
{
    public class FunctionalityTests
    {
        static string Run(string command)
        {
            return new CustomClassLibrary.Functionality().ExecuteFunction(command);
        }

        [Fact]
        public void ClickableAllWritesTheStateForTheControllerAndControllers001To016()
        {
            // A fresh random pin each run means no earlier run's rows affect the reads.
            string pin = "D" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var states = new RelaysSnaps();
            Assert.Equal("", Run("<CustomClassLibrary().Clickable_All(1," + pin + ",C17,false)/>"));
            foreach (string controller in new[] { "C17", "001", "009", "016" })
                Assert.Equal("0", states.ReadMax(controller, pin));
            // Only C17 and 001 to 016 are written, so 017 reads empty.
            Assert.Equal("", states.ReadMax("017", pin));

            string id = states.ReadMaxId("009", pin);
            Assert.Equal("", Run("<CustomClassLibrary().Clickable_All(0," + pin + ",C17,true)/>"));
            Assert.Equal("1", states.ReadMax("C17", pin));
            Assert.Equal("1", states.ReadMax("009", pin));
            // The second call keeps 009's id, so the row changes in place.
            Assert.Equal(id, states.ReadMaxId("009", pin));
            Assert.Equal(1, states.ReadSnaps(DateTime.Now, "009", pin, 10).Rows.Count);
        }

        [Fact]
        public void UnknownFunctionGivesFalseAndBadArgumentsTheErrorsText()
        {
            Assert.Equal("false", Run("<CustomClassLibrary().Other(1,A,B,false)/>"));
            // Two arguments where four are read give the index message.
            Assert.StartsWith("Index was out of range.", Run("<CustomClassLibrary().Clickable_All(1,A)/>"));
            Assert.Equal("Input string was not in a correct format.", Run("<CustomClassLibrary().Clickable_All(one,A,B,false)/>"));
        }
    }
}
