/*
 * Saves and loads rows of the Auxiliary table through the one ItemAuxiliaryModel held in Fields.
 * Insert, Update and Delete build SQL text from Fields and run it on the connection and engine
 * that TalvinoSqlServer gives for an application name. Read and ReadZoom pass empty connection
 * arguments instead. Read and ReadFromRelation copy rows back into that same Fields instance.
 * Quotes in Description and ValueString are stored as backticks and turned back into quotes on
 * read.
 */
using System;
using System.Data;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    /// <summary>
    /// Summary description for Auxiliary_e.
    /// </summary>
    class Auxiliary_e 
	{
		/// <summary>
		/// Shared by every method: statements take their values from it, and reads overwrite it.
		/// </summary>
		private ItemAuxiliaryModel _Fields;
		private datalayer _DataLayer = new datalayer();

		#region "Class Constructors"

		public Auxiliary_e()
		{
			_Fields = new ItemAuxiliaryModel();
		}

		public Auxiliary_e(string StringToFind)
		{
            _Fields = new ItemAuxiliaryModel(StringToFind);
		}

		public ItemAuxiliaryModel Fields
		{
			get	{ return _Fields; }
			set	{ _Fields = value; }
		}

		#endregion

		#region "Class Functions"

		/// <summary>
		/// Doubles each single quote so the value stays inside its quoted literal, for example it's
		/// becomes it''s. A null value gives null, which concatenates as an empty string.
		/// </summary>
		private static string SqlText(string value)
		{
			return value?.Replace("'", "''");
		}

		/// <summary>
		/// The Id-only insert is followed by Update. If Update fails, the new row is deleted, so a
		/// failed insert leaves nothing behind.
		/// </summary>
		public bool Insert(string application)
		{
			// Only Id is written here. Every other column is filled by the Update call that
			// follows.
			string strQry = "Insert Into Auxiliary (Id) Values ('" + 
				SqlText(_Fields.Id)  + "')";
			if (_DataLayer.ExecuteNonQuery(strQry, null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application)))
			{
				if (Update(application))
				{
					return true;
				}
				else
				{
					Delete(_Fields.Id,application);
					return false;				
				}
			}
			else
			{
				return false;			
			}
		}

		public bool Update(string application)
		{
			// Description and ValueString swap quotes for backticks instead of doubling them, and
			// must not be null. A null Relation is written as an empty string. The invariant
			// culture keeps the decimal point, so 3.5 is written as 3.5 and not 3,5. The date is
			// wrapped in the data layer's dateMark delimiters.
			string strQry = "Update Auxiliary Set " +
				"Description = '" + _Fields.Description.Replace("'","`") + "', " +
				"Relation = '" + (_Fields.Relation ?? "").Replace("'", "`") + "', " +
				"ValueString = '" + _Fields.ValueString.Replace("'","`") + "', " +
				"ValueNumber = " + _Fields.ValueNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " +
				"ValueDateTime = " + _DataLayer.dateMark() + _Fields.ValueDateTime.ToString("yyyy-MM-dd HH:mm:ss") + _DataLayer.dateMark() + 
				" Where id = '" + 
                SqlText(_Fields.Id) + "'";

			return _DataLayer.ExecuteNonQuery(strQry, null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
	
		}

		public bool Delete(string idToDelete, string application)
		{
			string strQry = "Delete From Auxiliary Where id = '" + SqlText(idToDelete) + "'";
			return _DataLayer.ExecuteNonQuery(strQry,null,new TalvinoSqlServer().GetConnectionString(application),new TalvinoSqlServer().GetDatabaseEngine(application));
		}

		/// <summary>
		/// Returns the row count. With several rows, the last one wins. With none, Fields stays
		/// unchanged. A null ValueDateTime throws on the cast.
		/// </summary>
		public int Read(string idToFind)
		{
			string strQry = "SELECT * FROM Auxiliary Where Id = '" + SqlText(idToFind) + "'";
			// Empty connection and engine arguments are passed here, unlike the application-based
			// calls in Insert, Update and Delete.
			DataTable dt = _DataLayer.ReadDataTable(strQry, "", "");
			for (int Cnt = 0; Cnt < dt.Rows.Count; Cnt ++)
			{
				_Fields.Id = dt.Rows[Cnt]["id"].ToString();
				_Fields.Description = dt.Rows[Cnt]["Description"].ToString().Replace("`", "'");
				// Relation gets no backtick-to-quote swap, so a quote saved through Update reads
				// back as a backtick.
				_Fields.Relation = dt.Rows[Cnt]["Relation"].ToString();
				_Fields.ValueString = dt.Rows[Cnt]["ValueString"].ToString().Replace("`", "'");
				_Fields.ValueDateTime = (DateTime) dt.Rows[Cnt]["ValueDateTime"];
				_Fields.ValueNumber = Convert.ToDouble(dt.Rows[Cnt]["ValueNumber"]);
			}
			return dt.Rows.Count;
		}

        /// <summary>
        /// Any failure, including the connection or a null date, is caught and reported as 0 rows.
        /// The caller then shows "not found".
        /// </summary>
        public int ReadFromRelation(string Relation, string application)
        {
            try
            {
                string strQry = "SELECT * FROM Auxiliary Where Relation = '" + SqlText(Relation) + "'";
                // One TalvinoSqlServer instance supplies both the connection string and the
                // engine.
                TalvinoSqlServer m = new TalvinoSqlServer();
                DataTable dt = _DataLayer.ReadDataTable(strQry, m.GetConnectionString(application), m.GetDatabaseEngine(application));
                for (int Cnt = 0; Cnt < dt.Rows.Count; Cnt++)
                {
                    _Fields.Id = dt.Rows[Cnt]["id"].ToString();
                    _Fields.Description = dt.Rows[Cnt]["Description"].ToString().Replace("`", "'");
                    _Fields.Relation = dt.Rows[Cnt]["Relation"].ToString();
                    _Fields.ValueString = dt.Rows[Cnt]["ValueString"].ToString().Replace("`", "'");
                    _Fields.ValueDateTime = (DateTime)dt.Rows[Cnt]["ValueDateTime"];
                    _Fields.ValueNumber = Convert.ToDouble(dt.Rows[Cnt]["ValueNumber"]);
                }
                return dt.Rows.Count;
            }
            catch
            {
                return 0;
            }
        }

        public System.Data.DataTable ReadZoom(string FormName)
		{
			AlphaFramework af = new AlphaFramework();
            // GetZoomTop supplies the text between SELECT and the column list. ValueDate and
            // ValueTime start as empty text columns for the loop to fill. WhereFunc builds the
            // filter from the current Fields.
            string strQry = "SELECT " +
                af.GetZoomTop(FormName) +
                " *," +
                "'' As ValueDate," +
                "'' As ValueTime" +
                " FROM Auxiliary " +
                " Where (" +
                af.WhereFunc(_Fields, "Auxiliary", false) + ") Order By Description";
            DataTable dt = _DataLayer.ReadDataTable(strQry, "", "");
            for (int Cnt = 0; Cnt < dt.Rows.Count; Cnt++)
            {
                // A null or non-date ValueDateTime leaves both display columns empty instead of
                // failing the whole list.
                try
                {
                    // The date is written day first, for example 2024-03-05 becomes 05/03/2024.
                    dt.Rows[Cnt]["ValueDate"] = ((DateTime)dt.Rows[Cnt]["ValueDateTime"]).ToString("dd/MM/yyyy");
                    dt.Rows[Cnt]["ValueTime"] = ((DateTime)dt.Rows[Cnt]["ValueDateTime"]).ToString("HH:mm:ss");
                }
                catch
                { 
                }
            }
            return dt;
		}
		#endregion
	}
}
