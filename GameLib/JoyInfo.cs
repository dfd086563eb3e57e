namespace GameLib {
	/// <summary>Represents a state of the joystick device.</summary>
	public struct JoyInfo {
		/// <summary>
		/// Reads state by int offset from the native extended info block. Offsets 0 and 1 are
		/// skipped, and the positions start at offset 2, which is byte 8.
		/// </summary>
		internal unsafe JoyInfo( joyinfoex_tag* pJoyInfoEx ) {
			_Xpos = *( 2 + (int*)pJoyInfoEx );
			_Ypos = *( 3 + (int*)pJoyInfoEx );
			_Zpos = *( 4 + (int*)pJoyInfoEx );
			_Rpos = *( 5 + (int*)pJoyInfoEx );
			_Upos = *( 6 + (int*)pJoyInfoEx );
			_Vpos = *( 7 + (int*)pJoyInfoEx );
			// This is a bit mask of pressed buttons. For example, a value of 5 means the first and
			// third buttons are down.
			_Buttons = *( 8 + (int*)pJoyInfoEx );
			_ButtonNumber = *( 9 + (int*)pJoyInfoEx );
			// The hat angle is in hundredths of a degree, so 9000 is 90 degrees.
			_POV = *( 10 + (int*)pJoyInfoEx );
		}

		int _Xpos;
		int _Ypos;
		int _Zpos;
		int _Rpos;
		int _Upos;
		int _Vpos;
		int _Buttons;
		int _ButtonNumber;
		int _POV;

		// ------------------------------------------------------------

		/// <summary>Current X-coord.</summary>
		public int Xpos { get { return _Xpos; } }

		/// <summary>Current Y-coord.</summary>
		public int Ypos { get { return _Ypos; } }

		/// <summary>Current Z-coord.</summary>
		public int Zpos { get { return _Zpos; } }

		/// <summary>Current R-coord.</summary>
		public int Rpos { get { return _Rpos; } }

		/// <summary>Current U-coord.</summary>
		public int Upos { get { return _Upos; } }

		/// <summary>Current V-coord.</summary>
		public int Vpos { get { return _Vpos; } }

		/// <summary>Indicates, which buttons are pressed.</summary>
		public int Buttons { get { return _Buttons; } }

		/// <summary>In manual capture mode, indicates which changes happen.</summary>
		public int ButtonNumber { get { return _ButtonNumber; } }

		/// <summary>Angle of POV hat (degrees*100).</summary>
		public int POV { get { return _POV; } }
	}
}
