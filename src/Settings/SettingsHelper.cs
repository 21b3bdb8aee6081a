/*
 * Turns a data-contract object into an XSettingsItem and back again. Serialize writes the object
 * with a serializer for its runtime type and parses the output as an XElement. ToInstance reads
 * the item's Setting element with a serializer for T, so T must match the type that was written.
 */
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace Obdedex.MeasurementFramework.Settings {
	internal sealed class SettingsHelper {
		private SettingsHelper() {
		}

		internal static XSettingsItem ToSetting(object instance, SettingsIdentifier settingId) {
			return new XSettingsItem(settingId, Serialize(instance));
		}

		private static XElement Serialize(object instance) {
					  
			DataContractSerializer ser = new DataContractSerializer(instance.GetType());
			StringBuilder sb = new StringBuilder();
			XmlWriterSettings settings = new XmlWriterSettings() { OmitXmlDeclaration = true };
			
			
			using (XmlWriter writer = XmlWriter.Create(sb, settings)) {

			
				ser.WriteObject(writer, instance);
				writer.Flush();
			}
			return XElement.Parse(sb.ToString());
		}

		internal static T ToInstance<T>(XSettingsItem setting) {
			T returnValue;
			// Now deserialized it back into its original structure
			DataContractSerializer ser = new DataContractSerializer(typeof(T));
			// Setting is the item's second child node, so ToInstance needs the item to hold the
			// serialized element there.
			XmlReader reader = setting.Setting.CreateReader();
			returnValue = (T)ser.ReadObject(reader);
			// and end
			reader.Close();
			return returnValue;
		}
	}
}
