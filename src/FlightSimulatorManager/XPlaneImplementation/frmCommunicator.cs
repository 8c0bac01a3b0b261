/*
 * Exchanges tagged string messages with a window titled "IManagerReceiver" over WM_COPYDATA, using
 * native helpers from WmCpyDta.dll. Outgoing commands all pass through sendMessage, which sends
 * only when a handle to that window is held. Incoming WM_COPYDATA messages are decoded in WndProc,
 * and their data string is stored in FlightData, which raises FlightDataReady. Connect looks the
 * window up again before sending CONNECT, while the other commands reuse the last handle found.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;

namespace FlightSimulatorManager.XPlaneImplementation
{
    internal partial class frmCommunicator : Form
    {
        private const string WmCpyDta = "WmCpyDta.dll";
        /// <summary>
        /// Win32 message id for passing a data block between processes; WndProc decodes only
        /// messages with this id.
        /// </summary>
        private const int  WM_COPYDATA = 0x004A;
        private const string windowName = "IManagerReceiver";

        public event EventHandler FlightDataReady;

        [DllImport("user32.dll")]
        private static extern int FindWindow(string _ClassName, string _WindowName);
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern int WmCpyDta_MaxTagLen();
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern int WmCpyDta_MaxDataLen();
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern bool WmCpyDta_GetMessage_sTagData(int hReceiver, int hSender, // from sender
                                                               int lParam,                  // use message lParam or ignore
                                                               StringBuilder lpTag, StringBuilder lpData, // string buffer
                                                               ref float number);           // numeric value
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern void WmCpyDta_SetEncrypt(char c);
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern int  WmCpyDta_BaseDefaultMsgId();
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern void WmCpyDta_SetMessageId(int iMsgId);
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern int  WmCpyDta_GetMessageId();
        [DllImport(WmCpyDta, CallingConvention = CallingConvention.Cdecl)]
        private static extern int WmCpyDta_SendMessage_sTagData(int hReceiver, // handle of receiver
                                                           int hSender,        // handle of sender
                                                           string _strTag, string _strData,
                                                           ref float number);  // numeric value

        /// <summary>
        /// Handle returned by FindWindow; zero means no receiver window was found.
        /// </summary>
        private IntPtr iManagerReceiver;

        private string flightData;
        public string FlightData
        {
            get
            {
                return flightData;
            }

            // Every assignment raises FlightDataReady, even when the value is unchanged; with no
            // subscribers only the field changes.
            set
            {
                flightData = value;
                if (FlightDataReady != null)
                    FlightDataReady(this, new EventArgs());
            }
        }

        public frmCommunicator()
        {
            InitializeComponent();

            // The bridge window is looked up here and again on every Connect. While it is not
            // open, the handle stays zero.
            this.iManagerReceiver = new IntPtr(FindWindow(null, windowName));
        }

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_COPYDATA)
            {
                // The encryption character and message id are set before each decode, and
                // sendMessage sets the same character, so sending and receiving are configured
                // alike.
                WmCpyDta_SetEncrypt('d');
                WmCpyDta_SetMessageId(WmCpyDta_BaseDefaultMsgId());
                // Buffers are sized from the library's own maximum lengths so a decoded tag and
                // data string fit.
                var strTag = new StringBuilder(WmCpyDta_MaxTagLen());
                var strData = new StringBuilder(WmCpyDta_MaxDataLen());
                float n = 0.2f;
                // For WM_COPYDATA the lParam points to the sent data block; receiver and sender
                // are passed as zero, and only the decoded data string is kept.
                bool ret = WmCpyDta_GetMessage_sTagData(0, 0, m.LParam.ToInt32(), strTag, strData, ref n);

                // If decoding fails, the message falls through to default handling like any other
                // message.
                if (ret)
                {
                    this.FlightData = strData.ToString();
                    return;
                }
            }
            base.WndProc(ref m);
        }

        /// <summary>
        /// Each command is one tag/data pair, and the numeric field sent with it is always zero.
        /// </summary>
        private void sendMessage(string command, string data)
        {
            float number = 0;

            WmCpyDta_SetEncrypt('d');

            // With no receiver window the command is dropped without any error, so callers get no
            // sign that nothing was sent.
            if (this.iManagerReceiver.ToInt32() != 0)
                WmCpyDta_SendMessage_sTagData(this.iManagerReceiver.ToInt32(), 0, command, data, ref number);
        }

        public void Connect()
        {
            // A simulator started again has a new bridge window.
            this.iManagerReceiver = new IntPtr(FindWindow(null, windowName));
            // The form caption, set to "frmCommunicator" in InitializeComponent, is sent as the
            // data of CONNECT and DISCONNECT.
            sendMessage("CONNECT", this.Text);
        }

        public void Disconnect()
        {
            sendMessage("DISCONNECT", this.Text);
        }

        public void RequestData()
        {
            sendMessage("REQUESTDATA", string.Empty);
        }

        public void SetData(string data)
        {
            sendMessage("SETDATA", data);
        }

        public void SetMessage(string message)
        {
            sendMessage("SETMESSAGE", message);
        }

        public void GetData(string data)
        {
            sendMessage("GETXPDATA", data);
        }
    }
}
