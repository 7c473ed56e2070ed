/*
 * Wraps sensor-type records in a business layer. Each insert, update, delete or read first asks
 * the framework's customizationControl whether the named operation is allowed, then gives the held
 * ItemSensorTypeModel to a new SensorType_e data-layer object and runs the matching call there.
 * Outcomes come back as strings: an empty string means success, and any other value is a message
 * that the nested S class picks by the framework's language. Read swaps the held fields for what
 * the data layer loaded, so callers read Fields afterwards. The two zoom queries skip the
 * permission check and return the data layer's table as it is.
 */
using System;
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    public class SensorType
    {
        private ItemSensorTypeModel _Fields;
        /// <summary>
        /// The language is read from a new framework instance once, when this object is built, and
        /// it fixes which message set every later call returns.
        /// </summary>
        private S _s = new S(new alphaFrameWork.AlphaFramework().lang);

        public SensorType()
        {
            _Fields = new ItemSensorTypeModel();
        }

        public SensorType(string StringToFind)
        {
            _Fields = new ItemSensorTypeModel(StringToFind);
        }

        public ItemSensorTypeModel Fields
        {
            get
            {
                return _Fields; //_Fields το πεδίο _Fields
            }
            set
            {
                _Fields = value; //επιστρέφει _Fields στο Fields
            }
        }

        /// <summary>
        /// Returns an empty string on success. If the customization check fails, it returns message
        /// 1 followed by the customization name and " !!". If the data layer fails, it returns
        /// message 2.
        /// </summary>
        public string Insert()
        {
            alphaFrameWork.AlphaFramework alphaFramework = new alphaFrameWork.AlphaFramework();
            string customization = "SensorType_Insert";
            if (alphaFramework.customizationControl(customization) == false) return (_s.G(1) + (customization) + " !!");
            // An empty Id gets a fresh GUID string before the insert, so after the call Fields
            // carries the generated id. An Id that is already set is kept and inserted as given.
            if (_Fields.Id.Length < 1) _Fields.Id = System.Guid.NewGuid().ToString(); //δημιουργία guid σαν id
            SensorType_e _SensorType_e = new SensorType_e();
            _SensorType_e.Fields = _Fields;
            if (_SensorType_e.Insert()) return ""; else return _s.G(2);
        }

        /// <summary>
        /// Writes every held column for the row whose id equals _Fields.Id, so Id must already be
        /// set, for example by Read or Insert. It returns message 3 with the customization name if
        /// the check rejects the call, and message 4 if the statement fails.
        /// </summary>
        public string Update()
        {
            alphaFrameWork.AlphaFramework alphaFramework = new alphaFrameWork.AlphaFramework();
            string customization = "SensorType_Update";
            if (alphaFramework.customizationControl(customization) == false) return (_s.G(3) + (customization) + " !!");
            SensorType_e _SensorType_e = new SensorType_e();
            _SensorType_e.Fields = _Fields;
            if (_SensorType_e.Update()) return ""; else return _s.G(4);
        }

        /// <summary>
        /// The row removed is the one named by idToDelete, not _Fields.Id, because
        /// SensorType_e.Delete uses only its argument. The held fields are handed over but play no
        /// part.
        /// </summary>
        public string Delete(string idToDelete)
        {
            alphaFrameWork.AlphaFramework alphaFramework = new alphaFrameWork.AlphaFramework();
            string customization = "SensorType_Delete";
            if (alphaFramework.customizationControl(customization) == false) return (_s.G(3) + (customization) + " !!");
            SensorType_e _SensorType_e = new SensorType_e();
            _SensorType_e.Fields = _Fields;
            if (_SensorType_e.Delete(idToDelete)) return ""; else return _s.G(6);
        }

        /// <summary>
        /// Builds the list filter from the held fields, so setting Fields before the call narrows
        /// the rows. No customization check runs here.
        /// </summary>
        public DataTable ReadZoom(string FormName, string Application = "")
        {
            SensorType_e _SensorType_DataLayer = new SensorType_e();
            _SensorType_DataLayer.Fields = _Fields;
            return _SensorType_DataLayer.ReadZoom(FormName, Application);
        }

        /// <summary>
        /// Returns, for one block, the aggregated sensor statistics per sensor type. erroroff
        /// travels as a string, defaulting to "false".
        /// </summary>
        public DataTable ReadZoomDashboard(string Application = "",string Block="",string erroroff="false")
        {
            SensorType_e _SensorType_DataLayer = new SensorType_e();
            _SensorType_DataLayer.Fields = _Fields;
            return _SensorType_DataLayer.ReadZoomDashboard(Application,Block, erroroff);
        }

        /// <summary>
        /// On zero matching rows the held fields stay unchanged and message 5 is returned. On one
        /// or more rows, _Fields is replaced by the data layer's loaded model.
        /// </summary>
        public string Read(string idToFind, string application = "")
        {
            alphaFrameWork.AlphaFramework alphaFramework = new alphaFrameWork.AlphaFramework();
            string customization = "SensorType_Read";
            if (alphaFramework.customizationControl(customization) == false) return (_s.G(3) + (customization) + " !!");
            SensorType_e _SensorType_e = new SensorType_e();
            if (_SensorType_e.Read(idToFind, application) > 0)
            {
                _Fields = _SensorType_e.Fields;
                return "";
            }
            else return _s.G(5);
        }

        /// <summary>
        /// Looks up a message by number. "gr" selects the Greek texts and any other language
        /// selects the English ones. An unknown number gets a not-found text in the chosen
        /// language.
        /// </summary>
        private class S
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
                                return "Den mporv na brv thn eggraf;h\n\nΗ εγγραφή μπορει να μην υπάρχει !";

                            case 3:
                                return "Άπορρίφθηκε απο το customization -> control -> ";
                            case 4:
                                return "Δεν ενημέρωσα την εγγραφή !\n\nη εγγραφή δεν υπάρχει!";

                            case 5:
                                return "Δεν βρήκα την εγγραφή! \n\nη εγγραφή δεν υπάρχει !";

                            case 6:
                                return "Δεν μπόρεσα να σβήσω την εγγραφή\n\nη εγγραφή δεν υπάρχει !";


                        }
                        return "Δεν βρέθηκε η συμβολοσειρά";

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
                        // Falls out of the switch to the English not-found text below.
                        break;
                }
                return "String not found";
            }
        }
    }                     
}
