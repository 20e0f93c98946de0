using System;

namespace EnrollListener
{
	#region Rijndael class

	/// <summary>
	/// Rijndael cryptography class
	/// </summary>
	public class CRijndael
	{
		#region Member constants

		//Member constants 
		private int m_Nk;
		private int m_Nb;
		private int m_Nr;

		private int[] m_lOnBits = { 1, 3, 7, 15, 31, 63, 127, 255,
			511, 1023, 2047, 4095, 8191, 16383, 32767,65535, 131071, 262143, 
			524287, 1048575, 2097151,4194303,8388607, 16777215, 33554431, 
			67108863, 134217727, 268435455,536870911, 1073741823, 2147483647};
	
		private int[] m_l2Power = { 1, 2, 4, 8, 16, 32, 64, 128, 256,
			512, 1024, 2048, 4096, 8192,16384, 32768, 65536, 131072, 262144,
			524288, 1048576, 2097152,4194304, 8388608, 16777216, 33554432, 
			67108864, 134217728,268435456, 536870912, 1073741824};
	
		private int[] m_bytOnBits = { 1, 3, 7, 15, 31, 63, 127, 255 };
		private int[] m_byt2Power = { 1, 2, 4, 8, 16, 32, 64, 128, 256 };

		private static byte[] m_InCo = {0xB, 0xD, 0x9, 0xE};
		#endregion

		#region Member variables
		//Member variables
		private byte[] m_fbsub = new byte[256];
		private byte[] m_rbsub = new byte[256];
		private byte[] m_ptab = new byte[256];
		private byte[] m_ltab = new byte[256];
		private int[]  m_ftable = new int[256];
		private int[]  m_rtable = new int[256];
		private int[]  m_rco = new int[30];
	

		//Key info
		private byte[]	m_fi=new byte[24],m_ri=new byte[24];
		private int[]	m_fkey =new int[120],m_rkey =new int[120];

		#endregion

		#region Private methods

		#region Shift/Rotate functions	

		/// <summary>
		/// Shift a left by n bits
		/// </summary>
		private int LShift(int lValue, int iShiftBits)
		{
			int LShift = 0;

			if(iShiftBits == 0)
			{
				LShift = lValue;
				return LShift;
			}
			else
				if(iShiftBits == 31)
			{
				if((lValue & 1) != 0)
				{
					LShift = unchecked((int)0x80000000L);
				}
				else
				{
					LShift = 0;
				}
				return LShift;
			}
			else
				if((iShiftBits < 0) || (iShiftBits > 31))
			{
				throw new Exception("6");
			}

			if((lValue & m_l2Power[(31 - iShiftBits)]) != 0)
			{
				LShift = (((lValue & m_lOnBits[(31 - (iShiftBits + 1))])) * m_l2Power[iShiftBits]) | unchecked((int)0x80000000);
			}
			else
			{
				LShift = ((lValue & m_lOnBits[(31 - iShiftBits)]) * m_l2Power[iShiftBits]);
			}

		
			return LShift;
		}

		/// <summary>
		/// Shift a right by n bits
		/// </summary>
		private int RShift(int lValue, int iShiftBits)
		{
			int RShift = 0;

			if(iShiftBits == 0)
			{
				RShift = lValue;
				return RShift;
			}
			else
				if(iShiftBits == 31)
			{
				if((lValue & unchecked((int)0x80000000)) != 0)
				{
					RShift = 1;
				}
				else
				{
					RShift = 0;
				}
				return RShift;
			}
			else
				if((iShiftBits < 0) || (iShiftBits > 31))
			{
				throw new Exception("6");
			}
	
			RShift = (int)((lValue & 0x7FFFFFFE) / m_l2Power[iShiftBits]);

			if((lValue & unchecked((int)0x80000000)) != 0)
			{
				RShift = (int)((RShift) | (0x40000000 / m_l2Power[iShiftBits - 1]));
			}
		
			return RShift;
		}

