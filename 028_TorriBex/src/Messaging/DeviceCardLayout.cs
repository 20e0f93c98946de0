/*
 * Data holder tying a card layout id to a card type id, with creation time, optional admin block
 * start and key, site code and optional expiry.
 */
using System;

namespace TorriBex.Messaging
{
	public class DeviceCardLayout
	{

		public Guid CardTypeID {get; set;}

		public Guid CardLayoutID {get; set;}

		public DateTime CreatedOn {get; set;}

		public int? AdminBlockStart {get; set;}

		public byte[] AdminBlockKey {get; set;}

		public string SiteCode {get; set;}

		public DateTime? ExpiresOn {get; set;}


	}

}
