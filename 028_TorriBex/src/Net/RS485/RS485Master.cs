using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;

namespace TorriBex.Net.RS485
{
    /// <summary>
    /// Holds a per-port-name mutex from Open until Close, so only one instance in this process uses
    /// a given port at a time.
    /// </summary>
    public class RS485Master : RS485
    {
        /// <summary>
        /// Dictionary of portname vs. Mutex that allows locking access to each port independently of each other
        /// </summary>
        private static Dictionary<string, System.Threading.Mutex> portMutex =  new Dictionary<string,System.Threading.Mutex>();

        /// <summary>
        /// Dictionary of Device info that can communicate with this port
        /// </summary>
        private static Dictionary<string, List<DeviceInfo>> portDevices = new Dictionary<string, List<DeviceInfo>>();

        public struct DeviceInfo
        {
            public byte[] Address;
            public DateTime LastSeen;
            public int BaudRate;
        }

        private SerialPort port;
        private System.Threading.Mutex currentMutex;
        private string portname;
        private int baudrate;
       
        /// <summary>
        /// Initializes a new instance of the RS485Master class.
        /// </summary>
        /// <param name="portname">System name of a serial port (e.g. COM1, ttyS0).</param>
        /// <param name="baudrate">Speed of the serial port in bits per second.</param>
        public RS485Master(string portname, int baudrate)
            : base()
        {
            this.portname = portname;
            this.baudrate = baudrate;
        }

        /// <summary>
        /// Indicates whether the serial port is open.
        /// </summary>
        public bool IsOpen
        {
            get
            {
                return (port != null && port.IsOpen);
            }
        }

        /// <summary>
        /// Opens the RS485 port.
        /// </summary>
        public void Open()
        {
            // The dictionary is locked so that two instances opening the same port name share one
            // mutex instead of each creating their own.
            lock (portMutex)
            {
                if (portMutex.ContainsKey(portname))
                {
                    currentMutex = portMutex[portname];
                }
                else
                {
                    currentMutex = new System.Threading.Mutex();
                    portMutex.Add(portname, currentMutex);
                }
            }
            // Blocks until any other holder calls Close. A Mutex belongs to the thread that
            // acquired it, so Close must run on the thread that called Open.
            currentMutex.WaitOne();
            try
            {
                port = new SerialPort(portname, baudrate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One);
                // With these timeouts, ReadByte on the base stream throws after 500 ms without
                // data, which the base class read loops treat as -1.
                port.ReadTimeout = 500;
                port.WriteTimeout = 500;
                port.Open();
                // Bytes left over from before this Open are dropped.
                port.DiscardInBuffer();
                port.DiscardOutBuffer();
                stream = port.BaseStream;
            }
            catch (Exception ex)
            {
                //must release mutex if an exception occurs.
                currentMutex.ReleaseMutex();
                throw ex;
            }
        }

        /// <summary>
        /// Closes the RS485 port.
        /// </summary>
        public void Close()
        {
            try
            {
                if (port.IsOpen)
                {
                    port.Close();
                }
            }
            finally
            {
                currentMutex.ReleaseMutex();
            }
        }

        #region RS485
        // Overload the base RS485 commands
        public override List<byte[]> PollDevices()
        {
            // First get the base set of devices
            var newDevices = base.PollDevices();

            // Test to see if the device already exists
            List<DeviceInfo> devices;
            // The cache keeps every address ever seen on this port; entries are only added or
            // updated, never removed.
            lock (portDevices)
            if (portDevices.ContainsKey(portname))
            {
                devices = portDevices[portname];
                foreach (var device in newDevices)
                {
                    var actual = devices.Where(n => n.Address.SequenceEqual(device));
                    if (actual.Count() == 0)
                    {
                        // has not been seen - place it into the table
                        devices.Add(new DeviceInfo { Address = device, LastSeen = DateTime.Now, BaudRate = baudrate });
                    }
                    else
                    {
                        // update record
                        var current = actual.First();
                        var now = DateTime.Now;
                        // DeviceInfo is a struct, so current is a copy; it has to be written back
                        // by index for the change to stick.
                        current.LastSeen = now;
                        devices[devices.FindIndex(n => n.Address.SequenceEqual(device))] = current;
                    }
                }
            }
            else
            {
                var devs = new List<DeviceInfo>();
                foreach (var device in newDevices)
                {
                    devs.Add(new DeviceInfo { Address = device, LastSeen = DateTime.Now, BaudRate = baudrate });
                }
                portDevices.Add(portname, devs);
            }
            return newDevices;
        }


        /// <summary>
        /// Method that returns the list of cached devices by port.  Caller must filter callers out should they fall out of the population.
        /// </summary>
        public static List<DeviceInfo> GetDeviceCache(string portname, TimeSpan span)
        {
            List<DeviceInfo> result = new List<DeviceInfo>();
            if (portDevices.ContainsKey(portname))
            {
                List<DeviceInfo> devices = portDevices[portname];
                // Only devices seen within span of now are returned; an empty list means the port
                // has never been polled or nothing is recent.
                var current = devices.Where(x => (DateTime.Now - x.LastSeen) <= span);
                if (current.Count() > 0)
                {
                    result.AddRange(current);
                }
            }
            return result;
        }

        /// <summary>
        /// Overrides the base RS485 method, used for sending buffers
        /// </summary>
        protected override void SendBuffer(byte[] buffer, int offset, int count)
        {
            // clear the rx and tx buffers always prior to sending
            port.DiscardInBuffer();
            // Discarding first keeps a stale reply from being read as the answer to this
            // transmission.
            port.DiscardOutBuffer();
            base.SendBuffer(buffer, offset, count);
        }

        #endregion
    }
}
