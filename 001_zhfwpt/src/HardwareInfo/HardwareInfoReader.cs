/*
 * Reads identifiers of the local machine: the host name, board, BIOS and disk serial numbers
 * through WMI, and adapter addresses both through WMI and through the Netbios call in NETAPI32.
 * The getters share no state, so they can be called in any order. Each WMI getter catches every
 * exception and returns a fallback, "" for most of them and a zeroed MAC text for the
 * enabled-adapter query. The NetBIOS getter returns "" or the text it has built so far.
 */
using System;
using System.Management;
using System.Net;
using System.Runtime.InteropServices;

namespace HardwareInfo
{
	internal class HardwareInfoReader
	{
		/// <summary>
		/// Names has 30 slots, the same count GetAdapterMacAddress uses when sizing its buffer;
		/// only Status is ever read back.
		/// </summary>
		[StructLayout(LayoutKind.Auto)]
		public struct AdapterStatusResult
		{
			public AdapterStatus Status;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
			public NameBuffer[] Names;
		}

		public struct AdapterStatus
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
			public byte[] AdapterAddress;

			public byte RevMajor;

			public byte ReservedByte;

			public byte AdapterType;

			public byte RevMinor;

			public ushort Duration;

			public ushort FrmrReceived;

			public ushort FrmrTransmitted;

			public ushort IframeReceiveErrors;

			public ushort TransmitAborts;

			public uint TransmitSuccessCount;

			public uint ReceiveSuccessCount;

			public ushort IframeTransmitErrors;

			public ushort ReceiveBuffersUnavailable;

			public ushort T1Timeouts;

			public ushort TiTimeouts;

			public uint ReservedCount;

			public ushort FreeNcbs;

			public ushort MaxConfigNcbs;

			public ushort MaxNcbs;

			public ushort TransmitBuffersUnavailable;

			public ushort MaxDatagramSize;

			public ushort PendingSessions;

			public ushort MaxConfigSessions;

			public ushort MaxSessions;

			public ushort MaxSessionPacketSize;

			public ushort NameCount;
		}

