using System.Threading;
using System.IO;
using log4net;
using System;

namespace Evsator.Application.Framework {
	/// <summary>
	/// Static class for handling ephemeral issues retrying file actions that'll often
	/// fail the first time if another process is accessing the same file.
	/// </summary>
	public static class ResilientIO {
		/// <summary>
		/// Work to retry; whatever it returns is passed back to the caller.
		/// </summary>
		public delegate object IOWork();

		/// <summary>
		/// Attempts the specified work item, waiting 50 milliseconds between retries upon an <see cref="IOException"/> for
		/// up to 10 attempts.
		/// </summary>
		/// <param name="work">Work to attempt per retry.</param>
		/// <returns>The result of the work item.</returns>
		public static object PerformWork( IOWork work ) {
			object result = null;
			Exception outer = null;
			try {
				int count = 0;
				do {
					outer = null;
					try {
						result = work();
					}
					catch ( IOException e ) {
						outer = e;
						Thread.Sleep( 50 );
					}
				} while ( ++count < 10 && outer != null );
			}
			catch ( Exception e ) {
				outer = e;
			}

			if ( outer != null ) {
				LogManager.GetLogger( typeof( ResilientIO ) ).ErrorFormat( "Error during I/O retry: {0}, stack: {1}", outer.Message, outer.StackTrace );
				// Throwing the caught object again resets its stack trace; the original trace is
				// kept only in the log line.
				throw outer;
			}

			return result;
		}
	}
}
