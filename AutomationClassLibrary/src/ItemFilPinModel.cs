/*
 * Holds one pin record: id, name, a flag, a nested ItemParPinModel status and picture bytes. The
 * constructors either blank every field or seed every text field with one search string.
 */
using System;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemFilPinModel
    {
        String _id;
        String _name;
        Boolean _flag0;
        ItemParPinModel _status;
        byte[] _picture;
        /// <summary>
        /// In a blank record the status id is "0" rather than empty, and picture is a zero-length
        /// array rather than null.
        /// </summary>
        public ItemFilPinModel()
        {
            _id = "";
            _name = "";
            _flag0 = false;
            _status = new ItemParPinModel();
            _status.id = "0";
            _picture = new byte[0];
        }

        /// <summary>
        /// Seeds id, name and the status id and name with the same text, such as "%".
        /// </summary>
        public ItemFilPinModel(string StringToFind)
        {
            _id = StringToFind;
            _name = StringToFind;
            _flag0 = false;
            _status = new ItemParPinModel(StringToFind);
            _picture = new byte[0];
        }
        public String id
        {
            get { return _id; }
            set { _id = value; }
        }
        public String name
        {
            get { return _name; }
            set { _name = value; }
        }
        public Boolean flag0
        {
            get { return _flag0; }
            set { _flag0 = value; }
        }
        public ItemParPinModel status
        {
            get { return _status; }
            set { _status = value; }
        }
        public Byte[] picture
        {
            get { return _picture; }
            set { _picture = value; }
        }
    }
}
