/*
 * Reads parameter records of a chosen TypeOfPar through a new ParPin_e on each call, keeping the
 * last read result in _fields.
 */
using System.Data;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ParPin
    {
        private ItemParPinModel _fields;
        public ParPin()
        {
            Fields = new ItemParPinModel();
        }

        public ParPin(string StringToFind)
        {
            Fields = new ItemParPinModel(StringToFind);
        }
        public ItemParPinModel Fields
        {
            get { return _fields; }
            set { _fields = value; }
        }
        public enum TypeOfPar
        {
            Status,
            web,
            GaugeValue,
            BlockValue,
            ThemeStyle
        }

        /// <summary>
        /// Nothing is returned; _fields is always replaced by whatever ParPin_e holds after its
        /// Read, whether or not a record was found.
        /// </summary>
        public void Read(TypeOfPar K, int idToFind)
        {
            ParPin_e oper = new ParPin_e();
            oper.Read(K, idToFind);
            _fields = oper.Fields;
        }

        /// <summary>
        /// Unlike FilPin.ReadZoom, the current Fields are not passed to ParPin_e.
        /// </summary>
        public DataTable ReadZoom(TypeOfPar K)
        {
            ParPin_e oper = new ParPin_e();
            return oper.ReadZoom(K);
        }
    }
}
