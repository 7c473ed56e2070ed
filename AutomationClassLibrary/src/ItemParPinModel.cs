/*
 * Holds a parameter record's id and name, either both empty or both set to one search string such
 * as "%".
 */
using System;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemParPinModel
    {
        String _id;
        String _name;

        public ItemParPinModel()
        {
            _id = "";
            _name = "";
        }

        public ItemParPinModel(string StringToFind)
        {
            _id = StringToFind;
            _name = StringToFind;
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
    }
}
