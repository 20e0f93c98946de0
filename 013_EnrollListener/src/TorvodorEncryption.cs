using System;
using System.Text;
namespace EnrollListener
{
	public class TorvodorEncryption
	{
		private const string MY_KEY = "<ENCRYPTION_KEY>";
		private const string APPROLEKEY = "<APPROLE_KEY>";

		//BEGIN METHODS---------------------------------------
		public static string EncryptCode(string sEncryptText)
		{
			//returns the RC4 encrypted text as an ASCII hex string.
			if (sEncryptText.Length > 32)
			{
				throw new System.Exception("String to encrypt can not be greater than character length of 32");
			}
			return BinToASCIIHex(RC4(Encoding.ASCII.GetBytes(sEncryptText), MY_KEY));
		}
		public static string EncryptAppRole(string sAppStr)
		{
			//returns the RC4 encrypted sAppStr as an ASCII hex string
			return BinToASCIIHex(RC4(Encoding.ASCII.GetBytes(sAppStr), MY_KEY));
		}
		public static string DecryptCode(string hexCode)
		{
			//Decyrpts the RC4 hex code and retrun the decrypted code

			byte[] byteArray = new byte[hexCode.Length / 2];
			string deCode = System.String.Empty;
			int iTimes = 0;
			int i = 0;
			//Hex code string can not be less than 2 chr
			if (hexCode.Length < 2)
			{
				return "";
			}
			iTimes = hexCode.Length / 2;
			//Covert AsciiHex string to Binary
			byteArray = ASCIIHexToBin(hexCode, byteArray);
			//Decrypt binary
			byteArray = RC4(byteArray, MY_KEY);

			for (i = 0; i < iTimes; i++)
			{
				deCode += ((char)byteArray[i]).ToString();
			}

			return deCode;
		}

		public static string DecryptAppRole(string hexCode)
		{
			//Decyrpts the RC4 hex code and retrun the decrypted code

			string deCode = System.String.Empty;
			int iTimes = 0;
			int i = 0;
			//Hex code string can not be less than 2 chr
			if (hexCode.Length < 2)
			{
				return "";
			}
			iTimes = hexCode.Length / 2;
			byte[] byteArray = new byte[iTimes];
			//Covert AsciiHex string to Binary
			byteArray = ASCIIHexToBin(hexCode, byteArray);
			//Decrypt binary
			byteArray = RC4(byteArray, MY_KEY);
			bool bNewApprole = false;
			for (i = 0; i < iTimes; i++)
			{
				if (byteArray[i] > 127)
				{
					bNewApprole = true;
					break;
				}
				deCode += ((char)byteArray[i]).ToString();
			}
			if (!bNewApprole)
				return deCode;
			else
				return NewDecryptAppRole(hexCode);
		}

		private static string NewDecryptAppRole(string hexCode)
		{
			//Decyrpts the RC4 hex code and retrun the decrypted code

			string deCode = System.String.Empty;
			int iTimes = 0;
			int i = 0;
			//Hex code string can not be less than 2 chr
			if (hexCode.Length < 2)
			{
				return "";
			}
			iTimes = hexCode.Length / 2;
			byte[] byteArray = new byte[iTimes];
			//Covert AsciiHex string to Binary
			byteArray = ASCIIHexToBin(hexCode, byteArray);
			//Decrypt binary
			byteArray = RC4(byteArray, APPROLEKEY);

			for (i = 0; i < iTimes; i++)
			{
				deCode += ((char)byteArray[i]).ToString();
			}

			return deCode;
		}

		private static byte[] RC4(byte[] ByteArray, string sPassword)
		{
			int x = 0;
			int y = 0;
			byte b;
			byte k;
			byte[,] bAddTable = new byte[256, 256];
			byte[] bState = new byte[256];
			byte[] bRc4Key = new byte[256];

			if (!sPassword.Equals(""))
			{
				PrepareKey(sPassword, ref bAddTable, ref bState, ref bRc4Key);
			}

			for (int counter = 0; counter < ByteArray.Length; counter++)
			{
				x = bAddTable[x, 1];
				y = bAddTable[y, bState[x]];

				b = bState[x];
				bState[x] = bState[y];
				bState[y] = b;

				k = bState[bAddTable[bState[x], bState[y]]];
				ByteArray[counter] = (byte)(ByteArray[counter] ^ k);
			}
			return ByteArray;
		}

