/*
 * Works with the Relays table through a small wrapper. Insert, Update, Delete and Read first ask
 * AlphaFramework.customizationControl for permission under an operation name, then delegate to
 * Relays_e, sharing the same ItemRelaysModel instance. They return an empty string on success or a
 * localised message from the nested S class. ReadZoom and getIdFromPin skip the permission check
 * and pass straight through. The optional application argument is forwarded so Relays_e can pick
 * that application's database.
 */
using System;
using alphaFrameWork;
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    public class Relays
    {
        /// <summary>
        /// This object is handed to Relays_e by reference, so an Id generated during Insert stays
        /// visible to the caller.
        /// </summary>
        private ItemRelaysModel _Fields;
        /// <summary>
        /// The message language is taken once, when this object is built.
        /// </summary>
        S _s = new S(new AlphaFramework().lang);

        public Relays()
        {
            _Fields = new ItemRelaysModel();
        }

        public Relays(string StringToFind)
        {
            _Fields = new ItemRelaysModel(StringToFind);
        }

        public ItemRelaysModel Fields {
            get {
                return _Fields;
            }
            set {
                _Fields = value;
            }
        }

        /// <summary>
        /// An empty Id is replaced by a new GUID string before the row is created. A refused
        /// permission returns message 1 plus the operation name.
        /// </summary>
        public string Insert()
        {
            AlphaFramework af = new AlphaFramework();
            string op = "Relays_Insert";
            if (!af.customizationControl(op))
                return _s.G(1) + op + " !!";
            if (_Fields.Id.Length < 1)
                _Fields.Id = System.Guid.NewGuid().ToString();
            Relays_e r = new Relays_e();
            r.Fields = _Fields;
            if (r.Insert())
                return "";
            else
                return _s.G(2);
        }

        /// <summary>
        /// Rewrites every column, including both pictures, for the row whose id is Fields.Id.
        /// </summary>
        public string Update()
        {
            AlphaFramework af = new AlphaFramework();
            string op = "Relays_Update";
            if (!af.customizationControl(op))
                return _s.G(3) + op + " !!";
            Relays_e r = new Relays_e();
            r.Fields = _Fields;
            if (r.Update())
                return "";
            else
                return _s.G(4);
        }

        /// <summary>
        /// Deletes by idToDelete rather than by Fields.Id.
        /// </summary>
        public string Delete(string idToDelete)
        {
            AlphaFramework af = new AlphaFramework();
            string op = "Relays_Delete";
            if (!af.customizationControl(op))
                return _s.G(3) + op + " !!";

            Relays_e r = new Relays_e();
            r.Fields = _Fields;
            if (r.Delete(idToDelete))
                return "";
            else
                return _s.G(6);
        }
        /// <summary>
        /// Fields acts as the filter template. If Fields.Controller.Block.id is non-empty and
        /// contains no '%', Relays_e returns every relay of that block instead.
        /// </summary>
        public System.Data.DataTable ReadZoom(string FormName, string Application = "")
        {
            Relays_e r = new Relays_e();
            r.Fields = _Fields;

            return r.ReadZoom(FormName, Application);
        }
        /// <summary>
        /// On success the model loaded by Relays_e replaces _Fields. If no row matches, message 5
        /// is returned.
        /// </summary>
        public string Read(string idToFind, string application = "")
        {
            AlphaFramework af = new AlphaFramework();
            string op = "Relays_Read";
            if (!af.customizationControl(op))
                return _s.G(3) + op + " !!";

            Relays_e r = new Relays_e();

            if (r.Read(idToFind, application) > 0)
            {
                _Fields = r.Fields;              
                return "";
            }
            else
                return _s.G(5);
        }

        /// <summary>
        /// The argument has the form controller'pinName, and the result is an empty string when the
        /// relay can't be found.
        /// </summary>
        public string getIdFromPin(string pin)
        {
            return new Relays_e().getIdFromPin(pin);
        }

        /// <summary>
        /// lang "gr" selects Greek and anything else selects English. Unknown ids fall through to a
        /// not-found text.
        /// </summary>
        class S
        {
            string lang = "gr";

            public S(string _lang)
            {
                lang = _lang;
            }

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
                                return "Δεν μπορώ να εισάγω την εγγραφή\n\nΗ εγγραφή μπορει να υπάρχει !";

                            case 3:
                                return "Άπορρίφθηκε απο το customization -> control -> ";

                            case 4:
                                return "Δεν ενημέρωσα την εγγραφή !\n\nη εγγραφή δεν υπάρχει!";

                            case 5:
                                return "Δεν βρήκα την εγγραφή! \n\nη εγγραφή δεν υπάρχει !";

                            case 6:
                                return "Δεν μπόρεσα να σβήσω την εγγραφή\n\nη εγγραφή δεν υπάρχει !";

                            default:
                                return "Δεν βρέθηκε η συμβολοσειρά";
                        }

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

                            default:
                                return "String not found";
                        }
                }
            }
        }

    }
}