		/// <summary>
		/// Shift a left by n bits
		/// </summary>
		private byte LShiftByte(byte bytValue, byte bytShiftBits)
		{
			byte LShiftByte = 0;
		
			if(bytShiftBits == 0)
			{
				LShiftByte = bytValue;
				return LShiftByte;
			}
			else
				if(bytShiftBits == 7)
			{
				if((bytValue & 1) != 0)
				{
					LShiftByte = 0x80;
				}
				else
				{
					LShiftByte = 0;
				}
				return LShiftByte;
			}
			else
				if((bytShiftBits < 0) || (bytShiftBits > 7))
			{
				throw new Exception("6");
			}
	
			return (byte)(((bytValue & m_bytOnBits[(7 - bytShiftBits)]) * 
				m_byt2Power[bytShiftBits]));
		}
		/// <summary>
		/// Shift a right by n bits
		/// </summary>
		private byte RShiftByte(byte bytValue, byte bytShiftBits)
		{
			byte RShiftByte = 0;
		
			if(bytShiftBits == 0)
			{
				RShiftByte = bytValue;
				return RShiftByte;
			}
			else
				if(bytShiftBits == 7)
			{
				if((bytValue & 0x80) != 0)
				{
					RShiftByte = 1;
				}
				else
				{
					RShiftByte = 0;
				}
				return RShiftByte;
			}
			else
				if((bytShiftBits < 0) || (bytShiftBits > 7))
			{
				throw new Exception("6");
			}
	
			return (byte)((bytValue / m_byt2Power[(int)bytShiftBits]));
		}

		/// <summary>
		/// Rotate a left by n bits
		/// </summary>
		private int RotateLeft(int lValue, int iShiftBits)
		{
			int RotateLeft = 0;
			RotateLeft = LShift(lValue, iShiftBits) | 
				RShift(lValue, (32 - iShiftBits));
	
			return RotateLeft;
		}

		/// <summary>
		/// Rotate a left by n bits
		/// </summary>
		private byte RotateLeftByte(byte bytValue, byte bytShiftBits)
		{
			byte RotateLeftByte = 0;
			RotateLeftByte = (byte)(LShiftByte(bytValue, bytShiftBits) | 
				RShiftByte(bytValue, (byte)(8 - bytShiftBits)));

			return RotateLeftByte;
		}

		#endregion

		#region Packing functions

		/// <summary>
		/// Pack a byte array into an int array
		/// </summary>
		private int Pack(byte[] b)
		{
			//Pack bytes into a 32-bit Word
			int Pack = 0;

			int j = 0;
			int i;

			for(i = 0; i <= 3; i++)
			{
				j = b[i];
				Pack = (int)((Pack) | LShift(j, i * 8));
			}
		
			return Pack;
		}

		/// <summary>
		/// Pack a byte array into a int array
		/// </summary>
		private int PackFrom(byte[] b, int k)
		{
			int PackFrom = 0;
			int j = 0;
			int i;

			for(i = 0; i <= 3; i++)
			{
				j = b[i + k];
				PackFrom = (int)((PackFrom) | LShift(j, i * 8));
			}
		
			return PackFrom;
		}

		/// <summary>
		/// Unpack an int into a byte
		/// </summary>
		private void Unpack(int a, ref byte[] b)
		{
			//Unpack bytes from a word
			b[0] = (byte)((a) & m_lOnBits[7]);
			b[1] = (byte)(RShift(a, 8) & m_lOnBits[7]);   
			b[2] = (byte)(RShift(a, 16) & m_lOnBits[7]);    
			b[3] = (byte)(RShift(a, 24) & m_lOnBits[7]);
		}

		/// <summary>
		/// Unpack an int into a byte array
		/// </summary>
		private void UnpackFrom(int a, ref byte[] b, int k)
		{
			//Unpack bytes from a int
			b[k] = (byte)((a) & m_lOnBits[7]);
			b[1 + k] = (byte)(RShift(a, 8) & m_lOnBits[7]);   
			b[2 + k] = (byte)(RShift(a, 16) & m_lOnBits[7]);    
			b[3 + k] = (byte)(RShift(a, 24) & m_lOnBits[7]);
		}