		/// <summary>
		/// Filled by the first Netbios call: LanaCount tells how many leading LanaNumbers entries
		/// are valid, and the struct marshals to 1 + 254 = 255 bytes.
		/// </summary>
		public struct LanaEnumeration
		{
			public byte LanaCount;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 254)]
			public byte[] LanaNumbers;
		}

		/// <summary>
		/// Control block passed by reference to Netbios; the SizeConst arrays give the fixed inline
		/// lengths of the native layout, and BufferPointer with BufferLength describe unmanaged
		/// memory the call fills.
		/// </summary>
		public struct NetbiosCommand
		{
			public byte Command;

			public byte ReturnCode;

			public byte LocalSessionNumber;

			public byte NumberOfBuffers;

			public nint BufferPointer;

			public ushort BufferLength;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] CallName;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] LocalName;

			public byte ReceiveTimeout;

			public byte SendTimeout;

			public nint PostRoutine;

			public byte LanaNumber;

			public byte CompletionFlag;

			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public byte[] ReservedBytes;

			public nint ReservedPointer;
		}

		public struct NameBuffer
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] NameBytes;

			public byte NameNumber;

			public byte NameFlags;
		}

		public class NetbiosNative
		{
			[DllImport("NETAPI32.DLL", EntryPoint = "Netbios")]
			public static extern char Netbios(ref NetbiosCommand command);
		}

		public string GetHostName()
		{
			return Dns.GetHostName();
		}

		/// <summary>
		/// Takes the SerialNumber of the first Win32_BaseBoard instance and returns null when there
		/// is none; a null property makes ToString throw, which is caught and yields "".
		/// </summary>
		public string GetBaseBoardSerialNumber()
		{
			try
			{
				ManagementObjectCollection instances = new ManagementClass("Win32_BaseBoard").GetInstances();
				string result = null;
				foreach (ManagementObject item in instances)
				{
					result = item.Properties["SerialNumber"].Value.ToString();
					break;
				}
				return result;
			}
			catch
			{
				return "";
			}
		}

		/// <summary>
		/// Concatenates SerialNumber across every Win32_BIOS instance, counting null values as
		/// empty.
		/// </summary>
		public string GetBiosSerialNumber()
		{
			try
			{
				ManagementObjectCollection instances = new ManagementClass("Win32_BIOS").GetInstances();
				string text = "";
				foreach (ManagementObject item in instances)
				{
					object value = item.Properties["SerialNumber"].Value;
					text += ((value == null) ? "" : value.ToString());
				}
				return text;
			}
			catch
			{
				return "";
			}
		}

		/// <summary>
		/// The first configuration whose IPEnabled is true supplies the MacAddress; "" when none
		/// qualifies.
		/// </summary>
		public string GetEnabledMacAddress()
		{
			try
			{
				string result = "";
				ManagementObjectCollection instances = new ManagementClass("Win32_NetworkAdapterConfiguration").GetInstances();
				foreach (ManagementObject item in instances)
				{
					if ((bool)item["IPEnabled"])
					{
						result = item["MacAddress"].ToString();
						break;
					}
				}
				return result;
			}
			catch
			{
				return "00-00-00-00-00-00";
			}
		}

		/// <summary>
		/// Only IDE drives are queried, and the first one's trimmed serial is returned; the result
		/// is null when none match.
		/// </summary>
		public string GetDiskSerialNumber()
		{
			try
			{
				ManagementObjectSearcher managementObjectSearcher = new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive WHERE InterfaceType='IDE'");
				string result = null;
				foreach (ManagementObject item in managementObjectSearcher.Get())
				{
					result = item["SerialNumber"].ToString().Trim();
					break;
				}
				return result;
			}
			catch
			{
				return "";
			}
		}

		/// <summary>
		/// Lists the adapter numbers, then resets each adapter and requests its status, joining the
		/// six-byte addresses as dotted decimals separated by "-". For example, bytes
		/// {0,21,93,1,2,3} and {0,80,86,4,5,6} give "0.21.93.1.2.3-0.80.86.4.5.6".
		/// </summary>
		public string GetAdapterMacAddress()
		{
			string text = "";
			int size;
			AdapterStatusResult statusResult = default(AdapterStatusResult);
			try
			{
				NetbiosCommand ncb = default(NetbiosCommand);
				ncb.Command = 55;
				size = Marshal.SizeOf(typeof(LanaEnumeration));
				ncb.BufferPointer = Marshal.AllocHGlobal(size);
				ncb.BufferLength = (ushort)size;
				char result = NetbiosNative.Netbios(ref ncb);
				LanaEnumeration lanaEnumeration = (LanaEnumeration)Marshal.PtrToStructure(ncb.BufferPointer, typeof(LanaEnumeration));
				// The buffer is freed right after it is copied into a managed struct, before the
				// result check, so the early return leaves nothing allocated.
				Marshal.FreeHGlobal(ncb.BufferPointer);
				if (result != '\0')
				{
					return "";
				}
				for (int i = 0; i < lanaEnumeration.LanaCount; i++)
				{
					ncb.Command = 50;
					ncb.LanaNumber = lanaEnumeration.LanaNumbers[i];
					result = NetbiosNative.Netbios(ref ncb);
					// A failed reset on any adapter returns "" and drops the addresses gathered so
					// far.
					if (result != 0)
					{
						return "";
					}
					ncb.Command = 51;
					ncb.LanaNumber = lanaEnumeration.LanaNumbers[i];
					ncb.CallName[0] = 42;
					// Room for the adapter status followed by 30 name records; only the leading
					// AdapterStatus is copied out.
					size = Marshal.SizeOf(typeof(AdapterStatus)) + Marshal.SizeOf(typeof(NameBuffer)) * 30;
					ncb.BufferPointer = Marshal.AllocHGlobal(size);
					ncb.BufferLength = (ushort)size;
					result = NetbiosNative.Netbios(ref ncb);
					statusResult.Status = (AdapterStatus)Marshal.PtrToStructure(ncb.BufferPointer, typeof(AdapterStatus));
					Marshal.FreeHGlobal(ncb.BufferPointer);
					// An adapter whose status call fails is skipped, and the loop goes on.
					if (result != 0)
					{
						continue;
					}
					if (i > 0)
					{
						text += "-";
					}
					text += string.Format("{0}.{1}.{2}.{3}.{4}.{5}", statusResult.Status.AdapterAddress[0], statusResult.Status.AdapterAddress[1], statusResult.Status.AdapterAddress[2], statusResult.Status.AdapterAddress[3], statusResult.Status.AdapterAddress[4], statusResult.Status.AdapterAddress[5]);
				}
			}
			catch
			{
			}
			return text.Replace(' ', '0');
		}
	}
}
