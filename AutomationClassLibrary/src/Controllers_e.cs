/*
 * Builds SQL text for the Controllers table and runs it through the data layer, using the
 * connection string and engine resolved for the given application name. Insert creates a row
 * holding only its Id and relies on Update to write every other column, deleting the row again if
 * that fails. The two steps must therefore stay in that order. Update writes the text and number
 * columns first and the picture in a second statement. Read fills Fields from a SELECT by Id and
 * reverses the quote substitution Update applied, and ReadZoom returns a joined list filtered from
 * the current Fields.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    internal class Controllers_e
    {

        // Database executions
        //=====================================================================================================

        private ItemControllersModel _Fields;
        private datalayer _DataLayer = new datalayer();

        //===========================================================================================================


        public Controllers_e() { _Fields = new ItemControllersModel(); }
        public Controllers_e(string StringToFind) { _Fields = new ItemControllersModel(StringToFind); }
        public ItemControllersModel Fields { get => _Fields; set => _Fields = value; }

        //===========================================================================================================

        private static string SqlText(string value)
        {
            // Doubles each single quote so the value stays inside its quoted SQL literal, and
            // treats null as empty: it's becomes it''s, and null becomes an empty literal.
            return (value ?? "").Replace("'", "''");
        }

        /// <summary>
        /// Returns true only when both the bare insert and the follow-up Update succeed.
        /// </summary>
        public bool Insert(string application)
        {
            string SQLString = "Insert Into Controllers (Id) Values ('" + SqlText(_Fields.Id) + "')";

            if (_DataLayer.ExecuteNonQuery(SQLString, null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application)))
            {
                // If Update fails, the Id-only row is deleted so no half-filled record remains;
                // Delete's own result is ignored and false is returned either way.
                if (Update(application)) return true;
                else
                {
                    Delete(_Fields.Id, application);
                    return false;

                }

            }
            else return false;
        }

        //-----------------------------------------------------------------------------------------



        public bool Update(string application)
        {
            // Comments and Description swap single quotes for backticks instead of doubling them,
            // and Read turns them back. Intervals use the invariant culture so that 2.5 is written
            // as 2.5 and not 2,5 under a Greek locale.
            string SQLString = "Update Controllers Set "
                            + "Comments = '" + _Fields.Comments.Replace("'", "`") + "', "
                            + "Description = '" + _Fields.Description.Replace("'", "`") + "', "
                            + "Block = '" + SqlText(_Fields.Block.id) + "', "
                            + "InterValA = " + _Fields.InterValA.ToString(CultureInfo.InvariantCulture) + ", "
                            + "InterValD = " + _Fields.InterValD.ToString(CultureInfo.InvariantCulture) + ", "
                            + "InterValP = " + _Fields.InterValP.ToString(CultureInfo.InvariantCulture) + ", "
                            + "InterValR = " + _Fields.InterValR.ToString(CultureInfo.InvariantCulture) + ""

                            + " Where id = '" + SqlText(_Fields.Id) + "'";
            // The picture statement runs only if this one succeeds; otherwise Update returns false
            // and the stored picture is left as it was.
            if (_DataLayer.ExecuteNonQuery(SQLString,null, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application)))
            {
                // The picture is sent as the @img parameter in a second statement, whose result
                // Update reports.
                SQLString = "Update Controllers Set Picture = @img  Where ID = '" + SqlText(_Fields.Id) + "'";
                return _DataLayer.ExecuteNonQuery(SQLString, _Fields.Picture, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
            }
            else return false;
        }

        //-----------------------------------------------------------------------------------------


        public bool Delete(string idToDelete, string application = "")
        {
            // The row is chosen by the given id, not Fields.Id, and the application name defaults
            // to empty when the caller omits it.
            string SQLString = "Delete From Controllers Where id = '" + SqlText(idToDelete) + "'";
            return _DataLayer.ExecuteNonQuery(SQLString,null , new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
        }

        //-----------------------------------------------------------------------------------------

        public int Read(string idToFind, string application)
        {
            // The Id is escaped the same way as in Insert and Update, so an Id containing a quote
            // still matches its row.
            string SQLString = "SELECT "
                            + "id, "
                            + "Description, "
                            + "Comments, "
                            + "Block, "
                            + "InterValA, "
                            + "InterValD, "
                            + "InterValP, "
                            + "InterValR, "
                            + "Picture "
                            + "FROM Controllers "
                            + "Where Id = '" + SqlText(idToFind) + "'";
            DataTable dt = _DataLayer.ReadDataTable(SQLString, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));

            // Each returned row overwrites Fields, so when several rows share an Id the last one
            // wins; with no rows Fields is untouched and 0 is returned.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                //F i e l d s
                _Fields.Id = dt.Rows[i]["id"].ToString();
                // Backticks become single quotes again, undoing the substitution Update made when
                // writing.
                _Fields.Description = dt.Rows[i]["Description"].ToString().Replace("`", "'");
                _Fields.Comments = dt.Rows[i]["Comments"].ToString().Replace("`", "'");
                // Only the Block code is stored, so the Block model gets that code as both id and
                // name; no display name is looked up here.
                _Fields.Block.id = dt.Rows[i]["Block"].ToString();
                _Fields.Block.name = dt.Rows[i]["Block"].ToString();
                // These casts require the columns to come back as double; a DBNull or another
                // numeric type throws InvalidCastException.
                _Fields.InterValA = (double)dt.Rows[i]["InterValA"];
                _Fields.InterValP = (double)dt.Rows[i]["InterValP"];
                _Fields.InterValD = (double)dt.Rows[i]["InterValD"];
                _Fields.InterValR = (double)dt.Rows[i]["InterValR"];

                // A null Picture column comes back as DBNull, which cannot be cast to byte[]; the
                // catch falls back to an empty array, so Picture is never null after Read.
                try
                {
                    _Fields.Picture = (byte[])dt.Rows[0]["Picture"];
                }
                catch
                {
                    _Fields.Picture = new byte[0];
                }
            }
            // Callers treat any count above zero as found.
            return dt.Rows.Count;

        }

        //-----------------------------------------------------------------------------------------


        public DataTable ReadZoom(string FormName)
        {
            AlphaFramework cl = new AlphaFramework();
            // GetZoomTop supplies text placed right after SELECT; the LEFT OUTER JOIN keeps
            // controllers whose Block matches no FilPin row, and BlockDescription is then null.
            string SQLString = "SELECT " + cl.GetZoomTop(FormName) //GetZoomTop
                    + " Controllers.id As id, "                                                  //1
                    + "Controllers.Description As Description, "                                 //2
                    + "Controllers.Comments As Comments, "                                       //3
                    + "FilPin.[Name] As BlockDescription "                                    //4
                    + "FROM Controllers "
                    + "LEFT OUTER JOIN "
                    + "FilPin ON Controllers.Block = FilPin.ID "

                    + " Where (" + cl.WhereFunc(_Fields, "Controllers", false) + cl.WhereFuncF("[FilPin].[id]", _Fields.Block.id, false) + ") "

                    + "Order By Controllers.id";
            // The filter combines WhereFunc over the Fields model with WhereFuncF on the block id,
            // and rows are ordered by Controllers.id.
            return _DataLayer.ReadDataTable(SQLString,"","");
           
        }
    }
}
