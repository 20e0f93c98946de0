/*
 * Keypad configuration type built on ConfiguredDevice whose HasClearKey and HasNumbersOnly
 * properties throw an Exception on both get and set, so any read or write of either raises it.
 */
using System;
using System.Reflection;

namespace Evsator.Application.Framework
{
	[Obfuscation(Exclude = true)]
	internal class KeypadConfiguration : ConfiguredDevice, IKeypadConfiguration
	{
		#region IKeypadConfiguration Members

		public bool HasClearKey
		{
			get
			{
				throw new Exception("The method or operation is not implemented.");
			}
			set
			{
				throw new Exception("The method or operation is not implemented.");
			}
		}

		public bool HasNumbersOnly
		{
			get
			{
				throw new Exception("The method or operation is not implemented.");
			}
			set
			{
				throw new Exception("The method or operation is not implemented.");
			}
		}

        #endregion
    }
}
