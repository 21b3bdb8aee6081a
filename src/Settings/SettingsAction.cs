namespace Obdedex.MeasurementFramework.Settings {
	/// <summary>
	/// Changes that can be made to the settings.
	/// </summary>
	public enum SettingsAction {
		/// <summary>
		/// Undefined action
		/// </summary>
		Undefined,
		/// <summary>
		/// A new This setting item has been added
		/// </summary>
		New,
		/// <summary>
		/// A This setting item has changed
		/// </summary>
		Changed
	}
}
