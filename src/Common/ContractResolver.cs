using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using Obdedex.MeasurementFramework.Device;
using Obdedex.MeasurementFramework.Types;
using Obdedex.MeasurementFramework.Values;

namespace Obdedex.MeasurementFramework.Common {
	/// <summary>
	/// Simple data contract resolver.
	/// </summary>
	public partial class ContractResolver : System.Runtime.Serialization.DataContractResolver {
		#region Private Constructor

		public ContractResolver() {
			FillStandardAssemblys();
		}
		#endregion

		#region Private Methods

		/// <summary>
		/// Resolves the type of an object that goes to an xml node.
		/// </summary>
		/// <param name="type">Type of the object to resolve</param>
		/// <param name="declaredType">Type that was declared in the serializer</param>
		/// <param name="knownTypeResolver">XmlObjectResolver</param>
		/// <param name="typeName">Developer supplied and returned when false is returned.</param>
		/// <param name="typeNamespace">Developer supplied and returned when false is returned.</param>
		/// <returns>True if processing went fine; Otherwise False.</returns>
		/// <remarks>Currently the Method always returns true.</remarks>
		public override bool TryResolveType(Type type, Type declaredType, System.Runtime.Serialization.DataContractResolver knownTypeResolver, out XmlDictionaryString typeName, out XmlDictionaryString typeNamespace) {
			var returnValue = false;
			typeName = null;
			typeNamespace = null;
		 
			if (!returnValue) {
				ResolveUnknownType(type, declaredType, ref typeName, ref typeNamespace);
				return true;
			}else {
				return returnValue;
			}
		}

		/// <summary>
		/// Resolves a type from its type name in xml and its namespace.
		/// </summary>
		/// <param name="typeName">Type name of the type in xml</param>
		/// <param name="typeNamespace">Namespace of the type in xml</param>
		/// <param name="declaredType">Type that was declared in the serializer</param>
		/// <param name="knownTypeResolver">XmlObjectResolver</param>
		/// <returns>Type where TypeName refers to.</returns>
		public override Type ResolveName(string typeName, string typeNamespace, Type declaredType, System.Runtime.Serialization.DataContractResolver knownTypeResolver) {
			Type returnValue = null;

			if (knownTypeResolver != null) {
				returnValue = knownTypeResolver.ResolveName(typeName, typeNamespace, null, null);
			}

			if (returnValue != null) {
				return returnValue;
			}else {
				if (string.CompareOrdinal(typeNamespace, Namespace) == 0) {
					return ResolveUnknownName(typeName, typeNamespace, declaredType);
				} else {
					return ResolveCommonName(typeName, typeNamespace);
				}
			}

		}


		/// <summary>
		/// Resolves an unknown type. 
		/// </summary>
		/// <param name="type">Unknown type</param>
		/// <param name="declaredType">Type that was declared in the serializer</param>
		/// <param name="typeName">Developer supplied and returned when false is returned.</param>
		/// <param name="typeNamespace">Developer supplied and returned when false is returned.</param>
		/// <remarks>When the type is derived from measurement framework no namespace at all is written to xml. This saves memory when measurements are stored in xml.</remarks>
		private void ResolveUnknownType(Type type, Type declaredType,
			ref XmlDictionaryString typeName, ref XmlDictionaryString typeNamespace) {
			// Create an XmlDictionary to hold the new values.
			var dictionary = new XmlDictionary();
			// To allow unit tests in assemblies like Obdedex.MeasurementFramework.ValuesText we check for the types assembly name
			if (AssemblyOfTypeIsKnown(type)) {
				typeNamespace = dictionary.Add(Namespace);
				typeName = dictionary.Add(GenerateKnownAssemblyTypeName(type));
			} else {
				typeNamespace = dictionary.Add(GenerateCommonNameSpace(type));
				typeName = dictionary.Add(GenerateCommonTypeName(type));
			}
		}

		/// <summary>
		/// Resolves a type from its type name in xml and its namespace.
		/// </summary>
		/// <param name="typeName">Type name of the type in xml</param>
		/// <param name="typeNamespace">Namespace of the type in xml</param>
		/// <param name="declaredType">Type that was declared in the serializer</param>
		/// <returns>Type where TypeName refers to.</returns>
		/// <remarks>Only does something usefull when typeNamespace is common.</remarks>
		private Type ResolveUnknownName(string typeName, string typeNamespace, Type declaredType) {
			return ResolveStandardAssemblyName(typeName, typeNamespace);	  
		}

