// Runs a Clickable_All command through Functionality.ExecuteFunction, then prints the relay states
// that it wrote for controller 001 to 016.
using System;
using AutomationClassLibrary.BusinessObjects;

static class Example
{
    static void Main()
    {
        string answer = new CustomClassLibrary.CustomClassLibrary.Functionality().ExecuteFunction("<CustomClassLibrary().Clickable_All(1,D5,001,false)/>");
        Console.WriteLine("ExecuteFunction answered \"" + answer + "\"");
        var states = new RelaysSnaps();
        for (int i = 1; i <= 16; i++)
        {
            string controller = i.ToString("000");
            Console.WriteLine("Controller " + controller + ", pin D5: " + states.ReadMax(controller, "D5") + " (id " + states.ReadMaxId(controller, "D5") + ")");
        }
    }
}
