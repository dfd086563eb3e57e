using System.Runtime.InteropServices;

namespace GameLib {
	/// <summary>The native JOYCAPSW block that joyGetDevCapsW fills (728 bytes); JoyCaps reads
	/// it by offset.</summary>
	[StructLayout( LayoutKind.Sequential, CharSet = CharSet.Unicode )]
	unsafe struct tagJOYCAPSW {
		public ushort wMid;
		public ushort wPid;
		public fixed char szPname[32];
		public uint wXmin, wXmax, wYmin, wYmax, wZmin, wZmax;
		public uint wNumButtons, wPeriodMin, wPeriodMax;
		public uint wRmin, wRmax, wUmin, wUmax, wVmin, wVmax;
		public uint wCaps, wMaxAxes, wNumAxes, wMaxButtons;
		public fixed char szRegKey[32];
		public fixed char szOEMVxD[260];
	}

	/// <summary>The native JOYINFOEX block that joyGetPosEx fills (52 bytes); JoyInfo reads it
	/// by offset.</summary>
	[StructLayout( LayoutKind.Sequential )]
	struct joyinfoex_tag {
		public uint dwSize, dwFlags;
		public uint dwXpos, dwYpos, dwZpos, dwRpos, dwUpos, dwVpos;
		public uint dwButtons, dwButtonNumber, dwPOV;
		public uint dwReserved1, dwReserved2;
	}
}