		#endregion

		#region Finite field functions

		/// <summary>
		/// (See page 10 of the NIST Rijndael submission)
		/// </summary>
		private byte xtime(byte a)
		{
			byte xtime = 0;

			byte b;

			if((a & 0x80) != 0)
			{
				b = 0x1B;
			}
			else
			{
				b = 0;
			}
			a = (byte)(LShiftByte(a, (byte)1));
			a ^= b;
		
			xtime = (byte)(a);
		
			return xtime;
		}

		/// <summary>
		/// (See page 8 of the NIST Rijndael submission)
		/// </summary>
		private byte bmul(byte x, byte y)
		{
			byte bmul = 0;

			//multiplies two bytes in GF(2**8) using logarithms 
			if((x != 0) && (y != 0)) 
			{
				bmul = m_ptab[(int)((m_ltab[x] + m_ltab[y]) % 255)];
			}
			else
			{
				bmul = 0;
			}
			
			return bmul;
		}

		/// <summary>
		/// Sub Bytes transformation
		/// </summary>
		private int SubByte(int a)
		{
			int SubByte = 0;
			byte[] b = new byte[4];

			Unpack(a,ref b);
			b[0] = m_fbsub[b[0]];
			b[1] = m_fbsub[b[1]];
			b[2] = m_fbsub[b[2]];
			b[3] = m_fbsub[b[3]];
			SubByte = Pack(b);
			return SubByte;
		}

		
		/// <summary>
		/// Mixing the columns of the state matrix
		/// </summary>
		private int product(int x, int y)
		{
			int product = 0;

			byte[] xb = new byte[4];
			byte[] yb = new byte[4];

			Unpack(x,ref xb);
			Unpack(y,ref yb);
			product = (bmul(xb[0], yb[0]) ^ bmul(xb[1], yb[1]) ^ 
				bmul(xb[2], yb[2]) ^ bmul(xb[3], yb[3]));

			return product;
		}

		private int InvMixCol(int x)
		{
			byte[] b = new byte[4];
			int y, m;

			m = Pack(m_InCo);
			b[3] = (byte)(product(m, x));
			m = RotateLeft(m, 24);
			b[2] = (byte)(product(m, x));
			m = RotateLeft(m, 24);
			b[1] = (byte)(product(m, x));
			m = RotateLeft(m, 24);
			b[0] = (byte)(product(m, x));		
			y = Pack(b);
			return y;
		}
		
		private byte ByteSub(byte x)
		{
			byte y = m_ptab[255 - m_ltab[x]]; //multiplicative inverse 

			x = y;
			x = RotateLeftByte(x, 1);
			y = (byte)(y ^ x);
			x = RotateLeftByte(x, 1);
			y = (byte)(y ^ x);
			x = RotateLeftByte(x, 1);
			y = (byte)(y ^ x);
			x = RotateLeftByte(x, 1);
			y = (byte)(y ^ x);
			y = (byte)(y ^ 0x63);
		
			return y;
		}

		#endregion

		#endregion

		#region Generate Tables functions

		/// <summary>
		/// Generate tables
		/// </summary>
		public void gentables()
		{
			byte y = 0;
			byte[] b = new byte[4];
			byte c = 0;

			//generate logs and anti-logs
			m_ltab[0] = 0;
			m_ptab[0] = 1;
			m_ltab[1] = 0;
			m_ptab[1] = 3;
			m_ltab[3] = 1;

			int i;
		
			for(i = 2; i <= 255; i++)
			{
				m_ptab[i] = (byte)(m_ptab[i - 1] ^ xtime(m_ptab[i - 1]));
				m_ltab[m_ptab[i]] = (byte)(i);
			}
			//affine transform:- use cyclic rotates for speed
			m_fbsub[0] = 0x63;
		
			m_rbsub[0x63] = 0;

			for(i = 1; i <= 255; i++)
			{
				c = (byte)(i);
				y = ByteSub(c);
				m_fbsub[i] = y;
				m_rbsub[y] = (byte)i;
			}
		
			y = 1;
		
			for(i = 0; i <= 29; i++)
			{
				m_rco[i] = y;
				y = xtime(y);
			}
			//calc forward, reverse tables
			for(i = 0; i <= 255; i++)
			{
				y = m_fbsub[i];
				b[3] = (byte)(y ^ xtime(y));
				b[2] = y;
				b[1] = y;
				b[0] = xtime(y);
				m_ftable[i] = Pack(b);

				y = m_rbsub[i];
				b[3] = bmul(m_InCo[0], y);
				b[2] = bmul(m_InCo[1], y);
				b[1] = bmul(m_InCo[2], y);
				b[0] = bmul(m_InCo[3], y);
				m_rtable[i] = Pack(b);
			}
		}
		#endregion

