using System.Linq;
using System.Xml.Linq;

namespace Obdedex.MeasurementFramework.Settings {
	public partial class XSettingsItem : XElement {
		private const string MMFDeviceSetting = "DeviceSetting";
		private const string XmlNs = "http://ns.measurement.example/MeasurementFramework/Settings.xsd";

		private readonly SettingsIdentifier _settingsIdentifier;


		/// <summary>
		/// Gets the settings or device configuration object stored as an XElement
		/// </summary>
		public XElement Setting {
			get { return (XElement)this.Nodes().ElementAtOrDefault(1); }
		}

		/// <summary>
		/// Gets the identifier of the setting or device configuration
		/// </summary>
		public SettingsIdentifier SettingsIdentifier {
			get { return _settingsIdentifier; }
		}



	}
}
