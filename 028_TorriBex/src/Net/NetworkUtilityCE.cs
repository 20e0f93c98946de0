using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Collections.Generic;
using Microsoft.Win32;
using TorriBex.Properties;

namespace TorriBex.Net
{
    /// <summary>
    /// Class for managing network adapter settings
    /// </summary>
    public class NetworkUtilityCE
    {
        #region Functions

        private const String c_DDNdisDeviceName = "NDS0:";

        #endregion

        #region Defines

        private const Int32 c_WinceIoctlStart = 8;
        private const UInt32 c_MethodBuffered = 0;

        private const UInt32 c_MethodInDirect = 1;
        private const UInt32 c_MethodOutDirect = 2;

        private const UInt32 c_MethodNeither = 3;

        private const UInt32 c_FileDevicePhysicalNetcard = 0x17;

        // File Access
        private const UInt32 FILE_ANY_ACCESS = 0;
        private const UInt32 FILE_READ_ACCESS = 1;
        private const UInt32 FILE_WRITE_ACCESS = 2;

        // File Attributes
        private const UInt32 FILE_ATTRIBUTE_NORMAL = 0x00000080;

        // File Flags
        private const UInt32 FILE_FLAG_OVERLAPPED = 0x40000000;

        private static UInt32 ioctlNdisRebindAdapter = NdisControlCode(11, c_MethodOutDirect);
        private static UInt32 ioctlNdisGetAdapterNames = NdisControlCode(14, c_MethodOutDirect);

        #endregion

        /// <summary>
		///  Specifies the action to take on files that exist or do not exist.
		/// </summary>
		public enum CreationDisposition : uint
		{
			/// <summary>
			/// Create a new file. The function fails if the specified file already exists.
			/// </summary>
			New                     = 1,
			/// <summary>
			/// Create a new file. If the file already exists, it is overwritten.
			/// </summary>
			CreateAlways            = 2,
			/// <summary>
			/// Opens the file. The function fails if the file does not exist.
			/// </summary>
			OpenExisting            = 3,
			/// <summary>
			/// Opens the file, if it exists. If the file does not exist, the function creates the file as if dwCreationDisposition were CREATE_NEW.
			/// </summary>
			OpenAlways              = 4,
			/// <summary>
			/// Opens the file. Once opened, the file is truncated so that its size is zero bytes. The calling process must open the file with at least GENERIC_WRITE access.
			/// </summary>
			TruncateExisting        = 5,
			/// <summary>
			/// Opens the file for the shell loader.  The file must be provisioned with the tag data and the creation disposition (dwCreationDisposition parameter)
			/// of OPEN_FOR_LOADER required to launch this file. 
			/// Menu items with fully qualified executable paths will not launch unless the target executable is a loader file.  (Windows Mobile 5.0 and later.)
			/// </summary>
			OpenForLoader			= 6,
		}