		#region Key Schedule Functions

		/// <summary>
		/// Generate the key schedule
		/// </summary>
		public void gkey(int nb, int nk, byte[] Key)
		{
			int i = 0;
			int j = 0;
			int k = 0;
			int m = 0;
			int N = 0;
			int[] C1 = new int[8];
			int[] C2 = new int[8];
			int[] C3 = new int[8];

			m_Nb = nb;
			m_Nk = nk;

			//Nr=6+max(nb,nk)
			if (m_Nb >= m_Nk)
			{
				m_Nr = 6 + m_Nb;
			}
			else
			{
				m_Nr = 6 + m_Nk;
			}

			if(m_Nb < 8)
			{
				C1[0] = 1;C2[0] = 2;C3[0] = 3;
			}
			else
			{
				C1[0] = 1;C2[0] = 3;C3[0] = 4;			
			}
		
			for(j = 0; j <= nb - 1; j++)
			{
				m = (int)(j * 3);
				m_fi[m] = (byte)((j + C1[0]) % nb);
				m_fi[m + 1] = (byte)((j + C2[0]) % nb);
				m_fi[m + 2] = (byte)((j + C3[0]) % nb);
				m_ri[m] = (byte)((nb + j - C1[0]) % nb);
				m_ri[m + 1] = (byte)((nb + j - C2[0]) % nb);
				m_ri[m + 2] = (byte)((nb + j - C3[0]) % nb);
			}
			N = m_Nb*(m_Nr + 1);

			for(i = 0; i <= m_Nk - 1; i++)
			{
				j = i*4;
				C1[i] = PackFrom(Key, j);
			}

			for(i = 0; i <= m_Nk - 1; i++)
			{
				m_fkey[i] = C1[i];
			}
		
			j = m_Nk;

			while(j < N)
			{
				m_fkey[j] = m_fkey[j - m_Nk] ^ SubByte(RotateLeft(m_fkey[j - 1], 24)) ^ 
					m_rco[k];

				if(m_Nk <= 6)
				{
					for(i = 1; (i < m_Nk) && ((i + j) < N); i++)
					{
						m_fkey[i + j] = m_fkey[i + j - m_Nk] ^ m_fkey[i + j - 1];
					}
				}
				else
				{
					for(i = 1; (i < 4) && ((i + j) < N); i++)
					{
						m_fkey[i + j] = m_fkey[i + j - m_Nk] ^ m_fkey[i + j - 1];
					}

					if((j + 4) < N)
					{
						m_fkey[j + 4] = m_fkey[j + 4 - m_Nk] ^ SubByte(m_fkey[j + 3]);
					}
				
					for(i = 5; (i < m_Nk) && ((i + j) < N); i++)
					{
						m_fkey[i + j] = m_fkey[i + j - m_Nk] ^ m_fkey[i + j - 1];
					}
				}
				j = j + m_Nk;
				k++;
			}

			for(j = 0; j <= m_Nb - 1; j++)
			{
				m_rkey[j + N - nb] = m_fkey[j];
			}
	
			for(i = m_Nb; i < N - m_Nb; i = i + m_Nb)
			{
				k = N - m_Nb - i;
				for(j = 0; j <= m_Nb - 1; j++)
				{
					m_rkey[k + j] = InvMixCol(m_fkey[i + j]);
				}
			}
		
			for(j = N - m_Nb; j < N; j++)
			{
				m_rkey[ j - N + m_Nb] = m_fkey[j];
			}
		}

