/*
 * Builds SQL text for the Sensors table and runs it through alphaFrameWork.datalayer. Writes call
 * ExecuteNonQuery with no connection argument, while reads pass a connection string and engine
 * taken from TalvinoSqlServer for the given application. Insert works in two steps: it adds an
 * Id-only row, then Update fills every other column, and Delete undoes the row if that second step
 * fails. Read fills _Fields and resolves the controller, sensor type, pin and theme through the
 * Controllers, SensorType, FilPin and ParPin classes.
 */
using System;
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    internal class Sensors_e
    {
        private alphaFrameWork.datalayer _DataLayer = new alphaFrameWork.datalayer();
        private ItemSensorsModel _Fields;

        public Sensors_e()
        {
            _Fields = new ItemSensorsModel();
        }

        public Sensors_e(string StringToFind)
        {
            _Fields = new ItemSensorsModel(StringToFind);
        }
        public ItemSensorsModel Fields
        {
            get { return _Fields; }
            set { _Fields = value; }
        }

        /// <summary>
        /// Doubles each apostrophe so the value stays inside a quoted SQL literal: it's becomes
        /// it''s; null stays null.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// The row is created with only Id and then completed by Update. If Update fails, the
        /// Id-only row is deleted and false is returned, whatever Delete itself reports.
        /// </summary>
        public bool Insert()
        {
            string sql = "Insert Into Sensors (" +
                    "Id" +
                    ") Values (" +
                    "'" + SqlText(_Fields.Id) + "'" +
                    ")";
            if (_DataLayer.ExecuteNonQuery(sql))
            {
                if (Update())
                    return true;
                else
                {
                    Delete(_Fields.Id);
                    return false;
                }
            }
            else
                return false;
        }

        /// <summary>
        /// Comments, Description and Alarm have their apostrophes swapped for backticks rather than
        /// doubled, and Read turns every backtick back into an apostrophe.
        /// </summary>
        public bool Update()
        {
            // Numbers go in unquoted; Filter's comma is replaced by a dot, so 2,5 formatted under
            // a comma-decimal culture is written as 2.5.
            string sql = "Update Sensors" +
             " Set Comments = " + "'" + _Fields.Comments.Replace("'", "`") + "'" +
             " , Description = " + "'" + _Fields.Description.Replace("'", "`") + "'" +
             " , Alarm = " + "'" + _Fields.Alarm.Replace("'", "`") + "'" +
             " , Controller = " + "'" + SqlText(_Fields.Controller.Id) + "'" +
             " , SensorType = " + "'" + SqlText(_Fields.SensorType.Id) + "'" +
             " , SLeft = " + _Fields.SLeft.ToString() +
             " , STop = " + _Fields.STop.ToString() +
             " , SWidth = " + _Fields.SWidth.ToString() +
             " , SHeight = " + _Fields.SHeight.ToString() +
             " , Filter = " + _Fields.Filter.ToString().Replace(",", ".") +
             " , Pin = " + "'" + SqlText(_Fields.Pin.id) + "'" +
             " , Theme = " + "'" + SqlText(_Fields.Theme.id) + "'" +
             " Where id = '" + SqlText(_Fields.Id) + "'";
            return _DataLayer.ExecuteNonQuery(sql);
        }

        public bool Delete(string idToDelete)
        {
            string sql = "Delete From Sensors Where id = '" + SqlText(idToDelete) + "'";
            return _DataLayer.ExecuteNonQuery(sql);
        }
        /// <summary>
        /// "C1'P5" gives controller "C1" and pin "P5". With no apostrophe, IndexOf returns -1 and
        /// Substring throws ArgumentOutOfRangeException.
        /// </summary>
        public string getIdFromPin(string pin, string application)
        {
            TalvinoSqlServer talvinoSqlServer = new TalvinoSqlServer();
            string controller = pin.Substring(0, pin.IndexOf("'"));
            pin = pin.Replace(controller + "'", "");
            // The join matches on the pin's FilPin.Name, not its id, together with the controller.
            string sql = "SELECT Sensors.id FROM Sensors" +
                            " Left Outer Join FilPin On Sensors.Pin = FilPin.Id" +
                            " Where FilPin.Name = " + "'" + SqlText(pin) + "'" +
                            " And Sensors.Controller = " + "'" + SqlText(controller) + "'";
            return _DataLayer.ReadDataCol(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));
        }
        /// <summary>
        /// Returns the number of matching rows. With several rows, the last row's values end up in
        /// _Fields; with none, _Fields is left untouched.
        /// </summary>
        public int Read(string idToFind, string application)
        {
            string sql = "SELECT * FROM Sensors";
            sql = sql + " Where Id = " + "'" + SqlText(idToFind) + "'";
            TalvinoSqlServer talvinoSqlServer = new TalvinoSqlServer();
            DataTable dt = _DataLayer.ReadDataTable(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));

            // These two helpers are built once with "%" and reused for every row; calling Read on
            // each one loads the referenced record into its Fields.
            Controllers controller = new Controllers("%");
            SensorType sensorType = new SensorType("%");

            for (int i = 0; i < dt.Rows.Count; i++)
            {
                _Fields.Id = dt.Rows[i]["id"].ToString();
                _Fields.Description = dt.Rows[i]["Description"].ToString().Replace("`", "'");
                _Fields.Comments = dt.Rows[i]["Comments"].ToString().Replace("`", "'");
                controller.Read(dt.Rows[i]["Controller"].ToString(), application);
                _Fields.Controller = controller.Fields;
                sensorType.Read(dt.Rows[i]["SensorType"].ToString(), application);
                _Fields.SensorType = sensorType.Fields;
                // These are direct unboxing casts, so the columns must come back as int (and
                // Filter as double below); any other type, DBNull included, throws
                // InvalidCastException.
                _Fields.SLeft = (int)dt.Rows[i]["SLeft"];
                _Fields.STop = (int)dt.Rows[i]["STop"];
                _Fields.SWidth = (int)dt.Rows[i]["SWidth"];
                _Fields.SHeight = (int)dt.Rows[i]["SHeight"];
                _Fields.Alarm = dt.Rows[i]["Alarm"].ToString().Replace("`", "'");
                // If FilPin.Read fails, a rejected customization gate included, pin.Fields keeps
                // the "%" values from its constructor, so the Pin id and name become "%".
                FilPin pin = new FilPin("%");
                pin.Read(dt.Rows[i]["Pin"].ToString(), application);
                _Fields.Pin.id = pin.Fields.id;
                _Fields.Pin.name = pin.Fields.name;
                ParPin theme = new ParPin("%");
                // The Theme text must parse as a 16-bit integer: "3" passes, while "" from a
                // DBNull throws FormatException.
                theme.Read(ParPin.TypeOfPar.ThemeStyle, System.Convert.ToInt16(dt.Rows[i]["Theme"].ToString()));
                _Fields.Theme.id = theme.Fields.id;
                _Fields.Theme.name = theme.Fields.name;
                _Fields.Filter = (double)dt.Rows[i]["Filter"];

            }

            return dt.Rows.Count;
        }
        /// <summary>
        /// The text from GetZoomTop(FormName) goes right after SELECT. The Where clause is
        /// assembled inside one pair of parentheses from WhereFunc over all of _Fields plus
        /// WhereFuncF terms for the sensor type, the controller's block and the controller.
        /// </summary>
        public DataTable ReadZoom(string FormName, string application)
        {
            alphaFrameWork.AlphaFramework alphaFrameWork = new alphaFrameWork.AlphaFramework();
            string sql = "SELECT " + alphaFrameWork.GetZoomTop(FormName) + " Sensors.Id As id," +
                       "        Sensors.Description AS Description," +
                       "        Sensors.Comments," +
                       "        Controllers.Description AS Controller," +
                       "        Controllers.Id AS ControllerId," +
                       "        SensorType.Description AS SensorTypeDescription," +
                       "        SensorType.Comments AS SensorTypeComments," +
                       "        FilPin.Name As PinDescription,"+
                       "        Sensors.Theme" +
                       " FROM  ((Sensors" +
                       " LEFT JOIN Controllers ON Sensors.Controller = Controllers.Id)" +
                       " LEFT JOIN SensorType ON Sensors.SensorType = SensorType.Id) Left Outer Join FilPin On Sensors.Pin = FilPin.ID" +
                       " Where (";
            sql = sql + alphaFrameWork.WhereFunc(_Fields, "Sensors", false);
            sql = sql + alphaFrameWork.WhereFuncF("[SensorType]", this.Fields.SensorType.Id, false);
            sql = sql + alphaFrameWork.WhereFuncF("[Controllers].[Block]", this.Fields.Controller.Block.id, false);
            sql = sql + alphaFrameWork.WhereFuncF("[Controller]", this.Fields.Controller.Id, false);
            sql = sql + ")";
            sql = sql + " Order By Sensors.id";
            TalvinoSqlServer talvinoSqlServer = new TalvinoSqlServer();
            return _DataLayer.ReadDataTable(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));
        }
        /// <summary>
        /// count true ignores the filters and uses the LIKE count query. Otherwise each passing
        /// check overwrites sql, so the last one wins: SensorType over Controller over Id over
        /// Block. The starting query remains only when no check passes.
        /// </summary>
        public DataTable ReadZoomDashBoard(string application, bool count = false)
        {
            string sql = ReadZoomFrom("[Sensors].[SensorType] = '!@@#$%^'");
            if (count)
                sql = ReadZoomFromCount();
            else
            {
                // A filter applies only when it is non-blank and has no "%". With Block "B1" and
                // Controller "C1" set and SensorType blank, the controller condition replaces the
                // block condition.
                if (_Fields.Controller.Block.id.Trim() != "" && _Fields.Controller.Block.id.Trim().IndexOf("%") == -1)
                    sql = ReadZoomFrom("[Controllers].[Block] = '" + SqlText(_Fields.Controller.Block.id) + "'");
                if (_Fields.Id.Trim() != "" && _Fields.Id.Trim().IndexOf("%") == -1)
                    sql = ReadZoomFrom("[Sensors].[Id] = '" + SqlText(_Fields.Id) + "'");
                if (_Fields.Controller.Id.Trim() != "" && _Fields.Controller.Id.Trim().IndexOf("%") == -1)
                    sql = ReadZoomFrom("[Sensors].[Controller] = '" + SqlText(_Fields.Controller.Id) + "'");
                // The sensor type filter is also tied to the block id, even when that id is blank.
                if (_Fields.SensorType.Id.Trim() != "" && _Fields.SensorType.Id.Trim().IndexOf("%") == -1)
                    sql = ReadZoomFrom("[Sensors].[SensorType] = '" + SqlText(_Fields.SensorType.Id) + "' And [Controllers].[Block] = '" + SqlText(_Fields.Controller.Block.id) + "'");
            }
           
            TalvinoSqlServer talvinoSqlServer = new TalvinoSqlServer();
            return _DataLayer.ReadDataTable(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));
        }
        /// <summary>
        /// Where is appended verbatim, so callers must pass a complete, already-quoted condition.
        /// </summary>
        public string ReadZoomFrom(string Where)
        {
            string sql = "SELECT Sensors.Id," +
                                    "Sensors.SLeft," +
                                    "Sensors.STop," +
                                    "Sensors.SWidth As SWidth," +
                                    "Sensors.SHeight As SHeight," +
                                    "Sensors.Description," +
                                    "Sensors.Controller," +
                                    "Controllers.Description AS ControllerDescription," +
                                    "Controllers.Comments AS ControllerComments," +
                                    "Sensors.Comments," +
                                    "FilPin.Name AS Pin," +
                                    "FilPin.Name AS PinDescription," +
                                    "SensorType.Gauge," +
                                    "Sensors.Theme," +
                                    "SensorType.Id AS SensorTypeId," +
                                    "SensorType.Description AS SensorTypeDescription," +
                                    "SensorType.Comments AS SensorTypeComments," +
                                    "SensorType.MaxValue As MaxValue," +
                                    "SensorType.MinValue As MinValue " +
                                    "FROM  ((Sensors " +
                                    "LEFT JOIN Controllers ON Sensors.Controller = Controllers.Id) "+
                                    "LEFT JOIN SensorType ON Sensors.SensorType = SensorType.Id) "+
                                    "LEFT JOIN FilPin ON Sensors.Pin = FilPin.ID" +
                                    " Where " + Where;
            return sql;
        }

        /// <summary>
        /// Blank values and the text "false" become "%", which LIKE treats as match-all, so all
        /// four conditions are always ANDed. With only Controller "C1" set, the block, type and id
        /// become LIKE '%' and the controller becomes LIKE 'C1'.
        /// </summary>
        public string ReadZoomFromCount()
        {
            string _block = this._Fields.Controller.Block.id;
            if (_block.Trim().Length < 1 || _block == "false")
                _block = "%";
            string _sensor = this._Fields.Id;
            if (_sensor.Trim().Length < 1 || _sensor == "false")
                _sensor = "%";
            string _controller = this._Fields.Controller.Id;
            if (_controller.Trim().Length < 1 || _controller == "false")
                _controller = "%";
            string _sensortype = this._Fields.SensorType.Id;
            if (_sensortype.Trim().Length < 1 || _sensortype == "false")
                _sensortype = "%";
            string sql = "SELECT Count(Sensors.Id) As SensorsCount FROM Sensors LEFT OUTER JOIN Controllers ON Sensors.Controller = Controllers.Id LEFT OUTER JOIN FilPin ON Controllers.Block = FilPin.ID Where Controllers.block Like '" + SqlText(_block) + "'And SensorType Like '" + SqlText(_sensortype) + "' And Sensors.Id Like '" + SqlText(_sensor) + "' And Controller Like '" + SqlText(_controller) + "'";
            
            return sql;
        }
        /// <summary>
        /// Runs one aggregate query and, when it returns a row, two lookups for the earliest
        /// RegDateTime at which Value equals the minimum and the maximum. With no rows, the empty
        /// aggregate table is returned as it is.
        /// </summary>
        public DataTable GetSensorStats(string controller, string pin, string application, string erroroff)
        {
            SensorsSnap_e sn=new SensorsSnap_e();
            // @erroroff is a text placeholder, not a SQL parameter: it is replaced by whatever
            // geterroroff returns, placed in front of the Controller condition. MinDateTime and
            // MaxDateTime start empty so they can be filled in below.
            string sql = "SELECT COUNT(Value) AS CountId, MIN(Value) AS MinValue, AVG(Value) AS AvgValue, MAX(Value) AS MaxValue, '' As MinDateTime, '' As MaxDateTime  FROM SensorsSnaps Where @erroroff Controller = " + "'" + SqlText(controller) + "' And Pin = " + "'" + SqlText(pin) + "' GROUP BY Controller, Pin";
            sql = sql.Replace("@erroroff", sn.geterroroff(erroroff, application));
            TalvinoSqlServer talvinoSqlServer = new TalvinoSqlServer();
            DataTable dt = _DataLayer.ReadDataTable(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));
            if (dt.Rows.Count == 0)
                return dt;
            // The minimum is written back as text with a dot decimal separator so it can match
            // Value by equality; Top(1) with Order By RegDateTime picks the earliest occurrence.
            sql = "Select Top(1) RegDateTime FROM SensorsSnaps Where  @erroroff Controller = " + "'" + SqlText(controller) + "' And Pin = " + "'" + SqlText(pin) + "' And Value = " + Convert.ToDouble(dt.Rows[0]["MinValue"]).ToString().Replace(",", ".") + " Order By RegDateTime";
            sql = sql.Replace("@erroroff", sn.geterroroff(erroroff, application));
            DataTable dt1 = _DataLayer.ReadDataTable(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));
            // The date and time are joined with a </br> tag as dd/MM/yy then HH:mm.ss; the cell
            // stays empty when no row matched.
            if (dt1.Rows.Count > 0)
                dt.Rows[0]["MinDateTime"] = Convert.ToDateTime(dt1.Rows[0]["RegDateTime"]).ToString("dd/MM/yy") + "</br>" + Convert.ToDateTime(dt1.Rows[0]["RegDateTime"]).ToString("HH:mm.ss");
            sql = "Select Top(1) RegDateTime FROM SensorsSnaps Where  @erroroff Controller = " + "'" + SqlText(controller) + "' And Pin = " + "'" + SqlText(pin) + "' And Value = " + Convert.ToDouble(dt.Rows[0]["MaxValue"]).ToString().Replace(",", ".") + " Order By RegDateTime";
            sql = sql.Replace("@erroroff", sn.geterroroff(erroroff, application));
            DataTable dt2 = _DataLayer.ReadDataTable(sql, talvinoSqlServer.GetConnectionString(application), talvinoSqlServer.GetDatabaseEngine(application));
            if (dt2.Rows.Count > 0)
                dt.Rows[0]["MaxDateTime"] = Convert.ToDateTime(dt2.Rows[0]["RegDateTime"]).ToString("dd/MM/yy") + "</br>" + Convert.ToDateTime(dt2.Rows[0]["RegDateTime"]).ToString("HH:mm.ss");
            return dt;
        }
    }
}
