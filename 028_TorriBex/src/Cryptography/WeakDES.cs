namespace TorriBex.Cryptography
{
    using System;
    using System.Security.Cryptography;
    using Org.BouncyCastle.Crypto;
    using Org.BouncyCastle.Crypto.Engines;
    using Org.BouncyCastle.Crypto.Modes;
    using Org.BouncyCastle.Crypto.Parameters;

    /// <summary>
    /// DES that also takes the weak and semi-weak keys the framework's DES refuses. ECB or CBC,
    /// with zero padding or none.
    /// </summary>
    public class WeakDES : SymmetricAlgorithm
    {
        public WeakDES()
        {
            this.BlockSizeValue = 64;
            this.KeySizeValue = 64;
            this.LegalBlockSizesValue = new[] { new KeySizes(64, 64, 0) };
            this.LegalKeySizesValue = new[] { new KeySizes(64, 64, 0) };
            this.ModeValue = CipherMode.CBC;
            this.PaddingValue = PaddingMode.Zeros;
        }

        public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV)
        {
            return new Transform(this.CreateCipher(true, rgbKey, rgbIV), this.Padding);
        }

        public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV)
        {
            return new Transform(this.CreateCipher(false, rgbKey, rgbIV), this.Padding);
        }

        public override void GenerateKey()
        {
            this.KeyValue = new byte[8];
            RandomNumberGenerator.Create().GetBytes(this.KeyValue);
        }

        public override void GenerateIV()
        {
            this.IVValue = new byte[8];
            RandomNumberGenerator.Create().GetBytes(this.IVValue);
        }

        private IBlockCipher CreateCipher(bool forEncryption, byte[] key, byte[] iv)
        {
            if (key == null || key.Length != 8)
                throw new CryptographicException("DES key must be 8 bytes.");
            if (this.Padding != PaddingMode.Zeros && this.Padding != PaddingMode.None)
                throw new CryptographicException("Only zero padding or none is supported.");

            // A plain KeyParameter skips the weak key check of DesParameters.
            ICipherParameters parameters = new KeyParameter(key);
            IBlockCipher cipher = new DesEngine();
            if (this.Mode == CipherMode.CBC)
            {
                cipher = new CbcBlockCipher(cipher);
                parameters = new ParametersWithIV(parameters, iv ?? new byte[8]);
            }
            else if (this.Mode != CipherMode.ECB)
            {
                throw new CryptographicException("Only ECB and CBC are supported.");
            }

            cipher.Init(forEncryption, parameters);
            return cipher;
        }

        private sealed class Transform : ICryptoTransform
        {
            private readonly IBlockCipher cipher;
            private readonly PaddingMode padding;

            public Transform(IBlockCipher cipher, PaddingMode padding)
            {
                this.cipher = cipher;
                this.padding = padding;
            }

            public int InputBlockSize { get { return 8; } }
            public int OutputBlockSize { get { return 8; } }
            public bool CanTransformMultipleBlocks { get { return true; } }
            public bool CanReuseTransform { get { return false; } }

            public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset)
            {
                for (int i = 0; i < inputCount; i += 8)
                {
                    cipher.ProcessBlock(inputBuffer, inputOffset + i, outputBuffer, outputOffset + i);
                }

                return inputCount;
            }

            public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount)
            {
                int length = (inputCount + 7) / 8 * 8;
                if (length != inputCount && padding == PaddingMode.None)
                    throw new CryptographicException("Input is not a multiple of the block size.");

                byte[] block = new byte[length];
                Array.Copy(inputBuffer, inputOffset, block, 0, inputCount);
                byte[] output = new byte[length];
                TransformBlock(block, 0, length, output, 0);
                return output;
            }

            public void Dispose()
            {
            }
        }
    }
}
