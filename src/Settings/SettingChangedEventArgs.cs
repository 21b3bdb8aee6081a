using System;

namespace Obdedex.MeasurementFramework.Settings {
	/// <summary>
	/// Parameters for an event if a setting has changed.
	/// </summary>
	public class SettingChangedEventArgs : EventArgs {
		private XSettingsItem _changedSetting;
		private SettingsAction _action;

		/// <summary>
		/// The type of action that changed the setting.
		/// </summary>
		public SettingsAction Action {
			get { return _action; }
		}

		/// <summary>
		/// The properties changed
		/// </summary>
		public XSettingsItem ChangedSetting {
			get { return _changedSetting; }
		}

		/// <param name="changedSetting"><see cref="XSettingsItem"/> that changed</param>
		/// <param name="action"><see cref="SettingsAction"/> that made the change</param>
		public SettingChangedEventArgs(XSettingsItem changedSetting, SettingsAction action) {
			if (changedSetting == null) {
				throw new ArgumentNullException("changedSetting");
			}
			_changedSetting = changedSetting;
			_action = action;
		}
	}
}
