using System;
using System.Collections.ObjectModel;

namespace Obdedex.MeasurementFramework.Settings {
	public class SettingsCollection : KeyedCollection<SettingsIdentifier, XSettingsItem> {
		/// <summary>
		///  Settings collection constructor
		/// </summary>
		/// <remarks>
		/// <para> Creates a collection in order to store multiple <see cref="XSettingsItem"/>s.</para>
		/// </remarks>
		public SettingsCollection() {
		}

		/// <summary>
		///  Retrieves the key to the contained <see cref="XSettingsItem"/>
		/// </summary>
		/// <param name="item">Item added to the collection</param>
		/// <returns>Returns <see cref="SettingsIdentifier"/> object.</returns>
		protected override SettingsIdentifier GetKeyForItem(XSettingsItem item) {
			if (item == null) {
				throw new ArgumentNullException("item");
			}
			return item.SettingsIdentifier;
		}
	}
}
