/*
 * Builds and runs the SQL for the Relays table through datalayer, with values concatenated into
 * the SQL text after escaping quotes. Insert creates an id-only row and then calls Update, which
 * writes the scalar columns and then each picture in its own statement. If Update fails, Insert
 * deletes the row again. Read rebuilds the model, loading the controller through Controllers.Read
 * and the pin through FilPin.Read. ReadZoom chooses between a filtered query and a whole-block
 * query. getIdFromPin turns a controller'pin string into a relay id.
 */
using System;
using alphaFrameWork;
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    class Relays_e
    {
        private ItemRelaysModel _Fields;
        datalayer _DataLayer = new datalayer();

        public Relays_e()
        {
            _Fields = new ItemRelaysModel();
        }
        public Relays_e(string StringToFind)
        {
            _Fields = new ItemRelaysModel(StringToFind);
        }

        public ItemRelaysModel Fields {

            get {
                return _Fields;
            }
            set {
                _Fields = value;
            }
        }


        /// <summary>
        /// If Update fails after the insert, the id-only row is removed so no half-filled relay
        /// remains.
        /// </summary>
        public bool Insert()
        {
            string sql = "Insert Into Relays (Id) Values ('" + _Fields.Id.Replace("'", "''") + "')";

            if (_DataLayer.ExecuteNonQuery(sql, null))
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

        public bool Update()
        {
            string sql = "Update Relays Set Comments = '" + _Fields.Comments.Replace("'", "`") + "', Description = '" + _Fields.Description.Replace("'", "`") + "', Controller = '" + _Fields.Controller.Id.Replace("'", "''") + "', SLeft = " + _Fields.SLeft.ToString() + ", STop = " + _Fields.STop.ToString() + ", SWidth = " + _Fields.SWidth.ToString() + ", SHeight = " + _Fields.SHeight.ToString() + ", Pin = '" + _Fields.Pin.id.Replace("'", "''") + "', Clickable = '" + _Fields.Clickable.Replace("'", "''") + "', OnClick = '" + _Fields.OnClick.Replace("'", "`") + "' Where id = '" + _Fields.Id.Replace("'", "''") + "'";
            if (_DataLayer.ExecuteNonQuery(sql, null))
                if (_DataLayer.ExecuteNonQuery("Update Relays Set PictureOn = @img  Where ID = '" + _Fields.Id.Replace("'", "''") + "'", _Fields.pictureOn))
                    if (_DataLayer.ExecuteNonQuery("Update Relays Set PictureOff = @img  Where ID = '" + _Fields.Id.Replace("'", "''") + "'", _Fields.pictureOff))
                        return true;
                    else
                        return false;
                else
                    return false;
            else
                return false;
        }

        public bool Delete(string idToDelete)
        {
            string sql = "Delete From Relays Where id = '" + idToDelete.Replace("'", "''") + "'";
            return _DataLayer.ExecuteNonQuery(sql, null);
        }


        /// <summary>
        /// Returns the number of rows found. There is no try here, so a failed cast such as a null
        /// SLeft throws to the caller.
        /// </summary>
        public int Read(string idToFind, string application)
        {
            string sql = "SELECT * FROM Relays Where Id = '" + idToFind.Replace("'", "''") + "'";
            DataTable dt = _DataLayer.ReadDataTable(sql, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));

            // A single Controllers object is reused for every row, so _Fields.Controller ends up
            // referring to its Fields object.
            Controllers c1 = new Controllers("%");

            for (int i = 0; i < dt.Rows.Count; i++)
            {
                _Fields.Id = dt.Rows[i]["id"].ToString();
                _Fields.Description = dt.Rows[i]["Description"].ToString().Replace("`", "'");
                _Fields.Comments = dt.Rows[i]["Comments"].ToString().Replace("`", "'");
				c1.Read(dt.Rows[i]["Controller"].ToString(), application); _Fields.Controller = c1.Fields;
                _Fields.SLeft = (int)dt.Rows[i]["SLeft"];
                _Fields.STop = (int)dt.Rows[i]["STop"];
                _Fields.SWidth = (int)dt.Rows[i]["SWidth"];
                _Fields.SHeight = (int)dt.Rows[i]["SHeight"];
                FilPin _Pin1 = new FilPin("%");
                // Only id and name are copied onto the existing Pin object; its other members keep
                // their current values.
                _Pin1.Read(dt.Rows[i]["Pin"].ToString(), application); _Fields.Pin.id = _Pin1.Fields.id;
                _Fields.Pin.name = _Pin1.Fields.name;
				// The pictures are read from row 0. A cast failure, such as a DB null, gives an
				// empty array instead of throwing.
				try {_Fields.pictureOn = (Byte[])dt.Rows[0]["PictureOn"];} catch {_Fields.pictureOn = new Byte[0];}
                try { _Fields.pictureOff = (Byte[])dt.Rows[0]["PictureOff"];} catch { _Fields.pictureOff = new Byte[0]; }
                _Fields.Clickable = dt.Rows[i]["Clickable"].ToString();
                _Fields.OnClick = dt.Rows[i]["OnClick"].ToString().Replace("`", "'");   



            }
            return dt.Rows.Count;

        }
        /// <summary>
        /// The default query filters with WhereFunc on the current fields plus a condition on
        /// Controller.Id. It aliases the controller's description as Controller.
        /// </summary>
        public System.Data.DataTable ReadZoom(string FormName, string application = "")
        {
            AlphaFramework af = new AlphaFramework();
            string sql = "SELECT Relays.Id As id,            Relays.Description AS Description,            Relays.Comments,            Relays.Controller AS Control,            Controllers.Description AS Controller,            FilPin.name as PinDescription,            Relays.PictureOn,            Relays.PictureOff,            Relays.Clickable,            Relays.SLeft,            Relays.STop,            Relays.SWidth,            Relays.SHeight " +
                " FROM (Relays LEFT JOIN Controllers ON Relays.Controller = Controllers.Id) LEFT JOIN FilPin ON Relays.Pin = FilPin.ID " +
                " Where (" + af.WhereFunc(_Fields, "Relays", false) + af.WhereFuncF("[Controller]", _Fields.Controller.Id, false) + ")" +
                " Order By Relays.id";

            // Block id "B1" switches to the whole-block query; "" or "%" keeps the filtered query
            // built above.
            if (_Fields.Controller.Block.id.Trim() != "" && _Fields.Controller.Block.id.Trim().IndexOf("%") == -1)
                sql = ReadZoomFromBlock();

            return _DataLayer.ReadDataTable(sql, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));
        }
        /// <summary>
        /// Selects every relay whose controller belongs to the block. Here the controller
        /// description is aliased ControllerDescription, the name the dashboard reads.
        /// </summary>
        public string ReadZoomFromBlock()
        {
            return "SELECT Relays.Id As id, Relays.Description AS Description, Relays.Comments, Relays.Controller AS Control, Relays.Controller, Controllers.Description AS ControllerDescription, FilPin.name as PinDescription, Relays.PictureOn, Relays.PictureOff, Relays.Clickable, Relays.SLeft, Relays.STop, Relays.SWidth, Relays.SHeight " +
                " FROM (Relays LEFT JOIN Controllers ON Relays.Controller = Controllers.Id) LEFT JOIN FilPin ON Relays.Pin = FilPin.ID " +
                " Where [Controllers].[Block] = '" + _Fields.Controller.Block.id.Replace("'", "''") + "'" +
                " Order By Relays.id";
        }
        /// <summary>
        /// For "C1'Pump", controller is "C1" and pin is "Pump". Replace removes every occurrence of
        /// "C1'", not just the leading one. An input with no apostrophe makes Substring throw, and
        /// the catch then returns "".
        /// </summary>
        public string getIdFromPin(string pin) {
            try {
                string controller = pin.Substring(0,pin.IndexOf("'"));
                pin= pin.Replace(controller + "'","");

                string sql = "SELECT Relays.id FROM Relays Left Outer Join FilPin On Relays.Pin = FilPin.Id Where FilPin.Name = '" + pin.Replace("'", "''") + "' And Relays.Controller = '" + controller.Replace("'", "''") + "'";
                return _DataLayer.ReadDataCol(sql, "", "");


            } catch {
                return "";
            }
        }
    }
}
