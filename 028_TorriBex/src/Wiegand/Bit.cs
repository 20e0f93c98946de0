namespace TorriBex.Wiegand
{
    /// <summary>
    /// Bit has exactly two instances, One and Zero, so code may compare bits by reference; the
    /// private constructor keeps it that way.
    /// </summary>
    public class Bit
    {
        private static readonly Bit OneBit = new Bit(true);

        private static readonly Bit ZeroBit = new Bit(false);

        private bool value;

        private Bit(bool value)
        {
            this.value = value;
        }

        public static Bit One
        {
            get { return OneBit; }
        }

        public static Bit Zero
        {
            get { return ZeroBit; }
        }

        public static implicit operator int(Bit item)
        {
            return (item.value == false) ? 0 : 1;
        }

        public static implicit operator bool(Bit item)
        {
            return item.value;
        }

        public static implicit operator Bit(int item)
        {
            // Only the lowest bit of the integer counts, so 2 converts to Zero and 3 to One.
            return ((item & 1) != 1) ? Bit.Zero : Bit.One;
        }

        public static implicit operator Bit(bool item)
        {
            return (item == false) ? Bit.Zero : Bit.One;
        }

        public override string ToString()
        {
            return (this.value == false) ? "0" : "1";
        }

        public static Bit operator &(Bit lhs, Bit rhs)
        {
            return (lhs.value == true && rhs.value == true) ? Bit.One : Bit.Zero;
        }

        public static Bit operator |(Bit lhs, Bit rhs)
        {
            return (lhs.value == false && rhs.value == false) ? Bit.Zero : Bit.One;
        }

        public static Bit operator ^(Bit lhs, Bit rhs)
        {
            return (lhs.value == rhs.value) ? Bit.Zero : Bit.One;
        }

        public static Bit operator ~(Bit lhs)
        {
            // Returns a shared instance rather than a new one, so reference comparisons against
            // One and Zero stay valid.
            return (lhs.value == true) ? Bit.Zero : Bit.One;
        }
    }
}
