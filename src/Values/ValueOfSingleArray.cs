using System;
using System.Linq;
using Obdedex.MeasurementFramework;
using Obdedex.MeasurementFramework.Common;
using Obdedex.MeasurementFramework.Formats;
using Obdedex.MeasurementFramework.Units;

namespace Obdedex.MeasurementFramework.Values {
	/// <summary>
	/// Values of NumericVector
	/// </summary>
	[Obsolete("If you want to make a wave use ValueOfWave.")]
	public class ValueOfSingleArray : ValueWithPrecisionAndUnit<float[]> {
		/// <summary>
		/// The Type of the <see cref="Format"/> that is used to format the measurement value.
		/// </summary>
		/// <returns>A type that has to be derived from <see cref="FormatBase"/></returns>
		public override Type FormatType {
			get {
				return typeof(FormatForValueOfNumeric);
			}
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="data">Values of SingleArray</param>
		/// <param name="significantDigits">Significant digits</param>
		/// <param name="unit">Valid AtomUnit</param>
		/// <remarks></remarks>
		public ValueOfSingleArray(float[] data, int significantDigits, AtomUnit unit) :
			base(data, significantDigits, unit) {
		}

		/// <summary>
		/// Constructor without a value
		/// </summary>
		/// <param name="significantDigits">Significant digits</param>
		/// <param name="unit">Valid <see cref="AtomUnit"/></param>
		/// <remarks>Used for creating format strings for controls. Sets <see cref="ValueBase.IsNull"/> to true;</remarks>
		public ValueOfSingleArray(int significantDigits, AtomUnit unit) :
			base(significantDigits, unit) {
		}

		/// <summary>
		/// Constructor for deserialization
		/// </summary>
		public ValueOfSingleArray() {
		}

		protected override ValueBase CreateInstanceCore() {
			return new ValueOfSingleArray();
		}
	}
}