		/// <summary>
		/// Specifies file attributes and flags for the file.
		/// </summary>
		[Flags]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1714:FlagsEnumsShouldHavePluralNames")]
		public enum FileAttributes : uint
		{
			/// <summary>
			/// The file should include read-only properties.
			/// </summary>
			Readonly            = 0x0000001,
			/// <summary>
			/// The file should be hidden.
			/// </summary>
			Hidden              = 0x0000002,
			/// <summary>
			/// The file is a system file.
			/// </summary>
			System              = 0x0000004,
			/// <summary>
			/// The file should be a directory.
			/// </summary>
			Directory           = 0x0000010,
			/// <summary>
			/// The file should be archived.
			/// </summary>
			Archive             = 0x0000020,
			/// <summary>
			/// The file is reserved for future use.
			/// </summary>
			Device              = 0x0000040,
			/// <summary>
			/// The file has no other attributes set.
			/// </summary>
			Normal              = 0x0000080,
			/// <summary>
			/// The file is being used for temporary storage.
			/// </summary>
			Temporary           = 0x0000100,
			/// <summary>
			/// The file is a sparse file.
			/// </summary>
			SparseFile			= 0x0000200,
			/// <summary>
			/// When this attribute is set, the file contains a reparse point
			/// </summary>
			ReparsePoint		= 0x0000400,
			/// <summary>
			/// When this attribute is set, the file or directory is compressed.
			/// </summary>
			Compressed			= 0x0000800,
			/// <summary>
			/// The data in the file is not immediately available.
			/// </summary>
			Offline				= 0x0001000,
			/// <summary>
			/// The file will be indexed by the content indexing service.
			/// </summary>
			NotContentIndexed	= 0x0002000,
			/// <summary>
			/// The file or directory is encrypted.
			/// </summary>
			Encrypted			= 0x0004000,
			/// <summary>
			/// The system writes through any posible intermediate caches on the way to the disk.
			/// </summary>
			Write_Through		= 0x80000000,
			/// <summary>
			/// The file is being opened or created for asynchronous I/O.
			/// </summary>
			Overlapped			= 0x40000000,
			/// <summary>
			/// The file is being opened with no system caching. This flag does not affect hard disk caching.
			/// </summary>
			NoBuffering			= 0x20000000,
			/// <summary>
			/// Access is intended to be random. The system can use this as a hint to optimize file caching.
			/// </summary>
			RandomAccess		= 0x10000000,
			/// <summary>
			/// Access is intended to be sequential from beginning to end. The system can use this as a hint to optimize file caching.
			/// </summary>
			SequentialScan		= 0x08000000,
			/// <summary>
			/// The file is to be deleted immediately after all of its handles are closed, which includes the specified handle and any other open or duplicated handles.
			/// </summary>
			DeleteOnClose		= 0x04000000,
			/// <summary>
			/// To retrieve a handle to the directory specified by the strFileName parameter instead of retrieving a handle for files contained in the directory.
			/// </summary>
			BackupSemantics		= 0x02000000,
			/// <summary>
			/// The file is to be accessed as POSIX file.
			/// </summary>
			PosixSemantics		= 0x01000000,
			/// <summary>
			/// The file is to be accessed as a reparse point.
			/// </summary>
			OpenReparsePoint	= 0x00200000,
			/// <summary>
			/// The file is not to be recalled from removable storage.
			/// </summary>
			OpenNoRecall		= 0x00100000,
			/// <summary>
			/// The file is the first instance of the named pipe.
			/// </summary>
			FirstPipeInstance	= 0x00080000
		}

		/// <summary>
		/// Requests shared access for the file.
		/// </summary>
		[Flags]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1714:FlagsEnumsShouldHavePluralNames")]
		public enum FileShare : uint
		{
			None		= 0x00000000,
			/// <summary>
			/// Subsequent opens of the object will succeed if read access is requested.
			/// </summary>
			Read			= 0x00000001,
			/// <summary>
			/// Subsequent opens of the object will succeed if write) access is requested.
			/// </summary>
			Write		= 0x00000002,
			/// <summary>
			/// Subsequent opens of the object will succeed if delete access is requested.
			/// </summary>
			Delete		= 0x00000004
		}

		/// <summary>
		/// Requests either read or write access for the specified file.
		/// </summary>
		[Flags]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1714:FlagsEnumsShouldHavePluralNames")]
		public enum FileAccess : uint
		{
			/// <summary>
			/// The file is opened with read access.
			/// </summary>
			GenericRead     = 0x80000000,
			/// <summary>
			/// The file is opened with write access.
			/// </summary>
			GenericWrite    = 0x40000000,
			/// <summary>
			/// The file can be executed.
			/// </summary>
			GenericExecute  = 0x20000000,
			/// <summary>
			/// The file can be read from, written to, or passed to the shell loader..
			/// </summary>
			GenericAll      = 0x10000000
		}

		#region DllImports
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Interoperability", "CA1401:PInvokesShouldNotBeVisible")]
		[DllImport("coredll.dll", EntryPoint = "CreateFile", SetLastError = true)]
		private static extern IntPtr CreateFile( string name, FileAccess desiredAccess,
			FileShare shareMode,
			IntPtr securityAttributes,
			CreationDisposition creationDisposition,
			FileAttributes flagsAndAttributes,
			IntPtr templateFile
			);

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Interoperability", "CA1401:PInvokesShouldNotBeVisible")]
		[DllImport("coredll.dll", EntryPoint = "DeviceIoControl", SetLastError = true)]
		private static extern bool DeviceIoControl( 
			IntPtr handle,
			uint ioControlCode,
			IntPtr inBuffer,
			uint inBufferSize,
			Byte[] outBuffer,
			Int32 outBufferSize,
			ref Int32 bytesReturned,
			IntPtr overlapped);

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Interoperability", "CA1401:PInvokesShouldNotBeVisible")]
		[DllImport("coredll.dll", EntryPoint = "CloseHandle", SetLastError = true)]
		private static extern Int32 CloseHandle(IntPtr handle);

		#endregion