		private void Encrypt(ref byte[] buff)
		{
			int i=0, j=0, k=0, m=0;
			int[]	b=new int[8];
			int[]	s1=new int[8];

			for(i=0;i<=m_Nb-1;i++)
			{
				j=(int)(i*4);
				s1[i]=PackFrom(buff,j);
				s1[i]=(s1[i]^m_fkey[i]);
			}
	
			m=m_Nb; 
			int[] s = s1; 
			int[] t = b;
			int[] p, q;

			for(k=1;k<=m_Nr-1;k++)
			{
				for(i=0;i<=m_Nb-1;i++)
				{
					j=(i*3);
					t[i]=(int)(m_fkey[m]^m_ftable[s[i]&m_lOnBits[7]]^
						(RotateLeft(m_ftable[RShift((s[m_fi[j]]),8)&
						m_lOnBits[7]],8))^
						(RotateLeft(m_ftable[RShift((s[m_fi[j+1]]),16)&
						m_lOnBits[7]],16))^
						(RotateLeft(m_ftable[RShift((s[m_fi[j+2]]),24)&
						m_lOnBits[7]],24)));
					m++;
				}
				p = s; 
				q = t;
				s = q; 
				t = p;
			}

			for(i=0;i<=m_Nb-1;i++)
			{
				j=(int)(i*3);
				t[i]=(int)(m_fkey[m]^m_fbsub[s[i]&m_lOnBits[7]]^
					RotateLeft(m_fbsub[RShift((s[m_fi[j]]),8)&m_lOnBits[7]],8)^
					RotateLeft(m_fbsub[RShift((s[m_fi[j+1]]),16)&m_lOnBits[7]],16)^
					RotateLeft(m_fbsub[RShift((s[m_fi[j+2]]),24)&m_lOnBits[7]],24));
				m++;
			}
	
			for(j=0;j<=m_Nb-1;j++)
			{
				k=(int)(j*4);
				UnpackFrom(t[j],ref buff,k);
				s[j]=0;
				t[j]=0;
			}
		}

		private void Decrypt(ref byte[] buff)
		{
			int i=0, j=0, k=0, m=0;
			int[]	b=new int[8];
			int[]	s1=new int[8];

			for(i=0;i<=m_Nb-1;i++)
			{
				j=(int)(i*4);
				s1[i]=PackFrom(buff,j);
				s1[i]=(s1[i]^m_rkey[i]);
			}
	
			m=m_Nb;
			int[] s = s1; 
			int[] t = b;
			int[] p, q;

			for(k=1;k<=m_Nr-1;k++)
			{
				for(i=0;i<=m_Nb-1;i++)
				{
					j=(int)(i*3);
					t[i]=(int)(m_rkey[m]^m_rtable[s[i]&m_lOnBits[7]]^
						(RotateLeft(m_rtable[RShift((s[m_ri[j]]),8)&
						m_lOnBits[7]],8))^
						(RotateLeft(m_rtable[RShift((s[m_ri[j+1]]),16)&
						m_lOnBits[7]],16))^
						(RotateLeft(m_rtable[RShift((s[m_ri[j+2]]),24)&
						m_lOnBits[7]],24)));
					m++;
				}
				p = s; 
				q = t;
				s = q; 
				t = p;
			}

			for(i=0;i<=m_Nb-1;i++)
			{
				j=(int)(i*3);
				t[i]=(int)(m_rkey[m]^m_rbsub[s[i]&m_lOnBits[7]]^
					(RotateLeft(m_rbsub[RShift((s[m_ri[j]]),8)&m_lOnBits[7]],8))^
					(RotateLeft(m_rbsub[RShift((s[m_ri[j+1]]),16)&m_lOnBits[7]],16))^
					(RotateLeft(m_rbsub[RShift((s[m_ri[j+2]]),24)&m_lOnBits[7]],24)));
				m++;
			}
	
			for(j=0;j<=m_Nb-1;j++)
			{
				k=(int)(j*4);
				UnpackFrom(t[j],ref buff,k);
				s[j]=0;
				t[j]=0;
			}
		}

