using System;

namespace GameLib {
	/// <summary>Represents capabilities of the joystick device.</summary>
	public struct JoyCaps {
		/// <summary>
		/// Reads the fields from raw offsets in the native caps block, so every offset below
		/// depends on that block's exact layout. A change to the layout means recomputing all of
		/// them.
		/// </summary>
		internal unsafe JoyCaps( int joyID, tagJOYCAPSW* pJoyCaps ) {
			_JoyID = joyID;
			// The first two 16-bit words hold the manufacturer and product IDs, so together they
			// fill the first 4 bytes.
			_Mid = *(ushort*)pJoyCaps;
			_Pid = *((ushort*)pJoyCaps+1);

			// The name starts at int offset 1, which is byte 4, right after the two IDs. The read
			// stops at the first null character.
			_Pname = System.Runtime.InteropServices.Marshal.PtrToStringUni( new IntPtr(
				(int*)pJoyCaps+1 ) );

			// The name takes int offsets 1 to 16, which is 64 bytes or 32 UTF-16 characters. The
			// axis ranges therefore begin at int offset 17, which is byte 68.
			_Xmin = *( (int*)pJoyCaps + 17 );
			_Xmax = *( (int*)pJoyCaps + 18 );
			_Ymin = *( (int*)pJoyCaps + 19 );
			_Ymax = *( (int*)pJoyCaps + 20 );
			_Zmin = *( (int*)pJoyCaps + 21 );
			_Zmax = *( (int*)pJoyCaps + 22 );
			_NumButtons = *( (int*)pJoyCaps + 23 );
			_PeriodMin = *( (int*)pJoyCaps + 24 );
			_PeriodMax = *( (int*)pJoyCaps + 25 );
			_Rmin = *( (int*)pJoyCaps + 26 );
			_Rmax = *( (int*)pJoyCaps + 27 );
			_Umin = *( (int*)pJoyCaps + 28 );
			_Umax = *( (int*)pJoyCaps + 29 );
			_Vmin = *( (int*)pJoyCaps + 30 );
			_Vmax = *( (int*)pJoyCaps + 31 );

			// The flag word after the V range feeds the HasZ to POVCts bit tests below.
			_Caps = *((int*)pJoyCaps+32);
			_MaxAxes = *( (int*)pJoyCaps + 33 );
			_NumAxes = *( (int*)pJoyCaps + 34 );
			_MaxButtons = *( (int*)pJoyCaps + 35 );

			// The registry key starts at int offset 36. It spans 16 ints, which is 64 bytes or 32
			// characters, so the next string starts at offset 36 + 16 = 52.
			_RegKey = System.Runtime.InteropServices.Marshal.PtrToStringUni( new IntPtr(
				(int*)pJoyCaps+36 ) );
			_OEMVxD = System.Runtime.InteropServices.Marshal.PtrToStringUni( new IntPtr(
				(int*)pJoyCaps+52 ) );
		}

		int _JoyID;
		int _Mid;
		int _Pid;
		string _Pname;
		int _Xmin;
		int _Xmax;
		int _Ymin;
		int _Ymax;
		int _Zmin;
		int _Zmax;
		int _NumButtons;
		int _PeriodMin;
		int _PeriodMax;
		int _Rmin;
		int _Rmax;
		int _Umin;
		int _Umax;
		int _Vmin;
		int _Vmax;
		int _Caps;
		int _MaxAxes;
		int _NumAxes;
		int _MaxButtons;
		string _RegKey;
		string _OEMVxD;

		// ------------------------------------------------------------

		///<summary>Corresponds to the PLAYERID_YYY constants.</summary>
		public int JoyID { get { return _JoyID; } }

		/// <summary>Manufacturer ID.</summary>
		public int Mid { get { return _Mid; } }

		/// <summary>Product ID.</summary>
		public int Pid { get { return _Pid; } }

		/// <summary>Product name.</summary>
		public string Pname { get { return _Pname; } }

		/// <summary>Minimum X-coord.</summary>
		public int Xmin { get { return _Xmin; } }

		/// <summary>Maximum X-coord.</summary>
		public int Xmax { get { return _Xmax; } }

		/// <summary>Minimum Y-coord.</summary>
		public int Ymin { get { return _Ymin; } }

		/// <summary>Maximum Y-coord.</summary>
		public int Ymax { get { return _Ymax; } }

		/// <summary>Minimum Z-coord.</summary>
		public int Zmin { get { return _Zmin; } }

		/// <summary>Maximum Z-coord.</summary>
		public int Zmax { get { return _Zmax; } }

		/// <summary>Number of buttons provided by joystick.</summary>
		public int NumButtons { get { return _NumButtons; } }

		/// <summary>Minimum polling frequency.</summary>
		public int PeriodMin { get { return _PeriodMin; } }

		/// <summary>Maximum polling frequency.</summary>
		public int PeriodMax { get { return _PeriodMax; } }

		/// <summary>Minimum R-coord.</summary>
		public int Rmin { get { return _Rmin; } }

		/// <summary>Maximum R-coord.</summary>
		public int Rmax { get { return _Rmax; } }

		/// <summary>Minimum U-coord.</summary>
		public int Umin { get { return _Umin; } }

		/// <summary>Maximum U-coord.</summary>
		public int Umax { get { return _Umax; } }

		/// <summary>Minimum V-coord.</summary>
		public int Vmin { get { return _Vmin; } }

		/// <summary>Maximum V-coord.</summary>
		public int Vmax { get { return _Vmax; } }

		/// <summary>Joystick has Z-coord.</summary>
		public bool HasZ { get { return ( _Caps & 0x0001 ) != 0; } }

		/// <summary>Joystick has R-coord.</summary>
		public bool HasR { get { return ( _Caps & 0x0002 ) != 0; } }

		/// <summary>Joystick has U-coord.</summary>
		public bool HasU { get { return ( _Caps & 0x0004 ) != 0; } }

		/// <summary>Joystick has V-coord.</summary>
		public bool HasV { get { return ( _Caps & 0x0008 ) != 0; } }

		/// <summary>Joystick has POV capabilities.</summary>
		public bool HasPOV { get { return ( _Caps & 0x0010 ) != 0; } }

		/// <summary>Joystick can device only 4 POV readings.</summary>
		public bool POV4Dir { get { return ( _Caps & 0x0020 ) != 0; } }

		/// <summary>Suppots continuous POV.</summary>
		public bool POVCts { get { return ( _Caps & 0x0040 ) != 0; } }

		/// <summary>Number of axes supported by the device.</summary>
		public int MaxAxes { get { return _MaxAxes; } }

		/// <summary>Number of axes currently used by the device.</summary>
		public int NumAxes { get { return _NumAxes; } }

		/// <summary>Maximum number of buttons supported by the device.</summary>
		public int MaxButtons { get { return _MaxButtons; } }

		/// <summary>Registry key of the device.</summary>
		public string RegKey { get { return _RegKey; } }

		/// <summary>OEM VxD in use.</summary>
		public string OEMVxD { get { return _OEMVxD; } }
	}
}
