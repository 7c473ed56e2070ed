/*
 * Gives sensor records insert, update, delete, read and list operations. The write methods and
 * Read first pass AlphaFramework.customizationControl under their own name, then hand _Fields to a
 * new Sensors_e. Insert and Update fill a blank Comments and Filter with defaults before writing,
 * and Insert also creates a GUID id when none is set. Results follow FilPin's convention: an empty
 * string for success, otherwise a message from the nested S table. The list and statistics calls
 * return DataTables and skip the gate.
 */
using System;
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
   public class Sensors
    {
        /// <summary>
        /// The language is read once from a new AlphaFramework when the Sensors object is built.
        /// </summary>
        S _s = new S(new alphaFrameWork.AlphaFramework().lang);
        /// <summary>
        /// Same id-to-message table as FilPin's, except for the Greek text of id 2.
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

                        }
                        // Under "gr", an unknown id breaks out here and falls through to the Greek
                        // not-found text at the end.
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
        private ItemSensorsModel _Fields;

        public Sensors()
        {
            _Fields = new ItemSensorsModel();
        }

        public Sensors(string StringToFind)
        {
            _Fields = new ItemSensorsModel(StringToFind);
        }
        public ItemSensorsModel Fields
        {
            get { return _Fields; }
            set { _Fields = value; }
        }

        /// <summary>
        /// Changes the caller's Fields in place before writing, so the defaults chosen here stay
        /// visible afterwards.
        /// </summary>
        public string Insert()
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "Sensors_Insert";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(1) + conname + " !!";
            // An empty Id gets a new GUID string, so each inserted sensor has a key; a non-empty
            // Id is kept as given.
            if (_Fields.Id.Length < 1)
                _Fields.Id = Guid.NewGuid().ToString();
            if (_Fields.Filter.ToString().Length < 1)
                _Fields.Filter = 0;
            // A blank Comments is replaced by the caption and visibility setting text shown here.
            if (_Fields.Comments.Length < 1)
                _Fields.Comments = "@Caption=Value; @Visible=True;";

            Sensors_e oper = new Sensors_e();
            oper.Fields = _Fields;
			// Message 2 is also returned when Sensors_e.Insert added the bare row but its
			// follow-up Update step failed.
			if (oper.Insert())
				return "";
			else
				return _s.G(2);
		}

        /// <summary>
        /// Applies the same Filter and Comments defaults as Insert but never creates an Id; the row
        /// changed is the one whose id matches _Fields.Id.
        /// </summary>
        public string Update()
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "Sensors_Update";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(3) + conname + " !!";
            if (_Fields.Filter.ToString().Length < 1)
                _Fields.Filter = 0;
            if (_Fields.Comments.Length < 1)
                _Fields.Comments = "@Caption=Value; @Visible=True;";
            Sensors_e oper = new Sensors_e();
            oper.Fields = _Fields;

            if (oper.Update())
				return "";
			else
				return _s.G(4);
		}

        /// <summary>
        /// The row removed is chosen by idToDelete, not by _Fields.Id.
        /// </summary>
        public string Delete(string idToDelete)
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "Sensors_Delete";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(3) + conname + " !!";
            Sensors_e oper = new Sensors_e();
            oper.Fields = _Fields;
            if (oper.Delete(idToDelete))
            {
                return "";
            }
            else
                return _s.G(6);
        }
        /// <summary>
        /// No gate applies here; _Fields serves as the filter that Sensors_e.ReadZoom turns into
        /// Where conditions.
        /// </summary>
        public DataTable ReadZoom(string FormName, string Application = "")
        {
            Sensors_e oper = new Sensors_e();
            oper.Fields = _Fields;

            return oper.ReadZoom(FormName, Application);
        }
        /// <summary>
        /// With count true the table holds only a sensor count; otherwise it holds sensor rows
        /// selected by one filter that Sensors_e.ReadZoomDashBoard picks from _Fields.
        /// </summary>
        public DataTable ReadZoomDashBoard(string Application = "", bool count = false)
        {
            Sensors_e oper = new Sensors_e();
            oper.Fields = _Fields;
            return oper.ReadZoomDashBoard(Application, count);
        }
        /// <summary>
        /// On success _Fields is replaced by the model Sensors_e loaded; otherwise it keeps its old
        /// contents and message 5 is returned.
        /// </summary>
        public string Read(string idToFind, string application = "")
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string conname = "Sensors_Read";
            if (!alphaFrameWork.customizationControl(conname))
                return _s.G(3) + conname + " !!";
            Sensors_e oper = new Sensors_e();

            if (oper.Read(idToFind, application) > 0)
            {
                _Fields = oper.Fields;
                return "";
            }
            else
                return _s.G(5);
        }
        /// <summary>
        /// pin is expected as the controller id and the pin name joined by an apostrophe, which
        /// Sensors_e.getIdFromPin splits apart.
        /// </summary>
        public string getIdFromPin(string pin, string application = "")
        {
            Sensors_e oper = new Sensors_e();
            return oper.getIdFromPin(pin, application);
        }
        /// <summary>
        /// erroroff is text, passed on to SensorsSnap_e.geterroroff inside
        /// Sensors_e.GetSensorStats.
        /// </summary>
        public DataTable GetSensorStats(string Controller, string Pin, string application = "", string erroroff = "false")
        {
            Sensors_e oper = new Sensors_e();

            return oper.GetSensorStats(Controller, Pin, application, erroroff);

        }
    }
}
