/*
 * Parses a call string such as "<CustomClassLibrary().Clickable_All(...)/>" into a function name
 * and a comma-separated argument list. After a customization check, it sends the call to a private
 * worker. For the given controller and for each of controllers "001" to "016", the worker either
 * inserts a new relay snapshot record or updates the latest existing one. Errors come back as the
 * exception message instead of being thrown, and an empty string means every write finished.
 */
using System;
using System.Data.SqlClient;
using System.Collections.Generic;
using alphaFrameWork;
using AutomationClassLibrary;


namespace CustomClassLibrary
{
    public class CustomClassLibrary
    {
        public class Functionality
        {
			S _s = new S(new AlphaFramework().lang);
			/// <summary>
			/// Looks up a message by id in the framework's language. The value "gr" gives Greek
			/// text and any other language gives English; any id other than 1 gives a not-found
			/// message.
			/// </summary>
			class S
			{
				private string lang = "gr";

				public S(string _lang)
				{
					lang = _lang;
				}

				public string G(int id)
				{
					switch (lang)
					{
						case "gr": switch (id) { case 1: return "Άπορρίφθηκε απο το customization -> control -> "; default: return "Δεν βρέθηκε η συμβολοσειρά";  }
						default: switch (id) { case 1: return "Rejected by customization -> control -> "; default: return "String not found"; }
					}
				}
			}

            public string ExecuteFunction(string args)
            {
                AlphaFramework alpha = new AlphaFramework();
                string id = "Custom_Functionality_ExecuteFunction";
                
                // If the customization control check fails, the call stops here and returns the
                // localized rejection message followed by this id, without parsing anything.
                if (!alpha.customizationControl(id))
                    return _s.G(1) + id + " !!";

               
                args = args.Replace("<CustomClassLibrary().", ""); 
                string functionName = "";
                // The function name is the text before the first "(". With no "(", IndexOf returns
                // -1, Substring throws, and the exception message is returned.
                try { functionName = args.Substring(0, args.IndexOf("(")); }
                catch (Exception e) { return e.Message; }
                args = args.Replace(functionName, "").Replace("(", "").Replace(")/>", "");

                List<string> pars = new List<string>();
                string str = "";
                string ch = "";
                // Splits on commas by hand, with no quoting or trimming, so spaces stay inside
                // arguments. Text after the final comma is added at the check below only if it is
                // not empty.
                for (int i = 0; i < args.Length; i++)
                {
                    ch = args.Substring(i, 1);
                    if (ch.Equals(","))
                    {
                        pars.Add(str);
                        str = "";
                    }
                    else str += ch;
                }

                if (str.Length > 0)
                    pars.Add(str);

               
                Functions_e func = new Functions_e();
                try
                {
                    switch (functionName)
                    {
                        // Clickable_All reads four parts: value, pin, controller id and update
                        // flag. Fewer parts, or ones that fail conversion, throw and return the
                        // message. Any unknown function name returns "false".
                        case "Clickable_All": return func.Clickable_All(Convert.ToInt16(pars[0]), pars[1], pars[2], Convert.ToBoolean(pars[3]));
                        default: return "false";
                    }
                }
                catch (Exception e) { return e.Message; }
            }
        }

        private class Functions_e
        {

            /// <summary>
            /// The stored value is inverted: any positive V stores "0", while zero or negative
            /// stores "1". Every record written here gets 3000 ms and 1 replay.
            /// </summary>
            public string Clickable_All(int V, string Pin, string Controller, bool Update)
            {
                try
                {
                    AutomationClassLibrary.BusinessObjects.RelaysSnaps Item = new AutomationClassLibrary.BusinessObjects.RelaysSnaps();

                    Item.Fields.Pin = Pin;
                    Item.Fields.Controller.Id = Controller;
                    Item.Fields.RegDateTime = DateTime.Now;
                    string V_s = "1";
                    if (V > 0) V_s = "0";
                    Item.Fields.Value = V_s;
                    Item.Fields.ms = 3000;
                    Item.Fields.replays = 1;

                    // With Update, the Id comes from ReadMax for this controller, pin and time,
                    // and that record is overwritten. Otherwise a new record with a fresh GUID is
                    // inserted.
                    if (Update)
                    {
                        Item.Fields.Id = Item.ReadMax(Item.Fields.Controller.Id, Item.Fields.Pin, Item.Fields.RegDateTime, true, "");
                        Item.Update("");
                    }
                    else
                    {
                        Item.Fields.Id = Guid.NewGuid().ToString();
                        Item.Insert("");
                    }


                    // Controller ids 001 to 016 are built as three digits by zero padding; for
                    // example, 7 gives "007" and 12 gives "012". The given controller, already
                    // written above, is skipped if it falls in this range.
                    for (int i = 1; i <= 16; i++)
                    {
                        AutomationClassLibrary.BusinessObjects.RelaysSnaps Item1 = new AutomationClassLibrary.BusinessObjects.RelaysSnaps();

                        Item1.Fields.Pin = Pin;
                        if (i < 10)
                            Item1.Fields.Controller.Id = "00" + Convert.ToString(i);
                        else
                            Item1.Fields.Controller.Id = "0" + Convert.ToString(i);
                        if (Item1.Fields.Controller.Id == Controller) continue;
                        Item1.Fields.RegDateTime = DateTime.Now;
                        Item1.Fields.Value = V_s;
                        Item1.Fields.ms = 3000;
                        Item1.Fields.replays = 1;

                        if (Update)
                        {
                            Item1.Fields.Id = Item1.ReadMax(Item1.Fields.Controller.Id, Item1.Fields.Pin, Item1.Fields.RegDateTime, true, "");
                            Item1.Update("");
                        }
                        else
                        {
                            Item1.Fields.Id = Guid.NewGuid().ToString();
                            Item1.Insert("");
                        }

                    }
                }
                catch (Exception e) { return e.Message; }
                // Records are written one at a time. An exception partway through leaves the
                // earlier writes in place and returns its message instead of this empty string.
                return "";
            }
        }
    }
}
