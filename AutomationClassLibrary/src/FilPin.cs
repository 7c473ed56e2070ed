/*
 * Wraps create, read, update, delete and list operations on pin records. Insert, Update, Delete
 * and Read first pass AlphaFramework.customizationControl under their own name, then hand the work
 * to a fresh filpin_e. The ItemFilPinModel in _fields is what filpin_e writes from, and a
 * successful Read replaces it with the model filpin_e loaded. String results use an empty string
 * for success and otherwise a message from the nested S table, whose language is fixed when the
 * object is built.
 */
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    public class FilPin
    {
        /// <summary>
        /// Each FilPin builds its own AlphaFramework only to read lang, so the message language
        /// stays fixed for the life of the instance.
        /// </summary>
        S _s = new S(new alphaFrameWork.AlphaFramework().lang);
        /// <summary>
        /// Maps message ids 1 to 6 to Greek text when lang is "gr" and to English text for any
        /// other lang value.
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
                        // Under "gr", an id outside 1 to 6 breaks out here and falls through to
                        // the Greek not-found text after the outer switch.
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
                        // Only languages other than "gr" reach this English fallback for an
                        // unknown id.
                        return "String not found";
                }
                return "Δεν βρέθηκε η συμβολοσειρά";
            }
        }
        /// <summary>
        /// This is the same object that Insert, Update and Delete pass to filpin_e, so the id
        /// Insert builds stays visible through Fields afterwards.
        /// </summary>
        private ItemFilPinModel _fields;
        public FilPin()
        {
            Fields = new ItemFilPinModel();
        }

        /// <summary>
        /// Seeds id, name and the status model from the same text; Sensors_e builds one with "%"
        /// before calling Read.
        /// </summary>
        public FilPin(string StringToFind)
        {
            Fields = new ItemFilPinModel(StringToFind);
        }
        public ItemFilPinModel Fields
        {
            get { return _fields; }
            set { _fields = value; }
        }
        /// <summary>
        /// Passed on to filpin_e.readProthema and readZoom; ReadTitle gives a caption for all
        /// values except Pins.
        /// </summary>
        public enum TypeOfPin
        {
            BlockType,
            ComponentType,
            Users,
            general,
            ControlerType,
            Pins
        }

        /// <summary>
        /// A rejected gate returns message 1 plus the gate name, and a failed filpin_e.Insert
        /// returns message 2.
        /// </summary>
        public string Insert(TypeOfPin K)
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "FilPin_Insert";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(1) + conname + " !!";
            var filpin = new filpin_e();
            // pos acts as a two-character prefix that every stored id must start with; the checks
            // below compare only the first two characters of the id.
            string pos = filpin.readProthema(K);
            try
            {
                // With pos "AB": id "" becomes "AB" and then goes to GetNextId; "7" becomes "AB7";
                // "xy5" fails the case-insensitive compare and becomes "ABxy5"; "ab9" is kept as
                // it is.
                if (_fields.id.Length < 2)
                    _fields.id = pos + _fields.id;
                if (_fields.id.Substring(0, 2).ToUpper() != pos.ToUpper())
                    _fields.id = pos + _fields.id;
                // Exactly two characters means only the prefix is present, so filpin_e.GetNextId
                // supplies a complete id for it.
                if (_fields.id.Length == 2)
                    _fields.id = new filpin_e().GetNextId(pos);
            }
            catch
            {
                // If any step above throws, for example on a null id at the Length check, pos is
                // prepended. A result that is then only two characters long gets a new GUID string
                // appended.
                _fields.id = pos + _fields.id;
                if (_fields.id.Length == 2)
                    _fields.id = _fields.id + System.Guid.NewGuid().ToString();
            }
            // The model object itself is handed over, so filpin_e writes the id chosen above.
            filpin.Fields = _fields;
            if (filpin.Insert())
                return "";
            else
                return _s.G(2);
        }

        /// <summary>
        /// Update, Delete and Read use message 3 for a rejected gate, while Insert uses message 1;
        /// no id adjustment is made before this write.
        /// </summary>
        public string Update()
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "FilPin_Update";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(3) + conname + " !!";

            filpin_e oper = new filpin_e();
            oper.Fields = _fields;

            if (oper.Update())
                return "";
            else
                return _s.G(4);
        }

        /// <summary>
        /// The row is chosen by idToDelete; message 6 is returned when filpin_e.Delete reports
        /// failure.
        /// </summary>
        public string Delete(string idToDelete)
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "FilPin_Delete";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(3) + conname + " !!";
            filpin_e oper = new filpin_e();
            oper.Fields = _fields;
            if (oper.Delete(idToDelete))
            {
                return "";
            }
            else
                return _s.G(6);
        }
        /// <summary>
        /// No customization gate applies here; the default empty strings and zero are forwarded
        /// unchanged to filpin_e.readZoom along with _fields.
        /// </summary>
        public DataTable ReadZoom(TypeOfPin K, int LenId = 0, string ConnectionString = "", string DataEngine = "", string application = "")
        {
            filpin_e oper = new filpin_e();
            oper.Fields = _fields;
            return oper.readZoom(K, LenId, ConnectionString, DataEngine, application);
        }
        /// <summary>
        /// On success _fields is replaced by the model filpin_e loaded. On a rejected gate or a
        /// zero count it keeps its previous contents, and callers such as Sensors_e.Read then read
        /// those.
        /// </summary>
        public string Read(string idToFind, string application = "")
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "FilPin_Read";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(3) + conname + " !!";
            filpin_e oper = new filpin_e();

            if (oper.Read(idToFind, application) > 0)
            {
                _fields = oper.Fields;
                return "";
            }
            else
                return _s.G(5);
        }
        /// <summary>
        /// Pins, and any value not listed, yields "List".
        /// </summary>
        public string ReadTitle(TypeOfPin MyType)
        {
            switch (MyType)
            {
                case TypeOfPin.general:
                    return "General";
                case TypeOfPin.BlockType:
                    return "Block Types";
                case TypeOfPin.ComponentType:
                    return "Component Types";
                case TypeOfPin.ControlerType:
                    return "Controler Types";
                case TypeOfPin.Users:
                    return "Users";
            }
            return "List";
        }
    }
}
