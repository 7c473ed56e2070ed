/*
 * Reads and writes the SensorType table by building SQL text and running it through the
 * framework's datalayer. Insert writes a row holding only Id, then calls Update to fill the other
 * columns, and deletes the row again if that update fails. Text columns are written with single
 * quotes turned into backticks, and Read turns backticks back into quotes; Id, block and lookup
 * values instead have their quotes doubled. Writes pass only the SQL to ExecuteNonQuery, while the
 * reads also pass a connection string and engine looked up for the given application. Read
 * additionally fills the gauge's name through ParPin.
 */
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    class SensorType_e
    {
        private ItemSensorTypeModel _Fields;
        /// <summary>
        /// One datalayer instance serves every statement this object runs.
        /// </summary>
        private alphaFrameWork.datalayer _DataLayer = new alphaFrameWork.datalayer();

        public SensorType_e()
        {
            _Fields = new ItemSensorTypeModel();
        }

        public SensorType_e(string StringToFind)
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
        /// Inserting in two steps works like this: for Id "abc" it first runs Insert Into
        /// SensorType (Id) Values ('abc'), then Update sets the remaining columns where id = 'abc'.
        /// It returns true only if both steps succeed.
        /// </summary>
        public bool Insert()
        {
            string _SQLString;
            _SQLString = "Insert Into SensorType (Id) Values ('" + _Fields.Id.Replace("'", "''") + "')";
            if (_DataLayer.ExecuteNonQuery(_SQLString))
            {
                if (Update())
                    return true;
                else
                {
                    // Removes the Id-only row left by the first step. The delete's own result is
                    // ignored and false is returned either way.
                    Delete(_Fields.Id);
                    return false;
                }
            }
            else
                return false;
        }

        /// <summary>
        /// Only Gauge.id is stored for the gauge. MaxValue and MinValue use the invariant culture,
        /// so 12.5 is written as 12.5 and not as 12,5 under a comma-decimal culture.
        /// </summary>
        public bool Update()
        {
            string _SQLString;
            //Ενημέρωση
            _SQLString = "Update SensorType Set " + "Comments = '" + _Fields.Comments.Replace("'", "`") + "', " + "Gauge = '" + _Fields.Gauge.id.Replace("'", "`")
                + "', " + "Description = '" + _Fields.Description.Replace("'", "`") + "', " + "Calibration = '" + _Fields.Calibration.Replace("'", "`") + "' , " + "MaxValue = " + _Fields.MaxValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + "MinValue = " + _Fields.MinValue.ToString(System.Globalization.CultureInfo.InvariantCulture) + " Where id = '" + _Fields.Id.Replace("'", "''") + "'";
            return _DataLayer.ExecuteNonQuery(_SQLString);
        }

        public bool Delete(string idToDelete)
        {
            string _SQLString;
            // A null id is treated as an empty string rather than throwing.
            _SQLString = "Delete From SensorType Where id = '" + (idToDelete ?? "").Replace("'", "''") + "'";
            return (_DataLayer.ExecuteNonQuery(_SQLString));
        }


        /// <summary>
        /// Returns the number of matching rows and copies each row into _Fields, so with several
        /// rows the last one wins. With zero rows, _Fields is left untouched.
        /// </summary>
        public int Read(string idToFind,string application)
        {
            string _SQLString;
            _SQLString = "" +
                "SELECT id, Description, Comments, Calibration, Gauge, MaxValue, MinValue " +
                 "FROM SensorType " +
                "Where Id = '" + (idToFind ?? "").Replace("'", "''") + "'";

            DataTable _DataTable;
            _DataTable = _DataLayer.ReadDataTable(_SQLString, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
            int i;
            for (i = 0; i < _DataTable.Rows.Count; i++)

            {
                _Fields.Id = _DataTable.Rows[i]["id"].ToString();
                _Fields.Description = _DataTable.Rows[i]["Description"].ToString().Replace("`", "'");
                _Fields.Comments = _DataTable.Rows[i]["Comments"].ToString().Replace("`", "'");
                _Fields.Calibration = _DataTable.Rows[i]["Calibration"].ToString().Replace("`", "'");
                _Fields.Gauge.id = _DataTable.Rows[i]["Gauge"].ToString();
                ParPin ParPin = new ParPin();
                // int.Parse throws FormatException if the Gauge column holds non-numeric text, for
                // example an empty value.
                ParPin.Read(BusinessObjects.ParPin.TypeOfPar.GaugeValue, int.Parse(_Fields.Gauge.id));
                _Fields.Gauge.name = ParPin.Fields.name;
                // Unboxing with (double) requires the column to come back as a double; a database
                // null (DBNull) throws InvalidCastException here.
                _Fields.MaxValue = (double)_DataTable.Rows[i]["MaxValue"];
                _Fields.MinValue = (double)_DataTable.Rows[i]["MinValue"];
            }
            return _DataTable.Rows.Count;
        }

        /// <summary>
        /// GetZoomTop adds a prefix chosen by form name ahead of the column list, and WhereFunc
        /// turns the held fields into the condition. Rows are ordered by id.
        /// </summary>
        public DataTable ReadZoom(string FormName, string application = "")
        {
            alphaFrameWork.AlphaFramework alphaFramework = new alphaFrameWork.AlphaFramework();
            string _SQLString;
            _SQLString = "SELECT " + alphaFramework.GetZoomTop(FormName) + " id, Description, Comments, Gauge "
                + "FROM SensorType  Where (" + alphaFramework.WhereFunc(_Fields, "SensorType") + ") " + " Order By id";

            return (_DataLayer.ReadDataTable(_SQLString, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application)));

        }

        /// <summary>
        /// Per sensor type, counts sensors and takes the min, average and max of snapshot values
        /// matched through pin names. Placeholders are replaced by plain text substitution, and the
        /// erroroff text lands directly before Controllers.Block, so the result must read as valid
        /// SQL with what follows it.
        /// </summary>
        public DataTable ReadZoomDashboard(string application = "", string block="", string erroroff="false")
        {
            string _SQLString;
            _SQLString = "SELECT SensorType.Id, SensorType.Description, COUNT(Sensors.Id) AS SensorsCount, Min(SensorsSnaps.Value) AS MinValue, AVG(SensorsSnaps.Value) AS AVGValue, " +
                               "Max(SensorsSnaps.Value) AS MaxValue " +
                     "FROM Controllers RIGHT OUTER JOIN " +
                          "SensorType LEFT OUTER JOIN " +
                          "FilPin LEFT OUTER JOIN " +
                          "SensorsSnaps ON FilPin.Name = SensorsSnaps.Pin RIGHT OUTER JOIN " +
                          "Sensors ON FilPin.ID = Sensors.Pin ON SensorType.Id = Sensors.SensorType ON Controllers.Id = Sensors.Controller " +
                          "WHERE @erroroff Controllers.Block = '@Block' GROUP BY SensorType.Id, SensorType.Description";
            _SQLString= _SQLString.Replace("@Block", (block ?? "").Replace("'", "''"));
            _SQLString = _SQLString.Replace("@erroroff", new SensorsSnap_e().geterroroff(erroroff,application));
            return (_DataLayer.ReadDataTable(_SQLString, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application)));

        }
    }
}