		/// <summary>
		/// Returns list of the network adapters names
		/// </summary>
		/// <returns>List of network adapters names</returns>
		public static String[] ListAdapters()
		{
			String[] adapters = new String[ 0 ];

			// Access NDIS device
			IntPtr hDevice = CreateFile( c_DDNdisDeviceName,
				FileAccess.GenericRead | FileAccess.GenericWrite,
				FileShare.Write | FileShare.Read,
				IntPtr.Zero,
				CreationDisposition.OpenAlways,
				FileAttributes.Normal,
				IntPtr.Zero );

			if ( hDevice.ToInt32() != -1 ) 
			{
				Byte[] outBuffer = new Byte[ 4096 ];
				Int32 outBufferSize = 0;

				bool result = DeviceIoControl( hDevice, ioctlNdisGetAdapterNames, 
					IntPtr.Zero, 0, outBuffer, outBuffer.Length, ref outBufferSize, IntPtr.Zero );

				if ( result && outBufferSize >= 4 ) 
				{
					// as far as buffer's last 4 symbols empty (zero),
					// they shoul be skipped
					outBufferSize -= 4;

					// get adapters names
					String strAdapters = Encoding.Unicode.GetString( outBuffer, 0, outBufferSize );

					adapters = strAdapters.Split( '\0' );
				}

				CloseHandle( hDevice );
			}

			return adapters;
		}

		/// <summary>
		/// Returns network adapter IP settings
		/// </summary>
		/// <param name="adapter">Adapter name</param>
		/// <param name="mode">Address assignment mode</param>
		/// <param name="ipAddress">IP Address</param>
		/// <param name="subnetMask">Subnet mask</param>
		/// <param name="gateway">Default gateway</param>
		public static void GetAdapterInfo(String adapter, 
			out IPMode mode, out String ipAddress, out String subnetMask, out String gateway)
		{
			mode = IPMode.Unknown;
			ipAddress = String.Empty;
			subnetMask = String.Empty;
			gateway = String.Empty;

			if ( String.IsNullOrEmpty( adapter ) )
				throw new ArgumentException( Resource.AdapterNotSpecifiedException );

			// Read TCPIP protocol settings from adapter registry subkey
			RegistryKey key = Registry.LocalMachine.OpenSubKey( String.Format("Comm\\{0}\\Parms\\TCPIP", adapter), true );

			if ( key != null ) 
			{
				try 
				{
					Int32 enableDHCP = (Int32)key.GetValue("EnableDHCP");
					// obtain DHCP values
					if ( enableDHCP == 1 ) 
					{
						Object dhcpIpAddress =  key.GetValue("DhcpIpAddress");
						if(key.GetValueKind("DhcpIpAddress") == RegistryValueKind.MultiString) 
						{
							String[] addrs = (String[]) dhcpIpAddress;
							ipAddress = addrs[0];
						}
						else
						{
							ipAddress = (String) dhcpIpAddress;
						}

						Object dhcpSubnetMask = key.GetValue("DhcpSubnetMask");
						if(key.GetValueKind("DhcpSubnetMask") == RegistryValueKind.MultiString) 
						{
							String[] mask = (String[]) dhcpSubnetMask;
							subnetMask = mask[0];
						}
						else 
						{
							subnetMask = (String) dhcpSubnetMask;
						}

						Object defaultGateway = key.GetValue("DhcpDefaultGateway");
						if(key.GetValueKind("DhcpDefaultGateway") == RegistryValueKind.MultiString) 
						{
							String[] gt = (String[]) defaultGateway;
							gateway = gt[0];
						}
						else
						{
							gateway = (String) defaultGateway;
						}

						mode = IPMode.DHCP;
					}
					else 
					{
						// obtain static values
						String[] staticAddresses = (String[]) key.GetValue("IpAddress");
						if ( staticAddresses.Length > 0 ) 
						{
							ipAddress = staticAddresses[ 0 ];
						}

						Object ipMask = key.GetValue("SubnetMask");
						if(key.GetValueKind("SubnetMask") == RegistryValueKind.MultiString)
						{
							String[] mask = (String[]) ipMask;
							subnetMask = mask[0];
						}
						else 
						{
							subnetMask = (String) ipMask;
						}

						Object defaultGateway = key.GetValue("DefaultGateway");
						if(key.GetValueKind("DefaultGateway") == RegistryValueKind.MultiString) 
						{
							String[] gt = (String[]) defaultGateway;
							gateway = gt[0];
						}
						else 
						{
							gateway = (String) defaultGateway;
						}
						mode = IPMode.Static;
					}
				}
				catch 
				{
				}

				key.Close();
			}
		}

