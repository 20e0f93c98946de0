using System;
using TorriBex.Properties;

namespace TorriBex.SmartCard.ContactlessCard
{
    /// <summary>
    /// Holds up to MaxCount (location, length) pairs. The serialized form is always 4 * MaxCount
    /// bytes, each value big-endian.
    /// </summary>
    public class SplitTemplateBlock
    {
        public const int MaxCount = 12;

        // 拆分数组，每次放置12组偏移量和长度数故长度定义为12
        private ushort[] location = new ushort[MaxCount];
        private ushort[] length = new ushort[MaxCount];

        /// <summary>
        /// Initializes a new instance of the <see cref="SplitTemplateBlock"/> class.
        /// </summary>
        public SplitTemplateBlock()
        {
            Count = 0;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SplitTemplateBlock"/> class.
        /// </summary>
        /// <param name="data">The data.</param>
        public SplitTemplateBlock(byte[] data)
        {
            Parse(data);
        }

        // 从拆分容器中取出值个数
        public int Count { get; private set; }

        /// <summary>
        /// Gets the bytes.
        /// </summary>
        public byte[] GetBytes()
        {
            // Slots past Count are left zero. Parse treats a zero location as the end of the list,
            // so the bytes round-trip.
            byte[] data = new byte[4 * MaxCount];
            for (int i = 0; i < Count; i++)
            {
                // Splits a ushort into its high and low bytes. 0x1234 becomes 0x12, 0x34.
                data[i * 4] = (byte)(location[i] / 0x100);
                data[i * 4 + 1] = (byte)(location[i] % 0x100);
                data[i * 4 + 2] = (byte)(length[i] / 0x100);
                data[i * 4 + 3] = (byte)(length[i] % 0x100);
            }
            return data;
        }

        /// <summary>
        /// Parses the specified data.
        /// </summary>
        /// <param name="data">The data.</param>
        public void Parse(byte[] data)
        {
            // Only the full fixed-size block is accepted, never a partial one.
            if (data.Length != MaxCount * 4)
            {
                throw new ArgumentException(Resource.DataBlockByteLengthException, "data");
            }
            Count = 0;
            for (int i = 0; i < MaxCount; i++)
            {
                location[i] = (ushort)(data[i * 4] * 0x100 + data[i * 4 + 1]);
                // A zero location ends the list. Any pairs after it are ignored.
                if (location[i] == 0)
                {
                    break;
                }

                length[i] = (ushort)(data[i * 4 + 2] * 0x100 + data[i * 4 + 3]);
                Count++;
            }
            // Clears any leftover entries from an earlier Parse or Add, so the object is fully
            // reset.
            for (int i = Count; i < MaxCount; i++)
            {
                location[i] = 0;
                length[i] = 0;
            }
        }

        /// <summary>
        /// 在模板中加入值对 最高12组
        /// Adds the specified location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="length">The length.</param>
        /// <exception cref="System.IndexOutOfRangeException"></exception>
        public void Add(ushort location, ushort length)
        {
            // A pair with location 0 is stored here, but after GetBytes and Parse the list would
            // be cut short at that pair.
            if (Count >= MaxCount)
            {
                throw new IndexOutOfRangeException(Resource.SplitTemplateBlockFullException);
            }
            this.location[Count] = location;
            this.length[Count] = length;
            Count++;
        }

        /// <summary>
        /// 从拆分容器中获取偏移量值
        /// Gets the location.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns>偏移量值</returns>
        /// <exception cref="System.IndexOutOfRangeException"></exception>
        public ushort GetLocation(int index)
        {
            // Negative indexes are not checked here. They fail when the array is indexed instead.
            if (index >= Count)
            {
                throw new IndexOutOfRangeException();
            }
            return location[index];
        }

        /// <summary>
        /// 从拆分容器中获取长度值
        /// Gets the length.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns>长度值</returns>
        /// <exception cref="System.IndexOutOfRangeException"></exception>
        public ushort GetLength(int index)
        {
            if (index >= Count)
            {
                throw new IndexOutOfRangeException();
            }
            return length[index];
        }
    }
}
