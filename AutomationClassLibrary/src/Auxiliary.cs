/*
 * Wraps one auxiliary record for storage: ItemAuxiliaryModel holds the values and Auxiliary drives
 * the database work. Auxiliary first asks the framework's customizationControl whether the
 * operation is allowed, then copies its model into an Auxiliary_e object that runs the call.
 * Insert, Update, Delete, Read and ReadFromRelation return an empty string on success, otherwise a
 * message from the nested S lookup. Read and ReadFromRelation replace the held model with the one
 * loaded from the database.
 */
using System;
using System.Data;
using alphaFrameWork;

namespace AutomationClassLibrary.BusinessObjects
{
    /// <summary>
    /// Summary description for ItemAuxiliaryModel
    /// </summary>
    public class ItemAuxiliaryModel
    {
        private string _Id;
        private string _Description;
        /// <summary>
        /// No constructor sets Relation, so it stays null until it is assigned or a read replaces
        /// the whole model.
        /// </summary>
        private string _Relation;
        private string _ValueString;
        private double _ValueNumber;
        private DateTime _ValueDateTime;

        #region "Class Constructors"

        /// <summary>
        /// Text fields start empty, the number at zero and the date at the current local time, so
        /// no value except Relation is null.
        /// </summary>
        public ItemAuxiliaryModel()
        {
            _Id = "";
            _Description = "";
            _ValueString = "";
            _ValueNumber = 0;
            _ValueDateTime = DateTime.Now;
        }

        /// <summary>
        /// Puts the same text in Id, Description and ValueString. The number comes from MakeNo,
        /// called with 0 as its second argument, and the date from MakeDate, so one search string
        /// fills every typed field.
        /// </summary>
        public ItemAuxiliaryModel(string StringToFind)
        {
            AlphaFramework af = new AlphaFramework();
            _Id = StringToFind;
            _Description = StringToFind;
            _ValueString = StringToFind;
            _ValueNumber = af.MakeNo(StringToFind, 0);
            _ValueDateTime = af.MakeDate(StringToFind);
        }

        #endregion

        #region "Properties"

        public string Id
        {
            get { return _Id; }
            set { _Id = value; }
        }

        public string Description
        {
            get { return _Description; }
            set { _Description = value; }
        }

        public string Relation
        {
            get { return _Relation; }
            set { _Relation = value; }
        }

        public string ValueString
        {
            get { return _ValueString; }
            set { _ValueString = value; }
        }

        public double ValueNumber
        {
            get { return _ValueNumber; }
            set { _ValueNumber = value; }
        }

        public DateTime ValueDateTime
        {
            get { return _ValueDateTime; }
            set { _ValueDateTime = value; }
        }

        #endregion
    }

	/// <summary>
    /// Summary description for Auxiliary.
    /// </summary>
    public class Auxiliary 
	{
		/// <summary>
		/// Read and ReadFromRelation swap this reference for the loaded model, so a copy of Fields
		/// taken earlier no longer tracks the object.
		/// </summary>
		private ItemAuxiliaryModel _Fields;
		/// <summary>
		/// The message language is fixed when the object is built, from the framework's lang value
		/// at that moment.
		/// </summary>
		private S _s = new S(new AlphaFramework().lang);

        #region "Class Constructors"

        public Auxiliary()
		{
			_Fields = new ItemAuxiliaryModel();
		}

		public Auxiliary(string StringToFind)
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
		/// Insert in database Auxiliary and return empty string if is ok. 
		/// </summary>
		public string Insert(string application="")
		{
			#region "customization"
			// dF is the key passed to customizationControl; if the check refuses it, the returned
			// message ends with this key and " !!".
			string dF = "Auxiliary_Insert";
			AlphaFramework af = new AlphaFramework();
			if (!af.customizationControl(dF))
			return _s.G(1) + dF + " !!";
			#endregion
			// A blank Id gets a new GUID string before the insert, and the value is written back
			// into _Fields, so the caller can read the generated key afterwards.
			if (_Fields.Id.Length < 1)
				_Fields.Id = System.Guid.NewGuid().ToString();
			Auxiliary_e dData = new Auxiliary_e();
			dData.Fields = _Fields;
			if (dData.Insert(application))
				return "";
			else
				return _s.G(2);
		}

