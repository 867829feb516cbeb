/*
 * Checks end to end that a barcode written to the scanner's pipe reaches each enabled Scanner as
 * Down, the text, then Up, all on the test thread, and never reaches a Scanner left disabled.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using IxroVex.Barcode;
using Xunit;

namespace IxroVex.Tests
{
    public class ScannerTests
    {
        /// <summary>Writes one scan line to the scanner's pipe, once the driver has made it.</summary>
        private static void Feed(string barcode)
        {
            Stopwatch wait = Stopwatch.StartNew();
            while (!File.Exists("SCN1") && wait.ElapsedMilliseconds < 5000) Thread.Sleep(50);
            using (StreamWriter pipe = new StreamWriter(new FileStream("SCN1", FileMode.Open, FileAccess.Write))) pipe.WriteLine(barcode);
        }

        [Fact]
        public void FedBarcodeReachesEveryEnabledScannerAsDownScanUpOnItsCreatorsThread()
        {
            // Installing a Windows Forms context before constructing the Scanners makes them
            // capture it, so their events queue to this thread.
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            int uiThread = Thread.CurrentThread.ManagedThreadId;
            List<string> first = new List<string>(), second = new List<string>();
            Scanner a = new Scanner(), b = new Scanner();
            foreach (var pair in new[] { Tuple.Create(a, first), Tuple.Create(b, second) })
            {
                List<string> events = pair.Item2;
                // A "!" suffix marks an event raised on another thread, so such an event makes the
                // list differ from the expected one.
                pair.Item1.ScanTriggerEvent += (s, e) => events.Add(e.ScanTriggerState + (Thread.CurrentThread.ManagedThreadId == uiThread ? "" : "!"));
                pair.Item1.ScanCompleteEvent += (s, e) => events.Add(e.Text + (Thread.CurrentThread.ManagedThreadId == uiThread ? "" : "!"));
                pair.Item1.Enabled = true;
            }
            // Its handler writes into first, so any scan delivered to it would break the first
            // assertion.
            Scanner disabled = new Scanner();
            disabled.ScanCompleteEvent += (s, e) => first.Add("disabled scanner");

            Feed("1001-07");
            Stopwatch wait = Stopwatch.StartNew();
            while ((first.Count < 3 || second.Count < 3) && wait.ElapsedMilliseconds < 5000)
            {
                // DoEvents runs the posted callbacks; without it the reader would wait on its
                // marker and Up would never arrive.
                Application.DoEvents();
                Thread.Sleep(10);
            }
            Assert.Equal(new[] { "Down", "1001-07", "Up" }, first);
            Assert.Equal(new[] { "Down", "1001-07", "Up" }, second);
            // Keeps the disabled Scanner alive through the scan, so the test covers a disabled
            // instance rather than a collected one.
            GC.KeepAlive(disabled);
        }
    }
}
