using System;
using System.Collections;

namespace Obdedex.MeasurementFramework.Settings {
	public class SettingsIdentifier : IEqualityComparer {
		private string _identifier;
		private Guid _id;

		/// <summary>
		///  Gets <seealso cref="Settings.SettingsIdentifier"/> object identifier.
		/// </summary>
		public Guid Id {
			get { return _id; }
		}
		/// <summary>
		///  Gets <seealso cref="Settings.SettingsIdentifier"/> object identifier.
		/// </summary>
		public string Identifier {
			get { return _identifier; }
		}

		/// <summary>
		///  Constructor of <seealso cref="SettingsIdentifier"/>.
		/// </summary>
		/// <param name="identifier">Identifer of setting</param>
		/// <param name="id">Unique id of setting</param>
		/// <remarks>
		///		<para> Contains a string identifier and a numerical id.</para>
		/// </remarks>
		public SettingsIdentifier(string identifier, Guid id) {
			if (string.IsNullOrEmpty(identifier)) {
				throw new ArgumentNullException("identifier");
			}
			if (Guid.Empty == id) {
				throw new ArgumentNullException("id");
			}
			_identifier = identifier;
			_id = id;
		}

		/// <summary>
		/// Equals method of SettingsIdentifier.
		/// </summary>
		public bool Equals(object x, object y) {
			if (x == null && y == null) {
				return true;
			} else if (x == null || y == null) {
				return false;
			}

			// static type checking
			if (x.GetType() != typeof(SettingsIdentifier)) {
				throw new ArgumentException("Wrong type",
				  "x");
			} else if (y.GetType() != typeof(SettingsIdentifier)) {
				throw new ArgumentException("Wrong type", "y");
			} else {
				SettingsIdentifier cx =
				  (SettingsIdentifier)x;
				SettingsIdentifier cy =
				  (SettingsIdentifier)y;

				if (cx.Id.Equals(cy.Id) &
				  string.CompareOrdinal(cx.Identifier,
				  cy.Identifier) == 0) {
					return true;
				} else {
					return false;
				}
			}
		}

		/// <summary>
		/// GetHashCode method of SettingsIdentifier object.
		/// </summary>
		public int GetHashCode(object obj) {
			if (obj == null) {
				throw new ArgumentNullException(
				  "obj");
			} else if (obj.GetType() !=
			  typeof(SettingsIdentifier)) {
				throw new ArgumentException("Wrong type",
				  "obj");
			} else {
				SettingsIdentifier c =
				  (SettingsIdentifier)obj;

				return c.Id.GetHashCode() ^
				  c.Identifier.GetHashCode();
			}
		}
		/// <summary>
		/// Equal by name and id, as Equals(x, y) compares, so that collections keyed by an
		/// identifier find a setting through an equal one.
		/// </summary>
		public override bool Equals(object obj) {
			return obj is SettingsIdentifier && Equals(this, obj);
		}
		public override int GetHashCode() {
			return GetHashCode(this);
		}
	}
	
}
