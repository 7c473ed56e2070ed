/*
 * Defines the record model for a controller and a facade that runs a customization check before
 * each insert, update, delete or read, then hands the database work to Controllers_e. Each facade
 * call creates a fresh Controllers_e and gives it the same model object held in Fields. It turns
 * the reader's boolean or row count into a string: empty on success, otherwise a text from the
 * nested S lookup. Read is the only call that replaces Fields, taking the model the reader filled,
 * and ReadZoom skips the check and returns the reader's table directly.
 */
using System;
using System.Data;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    /// <summary>
    /// Plain data holder for one controller row; Block refers to an ItemParPinModel whose id is
    /// what gets stored, and Picture holds raw image bytes that are written in a separate statement
    /// from the other columns.
    /// </summary>
    public class ItemControllersModel
    {
        //ItemControllersModel
        private string _Id;
        private string _Description;
        private string _Comments;
        private ItemParPinModel _Block;
        private byte[] _Picture;
        private double _InterValA;
        private double _InterValD;
        private double _InterValP;
        private double _InterValR;


        /// <summary>
        /// Every string starts empty and Picture starts as a zero-length array rather than null, so
        /// Insert's Id.Length test and the Replace calls made while updating run without null
        /// checks.
        /// </summary>
        public ItemControllersModel()
        {
            //ItemControllersModel()
            _Id = "";
            _Description = "";
            _Comments = "";
            _Block = new ItemParPinModel();
            _Picture = new byte[0];
            _InterValA= 0;
            _InterValD = 0;
            _InterValP = 0;
            _InterValR = 0;
        }

        /// <summary>
        /// Fills every text field with the same string and gives all four intervals the one value
        /// MakeNo returns for it; Controllers_e.ReadZoom hands such a model to WhereFunc when
        /// building its filter.
        /// </summary>
        public ItemControllersModel(string StringToFind)
        {
            //ItemControllersModel(...)
            _Id = StringToFind;
            _Description = StringToFind;
            _Comments = StringToFind;
            _Block = new ItemParPinModel(StringToFind);
            _Picture = new byte[0];
            _InterValA= new AlphaFramework().MakeNo(StringToFind,4);
            _InterValD = _InterValA;
            _InterValP = _InterValA;
            _InterValR = _InterValA;
        }

        public string Id { get => _Id; set => _Id = value; }
        public string Description { get => _Description; set => _Description = value; }
        public string Comments { get => _Comments; set => _Comments = value; }
        public ItemParPinModel Block { get => _Block; set => _Block = value; }
        public byte[] Picture { get => _Picture; set => _Picture = value; }
        public double InterValA { get => _InterValA; set => _InterValA = value; }
        public double InterValD { get => _InterValD; set => _InterValD = value; }
        public double InterValP { get => _InterValP; set => _InterValP = value; }
        public double InterValR { get => _InterValR; set => _InterValR = value; }


    }

    public class Controllers
    {
        private ItemControllersModel _Fields;
        /// <summary>
        /// The language is read once per instance; any value other than "gr" selects the English
        /// texts.
        /// </summary>
        S _s = new S(new AlphaFramework().lang);

        public Controllers()
        {
            _Fields = new ItemControllersModel();
        }
        public Controllers(string StringToFind){ _Fields = new ItemControllersModel(StringToFind); }
        /// <summary>
        /// Fields is handed by reference to each Controllers_e, so the reader works on this same
        /// object.
        /// </summary>
        public ItemControllersModel Fields { get => _Fields; set => _Fields = value; }

        /// <summary>
        /// On a failed check the result is the G(1) text followed by the rule name; a failed insert
        /// gives G(2).
        /// </summary>
        public string Insert(string application="")
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "Controllers_Insert";
            if (!cl.customizationControl(custString)) return _s.G(1) + custString + " !!";

            // An empty Id gets a new GUID before the insert, and that Id stays on Fields
            // afterwards, even if the insert then fails.
            if (_Fields.Id.Length < 1) _Fields.Id = Guid.NewGuid().ToString();

            Controllers_e ctl = new Controllers_e();
            ctl.Fields = _Fields;
            if (ctl.Insert(application)) return "";
            else return _s.G(2);
        }

        /// <summary>
        /// Unlike Insert, no Id is assigned here, so the row is chosen by whatever Id Fields
        /// already holds.
        /// </summary>
        public string Update(string application="")
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "Controllers_Update";
            if (!cl.customizationControl(custString)) return _s.G(3) + custString + " !!";

            Controllers_e ctl = new Controllers_e();
            ctl.Fields = _Fields;
            if (ctl.Update(application)) return "";
            else return _s.G(4);
        }

        /// <summary>
        /// The row is chosen by idToDelete rather than Fields.Id, and no application name is
        /// passed, so the reader's empty default is used.
        /// </summary>
        public string Delete(string idToDelete)
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "Controllers_Delete";
            if (!cl.customizationControl(custString)) return _s.G(3) + custString + " !!";


            Controllers_e ctl = new Controllers_e();
            ctl.Fields = _Fields;
            if (ctl.Delete(idToDelete)) return "";
            else return _s.G(6);
        }

        /// <summary>
        /// No customization check runs here; the current Fields serve as the filter template.
        /// </summary>
        public DataTable ReadZoom(string FormName)
        {
            Controllers_e ctl = new Controllers_e();
            ctl.Fields = _Fields;
            return ctl.ReadZoom(FormName);
        }

        /// <summary>
        /// A row count above zero counts as found and replaces Fields with the reader's model;
        /// otherwise Fields is left unchanged and G(5) is returned.
        /// </summary>
        public string Read(string idToFind, string application="")
        {
            AlphaFramework cl = new AlphaFramework();
            string custString = "Controllers_Read";
            if (!cl.customizationControl(custString)) return _s.G(3) + custString + " !!";

            Controllers_e ctl = new Controllers_e();
            if (ctl.Read(idToFind, application) > 0)
            {
                _Fields = ctl.Fields;
                return "";
            }
            else return _s.G(5);
        }

        /// <summary>
        /// Maps a message number to text: "gr" selects the Greek set and any other language the
        /// English set. Numbers 1 and 3 share one Greek text but differ in English.
        /// </summary>
        class S
        {
            string lang = "gr";
            public S(string _lang) { lang = _lang; }

            public string G(int id)
            {
                // An id outside 1 to 6 falls through: under "gr" the inner switch breaks out to
                // the final Greek not-found text, otherwise the English one is returned.
                switch (lang)
                {
                    case "gr":
                        switch (id)
                        {
                            case 1:
                                return "Άπορρίφθηκε απο το customization -> control -> ";
                            case 2:
                                return "Δεν μπορώ να βρώ την εγγραφή\n\nΗ εγγραφή μπορει να μην υπάρχει !";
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
