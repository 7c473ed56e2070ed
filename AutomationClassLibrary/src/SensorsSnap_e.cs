/*
 * Stores and queries sensor snapshots, which are timestamped Value/Alarm readings per controller
 * and pin in the SensorsSnaps table. Every method builds its SQL by string concatenation and runs
 * it through one shared datalayer instance. The connection comes from the application name, from
 * an explicit connection string, or from the datalayer default. The Fields record links the record
 * methods: Read fills it, and Insert and Update write it. The remaining methods are stateless
 * queries that return latest values, time series, statistics or raw tables. Several of them wrap
 * those results in three-column DataTables built in code. Failures usually collapse to a neutral
 * value such as 0, an empty string or a date ten years back, rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace AutomationClassLibrary.BusinessObjects
{
    class SensorsSnap_e
    {
        /// <summary>
        /// The current record. Read overwrites it, Insert and Update persist it, and ReadZoom uses
        /// it as the filter source.
        /// </summary>
        ItemSensorsSnapModel _Fields;
        alphaFrameWork.datalayer _DataLayer = new alphaFrameWork.datalayer();

        public SensorsSnap_e()
        {
            _Fields = new ItemSensorsSnapModel();
        }

        public SensorsSnap_e(string StringToFind)
        {
            _Fields = new ItemSensorsSnapModel(StringToFind);
        }

        public ItemSensorsSnapModel Fields
        {
            get { return _Fields; }
            set { _Fields = value; }
        }
        /// <summary>
        /// Works in two steps: it inserts a row holding only Id, then has Update write the
        /// remaining columns. If that update fails, the row is deleted again so no Id-only row is
        /// left behind, and the method returns false. Example: a failed Update deletes the new row
        /// and returns false.
        /// </summary>
        public bool Insert(string application)
        {
            string _sqlcommand = "Insert Into SensorsSnaps (Id) " +
            "Values ('" + Literal(_Fields.Id) + "')";
            if (_DataLayer.ExecuteNonQuery(_sqlcommand, null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application)))
                if (Update(application))
                    return true;
                else
                {
                    Delete(_Fields.Id, application);
                    return false;
                }
            else
                return false;
        }
        public bool Update(string application)
        {


            // Text fields have each apostrophe swapped for a backtick, while Id goes through
            // Literal, which doubles it. Numbers are rendered with ToString and any comma turned
            // into a dot, so 3,5 from a comma-decimal culture is written as 3.5. Dates use a fixed
            // yyyy-MM-dd HH:mm:ss form wrapped in the datalayer's dateMark delimiters. Controller
            // must be non-null, because its Id is read directly.
            string _sqlcommand = "Update SensorsSnaps " +
                            "Set Controller = '" + _Fields.Controller.Id.Replace("'", "`") + "', " +
                            "RegDateTime = " + _DataLayer.dateMark() + _Fields.RegDateTime.ToString("yyyy-MM-dd HH:mm:ss") + _DataLayer.dateMark() + ", " +
                            "Pin = '" + _Fields.Pin.Replace("'", "`") + "', " +
                            "Comments = '" + _Fields.Comments.Replace("'", "`") + "', " +
                            "[Value] = " + _Fields.Value.ToString().Replace(",", ".") + ", " +
                            "IOTValue = " + _Fields.IOTValue.ToString().Replace(",", ".") + ", " +
                            "IOTms = " + _Fields.IOTms.ToString().Replace(",", ".") + ", " +
                            "Alarm = " + _Fields.Alarm.ToString() + " " +

                            "Where id = '" + Literal(_Fields.Id) + "'";
            return _DataLayer.ExecuteNonQuery(_sqlcommand, null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
        }

        public bool Delete(string idToDelete, string application)
        {
            string _sqlcommand = "Delete From SensorsSnaps Where id = '" + Literal(idToDelete) + "'";
            return _DataLayer.ExecuteNonQuery(_sqlcommand, null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
        }

        /// <summary>
        /// Loads the record with the given id into Fields and returns how many rows matched. With 0
        /// matches Fields is left untouched. If several rows match, each row overwrites the last,
        /// so the final row wins. The query runs on the datalayer's default connection, not on an
        /// application-specific one.
        /// </summary>
        public int Read(string idToFind)
        {
            String _sqlcommand = "SELECT id, Controller, RegDateTime, Pin, [Value], IOTValue, IOTms, Alarm, Comments FROM SensorsSnaps Where Id = '" + Literal(idToFind) + "'";

            DataTable RecTable = _DataLayer.ReadDataTable(_sqlcommand);
            for (int i = 0; i < RecTable.Rows.Count; i++)
            {
                _Fields.Id = RecTable.Rows[i]["id"].ToString();
                // The stored Controller column holds only an id, so a Controllers object reads the
                // full controller record before it is assigned.
                Controllers cntr = new Controllers("%");
                cntr.Read(RecTable.Rows[i]["Controller"].ToString(), "");
                _Fields.Controller = cntr.Fields;

                _Fields.RegDateTime = (DateTime)RecTable.Rows[i]["RegDateTime"];
                _Fields.Pin = RecTable.Rows[i]["Pin"].ToString();

                _Fields.Value = Convert.ToDouble(RecTable.Rows[i]["Value"]);
                _Fields.IOTValue = Convert.ToDouble(RecTable.Rows[i]["IOTValue"]);
                _Fields.IOTms = Convert.ToDouble(RecTable.Rows[i]["IOTms"]);
                _Fields.Alarm = Convert.ToDouble(RecTable.Rows[i]["Alarm"]);
                _Fields.Comments = RecTable.Rows[i]["Comments"].ToString();
            }

            return RecTable.Rows.Count;
        }

        /// <summary>
        /// Returns the newest Value for a controller and pin, or the newest Alarm when Alarm is
        /// true. When dDT is given, only snapshots at or before that moment count. Any exception
        /// yields 0: a database error, a DBNull value, and an empty result, where Rows[0] throws
        /// before the count is checked.
        /// </summary>
        public double ReadMax(
            string Controller,
            string Pin,
            DateTime? dDT = null,
            string ConnectionString = "",
            string DataEngine = "",
            string application = "",
            bool Alarm = false,
            string erroroff = "false"
        )
        {
            string func = "[Value]"; if (Alarm) func = "[Alarm]";
            string sqlCommand =
                "SELECT Top 1 " + func + " " +
                "FROM SensorsSnaps Where @erroroff Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' " +
                "Order By RegDateTime Desc";
            // The connection is looked up from the application name only when both explicit
            // connection settings are blank and an application is given. Otherwise the given
            // strings are passed through, even if empty.
            if (ConnectionString.Trim().Length == 0 && DataEngine.Trim().Length == 0 && application.Trim().Length > 0)
            {
                TalvinoSqlServer l = new TalvinoSqlServer();
                ConnectionString = l.GetConnectionString(application);
                DataEngine = l.GetDatabaseEngine(application);
            }
            // With a cutoff date, the whole command is rebuilt with an extra RegDateTime bound.
            // The @erroroff marker is kept so the replacement below still applies.
            if (dDT != null)
            {
                try
                {
                    string dm = new alphaFrameWork.datalayer().dateMark();
                    sqlCommand =
                        "SELECT Top 1 " + func + " FROM SensorsSnaps " +
                        "Where @erroroff RegDateTime <= " + dm + ((DateTime)dDT).ToString("yyyy-MM-dd HH:mm:ss") + dm + " " +
                        "And Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' " +
                        "Order By RegDateTime Desc";
                }
                catch { return 0; }
            }
            // The fragment from geterroroff is spliced in directly before the next condition. It
            // must therefore be empty or end in a connector for the SQL to stay valid.
            sqlCommand = sqlCommand.Replace("@erroroff", geterroroff(erroroff, application));
            try
            {
                DataTable dt = _DataLayer.ReadDataTable(sqlCommand, ConnectionString, DataEngine);
                double d = Convert.ToDouble(dt.Rows[0][0]);
                if (dt.Rows.Count > 0)
                    return d;
                else
                    return 0;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Same lookup pattern as ReadMax, but returns the newest RegDateTime. The fallback for
        /// every failure, including no matching row, is ten years before the current local time.
        /// </summary>
        public DateTime ReadMaxDateTime(
            string Controller,
            string Pin,
            DateTime? dDT = null,
            string ConnectionString = "",
            string DataEngine = "",
            string application = ""
        )
        {
            string sqlCommand =
                "SELECT Top 1 RegDateTime " +
                "FROM SensorsSnaps Where Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' " +
                "Order By RegDateTime Desc";
            if (ConnectionString.Trim().Length == 0 && DataEngine.Trim().Length == 0 && application.Trim().Length > 0)
            {
                TalvinoSqlServer l = new TalvinoSqlServer();
                ConnectionString = l.GetConnectionString(application);
                DataEngine = l.GetDatabaseEngine(application);
            }
            if (dDT != null)
            {
                try
                {
                    string dm = new alphaFrameWork.datalayer().dateMark();
                    sqlCommand =
                        "SELECT Top 1 [RegDateTime] " +
                        "FROM SensorsSnaps Where RegDateTime <= " + dm + ((DateTime)dDT).ToString("yyyy-MM-dd HH:mm:ss") + dm + " " +
                        "And Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' " +
                        "Order By RegDateTime Desc";
                }
                catch { return DateTime.Now.AddYears(-10); }
            }
            try
            {
                DataTable dt = _DataLayer.ReadDataTable(sqlCommand, ConnectionString, DataEngine);
                DateTime d = Convert.ToDateTime(dt.Rows[0][0]);
                if (dt.Rows.Count > 0)
                    return d;
                else
                    return DateTime.Now.AddYears(-10);
            }
            catch
            {
                return DateTime.Now.AddYears(-10);
            }
        }

        /// <summary>
        /// Returns matching snapshots newest first. The row limit comes from the form's zoom
        /// settings, and the filter is built from Fields plus its controller id. Two empty text
        /// columns are added and then filled with the date as dd/MM/yyyy and the time as HH:mm:ss.
        /// A row whose RegDateTime cannot be cast keeps both columns empty.
        /// </summary>
        public DataTable ReadZoom(string FormName)
        {
            alphaFrameWork.AlphaFramework alpha = new alphaFrameWork.AlphaFramework();

            string _sqlcommand = "SELECT " + alpha.GetZoomTop(FormName) + " *,'' As RegDate,'' As RegTime FROM SensorsSnaps  " +
                "Where (" +
                alpha.WhereFunc(_Fields,"SensorsSnaps") +
                alpha.WhereFuncF("Controller", _Fields.Controller.Id) +
                ") Order By RegDateTime Desc";

            DataTable RecTable = _DataLayer.ReadDataTable(_sqlcommand);
            int row;
            row = 0;
            while (row < RecTable.Rows.Count)
            {
                try
                {
                    RecTable.Rows[row]["RegDate"] = ((DateTime)RecTable.Rows[row]["RegDateTime"]).ToString("dd/MM/yyyy");
                    RecTable.Rows[row]["RegTime"] = ((DateTime)RecTable.Rows[row]["RegDateTime"]).ToString("HH:mm:ss");
                }
                catch { }
                row = row + 1;
            }

            return RecTable;
        }

        /// <summary>
        /// For each controller and pin in the block, the inner query finds the latest RegDateTime
        /// at or before dt. The outer join then fetches the Value and Alarm stored at that exact
        /// timestamp. If two snapshots share that timestamp, both come back for the same pair.
        /// </summary>
        public DataTable ReadZoomMax(string block, DateTime dt, string application = "")
        {
            string dm = new alphaFrameWork.datalayer().dateMark();
            string _sqlcommand = "SELECT SensorsSnaps_1.Controller, " +
                "SensorsSnaps_1.Pin, " +
                "SensorsSnaps_1.[Value], " +
                "SensorsSnaps_1.Alarm " +
                "FROM (SELECT SensorsSnaps.Controller, SensorsSnaps.Pin, " +
                "MAX(SensorsSnaps.RegDateTime) AS RegDateTime " +
                "FROM SensorsSnaps " +
                "LEFT OUTER JOIN Controllers ON SensorsSnaps.Controller = Controllers.Id " +
                "WHERE (Controllers.Block = '" + Literal(block) + "' And SensorsSnaps.RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss")  + dm + ") " +
                "GROUP BY SensorsSnaps.Controller, SensorsSnaps.Pin) AS MAXSensorSnap " +
                "LEFT OUTER JOIN SensorsSnaps AS SensorsSnaps_1 ON MAXSensorSnap.Controller = SensorsSnaps_1.Controller AND MAXSensorSnap.RegDateTime = SensorsSnaps_1.RegDateTime AND MAXSensorSnap.Pin = SensorsSnaps_1.Pin";

                TalvinoSqlServer l = new TalvinoSqlServer();
                return _DataLayer.ReadDataTable(_sqlcommand, l.GetConnectionString(application), l.GetDatabaseEngine(application));
        }

        /// <summary>
        /// Returns the Id of the newest snapshot for the controller and pin, optionally at or
        /// before dDT. It returns an empty string when nothing matches. The connection is always
        /// resolved from the application name, even when that name is empty.
        /// </summary>
        public string ReadMaxId(
            string Controller,
            string Pin,
            DateTime? dDT = null,
            string application = ""
        )
        {
            string sqlCommand =
                "SELECT Top 1 [Id] " +
                "FROM SensorsSnaps Where Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' " +
                "Order By RegDateTime Desc";
            if (dDT != null)
            {
                try
                {
                    string dm = new alphaFrameWork.datalayer().dateMark();
                    sqlCommand =
                        "SELECT Top 1 [Id] " +
                        "FROM SensorsSnaps Where RegDateTime <= " + dm + ((DateTime)dDT).ToString("yyyy-MM-dd HH:mm:ss") + dm + " " +
                        "And Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' " +
                        "Order By RegDateTime Desc";
                }
                catch { return ""; }
            }
            TalvinoSqlServer l = new TalvinoSqlServer();
            DataTable dt = _DataLayer.ReadDataTable(sqlCommand, l.GetConnectionString(application), l.GetDatabaseEngine(application));
            if (dt.Rows.Count > 0)
                return dt.Rows[0][0].ToString();
            else
                return "";
        }

        /// <summary>
        /// Counts snapshots at exactly this second for the controller and pin, so a result above 0
        /// means a reading already exists there. The direct int cast relies on COUNT returning an
        /// int. Any failure returns 0.
        /// </summary>
        public int ReadSnapExist(
            string Controller,
            string Pin,
            DateTime dDT,
            string application = ""
        )
        {
            try
            {
                string dm = new alphaFrameWork.datalayer().dateMark();
                string sqlCommand =
                    "SELECT Count([Id]) " +
                    "FROM SensorsSnaps Where RegDateTime = " + dm + dDT.ToString("yyyy-MM-dd HH:mm:ss") + dm + " " +
                    "And Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "'";
                TalvinoSqlServer l = new TalvinoSqlServer();
                DataTable dt = _DataLayer.ReadDataTable(sqlCommand, l.GetConnectionString(application), l.GetDatabaseEngine(application));
                return (int)dt.Rows[0][0];
            }
            catch { return 0; }
        }

       
        /// <summary>
        /// Because the order is ascending, TOP 600 yields the oldest 600 timestamps in the block up
        /// to dt, not the latest ones. The query runs on the default connection.
        /// </summary>
        public DataTable ReadDates(
            string block,
            DateTime dt
        )
        {
            string dm = new alphaFrameWork.datalayer().dateMark();
            string _sqlcommand = "SELECT Top 600 SensorsSnaps.RegDateTime " +
                                    "FROM SensorsSnaps " +
                                    "LEFT OUTER JOIN Controllers ON SensorsSnaps.Controller = Controllers.Id " +
                                    "WHERE (Controllers.Block = '" + Literal(block) + "' And SensorsSnaps.RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + ") " +
                                    "order by SensorsSnaps.RegDateTime Asc";

            return _DataLayer.ReadDataTable(_sqlcommand);
        }

        /// <summary>
        /// Pin is matched with LIKE, so % and _ act as wildcards. The result gives, per day and
        /// description from ViewSensorsSnaps, the minimum and maximum Value, newest day first. recs
        /// limits the number of grouped rows, not the number of raw snapshots.
        /// </summary>
        public DataTable ReadDatesDistinct(int recs, string pin)
        {
            string _sqlcommand = "SELECT TOP("+recs.ToString()+") YearMonthDay, Description, MIN(Value) AS MinValue, MAX(Value) AS MaxValue " +
                                    "FROM ViewSensorsSnaps " +
                                    "WHERE(Pin LIKE '"+Literal(pin)+"') " +
                                    "GROUP BY YearMonthDay, Description " +
                                    "ORDER BY YearMonthDay DESC, Description DESC";

            return _DataLayer.ReadDataTable(_sqlcommand);
        }

        /// <summary>
        /// Takes the newest periods snapshots up to dt and reshapes them into the
        /// dt/Value/RegDateTime layout used by the other series methods. The order stays newest
        /// first. The dt column is a short label in the form hour:minute AM/PM weekday, for example
        /// 9:5 PM Mon.
        /// </summary>
        public DataTable ReadSnaps(
            DateTime dt,
            string Controller,
            string Pin,
            int periods,
            string application = ""
        )
        {
            string dm = new alphaFrameWork.datalayer().dateMark();
            string _sqlcommand = "SELECT Top " + periods.ToString() + " SensorsSnaps.RegDateTime, SensorsSnaps.[Value] " +
                                    " FROM SensorsSnaps " +
                                    "WHERE SensorsSnaps.Controller = '" + Literal(Controller) + "' And SensorsSnaps.Pin = '" + Literal(Pin) + "' And SensorsSnaps.RegDateTime <= " + 
                                    dm + dt.ToString("yyyy-MM-dd HH:mm:ss")  + dm + " " +
                                    "order by SensorsSnaps.RegDateTime desc";

            DataTable GraphTable = _DataLayer.ReadDataTable(_sqlcommand, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
            DataTable dttable = new DataTable("SensorsSnaps");
            DataColumn workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.String");
            workCol.ColumnName = "dt";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.Double");
            workCol.ColumnName = "Value";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.DateTime");
            workCol.ColumnName = "RegDateTime";
            dttable.Columns.Add(workCol);
            DataRow workRow;
            for (int i = 0; i < GraphTable.Rows.Count; i++)
            {
                workRow = dttable.NewRow();
                workRow["dt"] = ((DateTime)GraphTable.Rows[i]["RegDateTime"]).ToString("h:m tt ddd");
                workRow["Value"] = GraphTable.Rows[i]["Value"].ToString();
                workRow["RegDateTime"] = GraphTable.Rows[i]["RegDateTime"];
                dttable.Rows.Add(workRow);
            }
            return dttable;
        }

        /// <summary>
        /// Samples the series backwards from dt in steps of evrysec seconds. Each step takes the
        /// latest value at or before that moment through ReadMax. Example: dt 12:00:00, evrysec 60,
        /// periods 3 gives rows for 12:00:00, 11:59:00 and 11:58:00. ReadMax is called without
        /// connection arguments or application.
        /// </summary>
        public DataTable ReadSnapsTime(DateTime dt, string Controller, string Pin, int evrysec, int periods)
        {

            DataTable dttable = new DataTable("SensorsSnaps");
            DataColumn workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.String");
            workCol.ColumnName = "dt";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.Double");
            workCol.ColumnName = "Value";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.DateTime");
            workCol.ColumnName = "RegDateTime";
            dttable.Columns.Add(workCol);
            DataRow workRow;
            for (int i = 0; i < periods; i++)
            {
                workRow = dttable.NewRow();
                workRow["dt"] = dt.ToString("HH:mm:ss");
                workRow["Value"] = ReadMax(Controller, Pin, dt);
                workRow["RegDateTime"] = dt;
                dttable.Rows.Add(workRow);
                dt = dt.AddSeconds(-evrysec);
            }
            return dttable;
        }

        public DataTable ReadCountSnaps(DateTime fdt, DateTime ldt, string Block = "%", string Controller = "%", string Pin = "%")
        {
            return new DataTable();
        }

        /// <summary>
        /// Every filter uses LIKE, and the % defaults match anything. Both date bounds are
        /// inclusive.
        /// </summary>
        int CountSnaps(DateTime fdt, DateTime ldt, string Block = "%", string Controller = "%", string Pin = "%")
        {
            string dm = new alphaFrameWork.datalayer().dateMark();
            String _sqlcommand = "SELECT Count(id) as v, '' as d FROM SensorsSnaps LEFT OUTER JOIN Controllers ON SensorsSnaps.Controller = dbo.Controllers.Id WHERE Controllers.Block Like '" + Literal(Block) + "' And " +
                "SensorsSnaps.Controller Like '" + Literal(Controller) + "' And SensorsSnaps.Pin Like '" + Literal(Pin) + "' And SensorsSnaps.RegDateTime >= " + dm + fdt.ToString("yyyy-MM-dd HH:mm:ss") + dm + 
                " And SensorsSnaps.RegDateTime <= " + dm + ldt.ToString("yyyy-MM-dd HH:mm:ss") + dm;
            return Convert.ToInt32(_DataLayer.ReadDataTable(_sqlcommand).Rows[0][0]);
        }

        /// <summary>
        /// Produces exactly two rows from ReadAvr: first the time-weighted average, then the plain
        /// mean of the last periods readings. The dt column shows each value rounded to two
        /// decimals as text, and both rows carry the same RegDateTime.
        /// </summary>
        public DataTable ReadSnapsAvr( 
            DateTime dt, 
            string Controller, 
            string Pin, 
            int evrysec, 
            int periods
        )
        {
            DataTable dttable = new DataTable("SensorsSnaps");
            DataColumn workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.String");
            workCol.ColumnName = "dt";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.Double");
            workCol.ColumnName = "Value";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.DateTime");
            workCol.ColumnName = "RegDateTime";
            dttable.Columns.Add(workCol);
            DataRow workRow;
            List<double> dd = ReadAvr(Controller, Pin, dt, periods);
            workRow = dttable.NewRow();
            workRow["Value"] = dd[0];
            workRow["dt"] = Math.Round(Convert.ToDouble(workRow["Value"]),2).ToString();
            workRow["RegDateTime"] = dt;
            dttable.Rows.Add(workRow);
            workRow = dttable.NewRow();
            workRow["Value"] = dd[1];
            workRow["dt"] = Math.Round(Convert.ToDouble(workRow["Value"]), 2).ToString();
            workRow["RegDateTime"] = dt;
            dttable.Rows.Add(workRow);
            return dttable;
        }

        /// <summary>
        /// The first value weights each reading by its age in seconds against the server clock:
        /// SUM(age*value)/SUM(age). Example: 10 read 100 s ago and 20 read 300 s ago give
        /// (1000+6000)/400 = 17.5, so older readings count more. This query ignores dDT and
        /// periods, and it yields 0 when it cannot be converted. The second value is the plain mean
        /// of up to periods readings at or before dDT, or 0 when there are none.
        /// </summary>
        public List<double> ReadAvr(string Controller, string Pin, DateTime dDT, int periods)
        {
            List<double> rl = new List<double>();
            string _sqlcommand = "SELECT SUM(Weigh) / SUM(Sec) FROM(SELECT DATEDIFF(s, RegDateTime, GETDATE()) * Value AS Weigh, DATEDIFF(s, RegDateTime, GETDATE()) AS Sec FROM SensorsSnaps WHERE(Controller = '"+Literal(Controller)+"') AND(Pin = '"+Literal(Pin)+"')) As TableW";
            DataTable dt = _DataLayer.ReadDataTable(_sqlcommand);
            try
            {
                rl.Add(Convert.ToDouble(dt.Rows[0][0]));
            }
            catch
            {
                rl.Add(0);
            }

            string dm = new alphaFrameWork.datalayer().dateMark();
            _sqlcommand = "SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where RegDateTime <= " + dm + dDT.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + Literal(Controller) + "' And Pin = '" + Literal(Pin) + "' Order By RegDateTime Desc";
            dt = _DataLayer.ReadDataTable(_sqlcommand);
            double r = 0;
            for (int i = 0; i < dt.Rows.Count; i++)
                r = r + Convert.ToDouble(dt.Rows[i][0]);
            rl.Add(dt.Rows.Count > 0 ? r / dt.Rows.Count : 0);
            return rl;
        }

        /// <summary>
        /// For each pin pattern, builds five rows: median, mode, range, max and min. Each row
        /// compares the last periods readings up to dt (Period) with the last periods readings
        /// overall (Global). Pin entries are LIKE patterns. When more than one pattern is given,
        /// each description is prefixed with the pattern so the rows can be told apart.
        /// </summary>
        public DataTable ReadSnapsAvg(DateTime dt, string Controller, List<string> Pin, int evrysec, int periods)
        {
            DataTable dttable = new DataTable("SensorsSnaps");
            DataColumn workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.String");
            workCol.ColumnName = "Description";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.Double");
            workCol.ColumnName = "Period";
            dttable.Columns.Add(workCol);
            workCol = new DataColumn();
            workCol.DataType = System.Type.GetType("System.Double");
            workCol.ColumnName = "Global";
            dttable.Columns.Add(workCol);
            string dm = new alphaFrameWork.datalayer().dateMark();
            string _sqlcommand = "";
            for (int ii = 0; ii<Pin.Count; ii++)
            {
                // The inner query takes the newest readings, and the outer query sorts them by
                // value. The element at index Count/2 is then the median, or the upper middle
                // value for an even count. Example: sorted 1,2,3,4 gives index 2, value 3. No rows
                // gives 0.
                _sqlcommand = "SELECT [Value] FROM (SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + Literal(Controller) + "' And Pin Like '" + Literal(Pin[ii]) + "' Order By RegDateTime Desc) As TableSS Order By [Value]";
                DataTable dd = _DataLayer.ReadDataTable(_sqlcommand);
                double d = 0;
                if (dd.Rows.Count > 0)
                    d = Convert.ToDouble(dd.Rows[dd.Rows.Count / 2][0]);

                _sqlcommand = "SELECT [Value] FROM (SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where Controller = '" + Literal(Controller) + "' And Pin Like '" + Literal(Pin[ii]) + "' Order By RegDateTime Desc) As TableSS Order By [Value]";
                DataTable dd0 = _DataLayer.ReadDataTable(_sqlcommand);
                double d0 = 0;
                if (dd0.Rows.Count > 0)
                    d0 = Convert.ToDouble(dd0.Rows[dd0.Rows.Count / 2][0]);

                DataRow workRow;
                workRow = dttable.NewRow();
                workRow["Description"] = "Average Median (" + (dd.Rows.Count / 2).ToString() + "th value)";

                if (Pin.Count > 1)
                    workRow["Description"] = Pin[ii] + " " + workRow["Description"];

                workRow["Period"] = d;
                workRow["Global"] = d0;
                dttable.Rows.Add(workRow);

                // Groups equal values and sorts by frequency, so the first row is the most
                // frequent value. When counts tie, DValue Desc picks the larger value.
                _sqlcommand = "Select [Value] As DValue From " +
                    "(SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + Literal(Controller) + "' And Pin Like '" + Literal(Pin[ii]) + "' Order By RegDateTime Desc) As TableSS " +
                    "Group By [Value] Order By Count(*) Desc, DValue Desc";
                DataTable d2 = _DataLayer.ReadDataTable(_sqlcommand);
               d = 0;
                if (d2.Rows.Count > 0)
                    d = Convert.ToDouble(d2.Rows[0][0]);


                _sqlcommand = "Select [Value] As DValue From " +
                    "(SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where Controller = '" + Literal(Controller) + "' And Pin Like '" + Literal(Pin[ii]) + "' Order By RegDateTime Desc) As TableSS " +
                    "Group By [Value] Order By Count(*) Desc, DValue Desc";
                DataTable d20 = _DataLayer.ReadDataTable(_sqlcommand);
                d0 = 0;
                if (d20.Rows.Count > 0) d0 = Convert.ToDouble(d20.Rows[0][0]);

                workRow = dttable.NewRow();
                workRow["Description"] = "Average Mode (more often value)";

                if (Pin.Count > 1)
                    workRow["Description"] = Pin[ii] + " " + workRow["Description"];

                workRow["Period"] = d;
                workRow["Global"] = d0;
                dttable.Rows.Add(workRow);

                // One query returns both Max and Min, column 0 and column 1, and the rows below
                // reuse them. With no readings they come back as DBNull, the conversions throw,
                // and each catch stores 0 instead.
                _sqlcommand = "Select Max([Value]) As MaxValue, Min([Value]) As MinValue From " +
                    "(SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + Literal(Controller) + "' And Pin Like '" + Literal(Pin[ii]) + "' Order By RegDateTime Desc) As TableSS";
                DataTable dd3 = _DataLayer.ReadDataTable(_sqlcommand);

                _sqlcommand = "Select Max([Value]) As MaxValue, Min([Value]) As MinValue From " +
                              "(SELECT Top " + periods.ToString() + " [Value] FROM SensorsSnaps Where Controller = '" + Literal(Controller) + "' And Pin Like '" + Literal(Pin[ii]) + "' Order By RegDateTime Desc) As TableSS";
                DataTable dd30 = _DataLayer.ReadDataTable(_sqlcommand);

                workRow = dttable.NewRow();
                workRow["Description"] = "Average range (Max - Min)";

                if (Pin.Count > 1)
                    workRow["Description"] = Pin[ii] + " " + workRow["Description"];

                try
                {
                    // The range is Max minus Min rounded to two decimals. Example: max 7.456 and
                    // min 2.1 give 5.36.
                    workRow["Period"] = Math.Round(Convert.ToDouble(dd3.Rows[0][0]) - Convert.ToDouble(dd3.Rows[0][1]), 2);
                }
                catch
                {
                    workRow["Period"] = 0;
                }
                try
                {
                    workRow["Global"] = Math.Round(Convert.ToDouble(dd30.Rows[0][0]) - Convert.ToDouble(dd30.Rows[0][1]), 2);
                }
                catch
                {
                    workRow["Global"] = 0;
                }
                dttable.Rows.Add(workRow);

                workRow = dttable.NewRow();
                workRow["Description"] = "Max";

                if (Pin.Count > 1)
                    workRow["Description"] = Pin[ii] + " " + workRow["Description"];

                try
                {
                    workRow["Period"] = Convert.ToDouble(dd3.Rows[0][0]);
                }
                catch
                {
                    workRow["Period"] = 0;
                }
                try
                {
                    workRow["Global"] = Convert.ToDouble(dd30.Rows[0][0]);
                }
                catch
                {
                    workRow["Global"] = 0;
                }
                dttable.Rows.Add(workRow);

                workRow = dttable.NewRow();
                workRow["Description"] = "Min";

                if (Pin.Count > 1)
                    workRow["Description"] = Pin[ii] + " " + workRow["Description"];

                try
                {
                    workRow["Period"] = Convert.ToDouble(dd3.Rows[0][1]);
                }
                catch
                {
                    workRow["Period"] = 0;
                }
                try
                {
                    workRow["Global"] = Convert.ToDouble(dd30.Rows[0][1]);
                }
                catch
                {
                    workRow["Global"] = 0;
                }
                dttable.Rows.Add(workRow);

            }
            return dttable;
        }

        /// <summary>
        /// The inner query takes the newest Records rows up to todt, and the outer query re-sorts
        /// them ascending, so the result is chronological. Records is inserted as text into TOP.
        /// The where text is raw SQL appended as an extra And (...) condition. An empty where is
        /// replaced by the default expression, so there is always one clause.
        /// </summary>
        public DataTable ReadValuesFromSensorsSnapsDashboard(
            DateTime todt, 
            String Records, 
            String where = "Controller='~!@#$%^&*()'", 
            string application = "", 
            string erroroff = "false"
        )
        {
            string dm = new alphaFrameWork.datalayer().dateMark();
            string _sqlcommand =
            "Select * " +
            "From (" +
            "SELECT top " + Records + " RegDateTime, Controller, Pin, Value, Alarm FROM SensorsSnaps " +
            "Where @erroroff (RegDateTime <= " + dm + todt.ToString("yyyy-MM-dd HH:mm:ss") + dm + ") @Where order by SensorsSnaps.RegDateTime Desc) As SensorView " +
            "Order By RegDateTime";
            _sqlcommand = _sqlcommand.Replace("@erroroff", geterroroff(erroroff, application));
            if (where == "") where = "Controller='~!@#$%^&*()'";
            where = " And (" + where + ")";
            _sqlcommand = _sqlcommand.Replace("@Where", where);
            return _DataLayer.ReadDataTable(_sqlcommand, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
        }

        /// <summary>
        /// Reads the relation named Filter- plus the given text. When that read returns blank text,
        /// the auxiliary record's ValueString becomes the SQL fragment. Otherwise the fragment is
        /// empty.
        /// </summary>
        public string geterroroff(string sensor, string application)
        {
            string ero = "";
            Auxiliary aux = new Auxiliary("%");
            if (aux.ReadFromRelation("Filter-" + sensor, application).Trim().Length == 0) ero = aux.Fields.ValueString;
            return ero;
        }

        /// <summary>
        /// Doubles each apostrophe so the value stays inside a single-quoted SQL literal: a'b
        /// becomes a''b. A null input returns null, and string concatenation turns that into empty
        /// text.
        /// </summary>
        private static string Literal(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
