/*
 * Declares a four-byte sequential struct whose copy and release operations take raw pointers and
 * forward them to Module1 routines.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.VisualC;

namespace ATL
{
	[NativeCppClass]
	[StructLayout(LayoutKind.Sequential, Size = 4)]
	[DebugInfoInPDB]
	[MiscellaneousBits(64)]
	internal struct Handle
	{
		[SpecialName]
		public unsafe static void CopyFrom(Handle* _this, Handle* source)
		{
			Module1.kn(_this, source);
		}

		/// <summary>
		/// Passes the pointer unchanged to Module1.kp.
		/// </summary>
		[SpecialName]
		public unsafe static void Release(Handle* _this)
		{
			Module1.kp(_this);
		}
	}
}
