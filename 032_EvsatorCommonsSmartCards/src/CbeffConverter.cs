using System;
using Evsator.Application.Framework;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     A data converter for CBEFF records.
	/// </summary>
	/// <seealso cref="IDataConverter" />
	/// <seealso cref="Cbeff" />
	internal class CbeffConverter : IDataConverter
	{
		/// <summary>
		/// Any CBEFF parse failure becomes null, so callers must treat null as "no record".
		/// </summary>
		public object Convert( byte[] data )
		{
			try
			{
				return new Cbeff( data );
			}
			catch ( Exception )
			{
				return null;
			}
		}
	}
}
