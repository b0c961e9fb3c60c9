/*
 * Probes one serial port for a GPS receiver by trying baud rates in a fixed order (57600, 38400,
 * 19200, 9600, 4800) with one shared Receiver. Start runs the sequence. GetDeviceType configures
 * and starts the receiver for one rate, waits for data and classifies the port. WaitForData runs
 * that wait on a delegate while the calling thread polls the same exit conditions. Static
 * DeviceSettingsDetector state (cancel flag, performance mode, discovered flag) is shared across
 * attempts, and hits are recorded through its AddItem and settings key.
 */
using System;
using System.Threading;

namespace FenbeRex.Gps
{
    internal class DeviceDetectionThread
    {
        
        ComPort pComPort;
        int pMillisecondsTimeoutPerAttempt;
        /// <summary>
        /// True only while Start is running its scan; the finally block clears it on every exit
        /// path.
        /// </summary>
        bool pIsAlive = false;
        public Thread TheThread;

        /// <summary>
        /// One receiver is reused for every baud-rate attempt and is reset at the start of each
        /// one.
        /// </summary>
        Receiver Gps = new Receiver();

        public DeviceDetectionThread(ComPort comPort, int millisecondsTimeout)
        {
            pComPort = comPort;
            pMillisecondsTimeoutPerAttempt = millisecondsTimeout;
        }

        /// <summary>
        /// Releases the receiver when the object is collected, in case it was never disposed.
        /// </summary>
        ~DeviceDetectionThread()
        {
            if (Gps != null)
            {
                this.Gps.Dispose();
            }
        }

        public void Stop()
        {
            // The cancel flag is static, so setting it before stopping makes every cancel check in
            // this class return NotDetected.
            DeviceSettingsDetector.IsCancelInProgress = true;
            this.Gps.Stop();
            this.Gps.Dispose();
        }

        public bool IsAlive
        {
            get { return pIsAlive; }
        }

        public ComPort ComPort
        {
            get { return pComPort; }
        }

        public int MillisecondsTimeoutPerAttempt
        {
            get { return pMillisecondsTimeoutPerAttempt; }
        }

        public void Start()
        {
            try
            {

                // Checked before pIsAlive is set, so a thread started after a cancel never reports
                // itself alive.
                if (DeviceSettingsDetector.IsCancelInProgress)
                {
                    return;
                }
                
                pIsAlive = true;

                //// Scan the default baud rates

                switch (GetDeviceType(this.ComPort, BaudRate.Baud57600))
                {
                    // Only a SerialDevice result (port opened but no data in time) falls through
                    // to the next, lower rate. A GPS hit or an unusable port ends the scan:
                    // silence at 57600 and data at 38400 means two attempts.
                    case SerialDeviceType.GpsDevice:
                        return;

                    case SerialDeviceType.NotDetected:
                        return;
                }

                switch (GetDeviceType(this.ComPort, BaudRate.Baud38400))
                {
                    case SerialDeviceType.GpsDevice:
                        return;

                    case SerialDeviceType.NotDetected:
                        return;
                }

                switch (GetDeviceType(this.ComPort, BaudRate.Baud19200))
                {
                    case SerialDeviceType.GpsDevice:
                        return;

                    case SerialDeviceType.NotDetected:
                        return;
                }

                switch (GetDeviceType(this.ComPort, BaudRate.Baud9600))
                {
                    case SerialDeviceType.GpsDevice:
                        return;

                    case SerialDeviceType.NotDetected:
                        return;
                }
                
                switch (GetDeviceType(this.ComPort, BaudRate.Baud4800))
                {
                    case SerialDeviceType.GpsDevice:
                        return;

                    case SerialDeviceType.NotDetected:
                        return;
                }
            }
            catch (GpsException ex)
            {
                // Thrown if someone else is using this port

                if (ex.Message == "The serial port could not be opened.")
                {
                    // A port held by another program is skipped silently, with no error event.
                    return;
                }

                // Other GPS errors, including those rethrown by GetDeviceType, are reported and
                // end this port's scan.
                DeviceSettingsDetector.OnErrorOccurred(ex);
                return;
            }
            catch (ThreadAbortException)
            {
                //// Normal if canceled.  Silence.
                return;
            }
            catch (Exception ex)
            {
                // Unexpected failures are wrapped so listeners always receive a GpsException.
                DeviceSettingsDetector.OnErrorOccurred(new GpsException("Serial port connection failed due to an unusual error.  See InnerException property.", ex));
                return;
            }
            finally
            {
                // Runs after the early returns too, so the receiver is disposed once the scan
                // ends.
                this.Gps.Dispose();
                pIsAlive = false;
            }
        }

