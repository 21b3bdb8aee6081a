using Obdedex.MeasurementFramework.Common;

namespace Obdedex.MeasurementFramework.Device {
    /// <summary>
    /// Implementation of functions used for every device
    /// (like device independent connection routines, starting and stopping measurement)
    /// </summary>
    public interface ICommonMeasurement  {
        /// <summary>
        /// Connection is open
        /// </summary>
        bool ConnectionIsOpen { get; }

        /// <summary>
        /// Connect to the remote device
        /// </summary>
        void OpenConnection();

        /// <summary>
        /// Close an open the connection to the remote device
        /// </summary>
        void CloseConnection();

        /// <summary>
        /// Starts a measurement
        /// </summary>
        void StartMeasurement(); 

        /// <summary>
        /// Stops a measurement
        /// </summary>
        void StopMeasurement();
    }
}
