/*
 * Delivers each barcode read from the scanner driver to every enabled Scanner instance as trigger
 * Down, the text, then trigger Up. One shared background thread reads from the driver, and the
 * first Scanner to be enabled starts it. Instances register through weak references in a static
 * list, so a collected Scanner drops out without being unregistered. Each instance's events go
 * through the synchronization context captured when it was constructed.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using IxroVex.Barcode.ScannerServices;
using IxroVex.Utility;

namespace IxroVex.Barcode
{
    public enum TriggerState
    {
        Up,
        Down,
    }

    public class ScanCompleteEventArgs : EventArgs
    {
        private readonly string _text;
        public ScanCompleteEventArgs(string text) { _text = text; }
        public string Text { get { return _text; } }
    }

    public class ScanTriggerEventArgs : EventArgs
    {
        private readonly TriggerState _state;
        public ScanTriggerEventArgs(TriggerState state) { _state = state; }
        public TriggerState ScanTriggerState { get { return _state; } }
    }

    public delegate void ScanCompleteEventHandler(object sender, ScanCompleteEventArgs e);
    public delegate void ScanTriggerEventHandler(object sender, ScanTriggerEventArgs e);

    /// <summary>
    /// The barcode scanner, read from the scanner driver "SCN1:". Every enabled Scanner gets each
    /// scan: trigger Down, the barcode, then trigger Up once the barcode has been handled. Events
    /// are raised on the thread that created the Scanner (the UI thread of a form).
    /// </summary>
    public class Scanner
    {
        private const string DEVICE = "SCN1:";
        /// <summary>How long the trigger stays down after the barcode is handled, in milliseconds.</summary>
        private const int TRIGGER_RELEASE_DELAY = 300;

        /// <summary>
        /// Weak references let a form holding a Scanner be collected; dead entries are pruned each
        /// time a barcode is read.
        /// </summary>
        private static readonly List<WeakReference> _scanners = new List<WeakReference>();
        /// <summary>
        /// Never cleared once set, so the reader and its device handle last for the process;
        /// disabling a Scanner only stops it receiving later scans.
        /// </summary>
        private static Thread _reader;

        private readonly SynchronizationContext _context;
        private bool _enabled;

        public event ScanCompleteEventHandler ScanCompleteEvent;
        public event ScanTriggerEventHandler ScanTriggerEvent;

        public Scanner()
        {
            // Captured at construction, not when enabled; off a UI thread this is null, and Post
            // then runs handlers directly on the reader thread.
            _context = SynchronizationContext.Current;
            lock (_scanners)
            {
                _scanners.Add(new WeakReference(this));
            }
        }

        public ScannerServicesDriver Driver { get; set; }

        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                _enabled = value;
                if (value) StartReader();
            }
        }

        private static void StartReader()
        {
            lock (_scanners)
            {
                // The lock means two Scanners enabled at once start only one reader; if OpenDevice
                // throws, _reader stays null and a later enable tries again.
                if (_reader != null) return;
                IntPtr handle = Win32.OpenDevice(DEVICE);
                _reader = new Thread(() => ReadScans(handle));
                _reader.IsBackground = true;
                _reader.Start();
            }
        }

        private static void ReadScans(IntPtr handle)
        {
            byte[] buffer = new byte[256];
            while (true)
            {
                int read = 0;
                // A failed read is retried after half a second, without limit; a read of zero
                // bytes is retried at once.
                if (!Win32.ReadFile(handle, buffer, buffer.Length, ref read, null))
                {
                    Thread.Sleep(500);
                    continue;
                }
                if (read == 0) continue;
                // One read of up to 256 bytes is one barcode, with trailing line ends removed:
                // "1001-07\r\n" becomes "1001-07".
                string text = Encoding.ASCII.GetString(buffer, 0, read).TrimEnd('\r', '\n');
                // The enabled set is taken once per barcode, so a Scanner enabled mid-scan waits
                // for the next one, and each Scanner in this list still gets Up.
                List<Scanner> enabled = EnabledScanners();
                foreach (Scanner s in enabled)
                {
                    s.Post(s.RaiseTrigger, TriggerState.Down);
                    s.Post(s.RaiseComplete, text);
                }
                // A screen that checks for its scan a while after Down (the order screen's trigger
                // timer) must find it there before Up, however long its handler takes.
                foreach (Scanner s in enabled)
                {
                    // A context runs its posts in order, so when this marker has run, that
                    // Scanner's Down and text handlers have finished; the reader blocks until
                    // every context has run its marker.
                    ManualResetEvent handled = new ManualResetEvent(false);
                    s.Post(h => h.Set(), handled);
                    handled.WaitOne();
                }
                Thread.Sleep(TRIGGER_RELEASE_DELAY);
                foreach (Scanner s in enabled)
                    s.Post(s.RaiseTrigger, TriggerState.Up);
            }
        }

        private static List<Scanner> EnabledScanners()
        {
            List<Scanner> enabled = new List<Scanner>();
            lock (_scanners)
            {
                _scanners.RemoveAll(r => !r.IsAlive);
                foreach (WeakReference r in _scanners)
                {
                    Scanner s = r.Target as Scanner;
                    if (s != null && s._enabled) enabled.Add(s);
                }
            }
            return enabled;
        }

        private void Post<T>(Action<T> raise, T value)
        {
            // With no captured context, the handler runs on the reader thread itself.
            if (_context == null) raise(value);
            else _context.Post(state => raise((T)state), value);
        }

        private void RaiseTrigger(TriggerState state)
        {
            ScanTriggerEventHandler handler = ScanTriggerEvent;
            if (handler != null) handler(this, new ScanTriggerEventArgs(state));
        }

        private void RaiseComplete(string text)
        {
            ScanCompleteEventHandler handler = ScanCompleteEvent;
            if (handler != null) handler(this, new ScanCompleteEventArgs(text));
        }
    }
}
