using System;

namespace Evsator.Application.Framework {
    public interface ILenelDESFireOptions {
        /// <summary>
        /// DES fire token can be used on all LENEL systems, normal operation
        /// </summary>
        Byte[] MasterKey { get; }
        Byte[] SegmentOne { get; set; }
        Byte[] SegmentTwo { get; set; }
        Byte[] SegmentThree { get; set; }
    }
}