		/// <summary>
		/// The data are first decrypted.
		/// The 1st 4 bytes, are converted in Int32 in order to decide the length of the meaningfull data. 
		/// Only the meaningfull data are returned to complete the transaction
		/// The rest of the encrypted bytes except the 1st 4 bytes (which is the length of the packet)
		/// are reserved for padding. Padding are zeros to fill the mod 32 length.
		/// </summary>
		/// <param name="bByteIn">Data to be decrypted</param>
		/// <returns>Decrypted data (non padded ones)</returns>
		public byte[] DecryptData(byte[] bByteIn)
		{
			byte[] bByTemp1=new byte[32];
			int i32LenOfData=0;
			int i32DataLength=0;
			if(bByteIn==null)return bByteIn;
			
			i32DataLength=bByteIn.Length;
			if(i32DataLength%32!=0) 
			{
				
				return bByteIn;
			}

			byte[] bByteOut=new byte[i32DataLength];

			for(int i=0;i<i32DataLength;i=i+32)
			{
				//bByteIn copy 32 bytes to bByTemp1.
				System.Buffer.BlockCopy(bByteIn,i,bByTemp1,0,32);
				Decrypt( ref bByTemp1);
				//Decrypted_buffer copy 32 bytes to bByteOut.
				System.Buffer.BlockCopy(bByTemp1,0,bByteOut,i,32);
			}
			//finished decrypting.

			//raw data length
			byte[] dByte =new byte[4];
			System.Buffer.BlockCopy(bByteOut,0,dByte,0,4);
			i32LenOfData=BitConverter.ToInt32(dByte,0);
			if(i32LenOfData > i32DataLength-4 || i32LenOfData < 0)
			{
			
				return bByteIn;
			}

			//non padded bytes
			byte[] bNonpadded=new byte[i32LenOfData];
			
			//copy the nonpadded bytes from the byteOut starting at byte 4 up to the length in position [0..3].
			System.Buffer.BlockCopy(bByteOut,4,bNonpadded,0,i32LenOfData);
		
			return bNonpadded;
		}

		/// <summary>
		/// Prefixes the data with its length, pads it with zeros to a multiple of 32 bytes and encrypts it.
		/// </summary>		
		/// <param name="bByteIn">Data to be encrypted</param>
		/// <returns>Encrypted ones (padded ones)</returns>
		public byte[] EncryptData(byte[] bByteIn)
		{
			byte[] bByTemp1=new byte[32];
			//length of data in position [0..3]
			int i32LenOfData=0;
			//total length of data
			int i32DataLength=0;
			if(bByteIn==null)return bByteIn;
			i32LenOfData=bByteIn.Length;
			i32DataLength=bByteIn.Length+4;
			if(i32DataLength%32!=0)i32DataLength=(i32DataLength+32-i32DataLength%32);
			byte[] bByteIn2=new byte[i32DataLength];
			byte[] bByteOut=new byte[i32DataLength];
			
			System.Buffer.BlockCopy(BitConverter.GetBytes(i32LenOfData),0,bByteIn2,0,4);
			
			//bByteIn copied to bByteIn2 (shifted 4 bytes to right because the data length is at that position) 
			System.Buffer.BlockCopy(bByteIn,0,bByteIn2,4,i32LenOfData);
			
			for(int i=0;i<i32DataLength;i=i+32)
			{
				//bByteIn2 (input to Encryption algorithm) copied 32 bytes to bByTemp1.
				System.Buffer.BlockCopy(bByteIn2,i,bByTemp1,0,32);
				Encrypt( ref bByTemp1);
				//Encrypted_buffer copied 32 bytes to bByteOut.
				System.Buffer.BlockCopy(bByTemp1,0,bByteOut,i,32);
			}
			return bByteOut;
		}

		#endregion
	}
	#endregion // Rijndael class
}