		/// <summary>
		/// Sets static IP address mode for the network adapter
		/// </summary>
		/// <param name="adapter">adapter name</param>
		/// <param name="ipAddress">IP address</param>
		/// <param name="subnetMask">subnet mask</param>
		/// <param name="gateway">default gateway</param>
		public static void SetStaticAddress(String adapter, String ipAddress, String subnetMask, String gateway)
		{
			if(adapter == null)
				throw new ArgumentNullException("adapter");

			if(adapter.Length == 0)
				throw new ArgumentException( Resource.AdapterNameNotSpecifiedException ); 
			if(ipAddress == null)
				throw new ArgumentNullException("ipAddress");

			try 
			{
				IPAddress.Parse(ipAddress);
			}
			catch(FormatException) 
			{
				throw new ArgumentException( Resource.IPAddressFormatInvalidException ); 
			}		

			if(subnetMask == null)
				throw new ArgumentNullException("subnetMask");

			try 
			{
				IPAddress.Parse(subnetMask);
			}
			catch(FormatException) 
			{
				throw new ArgumentException( Resource.SubnetMaskFormatInvalidException ); 
			}

			if(!string.IsNullOrEmpty(gateway)) 
			{
				try 
				{
					IPAddress.Parse(gateway);
				}
				catch(FormatException) 
				{
					throw new ArgumentException( Resource.GatewayFormatInvalidException ); 
				}
			}

			// Access NDIS device
			IntPtr hDevice = CreateFile( c_DDNdisDeviceName,
				FileAccess.GenericRead | FileAccess.GenericWrite,
				FileShare.Read | FileShare.Write,
				IntPtr.Zero,
				CreationDisposition.OpenAlways,
				FileAttributes.Normal,
				IntPtr.Zero );

			if ( hDevice.ToInt32() != -1 ) 
			{
				try 
				{
					// Read TCPIP protocol settings from adapter registry subkey
					RegistryKey key = Registry.LocalMachine.OpenSubKey( String.Format("Comm\\{0}\\Parms\\TCPIP", adapter), true );
					if ( key != null ) 
					{
						String[] dnsZeroAddress = new String[ 1 ] { "0.0.0.0" };
						key.SetValue( "DNS", dnsZeroAddress );
						if(gateway == null) 
						{
							key.SetValue("DefaultGateway", new String[] { String.Empty});
						}
						else 
						{
							key.SetValue("DefaultGateway", new String[] { gateway});
						}

						key.SetValue( "SubnetMask", new String[] { subnetMask} );
						key.SetValue( "IpAddress", new String[] { ipAddress} );
						key.SetValue( "EnableDHCP", 0 );

						key.Close();

						Int32 bytesReturned = 0;

						Int32 bufferSize = (adapter.Length + 2) * sizeof(Char);
						// Allocate memory for request parameters
						IntPtr ptrBuffer = Marshal.AllocHGlobal( bufferSize ); 
						Marshal.Copy( adapter.ToCharArray(), 0, ptrBuffer, adapter.Length );
						Marshal.WriteByte(ptrBuffer, bufferSize - 4, 0);
						Marshal.WriteByte(ptrBuffer, bufferSize - 3, 0);
						Marshal.WriteByte(ptrBuffer, bufferSize - 2, 0);
						Marshal.WriteByte(ptrBuffer, bufferSize - 1, 0);

						bool result = DeviceIoControl( hDevice, ioctlNdisRebindAdapter, 
							ptrBuffer, (UInt32)bufferSize, null, 0, ref bytesReturned, IntPtr.Zero );

						Marshal.FreeHGlobal(ptrBuffer);

						if ( !result ) 
						{
							throw new ApplicationException( Resource.AdapterRebindException );
						}
					}
				}
				finally 
				{
					CloseHandle( hDevice );
				}
			}
			else 
			{
				throw new ApplicationException( String.Format( Resource.NDISDriverConnectionException, c_DDNdisDeviceName ) ); 
			}
		}

