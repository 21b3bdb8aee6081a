using System;
using System.Linq;
using System.IO;
using Obdedex.MeasurementFramework;
using Obdedex.MeasurementFramework.Session;

namespace Obdedex.MeasurementFramework {
	/// <summary>
	/// Opens a session using the command line arguments
	/// </summary>
	/// <remarks>
	/// Not used anyl longer by AG.
	/// </remarks>
	[Obsolete("Not used anyl longer by AG.")]
	public class CommandLineOpener {
		private readonly string[] _args;

		public CommandLineOpener(string[] args) {
			_args = args;
		}

		public MeasurementSession GetSession() {
			if (CalledWithFileName(_args)) {
				return OpenSession(_args);
			} else {
				return new MeasurementSession(new MeasurementCollection(), "New");
			}
		}

		private static bool CalledWithFileName(string[] args) {
			// check count
			if (args.Count() != 2) {
				return false;
			}
			// check file
			if (!File.Exists(GetFilename(args))) {
				return false;
			}
			return true;
		}

		private static string GetFilename(string[] args) {
			return args[1];
		}

		private static MeasurementSession OpenSession(string[] args) {
			return MeasurementSession.Open(GetFilename(args));
		}
	}
}
