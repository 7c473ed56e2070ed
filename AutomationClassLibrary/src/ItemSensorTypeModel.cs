/*
 * Holds one sensor type's identity, descriptive text, calibration text, linked gauge record and
 * value range as plain read/write properties. Nothing is validated or computed here: callers fill
 * the fields, and either constructor gives a fully initialised object with no null members.
 */
namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemSensorTypeModel
    {
        string _Id;
        string _Description;
        string _Comments;
        string _Calibration;
        ItemParPinModel _Gauge;
        double _MaxValue;
        double _MinValue;


        /// <summary>
        /// Starts every text field as empty and creates a fresh gauge, so a new instance never
        /// returns null from its properties.
        /// </summary>
        public ItemSensorTypeModel()
        {
            _Id = "";
            _Description = "";
            _Comments = "";
            _Calibration = "";
            _Gauge = new ItemParPinModel();
            _MaxValue = 0;
            _MinValue = 0;
        }

        /// <summary>
        /// Copies the same text into Id, Description, Comments and the gauge's own constructor.
        /// Calibration stays empty and both range bounds stay 0.
        /// </summary>
        public ItemSensorTypeModel(string StringToFind)
        {
            _Id = StringToFind;
            _Description = StringToFind;
            _Comments = StringToFind;
            _Calibration = "";
            _Gauge = new ItemParPinModel(StringToFind);
            _MaxValue = 0;
            _MinValue = 0;
        }

        public string Id
        {
            get { return _Id; }
            set { _Id = value; }
        }
        public string Description
        {
            get { return _Description; }
            set { _Description = value; }
        }
        public string Comments
        {
            get { return _Comments; }
            set { _Comments = value; }
        }
        public string Calibration
        {
            get { return _Calibration; }
            set { _Calibration = value; }
        }
        public ItemParPinModel Gauge
        {
            get { return _Gauge; }
            set { _Gauge = value; }
        }
        /// <summary>
        /// Nothing keeps MaxValue at or above MinValue. Both bounds are stored exactly as assigned.
        /// </summary>
        public double MaxValue
        {
            get { return _MaxValue; }
            set { _MaxValue = value; }
        }
        public double MinValue
        {
            get { return _MinValue; }
            set { _MinValue = value; }
        }
    }
}
