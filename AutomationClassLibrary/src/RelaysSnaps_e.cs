/*
 * Reads and writes the RelaysSnaps table, which stores pin values recorded per controller with a
 * time, a value and two numeric counters. Each query is built as SQL text: strings pass through
 * SqlText, and times are written as yyyy-MM-dd HH:mm:ss between datalayer.dateMark() delimiters.
 * Insert, Update, Delete and Read work on the ItemRelaysSnapsModel held in _Fields, while the
 * remaining methods are read-only queries that return a DataTable, a single value or a list of
 * averages. ReadSnapsTime and ReadSnapsAvr build their tables on top of ReadMax and ReadAvr. Some
 * calls pass the connection string and engine looked up for an application name, others pass empty
 * strings.
 */
using System;
using System.Data;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    /// <summary>
    /// Summary description for RelaysSnaps_e.
    /// </summary>
    class RelaysSnaps_e 
	{
		private ItemRelaysSnapsModel _Fields;
		/// <summary>
		/// Every query in this class runs through this one datalayer instance.
		/// </summary>
		private datalayer _DataLayer = new datalayer();

        #region "Class Constructors"

        public RelaysSnaps_e()
		{
			_Fields = new ItemRelaysSnapsModel();
		}

		public RelaysSnaps_e(string StringToFind)
		{
            _Fields = new ItemRelaysSnapsModel(StringToFind);
		}

		public ItemRelaysSnapsModel Fields
		{
			get	{ return _Fields; }
			set	{ _Fields = value; }
		}

		#endregion

		#region "Class Functions"

		/// <summary>
		/// Doubles each single quote so the text fits inside a quoted SQL literal; for example a'b
		/// becomes a''b. A null value gives null, which string concatenation then adds as nothing.
		/// </summary>
		private static string SqlText(string value)
		{
			return value?.Replace("'", "''");
		}

		public bool Insert(string Application)
		{
			// Only Id goes into the insert; Update then fills the remaining columns of the new
			// row.
			string strQry = "Insert Into RelaysSnaps (Id) Values ('" + 
				SqlText(_Fields.Id)  + "')";
			if (_DataLayer.ExecuteNonQuery(strQry, null, new TalvinoSqlServer().GetConnectionString(Application),new TalvinoSqlServer().GetDatabaseEngine(Application)))
			{
				if (Update(Application))
				{
					return true;
				}
				else
				{
					// When the follow-up Update fails, the row holding only an Id is deleted, so a
					// failed Insert leaves no partial row behind.
					Delete(_Fields.Id, Application);
					return false;
				}
			}
			else
			{
				return false;
			}
		}

		public bool Update(string Application)
		{
			// Numbers are formatted with the invariant culture so the decimal mark is always '.',
			// whatever the machine's locale. The time drops fractions of a second. Controller is
			// written as the Id of the linked Controllers model.
			string strQry = "Update RelaysSnaps Set " +
				"Controller = '" + SqlText(_Fields.Controller.Id) + "', " +
				"RegDateTime = " + _DataLayer.dateMark() + _Fields.RegDateTime.ToString("yyyy-MM-dd HH:mm:ss") + _DataLayer.dateMark() + ", " +
				"Pin = '" + SqlText(_Fields.Pin) + "', " +
				"[Value] = '" + SqlText(_Fields.Value) + "', " +
				"ms = " + _Fields.ms.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " +
				"replays = " + _Fields.replays.ToString(System.Globalization.CultureInfo.InvariantCulture) + 
                " Where id = '" + 
				SqlText(_Fields.Id) + "'";
			return _DataLayer.ExecuteNonQuery(strQry, null, new TalvinoSqlServer().GetConnectionString(Application), new TalvinoSqlServer().GetDatabaseEngine(Application));
		}

		public bool Delete(string idToDelete, string Application = "")
		{
			string strQry = "Delete From RelaysSnaps Where id = '" + SqlText(idToDelete) + "'";
			return _DataLayer.ExecuteNonQuery(strQry,null,new TalvinoSqlServer().GetConnectionString(Application),new TalvinoSqlServer().GetDatabaseEngine(Application));
		}

		public int Read(string idToFind)
		{
			// Read, ReadZoom and most later queries pass empty connection arguments, while Insert,
			// Update and Delete look up the settings for Application.
			string strQry = "SELECT id, Controller, RegDateTime, Pin, [Value], ms, replays FROM RelaysSnaps Where Id = '" + SqlText(idToFind) + "'";
			DataTable dt = _DataLayer.ReadDataTable(strQry,"","");
			// If several rows share the id, each one overwrites _Fields, so the last row returned
			// wins; with no rows _Fields is left untouched.
			for (int Cnt = 0; Cnt < dt.Rows.Count; Cnt ++)
			{
				_Fields.Id = dt.Rows[Cnt]["id"].ToString();
                // The linked controller is loaded as a full Controllers object and only its Fields
                // model is kept.
                Controllers litem = new Controllers("%");
                litem.Read(dt.Rows[Cnt]["Controller"].ToString(),"");
                _Fields.Controller = litem.Fields;
				_Fields.RegDateTime = (DateTime) dt.Rows[Cnt]["RegDateTime"];
				_Fields.Pin = dt.Rows[Cnt]["Pin"].ToString();
				_Fields.Value = dt.Rows[Cnt]["Value"].ToString();
				_Fields.ms = Convert.ToDouble(dt.Rows[Cnt]["ms"]);
				_Fields.replays = Convert.ToDouble(dt.Rows[Cnt]["replays"]);
			}
			return dt.Rows.Count;
		}

		public System.Data.DataTable ReadZoom(string FormName)
		{
			AlphaFramework af = new AlphaFramework();
            // RegDate and RegTime come back from the query as empty text columns so that the loop
            // below can fill them per row. The WHERE part comes from the framework's WhereFunc on
            // the held model plus a Controller condition from WhereFuncF.
            string strQry = "SELECT " +
                af.GetZoomTop(FormName) +
				" id, Controller, RegDateTime, Pin, Value, ms, replays," +
                "'' As RegDate,"+
                "'' As RegTime " +
				" FROM RelaysSnaps " +
				" Where (" +
				af.WhereFunc(_Fields,"RelaysSnaps",false) + 
                af.WhereFuncF("Controller",_Fields.Controller.Id,false) + 
                ")   Order By id";
            DataTable dt = _DataLayer.ReadDataTable(strQry, "","");
            for (int Cnt = 0; Cnt < dt.Rows.Count; Cnt++)
            {
                // The stored time is split into a dd/MM/yyyy date and an HH:mm:ss time, which sit
                // beside the original RegDateTime column.
                dt.Rows[Cnt]["RegDate"] = ((DateTime)dt.Rows[Cnt]["RegDateTime"]).ToString("dd/MM/yyyy");
                dt.Rows[Cnt]["RegTime"] = ((DateTime)dt.Rows[Cnt]["RegDateTime"]).ToString("HH:mm:ss");
            }
            return dt;
		}

		/// <summary>
		/// Returns the latest reading per pin for one controller. The inner query finds the newest
		/// RegDateTime for each pin. The outer join gets the full row back by matching that
		/// controller, time and pin. If two rows of the controller share the same time for a pin,
		/// both are returned.
		/// </summary>
		public System.Data.DataTable ReadZoomMaxFromController(string controller, string Application)
		{
			string strQry = "SELECT RelaysSnaps_1.Controller, " +
                "                RelaysSnaps_1.Pin, " +
                "                RelaysSnaps_1.[Value], RelaysSnaps_1.ms, RelaysSnaps_1.replays " +
                "       FROM (SELECT RelaysSnaps.Controller, RelaysSnaps.Pin, " +
                "               MAX(RelaysSnaps.RegDateTime) AS RegDateTime " +
                "               FROM RelaysSnaps LEFT OUTER JOIN Controllers ON RelaysSnaps.Controller = Controllers.Id " +
                "               WHERE (Controllers.Id = '"+ SqlText(controller) + "') GROUP BY RelaysSnaps.Controller, RelaysSnaps.Pin) AS MAXRelaysSnap LEFT OUTER JOIN RelaysSnaps AS RelaysSnaps_1 ON MAXRelaysSnap.Controller = RelaysSnaps_1.Controller AND MAXRelaysSnap.RegDateTime = RelaysSnaps_1.RegDateTime AND MAXRelaysSnap.Pin = RelaysSnaps_1.Pin";
			// Unlike ReadZoomMax, this query runs against the connection settings looked up for
			// Application.
			return _DataLayer.ReadDataTable(strQry, new TalvinoSqlServer().GetConnectionString(Application),new TalvinoSqlServer().GetDatabaseEngine(Application)); 
		}

		/// <summary>
		/// Same latest-per-pin lookup as ReadZoomMaxFromController, but across every controller in
		/// a block and only up to the given time.
		/// </summary>
		public System.Data.DataTable ReadZoomMax(string block, DateTime dt)
		{
            // The delimiter comes from a new datalayer instance; it is the same mark that Update
            // and the other time filters use.
            string dm = new datalayer().dateMark();
			string strQry = "SELECT RelaysSnaps_1.Controller, " +
				                "                RelaysSnaps_1.Pin, " +
				                "                RelaysSnaps_1.[Value], RelaysSnaps_1.ms, RelaysSnaps_1.replays " +
				                "       FROM (SELECT RelaysSnaps.Controller, RelaysSnaps.Pin, " +
				                "               MAX(RelaysSnaps.RegDateTime) AS RegDateTime " +
				                "               FROM RelaysSnaps LEFT OUTER JOIN Controllers ON RelaysSnaps.Controller = Controllers.Id " +
				                "               WHERE (Controllers.Block = '"+ SqlText(block) + "' And RelaysSnaps.RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + ") GROUP BY RelaysSnaps.Controller, RelaysSnaps.Pin) AS MAXRelaysSnap LEFT OUTER JOIN RelaysSnaps AS RelaysSnaps_1 ON MAXRelaysSnap.Controller = RelaysSnaps_1.Controller AND MAXRelaysSnap.RegDateTime = RelaysSnaps_1.RegDateTime AND MAXRelaysSnap.Pin = RelaysSnaps_1.Pin";
			return _DataLayer.ReadDataTable(strQry,"","");
		}

		public System.Data.DataTable ReadSnaps(DateTime dt, string Controller, string Pin, int periods)
		{
            string dm = new datalayer().dateMark();
			// Takes the newest `periods` readings at or before dt for one controller and pin,
			// newest first. For example, periods 10 gives at most ten rows.
			string strQry = "SELECT Top " + periods.ToString() + " RelaysSnaps.RegDateTime, RelaysSnaps.[Value] " +
				" FROM RelaysSnaps WHERE RelaysSnaps.Controller = '"+ SqlText(Controller) + "' And RelaysSnaps.Pin = '"+ SqlText(Pin) +
				"' And RelaysSnaps.RegDateTime <= " + dm + dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " order by RelaysSnaps.RegDateTime desc";
			System.Data.DataTable dt1 = _DataLayer.ReadDataTable(strQry, "", "");
			System.Data.DataTable tmpDt = new System.Data.DataTable("RelaysSnaps");
			System.Data.DataColumn tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.String");
			tmpCol.ColumnName = "dt";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.Double");
			tmpCol.ColumnName = "Value";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.DateTime");
			tmpCol.ColumnName = "RegDateTime";
			tmpDt.Columns.Add(tmpCol);
			for (int Cnt = 0; Cnt < dt1.Rows.Count; Cnt ++)
			{
				System.Data.DataRow dr = tmpDt.NewRow();
				// Labels are "(day)hour:minute", for example "(07)14:05", so the day of the month
				// stays visible next to the time.
				dr["dt"] = ((DateTime) dt1.Rows[Cnt]["RegDateTime"]).ToString("(dd)HH:mm");
				// The value is read as text and placed in a Double column, where DataRow converts
				// it on assignment.
				dr["Value"] = dt1.Rows[Cnt]["Value"].ToString();
				dr["RegDateTime"] = dt1.Rows[Cnt]["RegDateTime"];
				tmpDt.Rows.Add(dr);
			}
			return tmpDt;
		}

		public string ReadMax(string Controller, string Pin, DateTime? dDT = null, bool id = false, string application = "")
		{
			// With no time given, the query returns the newest value recorded for the controller
			// and pin.
			string strQry = "SELECT Top 1 [Value] FROM RelaysSnaps Where Controller = '" + SqlText(Controller) + "' And Pin = '" + SqlText(Pin) + "' Order By RegDateTime Desc";
			if (dDT != null)
			{
				try
				{
                    string dm = new datalayer().dateMark();
                    // Casting the nullable gives the limit time; any failure while the query is
                    // built makes the method return "".
                    DateTime dt = (DateTime) dDT;
					strQry = "SELECT Top 1 [Value] FROM RelaysSnaps Where RegDateTime <= " + dm + 
						dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + SqlText(Controller) + "' And Pin = '" + SqlText(Pin) + "' Order By RegDateTime Desc";
					// The selected [Value] column becomes [Id].
					if (id) strQry = strQry.Replace("[Value]","[Id]");
				}
				catch
				{
					return "";
				}
			}
			TalvinoSqlServer m = new TalvinoSqlServer();
			System.Data.DataTable dt1 = _DataLayer.ReadDataTable(strQry,m.GetConnectionString(application), m.GetDatabaseEngine(application));
			// An empty string stands for no matching reading; otherwise the first column of the
			// first row is returned as text.
			if (dt1.Rows.Count > 0)
				return dt1.Rows[0][0].ToString();
			else
				return "";
		}

        /// <summary>
        /// Same lookup as ReadMax, but returns the Id of the newest row at or before dDT, or of the
        /// newest row overall when dDT is null.
        /// </summary>
        public string ReadMaxId(string Controller, string Pin, DateTime? dDT = null, string application = "")
        {
            string strQry = "SELECT Top 1 [Id] FROM RelaysSnaps Where Controller = '" + SqlText(Controller) + "' And Pin = '" + SqlText(Pin) + "' Order By RegDateTime Desc";
            if (dDT != null)
            {
                try
                {
                    string dm = new datalayer().dateMark();
                    DateTime dt = (DateTime)dDT;
                    strQry = "SELECT Top 1 [Id] FROM RelaysSnaps Where RegDateTime <= " + dm +
                        dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + SqlText(Controller) + "' And Pin = '" + SqlText(Pin) + "' Order By RegDateTime Desc";
                }
                catch
                {
                    return "";
                }
            }
            TalvinoSqlServer m = new TalvinoSqlServer();
            System.Data.DataTable dt1 = _DataLayer.ReadDataTable(strQry, m.GetConnectionString(application), m.GetDatabaseEngine(application));
            if (dt1.Rows.Count > 0)
                return dt1.Rows[0][0].ToString();
            else
                return "";
        }

        public System.Data.DataTable ReadSnapsTime(DateTime dt, string Controller, string Pin, int evrysec,int periods)
		{
			System.Data.DataTable tmpDt = new System.Data.DataTable("RelaysSnaps");
			System.Data.DataColumn tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.String");
			tmpCol.ColumnName = "dt";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.Double");
			tmpCol.ColumnName = "Value";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.DateTime");
			tmpCol.ColumnName = "RegDateTime";
			tmpDt.Columns.Add(tmpCol);
			// Samples the pin going back in time, one ReadMax query per period. For example, dt
			// 12:00:00, evrysec 60 and periods 3 give rows for 12:00:00, 11:59:00 and 11:58:00,
			// each holding the latest value at or before that moment.
			for (int Cnt = 0 ; Cnt < periods; Cnt ++)
			{
				System.Data.DataRow dr = tmpDt.NewRow();
				dr["dt"] = dt.ToString("HH:mm:ss");
				try
				{
					// With no reading, ReadMax returns "", and converting that throws, so the row
					// stores 0. Text that is not a number also gives 0.
					dr["Value"] = Convert.ToDouble(ReadMax(Controller,Pin,dt)); 
				}
				catch
				{
					dr["Value"] = 0;
				}
				dr["RegDateTime"] = dt;
				tmpDt.Rows.Add(dr);
				// Moves dt back by evrysec seconds, so the rows come out newest first.
				dt = dt.AddSeconds(0-evrysec);
			}
			return tmpDt;
		}

		public System.Data.DataTable ReadSnapsAvr(DateTime dt, string Controller, string Pin, int evrysec,int periods)
		{
            System.Data.DataTable tmpDt = new System.Data.DataTable("RelaysSnaps");
			System.Data.DataColumn tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.String");
			tmpCol.ColumnName = "dt";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.Double");
			tmpCol.ColumnName = "Value";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.DateTime");
			tmpCol.ColumnName = "RegDateTime";
			tmpDt.Columns.Add(tmpCol);
			// Both rows are filled from ReadAvr: row 0 holds the overall average and row 1 the
			// average of the latest `periods` readings.
			System.Collections.Generic.List<double> Avr = ReadAvr(Controller, Pin, dt, periods);
			System.Data.DataRow dr = tmpDt.NewRow();
			dr["Value"] = Avr[0];
			// For these rows the dt column holds the value rounded to two decimals as text, not a
			// time. For example, 3.14159 is shown as "3.14".
			dr["dt"] = Math.Round(Convert.ToDouble(dr["Value"]),2).ToString();
			dr["RegDateTime"] = dt;
			tmpDt.Rows.Add(dr);
			dr = tmpDt.NewRow();
			dr["Value"] = Avr[1];
			dr["dt"] = Math.Round(Convert.ToDouble(dr["Value"]), 2).ToString();
			dr["RegDateTime"] = dt;
			tmpDt.Rows.Add(dr);
			return tmpDt;
		}

        /// <summary>
        /// Entry 0 is the SQL AVG over every reading, or 0 if it is null or fails. Entry 1 is the
        /// average of the latest `periods` readings at or before dDT, or 0 if there are none.
        /// </summary>
        public System.Collections.Generic.List<double> ReadAvr(string Controller, string Pin, DateTime dDT, int periods)
		{
			System.Collections.Generic.List<double> tmp = new System.Collections.Generic.List<double>();
			string strQry = "SELECT AVG([Value]) FROM RelaysSnaps Where Controller = '" + SqlText(Controller) + "' And Pin = '" + SqlText(Pin) + "'" ;
			DataTable dt = _DataLayer.ReadDataTable(strQry, "", "");
			try
			{
				// AVG returns one row; a null result or a value that cannot be converted makes
				// this entry 0.
				tmp.Add(Convert.ToDouble(dt.Rows[0][0]));
			}
			catch
			{
				tmp.Add(0);
			}
            string dm = new datalayer().dateMark();
			strQry = "SELECT Top " + periods.ToString() +
				" [Value] FROM RelaysSnaps Where RegDateTime <= " + dm +
				dDT.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + SqlText(Controller) + "' And Pin = '" + SqlText(Pin) + "' Order By RegDateTime Desc";
			dt = _DataLayer.ReadDataTable(strQry, "", "");
			double Avr = 0;
			// The values are summed in C# and divided by the number of rows actually found. For
			// example, readings 4, 6 and 8 with periods 5 give (4+6+8)/3 = 6.
			for (int Cnt = 0; Cnt < dt.Rows.Count; Cnt ++)
				Avr = Avr + Convert.ToDouble(dt.Rows[Cnt][0]);
			tmp.Add(dt.Rows.Count > 0 ? Avr/dt.Rows.Count : 0);
			return tmp;
		}

		/// <summary>
		/// For each pin pattern (matched with LIKE), adds five rows: median, mode, range, max and
		/// min, each over the latest `periods` readings. Period covers readings at or before dt.
		/// Global covers readings with no time limit.
		/// A label gets the pin as a prefix only when more than one pin is given.
		/// </summary>
		public System.Data.DataTable ReadSnapsAvg(DateTime dt, string Controller, System.Collections.Generic.List<string> Pin, int evrysec,int periods)
		{
			System.Data.DataTable tmpDt = new System.Data.DataTable("RelaysSnaps");
			System.Data.DataColumn tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.String");
			tmpCol.ColumnName = "Description";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.Double");
			tmpCol.ColumnName = "Period";
			tmpDt.Columns.Add(tmpCol);
			tmpCol = new System.Data.DataColumn();
			tmpCol.DataType = System.Type.GetType("System.Double");
			tmpCol.ColumnName = "Global";
			tmpDt.Columns.Add(tmpCol);

            string dm = new datalayer().dateMark(); 
            string strQry = "";
            for (int Cnt = 0; Cnt < Pin.Count; Cnt++)
            {
                // The inner query takes the newest `periods` readings at or before dt, and the
                // outer query sorts them by value so that the middle row can be read by index.
                strQry = "SELECT [Value] FROM (SELECT Top " + periods.ToString() +
                    " [Value] FROM RelaysSnaps Where RegDateTime <= " + dm +
                    dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + SqlText(Controller) + "' And Pin Like '" + SqlText(Pin[Cnt]) + "' Order By RegDateTime Desc) As TableSS Order By [Value]";
                DataTable dtmpDt = _DataLayer.ReadDataTable(strQry, "", "");
                double Avn = 0;
                if (dtmpDt.Rows.Count > 0)
                    Avn = Convert.ToDouble(dtmpDt.Rows[dtmpDt.Rows.Count / 2][0]);

                // The Global query has no time bound.
                strQry = "SELECT [Value] FROM (SELECT Top " + periods.ToString() +
                    " [Value] FROM RelaysSnaps Where Controller = '" + SqlText(Controller) + "' And Pin Like '" + SqlText(Pin[Cnt]) + "' Order By RegDateTime Desc) As TableSS Order By [Value]";
                DataTable dtmpDtG = _DataLayer.ReadDataTable(strQry, "", "");
                double Avt = 0;
                if (dtmpDtG.Rows.Count > 0)
                    Avt = Convert.ToDouble(dtmpDtG.Rows[dtmpDtG.Rows.Count / 2][0]);

                DataRow drtmpDt = tmpDt.NewRow();
                // The label gives Count/2 from the Period query only, even when the Global query
                // returns a different number of rows.
                drtmpDt["Description"] = "Average Median (" + (dtmpDt.Rows.Count / 2).ToString() + "th value)";
                if (Pin.Count > 1) drtmpDt["Description"] = Pin[Cnt] + " " + drtmpDt["Description"];
                drtmpDt["Period"] = Avn;
                drtmpDt["Global"] = Avt;
                tmpDt.Rows.Add(drtmpDt);

                // Row 0 is the most frequent value; of equally frequent ones, the largest.
                strQry = "Select [Value] As DValue From (SELECT Top " + periods.ToString() +
                    " [Value] FROM RelaysSnaps Where RegDateTime <= " + dm +
                    dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + SqlText(Controller) + "' And Pin Like '" + SqlText(Pin[Cnt]) + "' Order By RegDateTime Desc) As TableSS Group By [Value] Order By Count(*) Desc, DValue Desc";
                DataTable mdtmpDt = _DataLayer.ReadDataTable(strQry, "", "");
                Avn = 0;
                if (mdtmpDt.Rows.Count > 0)
                    Avn = Convert.ToDouble(mdtmpDt.Rows[0][0]);
                strQry = "Select [Value] As DValue From (SELECT Top " + periods.ToString() +
                    " [Value] FROM RelaysSnaps Where Controller = '" + SqlText(Controller) + "' And Pin Like '" + SqlText(Pin[Cnt]) + "' Order By RegDateTime Desc) As TableSS Group By [Value] Order By Count(*) Desc, DValue Desc";
                DataTable gdtmpDt = _DataLayer.ReadDataTable(strQry, "", "");
                Avt = 0;
                if (gdtmpDt.Rows.Count > 0)
                    Avt = Convert.ToDouble(gdtmpDt.Rows[0][0]);

                drtmpDt = tmpDt.NewRow();
                drtmpDt["Description"] = "Average Mode (more often value)";
                if(Pin.Count > 1) drtmpDt["Description"] = Pin[Cnt] + " " + drtmpDt["Description"];
                drtmpDt["Period"] = Avn;
                drtmpDt["Global"] = Avt;
                tmpDt.Rows.Add(drtmpDt);

                // One query returns both MAX and MIN, and the Range, Max and Min rows below all
                // read from this result. With no readings both columns are null, and converting
                // them throws.
                strQry = "Select Max([Value]) As MaxValue, Min([Value]) As MinValue From (SELECT Top " + periods.ToString() +
                    " [Value] FROM RelaysSnaps Where RegDateTime <= " + dm +
                    dt.ToString("yyyy-MM-dd HH:mm:ss") + dm + " And Controller = '" + SqlText(Controller) + "' And Pin Like '" + SqlText(Pin[Cnt]) + "' Order By RegDateTime Desc) As TableSS";
                DataTable maDt = _DataLayer.ReadDataTable(strQry, "", "");
                strQry = "Select Max([Value]) As MaxValue, Min([Value]) As MinValue From (SELECT Top " + periods.ToString() +
                    " [Value] FROM RelaysSnaps Where Controller = '" + SqlText(Controller) + "' And Pin Like '" + SqlText(Pin[Cnt]) + "' Order By RegDateTime Desc) As TableSS";
                DataTable gaDt = _DataLayer.ReadDataTable(strQry, "", "");
                drtmpDt = tmpDt.NewRow();
                drtmpDt["Description"] = "Average range (Max - Min)";
                drtmpDt["Period"] = 0;
                drtmpDt["Global"] = 0;
                if (Pin.Count > 1) drtmpDt["Description"] = Pin[Cnt] + " " + drtmpDt["Description"];
                try
                {
                    // Range is max minus min, rounded to two decimals. For example, max 9.456 and
                    // min 2.1 give 7.36. A null or missing result is caught and stored as 0.
                    drtmpDt["Period"] = Math.Round(Convert.ToDouble(maDt.Rows[0][0]) - Convert.ToDouble(maDt.Rows[0][1]),2);
                }
                catch
                {
                    drtmpDt["Period"] = 0;
                }
                try
                {
                    drtmpDt["Global"] = Math.Round(Convert.ToDouble(gaDt.Rows[0][0]) - Convert.ToDouble(gaDt.Rows[0][1]), 2);
                }
                catch
                {
                    drtmpDt["Global"] = 0;
                }
                tmpDt.Rows.Add(drtmpDt);

                drtmpDt = tmpDt.NewRow();
                drtmpDt["Description"] = "Max";
                drtmpDt["Period"] = 0;
                drtmpDt["Global"] = 0;
                if (Pin.Count > 1) drtmpDt["Description"] = Pin[Cnt] + " " + drtmpDt["Description"];
                try
                {
                    // Column 0 of the same result holds the maximum; a failed conversion falls
                    // back to 0.
                    drtmpDt["Period"] = Convert.ToDouble(maDt.Rows[0][0]);
                }
                catch
                {
                    drtmpDt["Period"] = 0;
                }
                try
                {
                    drtmpDt["Global"] = Convert.ToDouble(gaDt.Rows[0][0]);
                }
                catch
                {
                    drtmpDt["Global"] = 0;
                }
                tmpDt.Rows.Add(drtmpDt);

                drtmpDt = tmpDt.NewRow();
                drtmpDt["Description"] = "Min";
                drtmpDt["Period"] = 0;
                drtmpDt["Global"] = 0;
                if (Pin.Count > 1) drtmpDt["Description"] = Pin[Cnt] + " " + drtmpDt["Description"];
                try
                {
                    // Column 1 holds the minimum, with the same fallback to 0.
                    drtmpDt["Period"] = Convert.ToDouble(maDt.Rows[0][1]);
                }
                catch
                {
                    drtmpDt["Period"] = 0;
                }
                try
                {
                    drtmpDt["Global"] = Convert.ToDouble(gaDt.Rows[0][1]);
                }
                catch
                {
                    drtmpDt["Global"] = 0;
                }
                tmpDt.Rows.Add(drtmpDt);
            }
			// Each pin in the list adds five rows in a fixed order: median, mode, range, max, min.
			// An empty list returns the table with no rows.
			return tmpDt;
		}
		#endregion
	}
}
