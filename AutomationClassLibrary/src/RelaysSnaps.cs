/*
 * Defines the record model for one relay snapshot and a facade over RelaysSnaps_e. Insert, Update,
 * Delete and Read first pass a customization check named after the table and the operation. They
 * then hand the shared Fields object to a fresh RelaysSnaps_e and turn its result into an empty
 * string or a message. The other read methods skip the check and pass their arguments straight
 * through, returning the reader's table or string, and no reader is kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    /// <summary>
    /// Holds one snapshot: its owning controller as a full ItemControllersModel, a registration
    /// time, the pin, its value as text, and the ms and replays numbers.
    /// </summary>
    public class ItemRelaysSnapsModel
    {
        //ItemRelaysSnapsModel
        private string _Id;
        private ItemControllersModel _Controller;
        private DateTime _RegDateTime;
        private string _Pin;
        private string _Value;
        private double _ms;
        private double _replays;

        /// <summary>
        /// RegDateTime is taken from the local clock when the model is created, not when it is
        /// saved, so a model built early and inserted later keeps the earlier time.
        /// </summary>
        public ItemRelaysSnapsModel()
        {
            //ItemRelaysSnapsModel()
            _Id = "";
            _Controller = new ItemControllersModel();
            _RegDateTime = DateTime.Now;
            _Pin = "";
            _Value = "";
            _ms = 0;
            _replays = 0;
        }

        /// <summary>
        /// Fills every field from the one string: Id, Pin and Value take it directly, Controller is
        /// built from it in the same way, RegDateTime comes from MakeDate, and ms and replays come
        /// from MakeNo with the arguments 12 and 0.
        /// </summary>
        public ItemRelaysSnapsModel(string StringToFind)
        {
            //ItemRelaysSnapsModel(...)
            AlphaFramework cl = new AlphaFramework();
            _Id = StringToFind;
            _Controller = new ItemControllersModel(StringToFind);
            _RegDateTime = cl.MakeDate(StringToFind);
            _Pin = StringToFind;
            _Value = StringToFind;
            _ms = cl.MakeNo(StringToFind, 12);
            _replays = cl.MakeNo(StringToFind, 0);
        }

        public string Id { get => _Id; set => _Id = value; }
        public ItemControllersModel Controller { get => _Controller; set => _Controller = value; }
        public DateTime RegDateTime { get => _RegDateTime; set => _RegDateTime = value; }
        public string Pin { get => _Pin; set => _Pin = value; }
        public string Value { get => _Value; set => _Value = value; }
        public double ms { get => _ms; set => _ms = value; }
        public double replays { get => _replays; set => _replays = value; }



    }

    /// <summary>
    /// Only Fields and the message lookup live in an instance; every operation creates its own
    /// RelaysSnaps_e.
    /// </summary>
    public class RelaysSnaps
    {
        private ItemRelaysSnapsModel _Fields;
        S _s = new S(new AlphaFramework().lang);

        public RelaysSnaps()
        {
            _Fields = new ItemRelaysSnapsModel();
        }
        public RelaysSnaps(string StringToFind){ _Fields = new ItemRelaysSnapsModel(StringToFind); }
        public ItemRelaysSnapsModel Fields { get => _Fields; set => _Fields = value; }

        /// <summary>
        /// When Id is empty, a new GUID is assigned before the insert and remains on Fields
        /// afterwards, even if the insert then fails. A failed check returns G(1) plus the rule
        /// name, and a failed insert returns G(2).
        /// </summary>
        public string Insert(string Application="")
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "RelaysSnaps_Insert";
            if (!cl.customizationControl(custString)) return _s.G(1) + custString + " !!";

            if (_Fields.Id.Length < 1) _Fields.Id = Guid.NewGuid().ToString();

            RelaysSnaps_e gnd = new RelaysSnaps_e();
            gnd.Fields = _Fields;
            if (gnd.Insert(Application)) return "";
            else return _s.G(2);
        }

        /// <summary>
        /// A failed check returns G(3) plus the rule name, and a failed update returns G(4).
        /// </summary>
        public string Update(string Application="")
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "RelaysSnaps_Update";
            if (!cl.customizationControl(custString)) return _s.G(3) + custString + " !!";

            RelaysSnaps_e gnd = new RelaysSnaps_e();
            gnd.Fields = _Fields;
            if (gnd.Update(Application)) return "";
            else return _s.G(4);
        }

        /// <summary>
        /// idToDelete is passed to the reader alongside Fields; a failure yields G(6).
        /// </summary>
        public string Delete(string idToDelete)
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "RelaysSnaps_Delete";
            if (!cl.customizationControl(custString)) return _s.G(3) + custString + " !!";


            RelaysSnaps_e gnd = new RelaysSnaps_e();
            gnd.Fields = _Fields;
            if (gnd.Delete(idToDelete)) return "";
            else return _s.G(6);
        }

        /// <summary>
        /// No customization check runs here; the current Fields are handed to the reader together
        /// with FormName.
        /// </summary>
        public DataTable ReadZoom(string FormName)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            gnd.Fields = _Fields;
            return gnd.ReadZoom(FormName);
        }

        /// <summary>
        /// Pure pass-through: neither Fields nor the customization check takes part.
        /// </summary>
        public DataTable ReadZoomMaxFromController(string controller, string Application)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadZoomMaxFromController(controller, Application);
        }


        /// <summary>
        /// Unlike ReadZoomMaxFromController, this takes no application name.
        /// </summary>
        public DataTable ReadZoomMax( string block, DateTime dt)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadZoomMax(block, dt);
        }

        /// <summary>
        /// Takes no application name, unlike Controllers.Read. A positive row count replaces Fields
        /// with the reader's model; otherwise Fields stays as it was and G(5) is returned.
        /// </summary>
        public string Read(string idToFind)
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "RelaysSnaps_Read";
            if (!cl.customizationControl(custString)) return _s.G(3) + custString + " !!";

            RelaysSnaps_e gnd = new RelaysSnaps_e();
            if (gnd.Read(idToFind)>0)
            {
                _Fields = gnd.Fields;
                return "";
            }
            else return _s.G(5);
        }

        /// <summary>
        /// This and the query methods below forward their arguments unchanged to a new reader and
        /// return its result as it comes.
        /// </summary>
        public DataTable ReadSnapsTime(DateTime dt ,string Controller, string Pin,  int evrysec, int periods)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadSnapsTime( dt,  Controller,  Pin,  evrysec,  periods);
        }

        /// <summary>
        /// dDT defaults to null and id to false; both are forwarded untouched, so their meaning
        /// rests with the reader.
        /// </summary>
        public string ReadMax(string Controller, string Pin, DateTime? dDT=null, bool id= false, string Application="")
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadMax( Controller,  Pin, dDT , id, Application);
        }

        public string ReadMaxId(string Controller, string Pin, DateTime? dDT=null, string application="")
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadMaxId(Controller, Pin, dDT, application);
        }

        public DataTable ReadSnaps(DateTime dt, string Controller, string Pin, int periods)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadSnaps( dt,  Controller,  Pin, periods);
        }

        public DataTable ReadSnapsAvr(DateTime dt, string Controller, string Pin, int evrysec, int periods)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadSnapsAvr(dt, Controller, Pin, evrysec, periods);
        }

        /// <summary>
        /// Same call shape as ReadSnapsAvr, but it takes a list of pins instead of one.
        /// </summary>
        public DataTable ReadSnapsAvg(DateTime dt, string Controller, List<string>Pin, int evrysec, int periods)
        {
            RelaysSnaps_e gnd = new RelaysSnaps_e();
            return gnd.ReadSnapsAvg(dt, Controller, Pin, evrysec, periods);
        }

        /// <summary>
        /// Same message table as in Controllers: ids 1 to 6 in Greek for "gr" and English
        /// otherwise, with 1 and 3 identical in Greek; any other id returns the not-found text of
        /// the chosen language.
        /// </summary>
        class S
        {
            string lang = "gr";
            public S(string _lang) { lang = _lang; }

            public string G(int id)
            {
                switch (lang)
                {
                    case "gr":
                        switch (id)
                        {
                            case 1:
                                return "Άπορρίφθηκε απο το customization -> control -> ";
                            case 2:
                                return "Δεν μπορώ να βρω την εγγραφή\n\nΗ εγγραφή μπορει να μην υπάρχει !";
                            case 3:
                                return "Άπορρίφθηκε απο το customization -> control -> ";
                            case 4:
                                return "Δεν ενημέρωσα την εγγραφή !\n\nη εγγραφή δεν υπάρχει!";
                            case 5:
                                return "Δεν βρήκα την εγγραφή! \n\nη εγγραφή δεν υπάρχει !";
                            case 6:
                                return "Δεν μπόρεσα να σβήσω την εγγραφή\n\nη εγγραφή δεν υπάρχει !";
                        }
                        break;
                    default:
                        switch (id)
                        {
                            case 1:
                                return "Not allowed from customization -> control -> ";
                            case 2:
                                return "Unable to enter the record\n\nThis entry may exist !";
                            case 3:
                                return "Rejected by customization -> control -> ";
                            case 4:
                                return "Unable to update registration\n\nThis record does not exist or is not deleted!";
                            case 5:
                                return "Unable to read registration! \n\nThis record does not exist or is deleted!";
                            case 6:
                                return "Unable to erase registration\n\nThis record does not exist or is deleted!";
                        }
                        return "String not found";
                }
                return "Δεν βρέθηκε η συμβολοσειρά";
            }
        }

    }
}