        /// <summary>
        /// Returns GpsDevice when data arrived within the timeout, SerialDevice when the port
        /// opened but stayed silent, and NotDetected when cancelled, skipped or the port could not
        /// be used.
        /// </summary>
        SerialDeviceType GetDeviceType(ComPort port, BaudRate baudRate)
        {
            if (DeviceSettingsDetector.IsCancelInProgress)
            {
                return SerialDeviceType.NotDetected;
            }

            // In first-device-only mode, a device found by any attempt makes all later attempts
            // skip at once.
            if ((DeviceSettingsDetector.PerformanceMode == DetectionPerformanceMode.DiscoverFirstDeviceOnly) & (DeviceSettingsDetector.IsDeviceDiscovered))
            {
                return SerialDeviceType.NotDetected;
            }

            try
            {
                this.Gps.Reset();
                this.Gps.Device.Settings.ComPort = port;
                this.Gps.Device.Settings.BaudRate = baudRate;
                // The attempt is announced before the port is opened. Each following cancel check
                // reports the attempt as failed and stops the receiver if it has been started.
                DeviceSettingsDetector.OnDeviceDetectionAttempted(this.Gps.Device.Settings);
                
                if (DeviceSettingsDetector.IsCancelInProgress)
                {
                    DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                    return SerialDeviceType.NotDetected;
                }
                
                this.Gps.Start();

                if (DeviceSettingsDetector.IsCancelInProgress)
                {
                    this.Gps.Stop();
                    DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                    return SerialDeviceType.NotDetected;
                }

                // The returned flag is not used; IsWaitingForData is read again just below.
                WaitForData(DeviceSettingsDetector.MillisecondsTimeoutPerAttempt);

                if (DeviceSettingsDetector.IsCancelInProgress)
                {
                    this.Gps.Stop();
                    DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                    return SerialDeviceType.NotDetected;
                }

                if (!this.Gps.IsWaitingForData)
                {
                    // Response Received...                    
                    DeviceSettingsDetector.AddItem(this.Gps.Device.Settings);
                    // Stores the working settings string under the port's name.
                    DeviceSettingsDetector.DeviceSettingsKey.SetValue(port.ToString(), this.Gps.Device.Settings.ToString());
                    this.Gps.Stop();
                    return SerialDeviceType.GpsDevice;
                }
                else
                {
                    this.Gps.Stop();
                    DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                    return SerialDeviceType.SerialDevice;
                }
            }
            catch (GpsException ex)
            {
                // Thrown if someone else is using this port

                if (ex.Message == "The serial port could not be opened.")
                {
                    // NotDetected here makes Start stop scanning this port instead of trying lower
                    // rates.
                    DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                    this.Gps.Stop();
                    return SerialDeviceType.NotDetected;
                }

                // Access denied is also reported as an error before the attempt is marked failed.
                if (ex.Message == "Access is denied.")
                {
                    DeviceSettingsDetector.OnErrorOccurred(ex);
                    DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                    this.Gps.Stop();
                    return SerialDeviceType.NotDetected;
                }

                // Any other GPS error goes up to Start's handler.
                throw ex;
            }
            catch (NotSupportedException)
            {
                //// Thrown if ComPort or BaudRate setting is invalid ... no problem (maybe hardware error, etc)
                DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                return SerialDeviceType.NotDetected;
            }
            catch (ThreadAbortException)
            {
                // The runtime raises ThreadAbortException again after this block, so Start's
                // handler and finally still run.
                this.Gps.Stop();
                DeviceSettingsDetector.OnDeviceDetectionAttemptFailed(this.Gps.Device.Settings);
                return SerialDeviceType.NotDetected;
            }
        }

        internal delegate bool WaitDelegate(int millisecondsTimeout);

        /// <summary>
        /// Polls every 100 ms until data arrives, the deadline passes, a cancel is requested, or
        /// first-device mode already has a device. A 2000 ms timeout gives about 20 polls. Returns
        /// true only if data arrived.
        /// </summary>
        private bool BeginWaitForData(int millisecondsTimeout)
        {
            DateTime Sentinel = DateTime.Now.AddMilliseconds(millisecondsTimeout);
            while ((DeviceSettingsDetector.IsCancelInProgress == false) & (this.Gps.IsWaitingForData & (Sentinel.Subtract(DateTime.Now).TotalMilliseconds > 0) & ((DeviceSettingsDetector.PerformanceMode == DetectionPerformanceMode.DiscoverAllDevices) | ((DeviceSettingsDetector.PerformanceMode == DetectionPerformanceMode.DiscoverFirstDeviceOnly) & !DeviceSettingsDetector.IsDeviceDiscovered))))
            {
                // Pumps pending window messages between polls.
                System.Windows.Forms.Application.DoEvents();
                System.Threading.Thread.Sleep(100);
            }
            return !this.Gps.IsWaitingForData;
        }

        private bool WaitForData(int millisecondsTimeout)
        {
            try
            {
                WaitDelegate Wait = new WaitDelegate(BeginWaitForData);
                // The wait runs through the delegate's asynchronous call while this thread keeps
                // pumping messages and watching the same cancel and discovery conditions.
                IAsyncResult Result = Wait.BeginInvoke(millisecondsTimeout, null, null);

                while (!Result.IsCompleted && DeviceSettingsDetector.IsCancelInProgress == false && (DeviceSettingsDetector.PerformanceMode == DetectionPerformanceMode.DiscoverAllDevices || (DeviceSettingsDetector.PerformanceMode == DetectionPerformanceMode.DiscoverFirstDeviceOnly && !DeviceSettingsDetector.IsDeviceDiscovered)))
                {
                    System.Windows.Forms.Application.DoEvents();
                    System.Threading.Thread.Sleep(100);
                }

                // Blocks until BeginWaitForData returns. After a cancel or discovery, that loop
                // sees the same condition on its next poll, so the block is short.
                return Wait.EndInvoke(Result);
            }
            catch (ThreadAbortException)
            {
                return false;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
