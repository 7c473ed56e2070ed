/*
 * Holds one relay record: identity and text, owning controller, screen rectangle, pin, two
 * pictures and click settings. Relays_e.Update writes these fields as strings, numbers and image
 * parameters, and Relays_e.Read fills them back in, including the nested Controller and Pin.
 * Relays wraps the same instance, and Relays_e.ReadZoom treats it as a filter template. The
 * default constructor leaves no reference null; the search constructor spreads one term over the
 * text fields.
 */
using System;
using bhtaFramework;

namespace AutomationClassLibrary.BusinessObjects
{
    public class ItemRelaysModel
    {
        private string _Id;
        private string _Description;
        private string _Comments;
        /// <summary>
        /// Relays_e.Update writes only Controller.Id. ReadZoom also reads Controller.Block.id to
        /// switch to the per-block query.
        /// </summary>
        private ItemControllersModel _Controller;
        /// <summary>
        /// SLeft, STop, SWidth and SHeight form the pixel rectangle the dashboard uses to place the
        /// picture and centre its captions.
        /// </summary>
        private int _SLeft;
        private int _STop;
        private int _SWidth;
        private int _SHeight;
        /// <summary>
        /// Only Pin.id is stored in the table; Read copies id and name back from the FilPin lookup.
        /// </summary>
        private ItemParPinModel _Pin;
        private byte[] _pictureOn;
        private byte[] _pictureOff;
        /// <summary>
        /// Clickable is stored as text; Update doubles its apostrophes.
        /// </summary>
        private string _Clickable;
        private string _OnClick;


        /// <summary>
        /// Controller and Pin are created here because Update reads Controller.Id and Pin.id, and
        /// Replace is called on every string. A null in any of these would throw.
        /// </summary>
        public ItemRelaysModel()
        {
            _Id = "";
            _Description = "";
            _Comments = "";
            _SLeft = 0;
            _STop = 0;
            _SWidth = 0;
            _SHeight = 0;
            _Controller = new ItemControllersModel();
            _Pin = new ItemParPinModel();
            _pictureOn = new Byte[0];
            _pictureOff = new Byte[0];
            _Clickable = "";
            _OnClick = "";
        }

        /// <summary>
        /// Search template: Id, Description, Comments and the nested controller and pin all get the
        /// term. Geometry stays 0, pictures stay empty, and click settings stay blank.
        /// </summary>
        public ItemRelaysModel(string StringToFind)
        {
            _Id = StringToFind;
            _Description = StringToFind;
            _Comments = StringToFind;
            _SLeft = 0;
            _STop = 0;
            _SWidth = 0;
            _SHeight = 0;
            _Controller = new ItemControllersModel(StringToFind);
            _Pin = new ItemParPinModel(StringToFind);
            _pictureOn = new byte[0];
            _pictureOff = new byte[0];
            _Clickable = "";
            _OnClick = "";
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

        public string Comments {
            get {
                return _Comments;
            }
            set {
                _Comments = value;
            }
        }

        public ItemControllersModel Controller {
            get {
                return _Controller;
            }
            set {
                _Controller = value;
            }
        }

        public int SLeft {
            get {
                return _SLeft;
            }
            set {
                _SLeft = value;
            }
        }

        public int STop {
            get {
                return _STop;
            }
            set {
                _STop = value;
            }
        }

        public int SWidth {
            get {
                return _SWidth;
            }
            set {
                _SWidth = value;
            }
        }

        public int SHeight {
            get {
                return _SHeight;
            }
            set {
                _SHeight = value;
            }
        }

        public ItemParPinModel Pin {
            get {
                return _Pin;
            }
            set {
                _Pin = value;
            }
        }

        public byte[] pictureOn {
            get {
                return _pictureOn;
            }
            set {
                _pictureOn = value;
            }
        }

        public byte[] pictureOff {
            get {
                return _pictureOff;
            }
            set {
                _pictureOff = value;
            }
        }

        public string Clickable {
            get {
                return _Clickable;
            }
            set {
                _Clickable = value;
            }
        }

        public string OnClick {
            get {
                return _OnClick;
            }
            set {
                _OnClick = value;
            }
        }
    }
}
