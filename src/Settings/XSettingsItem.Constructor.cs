using System.Xml.Linq;

namespace Obdedex.MeasurementFramework.Settings {
	public partial class XSettingsItem {
		/// <summary>
		/// Stores a setting under its identifier: the first node describes the identifier,
		/// the second node is the setting itself (see <see cref="Setting"/>).
		/// </summary>
		public XSettingsItem(SettingsIdentifier settingsIdentifier, XElement setting)
			: base(XName.Get(MMFDeviceSetting, XmlNs)) {
			_settingsIdentifier = settingsIdentifier;
			Add(new XElement(XName.Get("SettingsIdentifier", XmlNs),
				new XAttribute("Identifier", settingsIdentifier.Identifier),
				new XAttribute("Id", settingsIdentifier.Id)));
			Add(setting);
		}
	}
}
