/*
 * Calibrates, filters, alarm-checks and stores sensor snapshots, and passes read queries through
 * to SensorsSnap_e. Insert and Update run the same pipeline, in this order: a customization check,
 * then the sensor found by controller id and pin, then its sensor type. Next they run the type's
 * calibration function on the raw reading and parse the result. A reading is skipped when it lies
 * within the sensor's Filter of the value ReadMax gives for the same pin. Otherwise they run the
 * sensor's alarm function and hand the shared _Fields object to SensorsSnap_e. Results come back
 * as strings, where "" means success, and failure texts come from the nested S class in the
 * framework's language.
 */
using System;
using System.Data;
using AutomationClassLibrary.BusinessObjects;
using System.Collections.Generic;

namespace AutomationClassLibrary.BusinessObjects
{
    public class SensorsSnap
    {
        /// <summary>
        /// State shared by every method. Insert and Update write Value, Alarm and Id into it before
        /// saving, and Read replaces it with the record found.
        /// </summary>
        private ItemSensorsSnapModel _Fields;
        /// <summary>
        /// The message language is fixed when this object is created, from the framework's lang
        /// value.
        /// </summary>
        private S _s = new S(new alphaFrameWork.AlphaFramework().lang);

        public SensorsSnap()
        {
            _Fields = new ItemSensorsSnapModel();
        }

        public SensorsSnap(string StringToFind)
        {
            _Fields = new ItemSensorsSnapModel(StringToFind);
        }

        public ItemSensorsSnapModel Fields
        {
            get { return _Fields; }
            set { _Fields = value; }
        }
        
        /// <summary>
        /// Returns "" both when the snapshot is saved and when the filter skips it, so a caller
        /// cannot tell these apart by the result.
        /// </summary>
        public string Insert(string application = "")
        {
            string customizeErrorText = "SensorsSnap_Insert";
            if (!new alphaFrameWork.AlphaFramework().customizationControl(customizeErrorText))
                return _s.G(1) + customizeErrorText + " !!";

            Sensors sensor = new Sensors();
            // The sensor key joins controller id and pin with an apostrophe: controller "C1" and
            // pin "A0" give "C1'A0". A non-empty Read result is an error text, returned unchanged.
            string str = sensor.Read(sensor.getIdFromPin(_Fields.Controller.Id + "'" + _Fields.Pin, application), application);
            if (str.Length > 0) return str;

            SensorType sensorType = new SensorType();
            // This needs the sensor loaded just above, because the type id comes from
            // sensor.Fields.
            str = sensorType.Read(sensor.Fields.SensorType.Id, application);
            if (str.Length > 0) return str;

            alphaFrameWork.Code cd = new alphaFrameWork.Code();
            // The calibration code gets the raw IOTValue and the IOTms value, and its output comes
            // back as text.
            string ValueAfterCal = cd.RunFunction(sensorType.Fields.Calibration, _Fields.IOTValue, _Fields.IOTms);
            try
            {
                // Substring(0, 10) throws on any output shorter than ten characters, such as
                // "23.5". The empty catch lets such output go on to parsing.
                if (ValueAfterCal.Substring(0, 10).Equals("Error Line") || ValueAfterCal.Substring(0, 10).Equals("Can't load"))
                    return "Error Calibration";
            }
            catch { }

            // Text that is not a number is a calibration error, not a value.
            try
            {
                _Fields.Value = Convert.ToDouble(ValueAfterCal);
            }
            catch
            {
                return "Error Calibration";
            }

            //Read Filter
            double Filter = sensor.Fields.Filter;
            // A Filter of 0 turns the dead band off. Example: the stored value is 20 and Filter is
            // 0.5, so anything from 19.5 to 20.5 inclusive is dropped, while 20.6 is saved.
            if (Filter != 0)
            {
                double sMax = ReadMax(_Fields.Controller.Id, _Fields.Pin, "", "", application);
                double sMin = sMax - Filter;
                double sPlus = sMax + Filter;

                if (_Fields.Value >= sMin && _Fields.Value <= sPlus)
                    return "";
            }


            //Read Alarm
            try
            {
                // The alarm code gets the calibrated value and -1. Only the exact text "true" sets
                // the alarm to 1. Any other output, or an exception, leaves it at 0.
                if (cd.RunFunction(sensor.Fields.Alarm, _Fields.Value, -1).Equals("true"))
                    _Fields.Alarm = 1;
                else
                    _Fields.Alarm = 0;
            }
            catch
            {
                _Fields.Alarm = 0;
            }

            // An Id set before the call is kept. Only an empty one is replaced by a new GUID.
            if (_Fields.Id.Length < 1) _Fields.Id = Guid.NewGuid().ToString();

            SensorsSnap_e t = new SensorsSnap_e();
            // The same object is passed on, so the computed Value, Alarm and Id are also visible
            // through Fields after the call.
            t.Fields = _Fields;

            // A false result from SensorsSnap_e.Insert maps to message 2.
            if (t.Insert(application))
                return "";
            else
                return _s.G(2);

        }