		private static void PrepareKey(string sKey, ref byte[,] bAddTable, ref byte[] bState, ref byte[] bRc4Key)
		{
			int nKeyOffset = 0;
			byte iSwap = 0;
			bAddTable = InitAddTable(bAddTable);

			//Set up the state array.
			bState = FillLinear(bState);

			//Create a 256-bytes permutation of the password.
			//Just repeat it if the password is less
			//than 256 bytes.
			nKeyOffset = sKey.Length;

			for (int counter = 0; counter < nKeyOffset; counter++)
			{
				iSwap = (byte)sKey[counter];

				for (int xCounter = counter; xCounter < 256; xCounter += nKeyOffset)
				{
					bRc4Key[xCounter] = iSwap;
				}
			}

			//Set up the positioning indices too, reusing the
			//now deprecated user's key.
			int idx = 0;
			for (int cnt8 = 0; cnt8 < 256; cnt8++)
			{
				nKeyOffset = bAddTable[bState[cnt8], bRc4Key[cnt8]];
				idx = bAddTable[idx, nKeyOffset];

				//Swap i and j bytes
				iSwap = bState[cnt8];
				bState[cnt8] = bState[idx];
				bState[idx] = iSwap;
			}
		}

		private static byte[] FillLinear(byte[] bState)
		{
			byte[] bLinear = new byte[256];
			for (int i = 0; i < 256; i++)
			{
				bLinear[i] = (byte)i;
				bState[i] = bLinear[i];
			}
			return bState;
		}

		private static byte[,] InitAddTable(byte[,] bAddTable)
		{
			for (int columnInc = 0; columnInc < 256; columnInc++)
			{
				for (int rowInc = 0; rowInc < 256; rowInc++)
				{
					bAddTable[rowInc, columnInc] = (byte)((rowInc + columnInc) & 0xFF);
				}
			}
			return bAddTable;
		}

		private static string BinToASCIIHex(byte[] a)
		{
			//Function: converts binary to RC4 Hex code.
			int i = 0;
			string hexCode = System.String.Empty;
			string strByte = System.String.Empty;

			//Convert Binary to RC4 Hex
			for (i = 0; i < a.Length; i++)
			{
				strByte = a[i].ToString("X");

				if (strByte.Length == 2)
					hexCode = hexCode + strByte;
				else
					hexCode = hexCode + "0" + strByte;
			}

			return hexCode;
		}

		private static byte[] ASCIIHexToBin(string sHexStr, byte[] a)
		{
			//Function: Converts Hex RC4 code to binary
			int nCnt = 0;
			int n;

			if (((sHexStr.Length) % 2) != 0)
			{
				throw new System.Exception("Invalid Hex string");
			}

			for (n = 0; n < sHexStr.Length; n += 2)
			{
				a[nCnt] = ASCIIHexToByte(sHexStr[n], sHexStr[n + 1]);
				nCnt++;
			}

			return a;
		}

		private static byte ASCIIHexToByte(char hex1, char hex2)
		{
			byte result;
			byte nibble1;

			nibble1 = ASCIIHexDigitToByte(hex1);
			result = (byte)(ASCIIHexDigitToByte(hex2) + (byte)(nibble1 * 16));
			return result;
		}

		private static byte ASCIIHexDigitToByte(char sHex)
		{
			byte result = 16;

			switch (sHex)
			{
				case '0':
					result = 0;
					break;
				case '1':
					result = 1;
					break;

				case '2':
					result = 2;
					break;

				case '3':
					result = 3;
					break;

				case '4':
					result = 4;
					break;

				case '5':
					result = 5;
					break;

				case '6':
					result = 6;
					break;

				case '7':
					result = 7;
					break;

				case '8':
					result = 8;
					break;

				case '9':
					result = 9;
					break;

				case 'A':
					result = 10;
					break;

				case 'B':
					result = 11;
					break;

				case 'C':
					result = 12;
					break;

				case 'D':
					result = 13;
					break;

				case 'E':
					result = 14;
					break;

				case 'F':
					result = 15;
					break;
			}

			if (result == 16)
			{
				throw new System.Exception("Invalid Hex Character.");
			}

			return result;
		}

	}
}
