/*
 * Builds small lookup tables of id and name pairs in memory, without a database, for the kinds in
 * ParPin.TypeOfPar. GetTable creates the table for one kind: ReadZoom returns it whole, and Read
 * copies one row into Fields by its position. The status, gauge and fallback names come from the
 * nested S lookup in Greek or English, while the block and theme names are fixed strings.
 */
using System;
using System.Data;
using System.Linq;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    //S t o r a g e      e x e cu t i o n s
    internal class ParPin_e
    {
        private ItemParPinModel _fields;
        /// <summary>
        /// The language is read once per instance; "gr" gives Greek names and anything else
        /// English.
        /// </summary>
        S _s = new S(new AlphaFramework().lang);

        public ParPin_e() { Fields = new ItemParPinModel(); }
        public ParPin_e(string StringToFind) { Fields = new ItemParPinModel(StringToFind); }
        public ItemParPinModel Fields { get => _fields; set => _fields = value; }


        /// <summary>
        /// idToFind is a row position, not an id value: for Status, 2 selects the third row, whose
        /// id is "2". A position outside the table throws from the row indexer, and the table is
        /// rebuilt on every call.
        /// </summary>
        public void Read(ParPin.TypeOfPar K, int idToFind)
        {
            DataTable dt = GetTable(K);
            // The columns are named id and name; looking them up as ID and Name still works
            // because DataTable column lookup falls back to a case-insensitive match.
            _fields.id = dt.Rows[idToFind]["ID"].ToString();
            _fields.name = dt.Rows[idToFind]["Name"].ToString();
        }
       
        /// <summary>
        /// Each call builds a new table, so changes a caller makes do not carry over to later
        /// calls.
        /// </summary>
        public DataTable ReadZoom(ParPin.TypeOfPar K)
        {
            return GetTable(K);
        }

        //--------------------------------------------------------------------------------------

        private DataTable GetTable(ParPin.TypeOfPar K)
        {
            // Every table has two string columns, id then name, and is named Result.
            DataTable dt = new DataTable("Result");
            dt.Columns.Add("id");
            dt.Columns.Add("name");

            // This first row is filled and added by every case except BlockValue, which makes its
            // own rows and leaves this one detached.
            DataRow dr = dt.NewRow();

            switch (K)
            {
                // Status gives ids 0 to 2 with texts G(1) to G(3).
                case ParPin.TypeOfPar.Status:
                    dr["id"] = "0";
                    dr["name"] = _s.G(1);
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "1";
                    dr["name"] =_s.G(2);
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "2";
                    dr["name"] = _s.G(3);
                    dt.Rows.Add(dr);
                    break;


                // GaugeValue gives ids 0 to 2 with texts G(6) to G(8).
                case ParPin.TypeOfPar.GaugeValue:
                    dr["id"] = "0";
                    dr["name"] = _s.G(6);
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "1";
                    dr["name"] = _s.G(7);

                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "2";
                    dr["name"] = _s.G(8);
                    dt.Rows.Add(dr);
                    break;

                // Ninety-nine rows with ids 01 to 99: a single digit gets a leading zero, so 7
                // gives id 07 and name Block 07, while 42 stays 42.
                case ParPin.TypeOfPar.BlockValue:
                    string sBlock = "";
                    for (int i = 1; i < 100; i++)
                    {
                        sBlock = i.ToString();
                        if (sBlock.Length < 2) sBlock = "0" + sBlock;

                        dr = dt.NewRow();
                        dr["id"] = sBlock;
                        dr["name"] = "Block " + sBlock;
                        dt.Rows.Add(dr);
                    }
                    break;
                // Nine theme names with ids 0 to 8, the same in every language.
                case ParPin.TypeOfPar.ThemeStyle:
                    dr["id"] = "0";
                    dr["name"] = "Black";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "1";
                    dr["name"] = "Blue";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "2";
                    dr["name"] = "Metro";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "3";
                    dr["name"] = "Nome";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "4";
                    dr["name"] = "Office2016Black";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "5";
                    dr["name"] = "Office2016Colorful";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "6";
                    dr["name"] = "Office2016Gray";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "7";
                    dr["name"] = "Office2016White";
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "8";
                    dr["name"] = "Silver";
                    dt.Rows.Add(dr);
                    break;

                // Any other kind gets two rows: an empty id with G(4), and id 1 with G(5).
                default:
                    dr["id"] = "";
                    dr["name"] = _s.G(4);
                    dt.Rows.Add(dr);

                    dr = dt.NewRow();
                    dr["id"] = "1";
                    dr["name"] = _s.G(5);
                    dt.Rows.Add(dr);
                    break;
            }
            return dt;
        }

        /// <summary>
        /// Texts 1 to 8 in Greek for "gr" and English otherwise, with text 5 the same in both; an
        /// unknown id returns the not-found text of the chosen language.
        /// </summary>
        class S
        {
            string lang = "gr";
            public S(string _lang) { lang = _lang; }

            public string G(int id)
            {
                switch (lang)
                {
                    case "gr":
                        switch (id)
                        {
                            case 1:
                                return "Δεδομένα απο τον Server !";
                            case 2:
                                return "Τοπικά δεδομένα !";
                            case 3:
                                return "Τα δεδομένα έχουν μεταφερθεί στον server !";
                            case 4:
                                return "Τοπικά";
                            case 5:
                                return "Web";
                            case 6:
                                return "Ψηφιακό";
                            case 7:
                                return "Γραμμικό";
                            case 8:
                                return "Ακτινικό";

                        }
                        break;
                    default:
                        switch (id)
                        {
                            case 1:
                                return "Data from Server !";
                            case 2:
                                return "Local data !";
                            case 3:
                                return "Data transfered to Server !";
                            case 4:
                                return "Local";
                            case 5:
                                return "Web";
                            case 6:
                                return "Digital";
                            case 7:
                                return "Linear";
                            case 8:
                                return "Radial";
                        }
                        return "String not found";
                }
                return "Δεν βρέθηκε η συμβολοσειρά";
            }
        }

    }

}