		/// <summary>
		/// Sets DHCP mode for the network adapter
		/// </summary>
		/// <param name="adapter">adapter name</param>
		public static void SetDHCPAddress(String adapter)
		{
			if(adapter == null)
				throw new ArgumentNullException("adapter");

			if(adapter.Length == 0)
				throw new ArgumentException( Resource.AdapterNameNotSpecifiedException ); 

			// Access NDIS device
			IntPtr hDevice = CreateFile( c_DDNdisDeviceName,
				FileAccess.GenericRead | FileAccess.GenericWrite,
				FileShare.Read | FileShare.Write,
				IntPtr.Zero,
				CreationDisposition.OpenAlways,
				FileAttributes.Normal,
				IntPtr.Zero );

			if ( hDevice.ToInt32() != -1 ) 
			{
				try 
				{
					// Read TCPIP protocol settings from adapter registry subkey
					RegistryKey key = Registry.LocalMachine.OpenSubKey( String.Format("Comm\\{0}\\Parms\\TCPIP", adapter), true );
					if ( key != null ) 
					{
						String[] dnsAddresses = new String[ 1 ] { "0.0.0.0" };
						String[] gateways = new String[ 1 ] { "0.0.0.0" };
						String[] subnetmasks = new String[ 1 ] { "0.0.0.0" };
						String[] addresses = new String[ 1 ] { "0.0.0.0" };

						key.SetValue( "DNS", dnsAddresses );
						key.SetValue( "DefaultGateway", gateways );
						key.SetValue( "SubnetMask", subnetmasks);
						key.SetValue( "IpAddress", addresses );
						key.SetValue( "EnableDHCP", 1 );

						key.Close();

						Int32 bytesReturned = 0;

						Int32 bufferSize = (adapter.Length + 2) * sizeof(Char);
						// Allocate memory for request parameters
						IntPtr ptrBuffer = Marshal.AllocHGlobal( bufferSize ); 
						Marshal.Copy( adapter.ToCharArray(), 0, ptrBuffer, adapter.Length );
						Marshal.WriteByte(ptrBuffer, bufferSize - 4, 0);
						Marshal.WriteByte(ptrBuffer, bufferSize - 3, 0);
						Marshal.WriteByte(ptrBuffer, bufferSize - 2, 0);
						Marshal.WriteByte(ptrBuffer, bufferSize - 1, 0);

						bool result = DeviceIoControl( hDevice, ioctlNdisRebindAdapter, 
							ptrBuffer, (UInt32)bufferSize, null, 0, ref bytesReturned, IntPtr.Zero );

						Marshal.FreeHGlobal(ptrBuffer);

						if ( !result ) 
						{
							throw new ApplicationException( Resource.AdapterRebindException );
						}
					}
				}
				finally 
				{
					CloseHandle( hDevice );
				}
			}
			else 
			{
				throw new ApplicationException( String.Format( Resource.NDISDriverConnectionException, c_DDNdisDeviceName ) ); 
			}
		}

		private static UInt32 CtlCode(UInt32 deviceType, UInt32 function, UInt32 method, UInt32 access)
		{
			return (deviceType << 16) | (access << 14) | (function << 2) | method;
		}

		private static UInt32 NdisControlCode(UInt32 request, UInt32 method)
		{
			return CtlCode(c_FileDevicePhysicalNetcard,request,method,FILE_ANY_ACCESS);
		}

		/// <summary>
		/// Returns the information of the Ethernet network adapter
		/// </summary>
		/// <param name="adapterName"></param>
		/// <returns></returns>
		public static AdapterInfo GetEthernetAdapterInfo(String adapterName)
		{
			AdapterInfo ai = new List<AdapterInfo>(from x in NetworkAdapters.GetAdapterInfo()
							where x != null && x.Type == AdapterType.Ethernet
									&& ((x.Name == null || x.Name.ToUpper(CultureInfo.InvariantCulture).Contains("USB CABLE") == false)
											&& (x.Description == null || x.Description.ToUpper(CultureInfo.InvariantCulture).Contains("USB CABLE") == false)
										)
							select x).FirstOrDefault();
			if (ai == null)
			{
				ai = new List<AdapterInfo>(from x in NetworkAdapters.GetAdapterInfo()
								select x).FirstOrDefault();
			}
			if (ai == null)
			{
				return null;
			}

			string adapterIp;
		    string adapterMask;
		    string adapterGw;
		    IPMode adapterMode;

			GetAdapterInfo(ai.Name, out adapterMode, out adapterIp, out adapterMask, out adapterGw);
		    if (adapterMode != IPMode.Unknown)
		    {
		        ai.DhcpEnabled = adapterMode == IPMode.DHCP ? true : false;
		        ai.IPAddresses.Clear();
		        ai.IPAddresses.Add(IPAddress.Parse(adapterIp));
		        ai.SubnetMasks.Clear();
		        ai.SubnetMasks.Add(adapterMask);
		        ai.Gateways.Clear();
		        ai.Gateways.Add(adapterGw);
		    }
		    return ai;
		}

        /// <summary>
        /// Address assignment mode
        /// </summary>
        public enum IPMode
        {
            /// <summary>
            /// Dynamic configuration
            /// </summary>
            DHCP,
            /// <summary>
            /// Static configuration
            /// </summary>
            Static,
            /// <summary>
            /// Configuration error
            /// </summary>
            Unknown
        }
    }
}
