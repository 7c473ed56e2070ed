/*
 * Holds one sensor snapshot: its id, the controller and pin it belongs to, the raw IoT reading and
 * its timing value, the calibrated value, an alarm flag, a registration time and comments. The
 * default constructor gives empty or zero values. The string constructor fills every field from a
 * single input string through framework converters. SensorsSnap's Insert and Update fill Value,
 * Alarm and, if empty, Id on this object before passing it to SensorsSnap_e to be stored.
 */
using System;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemSensorsSnapModel
    {
        //----------FIELDS-------------
        private string _Id,
                       _Pin,
                       _Comments;
        /// <summary>
        /// Value holds the calibrated reading that SensorsSnap computes from IOTValue and IOTms.
        /// Alarm is set there to 1 or 0.
        /// </summary>
        private double _Value,
                       _IOTValue,
                       _IOTms,
                       _Alarm;
        private DateTime _RegDateTime;
        private ItemControllersModel _Controller;

        /// <summary>
        /// An empty Id matters here: SensorsSnap.Insert gives a record a new GUID only when Id has
        /// length 0. RegDateTime takes the local clock at construction, not at insert time.
        /// </summary>
        public ItemSensorsSnapModel()
        {
            _Id = "";
            _Controller = new ItemControllersModel();
            _RegDateTime = DateTime.Now;
            _Pin = "";
            _IOTValue = 0;
            _IOTms = 0;
            _Value = 0;
            _Alarm = 0;
            _Comments = "";
        }

        /// <summary>
        /// The same input string reaches every field. Id, Pin and Comments take it as is. The
        /// controller is built from it. The date and the four numbers come from the framework's
        /// MakeDate and MakeNo.
        /// </summary>
        public ItemSensorsSnapModel(string StringToFind)
        {
            alphaFrameWork.AlphaFramework fs = new alphaFrameWork.AlphaFramework();
            this._Id = StringToFind;
            this._Controller = new ItemControllersModel(StringToFind);
            this._RegDateTime = fs.MakeDate(StringToFind);
            this._Pin = StringToFind;
            this._IOTValue = fs.MakeNo(StringToFind);
            this._IOTms = fs.MakeNo(StringToFind);
            this._Value = fs.MakeNo(StringToFind);
            this._Alarm = fs.MakeNo(StringToFind);
            this._Comments = StringToFind;
        }

        // ----------- getters & setters -------------
        public string Id
        {
            get { return _Id; }
            set { _Id = value; }
        }

        public ItemControllersModel Controller
        {
            get { return _Controller; }
            set { _Controller = value; }
        }

        public DateTime RegDateTime
        {
            get { return _RegDateTime; }
            set { _RegDateTime = value; }
        }

        public string Pin
        {
            get { return _Pin; }
            set { _Pin = value; }
        }

        public double Value
        {
            get { return _Value; }
            set { _Value = value; }
        }

        public double IOTValue
        {
            get { return _IOTValue; }
            set { _IOTValue = value; }
        }

        public double IOTms
        {
            get { return _IOTms; }
            set { _IOTms = value; }
        }

        public double Alarm
        {
            get { return _Alarm; }
            set { _Alarm = value; }
        }

        public string Comments
        {
            get { return _Comments; }
            set { _Comments = value; }
        }
    }
}
