/*
 * Holds one sensor record: identity and text, a settings string, owning controller, sensor type,
 * alarm, screen rectangle, pin, theme and a numeric filter. The default constructor gives every
 * reference a fresh empty object and seeds Comments with two settings. The search constructor
 * spreads a term over the text fields and the nested models. The nested objects are created here
 * so code using this model can reach their members without null checks. Every property is a plain
 * get/set over its backing field.
 */
using bhtaFramework;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemSensorsModel
    {
        private string _Id;
        private string _Description;
        private string _Comments;
        private ItemControllersModel _Controller;
        /// <summary>
        /// The sensor type is a nested model, created empty or from the search term like Controller
        /// and Pin.
        /// </summary>
        private ItemSensorTypeModel _SensorType;
        /// <summary>
        /// Alarm starts empty in both constructors, even for a search template.
        /// </summary>
        private string _Alarm;
        /// <summary>
        /// The dashboard reads columns with these same names from its sensor query to place each
        /// shape and its text.
        /// </summary>
        private int _SLeft;
        private int _STop;
        private int _SWidth;
        private int _SHeight;
        /// <summary>
        /// A sensor's pin uses ItemFilPinModel, while its Theme uses ItemParPinModel.
        /// </summary>
        private ItemFilPinModel _Pin;
        /// <summary>
        /// The dashboard reads a Theme column from its sensor rows as a digit code 0 to 8 and maps
        /// it to a fill colour.
        /// </summary>
        private ItemParPinModel _Theme;
        /// <summary>
        /// Filter is a double and starts at 0 in both constructors.
        /// </summary>
        private double _Filter;

        public ItemSensorsModel()
        {
            _Id = "";
            _Description = "";
            // The default settings are "@Caption=Value" and "@Visible=True", not an empty string.
            _Comments = "@Caption=Value; @Visible=True;";
            _Alarm = "";
            _SLeft = 0;
            _STop = 0;
            _SWidth = 0;
            _SHeight = 0;
            _SensorType = new ItemSensorTypeModel();
            _Controller = new ItemControllersModel();
            _Pin = new ItemFilPinModel();
            _Theme = new ItemParPinModel();
            _Filter = 0;
        }

        /// <summary>
        /// Comments gets the search term, replacing the default settings. Alarm, geometry and
        /// Filter keep neutral values, and the nested models are built from the same term.
        /// </summary>
        public ItemSensorsModel(string StringToFind)
        {
            _Id = StringToFind;
            _Description = StringToFind;
            _Comments = StringToFind;
            _Alarm = "";
            _SLeft = 0;
            _STop = 0;
            _SWidth = 0;
            _SHeight = 0;
            _SensorType = new ItemSensorTypeModel(StringToFind);
            _Controller = new ItemControllersModel(StringToFind);
            _Pin = new ItemFilPinModel(StringToFind);
            _Theme = new ItemParPinModel(StringToFind);
            _Filter = 0;
        }

        public string Id {
            get {
                return _Id;
            }
            set {
                _Id = value;
            }
        }

        public string Description {
            get {
                return _Description;
            }
            set {
                _Description = value;
            }
        }

        public string Comments {
            get {
                return _Comments;
            }
            set {
                _Comments = value;
            }
        }

        public ItemControllersModel Controller {
            get {
                return _Controller;
            }
            set {
                _Controller = value;
            }
        }


        public ItemSensorTypeModel SensorType {
            get {
                return _SensorType;
            }
            set {
                _SensorType = value;
            }
        }

        public string Alarm {
            get {
                return _Alarm;
            }
            set {
                _Alarm = value;
            }
        }

        public int SLeft {
            get {
                return _SLeft;
            }
            set {
                _SLeft = value;
            }
        }

        public int STop {
            get {
                return _STop;
            }
            set {
                _STop = value;
            }
        }

        public int SWidth {
            get {
                return _SWidth;
            }
            set {
                _SWidth = value;
            }
        }

        public int SHeight {
            get {
                return _SHeight;
            }
            set {
                _SHeight = value;
            }
        }

        public ItemFilPinModel Pin {
            get {
                return _Pin;
            }
            set {
                _Pin = value;
            }
        }

        public ItemParPinModel Theme {
            get {
                return _Theme;
            }
            set {
                _Theme = value;
            }
        }

        public double Filter {
            get {
                return _Filter;
            }
            set {
                _Filter = value;
            }
        }

    }
}
