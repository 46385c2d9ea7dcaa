// Stand-in for HidLibrary's HidDevice, HidReport and ReadReportCallback (the NuGet package HidLibrary). A stand-in
// device delivers the input reports that are pushed to it (Push) to the pending ReadReport callback, one report per
// read, in order; reports pushed while no read is pending wait for the next read. Dispose closes the device and drops
// its pending read; a later ReadReport opens it again, as the real one does.
using System;
using System.Collections.Generic;

namespace HidLibrary
{
    public delegate void ReadReportCallback(HidReport report);

    public class HidReport
    {
        public HidReport(byte[] data)
        {
            Data = data;
        }

        /// <summary>The report's bytes (without the report id).</summary>
        public byte[] Data { get; set; }
    }

    public class HidDevice : IDisposable
    {
        private readonly object _lock = new object();
        private readonly Queue<byte[]> _reports = new Queue<byte[]>();
        private ReadReportCallback _pendingRead;

        public HidDevice(int vendorId, int productId)
        {
            VendorId = vendorId;
            ProductId = productId;
        }

        public int VendorId { get; private set; }

        public int ProductId { get; private set; }

        public bool IsOpen { get; private set; }

        /// <summary>Reads the next input report and hands it to callback.</summary>
        public void ReadReport(ReadReportCallback callback)
        {
            byte[] data;
            lock (_lock)
            {
                IsOpen = true;
                if (_reports.Count == 0)
                {
                    _pendingRead = callback;
                    return;
                }
                data = _reports.Dequeue();
            }
            callback(new HidReport(data));
        }

        /// <summary>The device sends an input report (the stand-in's side of the USB cable).</summary>
        public void Push(params byte[] data)
        {
            ReadReportCallback callback;
            lock (_lock)
            {
                callback = _pendingRead;
                _pendingRead = null;
                if (callback == null)
                {
                    _reports.Enqueue(data);
                    return;
                }
            }
            callback(new HidReport(data));
        }

        public void Dispose()
        {
            lock (_lock)
            {
                IsOpen = false;
                _pendingRead = null;
            }
        }
    }
}