		/// <summary>
		/// Resolves names that can be serialized by Obdedex.MeasurementFramework
		/// </summary>
		/// <param name="typeName">FullName of a type that can be serialized by Obdedex.MeasurementFramework</param>
		/// <param name="typeNamespace">FullName of the assembly that contains TypeName</param>
		/// <returns>Returns the type where typeName points to.</returns>
		private Type ResolveStandardAssemblyName(string typeName, string typeNamespace) {
			var tmp = Decode(typeName);
			var parts = tmp.Split('-');
			Type returnValue;

			if (parts.Count() == 0) {
				throw new FormatException(string.Format(
					CultureInfo.InvariantCulture,
					"The name {0} in namespace {1} can not be resolved to a type (0).",
					typeName,typeNamespace));
			} else if (parts.Count() == 1) {
				var normalTypeName = parts[0];
				returnValue = TryToGetTypeFromStandardAssemblys(normalTypeName);
			} else if (parts.Count() == 3) {
				if (string.CompareOrdinal(parts[1], TypeName_Of) != 0) {
					throw new FormatException(string.Format(
						CultureInfo.InvariantCulture,
						"The name {0} in namespace {1} can not be resolved to a type (3).",
						typeName, typeNamespace));
				} else {
					var genericNameWithPostfix = parts[0] + OneArgumentGenericNamePostfix;
					var genericTypeName = parts[2];
					returnValue = TryToGetTypeFromStandardAssemblys(genericNameWithPostfix, genericTypeName);
				}
			} else if (parts.Count() == 5) {
				if (string.CompareOrdinal(parts[1], TypeName_Of) != 0) {
					throw new FormatException(string.Format(
						CultureInfo.InvariantCulture,
						"The name {0} in namespace {1} can not be resolved to a type (5a).",
						typeName, typeNamespace));
				}
				if (string.CompareOrdinal(parts[3], TypeName_In) != 0) {
					throw new FormatException(string.Format(
						CultureInfo.InvariantCulture,
						"The name {0} in namespace {1} can not be resolved to a type (5b).",
						typeName, typeNamespace));
				} else {
					var genericNameWithPostfix = parts[0] + OneArgumentGenericNamePostfix;
					var genericTypeName = parts[2];
					var genericAssemblyName = parts[4];
					returnValue = TryToGetTypeFromStandardAssemblys(genericNameWithPostfix, genericAssemblyName, genericTypeName);
				}
			} else {
				throw new FormatException(string.Format(
					CultureInfo.InvariantCulture,
					"The name '{0}' in namespace {1} can not be resolved to a type (99).",
					typeName, typeNamespace));
			}
			return returnValue;
		}

		/// <summary>
		/// Resolves names that cannot be serialized by Obdedex.MeasurementFramework
		/// </summary>
		/// <param name="typeName">FullName of a type that cannot be serialized by Obdedex.MeasurementFramework</param>
		/// <param name="typeNamespace">FullName of the assembly that contains TypeName</param>
		/// <returns>Returns the known type where typeName points to; null for a type not registered in KnownTypesLocator.</returns>
		private static Type ResolveCommonName(string typeName, string typeNamespace) {
			// Only registered known types are resolved, matched by the name and namespace written for them.
			var returnValue = Session.KnownTypesLocator.KnownTypes.FirstOrDefault(t =>
				string.CompareOrdinal(t.FullName, Decode(typeName)) == 0 && string.CompareOrdinal(GenerateCommonNameSpace(t), typeNamespace) == 0);
			return returnValue;
		}

		/// <summary>
		/// Generates a type name from an arbitrary Type
		/// </summary>
		/// <param name="type">A Type object</param>
		/// <returns>Generates a type name from an arbitrary Type</returns>
		private static string GenerateCommonTypeName(Type type) {
			string returnValue;
			var fullName = type.FullName;
			returnValue = Encode(fullName);
			return returnValue;
		}

		/// <summary>
		/// Generates a type name from a type in Obdedex.MeasurementFramework.
		/// </summary>
		/// <param name="type"></param>
		/// <returns></returns>
		private static string GenerateKnownAssemblyTypeName(Type type) {
			string returnValue;
			var tmp = new StringBuilder();

			if (type.IsGenericType) {
				GenerateGenericKnownAssemblyTypeName(type, tmp);
			} else {
				var fullName = type.FullName;

				var subName = "";
				if (fullName.Length > NamespaceMMFRoot.Length + 1) {
				  subName = fullName.Substring(
					  0, NamespaceMMFRoot.Length);
				}
				if (string.CompareOrdinal(subName, NamespaceMMFRoot) == 0) {
					tmp.Append(fullName.Substring(subName.Length + 1));
				} else {
					tmp.Append(fullName);
				}
			}
			returnValue = Encode(tmp.ToString());
			return returnValue;
		}

