/*
 * Works with the ProData table of code snippets. ProData asks AlphaFramework.customizationControl
 * for permission under an operation name, then hands its field model to ProData_e, which builds
 * SQL text and runs it through datalayer. Each method returns an empty string on success or a
 * localised message from the nested S class. ExecDesition reads the CodeC text of every row with
 * DefStatus '1', ordered by Serial, and runs each snippet through Code.RunFunction. A failing
 * snippet is skipped and the rest still run. Description and CodeC are stored with apostrophes
 * turned into backticks and turned back when read.
 */
using System;
using alphaFrameWork;
using System.Collections.Generic;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ProData
    {

        /// <summary>
        /// The same model instance is handed to ProData_e in Insert, Update, Delete and ReadZoom.
        /// Changes made there, such as a generated Id, are therefore visible to the caller.
        /// </summary>
        private ItemProDataModel _fields;
        /// <summary>
        /// The message language is fixed when this object is constructed.
        /// </summary>
        S _s = new S(new AlphaFramework().lang);

        public ProData()
        {
            Fields = new ItemProDataModel();
        }


        public ProData(string StringToFind)
        {
            Fields = new ItemProDataModel(StringToFind);
        }


        public ItemProDataModel Fields {
            get {
                return _fields;
            }
            set {
                _fields = value;
            }
        }

        /// <summary>
        /// When Id is empty, a new GUID string is assigned before the insert. Because _fields is
        /// shared, the caller can read that new Id from Fields afterwards.
        /// </summary>
        public string Insert()
        {
            AlphaFramework af = new AlphaFramework();
            string op = "ProData_Insert";

            if (!af.customizationControl(op))
                return _s.G(1) + op + " !!";

            if (_fields.Id.Length == 0)
                _fields.Id = Guid.NewGuid().ToString();

            ProData_e r = new ProData_e();
            r.Fields = _fields;
            if (r.Insert())
                return "";
            else
                return _s.G(2);
        }

        /// <summary>
        /// Writes the current field values to the row whose ID equals Fields.Id.
        /// </summary>
        public string Update()
        {
            AlphaFramework af = new AlphaFramework();
            string op = "ProData_Update";

            if (!af.customizationControl(op))
                return _s.G(3) + op + " !!";

            ProData_e r = new ProData_e();
            r.Fields = _fields;

            if (r.Update())
                return "";
            else
                return _s.G(4);
        }

        /// <summary>
        /// Deletes by idToDelete, not by Fields.Id. A permission refusal reuses message 3.
        /// </summary>
        public string Delete(string idToDelete)
        {
            AlphaFramework af = new AlphaFramework();
            string op = "ProData_Delete";

            if (!af.customizationControl(op))
                return _s.G(3) + op + " !!";

            ProData_e r = new ProData_e();
            r.Fields = _fields;
            if (r.Delete(idToDelete))
                return "";
            else
                return _s.G(6);
        }

        /// <summary>
        /// No permission check is made here. Fields acts as the filter template, and any error
        /// gives an empty table.
        /// </summary>
        public System.Data.DataTable ReadZoom(string FormName)
        {
            ProData_e r = new ProData_e();
            r.Fields = _fields;	
			return r.readZoom(FormName);
        }

        /// <summary>
        /// Application selects which database is read, through TalvinoSqlServer.
        /// </summary>
        public List<string> ReadZoomExec(string Application = "")
        {
            ProData_e r = new ProData_e();
            return r.readZoomExec(Application);
        }

        public List<string> ReadZoomDescription(string Application = "")
        {
            ProData_e r = new ProData_e();
            return r.readZoomDescription(Application);
        }

        /// <summary>
        /// Snippets run in Serial order. BO and EXE are forwarded unchanged, together with the
        /// fixed arguments 0 and -1.
        /// </summary>
        public void ExecDesition(string Application = "", string BO = "", string EXE = "")
        {
            List<string> codes = ReadZoomExec(Application);

            Code megaCode = new Code();
            

            for(int i = 0;i < codes.Count; i++)
            {
                // Each snippet runs in its own try, so an exception in one is swallowed and the
                // loop continues.
                try
                {
                    megaCode.RunFunction(codes[i], 0, -1, BO, EXE);
                }
                catch
                {

                }
            }
        }

        /// <summary>
        /// On success _fields is replaced by ProData_e's own model, so any object the caller
        /// assigned to Fields earlier is no longer linked. Zero rows or a read error (-1) both
        /// return message 5.
        /// </summary>
        public string Read(string idToFind)
        {
            AlphaFramework af = new AlphaFramework();
            string op = "ProData_Read";

            if (!af.customizationControl(op))
                return _s.G(3) + op + " !!";

            ProData_e r = new ProData_e();

            if (r.Read(idToFind) > 0) {
                _fields = r.Fields;
                return "";
            }
            else
                return _s.G(5);
        }

        /// <summary>
        /// Message table: lang "gr" selects Greek, and any other value selects English. Ids outside
        /// 1 to 6 return a not-found text. Callers append the operation name after ids 1 and 3.
        /// </summary>
        class S
        {
            string lang = "gr";

            public S(string _lang)
            {
                lang = _lang;
            }

            public string G(int id)
            {
                switch (lang)
                {

                    case "gr":
                        switch (id)
                        {
                            case 1:
                                return "Άπορρίφθηκε απο το customization -> control -> ";

                            case 2:
                                return "Δεν μπορώ να βρω την εγγραφή\n\nΗ εγγραφή μπορει να μην υπάρχει !";

                            case 3:
                                return "Άπορρίφθηκε απο το customization -> control -> ";

                            case 4:
                                return "Δεν ενημέρωσα την εγγραφή !\n\nη εγγραφή δεν υπάρχει!";

                            case 5:
                                return "Δεν βρήκα την εγγραφή! \n\nη εγγραφή δεν υπάρχει !";

                            case 6:
                                return "Δεν μπόρεσα να σβήσω την εγγραφή\n\nη εγγραφή δεν υπάρχει !";

                            default:
                                return "Δεν βρέθηκε η συμβολοσειρά";
                        }

                    default:
                        switch (id)
                        {
                            case 1:
                                return "Not allowed from customization -> control -> ";

                            case 2:
                                return "Unable to enter the record\n\nThis entry may exist !";

                            case 3:
                                return "Rejected by customization -> control -> ";

                            case 4:
                                return "Unable to update registration\n\nThis record does not exist or is not deleted!";

                            case 5:
                                return "Unable to read registration! \n\nThis record does not exist or is deleted!";

                            case 6:
                                return "Unable to erase registration\n\nThis record does not exist or is deleted!";

                            default:
                                return "String not found";
                        }
                }
            }
        }

    }


    /// <summary>
    /// Builds and runs the SQL for ProData through datalayer. Insert creates a row holding only ID
    /// and then relies on Update to fill the other columns. Update and Read convert apostrophes in
    /// Description and CodeC to and from backticks, and double them in the other values. The
    /// readZoom methods run filtered selects and return an empty result on any exception.
    /// </summary>
    class ProData_e
    {
        private ItemProDataModel _fields;
        datalayer _DataLayer = new datalayer();

        public ProData_e()
        {
            Fields = new ItemProDataModel();
        }
        public ProData_e(string StringToFind)
        {
            Fields = new ItemProDataModel(StringToFind);
        }

        public ItemProDataModel Fields {
            get {
                return _fields;
            }
            set {
                _fields = value;
            }
        }

        /// <summary>
        /// If the follow-up Update fails, the row just inserted is deleted so no row is left with
        /// only an ID; the method then returns false.
        /// </summary>
        public bool Insert()
        {
            string sql = "Insert Into ProData (ID) Values ('" + _fields.Id.Replace("'","") + "')";
            if (_DataLayer.ExecuteNonQuery(sql, null))
            {
                if (Update())
                    return true;
                else
                {
                    Delete(_fields.Id);
                    return false;
                }
            }
            else
                return false;
        }

        public bool Update()
        {
            // Description "O'Neil" is stored as "O`Neil" and restored by Read. DefStatus "a'b" is
            // written as the literal 'a''b' and stored as a'b.
            string sql = "Update ProData Set Description = '" + _fields.Description.Replace("'", "`") + "' , CodeC = '" + _fields.CodeC.Replace("'", "`") + "' , DefStatus = '" + _fields.DefStatus.Replace("'", "''") + "', Serial = '" + _fields.Serial.Replace("'", "''") + "' Where ID = '" + _fields.Id.Replace("'", "''") + "'";
            return _DataLayer.ExecuteNonQuery(sql, null);
        }

        public bool Delete(string idToDelete)
        {
            string sql = "Delete From ProData Where ID = '" + idToDelete.Replace("'", "''") + "'";
            return _DataLayer.ExecuteNonQuery(sql, null);
        }

        /// <summary>
        /// Returns the row count, or -1 on any exception. Each loop pass copies row 0, so the
        /// fields always come from the first row.
        /// </summary>
        public int Read(string idToFind)
        {
            try
            {
                string sql = "Select * From ProData Where ID = '" + idToFind.Replace("'", "''") + "'";
                System.Data.DataTable dt = _DataLayer.ReadDataTable(sql);

                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    _fields.Id = dt.Rows[0]["Id"].ToString();
                    _fields.Description = dt.Rows[0]["Description"].ToString().Replace("`", "'");
                    _fields.CodeC = dt.Rows[0]["CodeC"].ToString().Replace("`", "'");
                    _fields.DefStatus = dt.Rows[0]["DefStatus"].ToString();
                    _fields.Serial = dt.Rows[0]["Serial"].ToString();
                }

                return dt.Rows.Count;
            }
            catch
            {
                return -1;
            }
        }

        /// <summary>
        /// The text from af.GetZoomTop(FormName) is spliced between Select and *, and WhereFunc
        /// builds the condition from the current fields.
        /// </summary>
        public System.Data.DataTable readZoom(string FormName)
        {
            try
            {
                AlphaFramework af = new AlphaFramework();
                string sql = "Select " + af.GetZoomTop(FormName) + " * From ProData  Where(" + af.WhereFunc(_fields, "ProData", false) + ")  Order By id";
                return _DataLayer.ReadDataTable(sql);
            }
            catch
            {
                return new System.Data.DataTable();
            }

        }

        /// <summary>
        /// Only rows with DefStatus '1' are returned, ordered by Serial. Backticks are turned back
        /// into apostrophes so the code text matches what was saved.
        /// </summary>
        public List<string> readZoomExec(string application)
        {
            try
            {
                string sql = "Select CodeC From ProData Where DefStatus = '1' Order By Serial";
                System.Data.DataTable dt = _DataLayer.ReadDataTable(sql, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));


                List<string> ls = new List<string>();
                for (int i = 0; i < dt.Rows.Count; i++)
                    ls.Add(dt.Rows[i][0].ToString().Replace("`", "'"));

                return ls;
            }
            catch
            {
                return new List<string>();
            }

        }

        /// <summary>
        /// Uses the same filter and ordering as readZoomExec, but returns Description.
        /// </summary>
        public List<string> readZoomDescription(string application)
        {
            try
            {
                string sql = "Select Description From ProData Where DefStatus = '1' Order By Serial";
                System.Data.DataTable dt = _DataLayer.ReadDataTable(sql, new TalvinoSqlServer().GetConnectionString(application), new TalvinoSqlServer().GetDatabaseEngine(application));


                List<string> ls = new List<string>();
                for (int i = 0; i < dt.Rows.Count; i++)
                    ls.Add(dt.Rows[i][0].ToString().Replace("`", "'"));

                return ls;
            }
            catch
            {
                return new List<string>();
            }

        }
    }
}