        private void SetValues()
        {
        }

        /// <summary>
        /// Follows the Insert pipeline except that it generates no Id, so the record is matched by
        /// whatever Id _Fields already holds. A reading inside the filter band returns "" without
        /// updating anything.
        /// </summary>
        public string Update(string application = "")
        {
            string customizeErrorText = "SensorsSnap_Update";
            if (!new alphaFrameWork.AlphaFramework().customizationControl(customizeErrorText))
                return _s.G(3) + customizeErrorText + " !!";

            Sensors sensor = new Sensors();
            string str = sensor.Read(sensor.getIdFromPin(_Fields.Controller.Id + "'" + _Fields.Pin, application), application);
            if (str.Length > 0) return str;

            SensorType sensorType = new SensorType();
            str = sensorType.Read(sensor.Fields.SensorType.Id, application);
            if (str.Length > 0) return str;

            alphaFrameWork.Code cd = new alphaFrameWork.Code();
            string ValueAfterCal = cd.RunFunction(sensorType.Fields.Calibration, _Fields.IOTValue, _Fields.IOTms);
            try
            {
                if (ValueAfterCal.Substring(0, 10).Equals("Error Line") || ValueAfterCal.Substring(0, 10).Equals("Can't load"))
                    return "Error Calibration";
            }
            catch { }

            // Text that cannot be parsed as a double ends the update before anything is stored.
            try
            {
                _Fields.Value = Convert.ToDouble(ValueAfterCal);
            }
            catch
            {
                return "Error Calibration";
            }

            //Read Filter
            double Filter = sensor.Fields.Filter;
            if (Filter != 0)
            {
                double sMax = ReadMax(_Fields.Controller.Id, _Fields.Pin, "", "", application);
                double sMin = sMax - Filter;
                double sPlus = sMax + Filter;

                if (_Fields.Value >= sMin && _Fields.Value <= sPlus)
                    return "";
            }


            //Read Alarm
            try
            {
                if (cd.RunFunction(sensor.Fields.Alarm, _Fields.Value, -1).Equals("true"))
                    _Fields.Alarm = 1;
                else
                    _Fields.Alarm = 0;
            }
            catch
            {
                _Fields.Alarm = 0;
            }

            SensorsSnap_e t = new SensorsSnap_e();
            t.Fields = _Fields;

            // A false result from SensorsSnap_e.Update maps to message 4.
            if (t.Update(application))
                return "";
            else
                return _s.G(4);

        }

        /// <summary>
        /// The row removed is chosen by idToDelete, not by _Fields.Id. The rejection text reuses
        /// message 3, and a failed delete maps to message 6.
        /// </summary>
        public string Delete(string idToDelete, string application = "")
        {
            alphaFrameWork.AlphaFramework fs = new alphaFrameWork.AlphaFramework();
            string customizeErrorText = "SensorsSnap_Delete";
            if (!fs.customizationControl(customizeErrorText))
                return _s.G(3) + customizeErrorText + " !!";

            SensorsSnap_e t = new SensorsSnap_e();
            t.Fields = _Fields;

            if (t.Delete(idToDelete, application))
                return "";
            else
                return _s.G(6);
        }

        /// <summary>
        /// Unlike the other read helpers, this one passes the current _Fields to the data layer
        /// before querying.
        /// </summary>
        public DataTable ReadZoom(string FormName)
        {
            SensorsSnap_e t = new SensorsSnap_e();
            t.Fields = _Fields;

            return t.ReadZoom(FormName);
        }

        public DataTable ReadZoomMax(string block, DateTime dt, string application = "")
        {
            SensorsSnap_e sn = new SensorsSnap_e();
            return sn.ReadZoomMax(block, dt, application);
        }