		/// <summary>
		/// Generates type names for generic types in Obdedex.Measurement.Framework
		/// </summary>
		/// <param name="type"></param>
		/// <param name="returnValue"></param>
		private static void GenerateGenericKnownAssemblyTypeName(Type type, StringBuilder returnValue) {
			var genericTypeArguments = type.GetGenericArguments();
			if (genericTypeArguments.Count() != 1) {
				throw new NotSupportedException("Only generic types with one argument are supported.");
			}
			returnValue.Append(type.Namespace);
			returnValue.Append(".");
			returnValue.Append(type.Name.Substring(0, type.Name.Length-2));
			returnValue.Append("-");
			returnValue.Append(TypeName_Of);
			returnValue.Append("-");
			returnValue.Append(genericTypeArguments.First().Namespace);
			returnValue.Append(".");
			returnValue.Append(genericTypeArguments.First().Name);
			var genericTypeName = genericTypeArguments.First().Assembly.GetName().FullName;
			var assemblyName = genericTypeArguments.First().Assembly.GetName().Name;
			if (string.CompareOrdinal(genericTypeName, AssemblyName_Mscorlib) != 0) {
				returnValue.Append("-");
				returnValue.Append(TypeName_In);
				returnValue.Append("-");
				var assemblyInForm = new AssemblyName(assemblyName);
				try
				{
					var tmp = Assembly.Load(assemblyInForm);
						if (tmp != null) { returnValue.Append(assemblyName); };
				} catch (FileNotFoundException) {
					returnValue.Append(genericTypeName);
				}
			}
		}

		/// <summary>
		/// Generates a common namespace from the assembly name of a type.
		/// </summary>
		/// <param name="type">Type</param>
		/// <returns>Namespace.</returns>
		private static string GenerateCommonNameSpace(Type type) {
			var assemblyName = type.Assembly.GetName().Name;
			var returnValue = Encode(assemblyName);
			return returnValue;
		}

		/// <summary>
		/// Encodes an xml node name.
		/// </summary>
		/// <param name="value">Original value</param>
		/// <returns>Encoded value</returns>
		private static string Encode(string value) {
			return XmlConvert.EncodeName(value);
		}

		/// <summary>
		/// Decodes an xml node name.
		/// </summary>
		/// <param name="value">Original value</param>
		/// <returns>Decoded value</returns>
		private static string Decode(string value) {
			return XmlConvert.DecodeName(value);
		}

		/// <summary>
		/// Checks if an names assembly is known in <see cref="StandardAssemblys"/>
		/// </summary>
		/// <param name="type">Type to check</param>
		/// <returns>True if the assembly is known; Otherwise false</returns>
		private bool AssemblyOfTypeIsKnown(Type type) {
			if (_standardAssemblys.Contains(type.Assembly)) {
				return true;
			} else {
				return false;
			}
		}

		/// <summary>
		/// Fills the collection of known standard assemblys in <see cref="StandardAssemblys"/>
		/// </summary>
		private void FillStandardAssemblys() {
			_standardAssemblys = new Collection<Assembly>();
			_standardAssemblys.Add(Assembly.GetAssembly(typeof(MeasurementDevice)));
			_standardAssemblys.Add(Assembly.GetAssembly(typeof(MeasurementItemIdentifierTriple)));
			_standardAssemblys.Add(Assembly.GetAssembly(typeof(ValueBase)));
		}


		private Type TryToGetTypeFromStandardAssemblys(string typeName) {
			return TryToGetTypeFromStandardAssemblys(typeName, null, null);
		}

		private Type TryToGetTypeFromStandardAssemblys(string typeName, string genericTypeName) {
			return TryToGetTypeFromStandardAssemblys(typeName, null, genericTypeName);
		}

		private Type TryToGetTypeFromStandardAssemblys(string typeName, string genericAssemblyName, string genericTypeName) {
			foreach (var assembly in _standardAssemblys) {
				var assemblyFullName = assembly.FullName;
				var assemblyString = GetAssemblyString(typeName, genericTypeName, assemblyFullName, genericAssemblyName);

				//first try
				var tmp = Type.GetType(assemblyString);
				if (tmp != null) {
					return tmp;
				}

				// second try 
				 assemblyString = GetAssemblyString(
					NamespaceMMFRoot + "." + typeName, genericTypeName, assemblyFullName, genericAssemblyName);

				tmp = Type.GetType(assemblyString);
				if (tmp != null) {
					return tmp;
				}
			}

			throw new TypeLoadException(string.Format(
				CultureInfo.InvariantCulture,
				"The type for {0} could not be found in standard assemblies.",
				typeName));
		}


		private static string GetAssemblyString(string typeName, string genericTypeName, string assemblyName,
			string genericAssemblyName) {
			if (string.IsNullOrEmpty(genericTypeName)) {
				return typeName + ", " + assemblyName;
			} else {
				if (!string.IsNullOrEmpty(genericAssemblyName)) {
					return typeName + "[[" + genericTypeName + "," + genericAssemblyName + "]], " + assemblyName;
				} else {
					return typeName + "[[" + genericTypeName + "]], " + assemblyName;
				}
			}
		}

		#endregion
	}
}
