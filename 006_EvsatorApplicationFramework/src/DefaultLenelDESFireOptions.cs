/*
 * Holds three card key segments and joins them into one master key. Each segment setter normalises
 * input to either an empty array or exactly 8 bytes. MasterKey concatenates the segments in order
 * and stops at the first empty one, so the key is 0, 8, 16 or 24 bytes.
 */
using System;
using System.IO;

namespace Evsator.Application.Framework
{
    public class DefaultLenelDESFireOptions : ILenelDESFireOptions
    {
        public DefaultLenelDESFireOptions()
        {
            _SegmentOne = _SegmentThree = _SegmentTwo = _ZeroBytes;
        }

        /// <summary>
        /// Going through the setters copies each non-empty segment of options into a new 8-byte
        /// array; null options gives three empty segments.
        /// </summary>
        public DefaultLenelDESFireOptions(ILenelDESFireOptions options)
        {
            if (options == null)
            {
                _SegmentOne = _SegmentThree = _SegmentTwo = _ZeroBytes;
            }
            else
            {
                this.SegmentOne = options.SegmentOne;
                this.SegmentTwo = options.SegmentTwo;
                this.SegmentThree = options.SegmentThree;
            }
        }

        /// <summary>
        /// Segments of 8, 8 and 0 bytes give a 16-byte key; if only SegmentTwo were empty,
        /// SegmentThree would be skipped and the key would be 8 bytes.
        /// </summary>
        public byte[] MasterKey
        {
            get
            {
                using (MemoryStream keyStream = new MemoryStream())
                {
                    if (_SegmentOne.Length == 8)
                    {
                        keyStream.Write(this._SegmentOne, 0, this._SegmentOne.Length);
                        if (_SegmentTwo.Length == 8)
                        {
                            keyStream.Write(this._SegmentTwo, 0, this._SegmentTwo.Length);
                            if (_SegmentThree.Length == 8)
                            {
                                keyStream.Write(this._SegmentThree, 0, this._SegmentThree.Length);
                            }
                        }
                    }
                    return keyStream.ToArray();
                }
            }
        }

        /// <summary>
        /// Shared zero-length array standing for an unset segment; the length checks in the setters
        /// and MasterKey rely on it.
        /// </summary>
        static readonly byte[] _ZeroBytes = new byte[0];

        byte[] _SegmentOne;
        public byte[] SegmentOne
        {
            get { return _SegmentOne; }
            // Null becomes the empty array; non-empty input is copied into a new 8-byte array,
            // truncated or zero-padded, so {1,2,3} is stored as {1,2,3,0,0,0,0,0}. The getter
            // returns the stored array itself. The other two segments behave identically.
            set
            {
                _SegmentOne = value ?? _ZeroBytes;
                if (_SegmentOne.Length != 0)
                {
                    byte[] newBa = new byte[8];
                    Array.Copy(_SegmentOne, newBa, Math.Min(8, _SegmentOne.Length));
                    _SegmentOne = newBa;
                }
            }
        }

        byte[] _SegmentTwo;
        public byte[] SegmentTwo
        {
            get { return _SegmentTwo; }
            set
            {
                _SegmentTwo = value ?? _ZeroBytes;
                if (_SegmentTwo.Length != 0)
                {
                    byte[] newBa = new byte[8];
                    Array.Copy(_SegmentTwo, newBa, Math.Min(8, _SegmentTwo.Length));
                    _SegmentTwo = newBa;
                }
            }
        }

        byte[] _SegmentThree;
        public byte[] SegmentThree
        {
            get { return _SegmentThree; }
            set
            {
                _SegmentThree = value ?? _ZeroBytes;
                if (_SegmentThree.Length != 0)
                {
                    byte[] newBa = new byte[8];
                    Array.Copy(_SegmentThree, newBa, Math.Min(8, _SegmentThree.Length));
                    _SegmentThree = newBa;
                }
            }
        }
    }
}
