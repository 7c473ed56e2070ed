/*
 * Keeps FilPin rows through the data layer: an id is a type's prefix plus a four-digit counter, an
 * insert writes the bare id and then the other columns, Read fills Fields, and readZoom lists one
 * type's rows by an id pattern. Insert, Update and Delete pass empty connection string and engine
 * to the data layer, while Read and readZoom take theirs from the application.
 */
using System.Collections.Generic;
using System.Data;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    /// <summary>
    /// FilPin storage: the lookup lists, blocks and pins, one table whose ids begin with their type's
    /// two-character prefix. Values go in as parameters.
    /// </summary>
    internal class filpin_e
    {
        private ItemFilPinModel _Fields;
        private datalayer _DataLayer = new datalayer();

        public filpin_e() { _Fields = new ItemFilPinModel(); }
        public ItemFilPinModel Fields { get => _Fields; set => _Fields = value; }

        /// <summary>
        /// Any type not listed here maps to "GE".
        /// </summary>
        public string readProthema(FilPin.TypeOfPin K)
        {
            switch (K)
            {
                case FilPin.TypeOfPin.BlockType: return "BL";
                case FilPin.TypeOfPin.ComponentType: return "CM";
                case FilPin.TypeOfPin.Users: return "US";
                case FilPin.TypeOfPin.ControlerType: return "CT";
                case FilPin.TypeOfPin.Pins: return "PI";
                default: return "GE";
            }
        }

        /// <summary>The prefix and the number after the highest one in use, such as PI0003 after PI0002.</summary>
        public string GetNextId(string prefix)
        {
            // Every id with the prefix is read and its suffix parsed; a suffix that is not a
            // number is skipped, and an empty table leaves next at 1, giving e.g. "PI0001". Past
            // 9999 the "0000" format just prints more digits, so PI9999 is followed by PI10000.
            DataTable dt = _DataLayer.ReadDataTable("SELECT ID FROM FilPin WHERE ID LIKE @Pattern", "", "", new Dictionary<string, object> { { "@Pattern", prefix + "%" } });
            int next = 1;
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                int n;
                if (int.TryParse(dt.Rows[i][0].ToString().Substring(prefix.Length), out n) && n >= next) next = n + 1;
            }
            return prefix + next.ToString("0000");
        }

        /// <summary>
        /// _Fields.id must be set beforehand, e.g. from GetNextId. If the bare row goes in but
        /// Update fails, the row is deleted again before false is returned.
        /// </summary>
        public bool Insert()
        {
            if (_DataLayer.ExecuteNonQuery("INSERT INTO FilPin (ID) VALUES (@ID)", null, "", "", new Dictionary<string, object> { { "@ID", _Fields.id } }))
            {
                if (Update()) return true;
                Delete(_Fields.id);
            }
            return false;
        }

        public bool Update()
        {
            // The picture goes as the data layer's separate argument rather than in the
            // dictionary, and the status is stored as its id.
            return _DataLayer.ExecuteNonQuery("UPDATE FilPin SET Name = @Name, Flag0 = @Flag0, Status = @Status, Picture = @img WHERE ID = @ID", _Fields.picture, "", "",
                new Dictionary<string, object> { { "@ID", _Fields.id }, { "@Name", _Fields.name }, { "@Flag0", _Fields.flag0 }, { "@Status", _Fields.status.id } });
        }

        public bool Delete(string idToDelete)
        {
            return _DataLayer.ExecuteNonQuery("DELETE FROM FilPin WHERE ID = @ID", null, "", "", new Dictionary<string, object> { { "@ID", idToDelete } });
        }

        public int Read(string idToFind, string application)
        {
            TalvinoSqlServer m = new TalvinoSqlServer();
            DataTable dt = _DataLayer.ReadDataTable("SELECT ID, Name, Flag0, Status, Picture FROM FilPin WHERE ID = @ID",
                m.GetConnectionString(application), m.GetDatabaseEngine(application), new Dictionary<string, object> { { "@ID", idToFind } });
            // With several matching rows the last one wins; with none, Fields is left untouched
            // and 0 is returned. A Flag0 that is not a bool, such as DBNull, reads as false, and a
            // null picture as an empty array.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                _Fields.id = dt.Rows[i]["ID"].ToString();
                _Fields.name = dt.Rows[i]["Name"].ToString();
                _Fields.flag0 = dt.Rows[i]["Flag0"] is bool && (bool)dt.Rows[i]["Flag0"];
                _Fields.status.id = dt.Rows[i]["Status"].ToString();
                _Fields.picture = dt.Rows[i]["Picture"] as byte[] ?? new byte[0];
            }
            return dt.Rows.Count;
        }

        /// <summary>The rows of the type, with ids LenId long when LenId is more than the prefix.</summary>
        public DataTable readZoom(FilPin.TypeOfPin K, int LenId, string ConnectionString, string DataEngine, string application)
        {
            string prefix = readProthema(K);
            // In LIKE '_' matches exactly one character, so BlockType with LenId 4 gives "BL__"
            // and lists only four-character ids; a LenId of 2 or less gives "BL%" and lists them
            // all.
            string pattern = LenId > prefix.Length ? prefix + new string('_', LenId - prefix.Length) : prefix + "%";
            // The application's connection is used only when both arguments are empty; one given
            // alone is passed on as it is.
            if (ConnectionString.Length == 0 && DataEngine.Length == 0)
            {
                ConnectionString = new TalvinoSqlServer().GetConnectionString(application);
                DataEngine = new TalvinoSqlServer().GetDatabaseEngine(application);
            }
            return _DataLayer.ReadDataTable("SELECT ID As id, Name As name, Flag0 As flag0, Status As status FROM FilPin WHERE ID LIKE @Pattern ORDER BY ID",
                ConnectionString, DataEngine, new Dictionary<string, object> { { "@Pattern", pattern } });
        }
    }
}
