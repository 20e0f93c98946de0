/*
 * Data holder for a card type's id, name, size and block size, with no checks on set.
 */
using System;

namespace TorriBex.Messaging
{
	public class DeviceCardType
	{

        public Guid CardTypeId { get; set; }

        public string Name { get; set; }

        public int Size { get; set; }

        public int BlockSize { get; set; }

	}

}
