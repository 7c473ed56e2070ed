/*
 * Renders one block's dashboard as an image and returns it as bytes. It loads the block's
 * background picture and stamps the current time on it. It then draws each sensor row as a
 * coloured shape with its latest value, and each relay row as its on or off picture. Sensor rows
 * come from Sensors.ReadZoomDashBoard and relay rows from Relays.ReadZoom, each after the block id
 * is set on their Fields. Live values come from the snapshot classes' ReadMax. Everything is drawn
 * onto a single ImageHandler in order, so relays paint over sensors and later rows paint over
 * earlier ones.
 */
using System;
using alphaFrameWork;
using bhtaFramework;
using System.Data;


namespace AutomationClassLibrary.BusinessObjects
{
    public class DashBoard
    {
        /// <summary>
        /// ControolersName adds each item's controller caption. erroroff is passed unchanged to
        /// both sensor ReadMax calls.
        /// </summary>
        public byte[] GetAutomationDashBoardImage(string Application, string Block, bool ControolersName = false, string erroroff = "false")
        {
            FilPin fp = new FilPin();
            // fp.Fields.picture becomes the background bitmap; every later Insert call draws onto
            // it.
            fp.Read(Block, Application);

            ImageHandler NIM = new ImageHandler();
            NIM.ByteArrayToCurrentBitmap(fp.Fields.picture);
            // The opening parenthesis is concatenated here, while the closing one is part of the
            // format string itself.
            NIM.InsertText("(" + DateTime.Now.ToString("ddd dd MMM yyyy HH:mm:ss)"), 10, 10, "Courier New", 16, "Bold", "Black", "");

            Sensors se = new Sensors();
            SensorsSnap ss = new SensorsSnap();
            // The block id has to be on Fields before ReadZoomDashBoard runs so the query can be
            // narrowed to this block.
            se.Fields.Controller.Block.id = Block;

            DataTable dt = se.ReadZoomDashBoard(Application, false);

            for (int i = 0; i < dt.Rows.Count; i++)
            {
                string control = dt.Rows[i]["Controller"].ToString();
                string pinDescription = dt.Rows[i]["PinDescription"].ToString();
                // The two ReadMax calls differ only in the boolean. The second result is compared
                // with "1" below to decide whether the sensor is in alarm.
                string value = ss.ReadMax(control, pinDescription, "", "", Application, false, erroroff).ToString();
                string alarmValue = ss.ReadMax(control, pinDescription, "", "", Application, true, erroroff).ToString();
                string description = dt.Rows[i]["Description"].ToString();
                string controlerDescription = dt.Rows[i]["ControllerDescription"].ToString();
                // These are direct casts, so a null or non-int column throws and aborts the whole
                // image.
                int left = (int)dt.Rows[i]["SLeft"];
                int top = (int)dt.Rows[i]["STop"];
                int width = (int)dt.Rows[i]["SWidth"];
                int height = (int)dt.Rows[i]["SHeight"];
                // Each Replace swaps every occurrence, so a one-digit code maps to one colour: 0
                // and 4 both give Black. A code such as "12" would become "LightBlueCadetBlue".
                // The colour names contain no digits, so later Replace calls never touch earlier
                // results.
                string Theme = dt.Rows[i]["Theme"].ToString().Replace("0", "Black").Replace("1", "LightBlue").Replace("2", "CadetBlue").Replace("3", "DarkGray").Replace("4", "Black").Replace("5", "DarkOrange").Replace("6", "Gray").Replace("7", "White").Replace("8", "Silver");
                // An alarm overrides whatever theme colour was configured.
                if (alarmValue.Equals("1"))
                    Theme = "Red";
                // Gauge "2" draws an ellipse. "0" and every other value draw a filled rectangle.
                switch (dt.Rows[i]["Gauge"].ToString())
                {


                    case "0":
                        NIM.InsertShape("FilledRectangle", left, top, width, height, Theme);
                        break;

                    case "2":
                        NIM.InsertShape("FilledEllipse", left, top, width, height, Theme);
                        break;

                    default:
                        NIM.InsertShape("FilledRectangle", left, top, width, height, Theme);
                        break;
                }

                // The label is placed at roughly the middle of the box: for left 100 and width 200
                // it starts at x 175.
                if (Theme.Equals("Red"))
                    NIM.InsertText("Alarm", left + width / 2 - 25, top + 0, "Arial", 12, "Bold", "Yellow", "");

                // Theme is reused from here on as the text colour. Light fills get black text,
                // while dark fills and the red alarm fill get white text.
                if (Theme.Equals("LightBlue") || Theme.Equals("Gray") || Theme.Equals("Silver") || Theme.Equals("White"))
                    Theme = "Black";
                else
                    Theme = "White";

                // Text lines are stacked inside the shape: controller caption at top+15,
                // description at top+35, value in 24pt at top+60.
                if (ControolersName)
                    NIM.InsertText(controlerDescription, left + 10, top + 15, "Arial", 12, "Bold", Theme, "");
                NIM.InsertText(description, left + 10, top + 35, "Arial", 10, "Regular", Theme, "");
                NIM.InsertText(value, left + 10, top + 60, "Arial", 24, "Bold", Theme, "");
            }

            Relays re = new Relays();
            RelaysSnaps rs = new RelaysSnaps();
            re.Fields.Controller.Block.id = Block;

            // Because a block id is set, Relays_e.ReadZoom switches to its block query when that
            // id is non-empty and has no '%'. That query provides the Control and
            // ControllerDescription columns read below.
            dt = re.ReadZoom("", Application);

            for (int i = 0; i < dt.Rows.Count; i++)
            {
                string control = dt.Rows[i]["Control"].ToString();
                string pinDescription = dt.Rows[i]["PinDescription"].ToString();
                int left = (int)dt.Rows[i]["SLeft"];
                int top = (int)dt.Rows[i]["STop"];
                int width = (int)dt.Rows[i]["SWidth"];
                int height = (int)dt.Rows[i]["SHeight"];
                string controlerDescription = dt.Rows[i]["ControllerDescription"].ToString();
                // A value of "1" selects the PictureOff image; any other value keeps PictureOn.
                string value = rs.ReadMax(control, pinDescription, null, false, Application);
                string description = dt.Rows[i]["Description"].ToString();
                // This cast throws if the column is null, which stops the whole render.
                byte[] picture = (byte[])dt.Rows[i]["PictureOn"];
                if (value.Equals("1"))
                    picture = (byte[])dt.Rows[i]["PictureOff"];

                // The picture is drawn at its own size; width and height are only used to position
                // the text.
                NIM.InsertImage(picture, left, top);
                if (ControolersName)
                    NIM.InsertText(controlerDescription, left + width / 2 - controlerDescription.Length * 3, top + height / 2 - 30, "Arial", 10, "Italic", "Black", "");
                NIM.InsertText(description, left + width / 2 - description.Length * 4, top + height / 2 - 50, "Arial", 12, "Regular", "Black", "");

            }

            // The returned bytes include the background, timestamp, all sensors and all relays.
            return NIM.CurrentBitmapToByteArray();
        }
    }
}
