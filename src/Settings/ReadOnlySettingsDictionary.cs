using System;
using System.Collections.Generic;
using System.Linq;
using Obdedex.MeasurementFramework;
using Obdedex.MeasurementFramework.Common;

namespace Obdedex.MeasurementFramework.Settings {
	public class ReadOnlySettingsDictionary : ReadOnlyDictionary<SettingsIdentifier, XSettingsItem> {
		/// <param name="list"><see cref="SettingsCollection"/> that is translated to a read only dictionary</param>
		/// <remarks>
		/// <para>To ensure fast access to <see cref="XSettingsItem"/> the list is translated into a read only dictionary by the constructor.</para>
		/// </remarks>
		public ReadOnlySettingsDictionary(SettingsCollection list)
			: base(Convert(list)) {
			if (list == null) {
				throw new ArgumentNullException("list");
			}
		}

		private static IDictionary<SettingsIdentifier, XSettingsItem> Convert(SettingsCollection list) {
			return list.ToDictionary(p => p.SettingsIdentifier);
		}
	}
}