		/// <summary>
		/// update in database Auxiliary and return empty string if is ok. 
		/// </summary>
		public string Update(string application="")
		{
			#region "customization"
			string dF = "Auxiliary_Update";
			AlphaFramework af = new AlphaFramework();
			if (!af.customizationControl(dF))
				return _s.G(3) + dF + " !!";
			#endregion

			// Update sends the held model unchanged; which row changes depends on the Id it
			// carries.
			Auxiliary_e dData = new Auxiliary_e();
			dData.Fields = _Fields;
			if (dData.Update(application))
				return "";
			else
				return _s.G(4);

		}
		
		/// <summary>
		/// Delete from database Auxiliary and return empty string if is ok. 
		/// </summary>
		public string Delete(string idToDelete, string application="")
		{
			#region "customization"
			string dF = "Auxiliary_Delete";
			AlphaFramework af = new AlphaFramework();
			if (!af.customizationControl(dF))
				return _s.G(3) + dF + " !!";
			#endregion

			// The row to remove is given by idToDelete, not by the Id in _Fields, even though the
			// model is also handed over.
			Auxiliary_e dData = new Auxiliary_e();
			dData.Fields = _Fields;
			if (dData.Delete(idToDelete, application))
				return "";
			else
				return _s.G(6);
		}

		/// <summary>
		/// Read from database Auxiliary to data table with special functionality - Zoom. 
		/// </summary>
		public System.Data.DataTable ReadZoom(string FormName)
		{
			Auxiliary_e dtAuxiliary = new Auxiliary_e();
			dtAuxiliary.Fields = _Fields;
			return dtAuxiliary.ReadZoom(FormName);
		}

		/// <summary>
		/// Load class from database Auxiliary and return empty string if is ok. (Support search tring)
		/// </summary>
		public string Read(string idToFind)
		{
			#region "customization"
			string dF = "Auxiliary_Read";
			AlphaFramework af = new AlphaFramework();
			if (!af.customizationControl(dF))
				return _s.G(3) + dF + " !!";
			#endregion

			Auxiliary_e dData = new Auxiliary_e();
			// _Fields is replaced only when at least one row comes back; on a miss the previous
			// values stay and the caller gets message 5.
			if (dData.Read(idToFind) > 0)
			{
				_Fields = dData.Fields;
				return "";
			}
			else
				return _s.G(5);
		}

        public string ReadFromRelation(string Relation, string Application="")
        {
            #region "customization"
            // This uses the same "Auxiliary_Read" key as Read, so one customization setting allows
            // or blocks both lookups.
            string dF = "Auxiliary_Read";
            AlphaFramework af = new AlphaFramework();
            if (!af.customizationControl(dF))
                return _s.G(3) + dF + " !!";
            #endregion

            Auxiliary_e dData = new Auxiliary_e();
            if (dData.ReadFromRelation(Relation, Application) > 0)
            {
                _Fields = dData.Fields;
                return "";
            }
            else
                return _s.G(5);
        }

        #endregion

        /// <summary>
        /// Maps a message number to text in the language given at construction.
        /// </summary>
        private class S
        {
            private string lang = "gr";

            public S(string _lang)
            {
                lang = _lang;
            }

            public string G(int id)
            {
                // Only the exact value "gr" selects the Greek texts; any other value, null
                // included, falls through to the English switch.
                if (lang == "gr")
                {
                    switch (id)
                    {
                        case 1: return "Άπορρίφθηκε απο το customization -> control -> ";
                        case 2: return "Δεν μπορώ να βρω την εγγραφή\n\nΗ εγγραφή μπορει να μην υπάρχει !";
                        case 3: return "Άπορρίφθηκε απο το customization -> control -> ";
                        case 4: return "Δεν ενημέρωσα την εγγραφή !\n\nη εγγραφή δεν υπάρχει!";
                        case 5: return "Δεν βρήκα την εγγραφή! \n\nη εγγραφή δεν υπάρχει !";
                        case 6: return "Δεν μπόρεσα να σβήσω την εγγραφή\n\nη εγγραφή δεν υπάρχει !";
                        default: return "Δεν βρέθηκε η συμβολοσειρά";
                    }
                }
                // A number with no case, such as 7 or 0, returns the default text instead of
                // throwing.
                switch (id)
                {
                    case 1: return "Not allowed from customization -> control -> ";
                    case 2: return "Unable to enter the record\n\nThis entry may exist !";
                    case 3: return "Rejected by customization -> control -> ";
                    case 4: return "Unable to update registration\n\nThis record does not exist or is not deleted!";
                    case 5: return "Unable to read registration! \n\nThis record does not exist or is deleted!";
                    case 6: return "Unable to erase registration\n\nThis record does not exist or is deleted!";
                    default: return "String not found";
                }
            }
        }
    }
}