        /// <summary>
        /// Counts the rows from ReadZoomMax whose Alarm is above 0, leaving out rows whose Pin is
        /// "al". Example: rows with Alarm 1, 0, 1 and Pin "A0", "A1", "al" give 1. Convert.ToInt16
        /// throws on a DBNull Alarm cell.
        /// </summary>
        public int ReadBlockAlarm(string block, DateTime dt, string application = "")
        {
            SensorsSnap_e sn = new SensorsSnap_e();
            DataTable dta = sn.ReadZoomMax(block, dt, application);

            int sumAlarms = 0;
            for (int i = 0; i < dta.Rows.Count; i++)
            {
                if (Convert.ToInt16(dta.Rows[i]["Alarm"]) > 0 && dta.Rows[i]["Pin"].ToString() != "al")
                    sumAlarms++;
            }

            return sumAlarms;

        }

        public int ReadSnapExist(string Controller, string Pin, DateTime dDT, string application)
        {
            SensorsSnap_e rs = new SensorsSnap_e();
            return rs.ReadSnapExist(Controller, Pin, dDT, application);

        }

        public DataTable ReadDates(string block, DateTime dt)
        {
            SensorsSnap_e sn = new SensorsSnap_e();
            return sn.ReadDates(block, dt);
        }

        public DataTable ReadDatesDistinct(int recs = 60, string pin = "%")
        {
            SensorsSnap_e sn = new SensorsSnap_e();
            return sn.ReadDatesDistinct(recs, pin);
        }

        /// <summary>
        /// A match count above 0 replaces _Fields with the record found. Otherwise _Fields is left
        /// as it was and message 5 is returned.
        /// </summary>
        public string Read(string idToFind)
        {
            alphaFrameWork.AlphaFramework fs = new alphaFrameWork.AlphaFramework();
            string customizeErrorText = "SensorsSnap_Read";
            if (!fs.customizationControl(customizeErrorText))
                return _s.G(3) + customizeErrorText + " !!";

            SensorsSnap_e t = new SensorsSnap_e();
            if (t.Read(idToFind) > 0)
            {
                _Fields = t.Fields;
                return "";
            }
            else
                return _s.G(5);
        }

        /// <summary>
        /// Insert and Update use this for the filter's reference value. The data layer call
        /// receives null as its third argument, and erroroff is passed as the text "false", not a
        /// bool.
        /// </summary>
        public double ReadMax(string Controller, string Pin, string ConnectionString = "",
             string DataEngine = "", string application = "", bool Alarm = false, string erroroff = "false")
        {
            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadMax(Controller, Pin,null, ConnectionString, DataEngine, application, Alarm, erroroff);
        }

        /// <summary>
        /// Passes null to the data layer in the same position as ReadMax does.
        /// </summary>
        public DateTime ReadMaxDateTime(string Controller, string Pin, string ConnectionString = "",
             string DataEngine = "", string application = "")
        {
            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadMaxDateTime(Controller, Pin,null, ConnectionString, DataEngine, application);
        }

        public string ReadMaxId(string Controller, string Pin, DateTime dDT, string application = "")
        {
            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadMaxId(Controller, Pin, dDT, application);
        }

        public DataTable ReadSnaps(DateTime dt, string Controller, string Pin, int periods, string application = "")
        {

            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadSnaps(dt, Controller, Pin, periods, application);
        }

        public DataTable ReadSnapsTime(DateTime dt, string Controller, string Pin, int evrysec, int periods)
        {

            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadSnapsTime(dt, Controller, Pin, evrysec, periods);
        }

        public DataTable ReadSnapsAvr(DateTime dt, string Controller, string Pin, int evrysec, int periods)
        {
            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadSnapsAvr(dt, Controller, Pin, evrysec, periods);
        }

        public DataTable ReadSnapsAvg(DateTime dt, string Controller, List<string> Pin, int evrysec, int periods)
        {

            SensorsSnap_e ss = new SensorsSnap_e();
            return ss.ReadSnapsAvg(dt, Controller, Pin, evrysec, periods);
        }

        public DataTable ReadValuesFromSensorsSnapsDashboard(DateTime todt, string records, string where,
                                                             string application = "", string erroroff = "false")
        {
            return new SensorsSnap_e().ReadValuesFromSensorsSnapsDashboard(todt, records, where, application, erroroff);
        }

        /// <summary>
        /// Localized message table. An object is built with one language code and keeps it.
        /// </summary>
        class S
        {
            private string lang = "gr";
            //-----begin translate-----
            public S(string _lang)
            {
                lang = _lang;
            }

            /// <summary>
            /// "gr" selects the Greek texts and any other code selects English. Ids 1 to 6 have
            /// texts, and any other id returns a not-found text. Ids 1 and 3 are both used for
            /// customization rejections.
            /// </summary>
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
            //-----end translate-----

        }


    }

}
