namespace TorriBex.Cryptography {
public class SlowCRC : CRC
{
    /// <summary>
    /// Initializes a new instance of the CRC class with the default key.
    /// </summary>
    public SlowCRC()
    {

    }

    /// <summary>
    /// Initializes a new instance of the CRC class with a key.
    /// </summary>
    public SlowCRC(ulong key) : base(key)
    {

    }

    public override void PutByte(byte dataByte)
    {
        byte mask = 0x80;
        for (int i = 0; i < 8; i++)
        {
            PutBit((dataByte & mask) != 0);
            mask >>= 1;
        }
    }

    private void PutBit(bool bit)
    {
        bool carry = (Register & 0x8000000000000000) != 0;
        Register <<= 1;
        Register ^= bit ? (ulong)1 : (ulong)0;

        if (carry)
        {
            // divided by the CRC polynom
            Register ^= Key;
        }
    }
}}
