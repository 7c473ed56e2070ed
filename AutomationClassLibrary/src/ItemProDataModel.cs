/*
 * Holds one ProData record as five strings: Id, Description, CodeC, DefStatus and Serial. ProData
 * and ProData_e pass the same instance around to write and read the table.
 */
using bhtaFramework;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemProDataModel
    {
        private string _Id;
        private string _Description;
        private string _CodeC;
        private string _DefStatus;
        private string _Serial;

        /// <summary>
        /// Every field starts empty rather than null, so ProData_e can call Replace on any field
        /// without null checks.
        /// </summary>
        public ItemProDataModel()
        {
            _Id = "";
            _Description = "";
            _CodeC = "";
            _DefStatus = "";
            _Serial = "";
        }
        /// <summary>
        /// Builds a search template: four fields get the search term and Serial stays empty.
        /// </summary>
        public ItemProDataModel(string StringToFind)
        {
            _Id = StringToFind;
            _Description = StringToFind;
            _CodeC = StringToFind;
            _DefStatus = StringToFind;
            _Serial ="";
        }

        public string Id {
            get {
                return _Id;
            }
            set {
                _Id = value;
            }
        }

        public string Description {
            get {
                return _Description;
            }
            set {
                _Description = value;
            }
        }

        public string CodeC {
            get {
                return _CodeC;
            }
            set {
                _CodeC = value;
            }
        }

        public string DefStatus {
            get {
                return _DefStatus;
            }
            set {
                _DefStatus = value;
            }
        }

        public string Serial {
            get {
                return _Serial;
            }
            set {
                _Serial = value;
            }
        }
    }
}
