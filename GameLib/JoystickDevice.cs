using System;
using System.Runtime.InteropServices;
using GameLib.Mathematics;

namespace GameLib {
	/// <summary>Represents a JoystickDevice.</summary>
	public class JoystickDevice : DisposableObject {
		JoyCaps caps;

		[DllImport( "winmm.dll" )]
		static extern uint joyReleaseCapture( uint uJoyID );

		[DllImport( "winmm.dll" )]
		static extern unsafe uint joyGetDevCapsW( UIntPtr uJoyID, tagJOYCAPSW* pjc, uint cbjc );

		[DllImport( "winmm.dll" )]
		static extern unsafe uint joyGetPosEx( uint uJoyID, joyinfoex_tag* pji );

		const uint JOY_RETURNALL = 0xFF;

		/// <summary>Opens joystick joyID (0 is the first). Throws ExternalException carrying
		/// the winmm error code when the joystick is not there.</summary>
		public unsafe JoystickDevice( int joyID ) {
			tagJOYCAPSW raw;
			uint result = joyGetDevCapsW( new UIntPtr( (uint)joyID ), &raw, (uint)sizeof( tagJOYCAPSW ) );
			if( result != 0 ) {
				throw new ExternalException( "joyGetDevCaps failed for joystick " + joyID + ".", (int)result );
			}
			caps = new JoyCaps( joyID, &raw );
		}

		/// <summary>Capabilities of the joystick.</summary>
		public JoyCaps Caps { get { return caps; } }

		/// <summary>Reads the current position and buttons. Throws ExternalException carrying
		/// the winmm error code on failure.</summary>
		public unsafe JoyInfo GetPos() {
			joyinfoex_tag info = new joyinfoex_tag();
			info.dwSize = (uint)sizeof( joyinfoex_tag );
			info.dwFlags = JOY_RETURNALL;
			uint result = joyGetPosEx( (uint)caps.JoyID, &info );
			if( result != 0 ) {
				throw new ExternalException( "joyGetPosEx failed for joystick " + caps.JoyID + ".", (int)result );
			}
			return new JoyInfo( &info );
		}

		// ------------------------------------------------------------

		/// <summary>Overridden.</summary>
		protected override void DisposeImpl( bool disposing ) {
			// Release runs only for a nonzero JoyID; a default JoyCaps has JoyID 0.
			if( caps.JoyID != 0 ) {
				unsafe { joyReleaseCapture( (uint)caps.JoyID ); }
			}
			// The base cleanup runs after the capture is released.
			base.DisposeImpl( disposing );
		}
	}
}
