/*
 * Declares a settings class that holds no state and has only an empty public constructor.
 */
namespace Obdedex.MeasurementFramework.Settings {
	public class DeviceSettingsFileHandler {
		public DeviceSettingsFileHandler() {
		}
	}
}
