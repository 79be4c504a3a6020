/*
 * Declares the mscms.dll entry points, and the two PROFILE layouts they accept, so that a profile
 * can be opened from a file name or from bytes in memory, checked, and combined with others into
 * one transform. Opening yields profile handles. The transform call takes an array of those
 * handles. DeleteColorTransform and CloseColorProfile release what the other calls return.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Utils.ICM
{
	/// <summary>
	/// The Windows Color System (mscms.dll) calls IccWrapper makes: open ICC profiles from a file
	/// or from memory and build a transform between them.
	/// </summary>
	public static class WindowsColorSystem
	{
		public enum LogicalColorSpace : uint { CalibratedRGB = 0, sRGB = 0x73524742, WindowsColorSpace = 0x57696E20 }
		public enum AccessMode : uint { Read = 1, Write = 2 }
		public enum FileShare : uint { Read = 1, Write = 2 }
		public enum CreateDisposition : uint { CreateNew = 1, CreateAlways = 2, OpenExisting = 3, OpenAlways = 4, TruncateExisting = 5 }
		public enum ColorTransformMode : uint { ProofMode = 1, NormalMode = 2, BestMode = 3 }

		/// <summary>A PROFILE naming a profile file.</summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public class ProfileFilename
		{
			public uint dwType = 1; // PROFILE_FILENAME
			[MarshalAs(UnmanagedType.LPWStr)] public string pProfileData;
			public uint cbDataSize;

			public ProfileFilename(string filename)
			{
				pProfileData = filename;
				// The size is in bytes of the UTF-16 name including its terminating null, so
				// "a.icc" gives (5 + 1) * 2 = 12.
				cbDataSize = (uint)((filename.Length + 1) * 2);
			}
		}

		/// <summary>A PROFILE holding a profile in memory.</summary>
		[StructLayout(LayoutKind.Sequential)]
		public unsafe class ProfileMemBuffer
		{
			public uint dwType = 2; // PROFILE_MEMBUFFER
			/// <summary>
			/// The class only stores the pointer. The caller keeps the bytes it points to fixed and
			/// valid while the native call reads them.
			/// </summary>
			public byte* pProfileData;
			public uint cbDataSize;

			public ProfileMemBuffer(byte* data, int size)
			{
				pProfileData = data;
				cbDataSize = (uint)size;
			}
		}

		/// <summary>
		/// The size goes in as the capacity of profileName and comes back as what the call reports,
		/// so the caller reads it after the call.
		/// </summary>
		[DllImport("mscms.dll", CharSet = CharSet.Unicode, EntryPoint = "GetStandardColorSpaceProfileW", SetLastError = true)]
		public static extern bool GetStandardColorSpaceProfile(uint machineName, LogicalColorSpace profileID, StringBuilder profileName, ref uint size);

		/// <summary>
		/// Both overloads reach the same native function. The dwType field at the head of each
		/// class tells it whether pProfileData is a file name or a memory block.
		/// </summary>
		[DllImport("mscms.dll", EntryPoint = "OpenColorProfileW", SetLastError = true)]
		public static extern IntPtr OpenColorProfile([In] ProfileFilename profile, uint desiredAccess, FileShare shareMode, CreateDisposition creationMode);

		[DllImport("mscms.dll", EntryPoint = "OpenColorProfileW", SetLastError = true)]
		public static extern IntPtr OpenColorProfile([In] ProfileMemBuffer profile, uint desiredAccess, FileShare shareMode, CreateDisposition creationMode);

		/// <summary>
		/// The return value reports whether the call worked. Whether the profile is valid comes
		/// back separately in valid.
		/// </summary>
		[DllImport("mscms.dll", SetLastError = true)]
		public static extern bool IsColorProfileValid(IntPtr profile, ref bool valid);

		[DllImport("mscms.dll", SetLastError = true)]
		public static extern bool CloseColorProfile(IntPtr profile);

		/// <summary>
		/// The native side reads as many handles and intents as the counts say, so nProfiles and
		/// nIntents must not exceed the lengths of the arrays passed.
		/// </summary>
		[DllImport("mscms.dll", SetLastError = true)]
		public static extern IntPtr CreateMultiProfileTransform(IntPtr[] profiles, uint nProfiles, uint[] intents, uint nIntents, ColorTransformMode flags, uint indexPreferredCMM);

		[DllImport("mscms.dll", SetLastError = true)]
		public static extern bool DeleteColorTransform(IntPtr transform);
	}
}
