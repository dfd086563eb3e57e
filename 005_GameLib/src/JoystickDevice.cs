using System.Runtime.InteropServices;
using GameLib.Mathematics;

namespace GameLib {
	/// <summary>Represents a JoystickDevice.</summary>
	public class JoystickDevice : DisposableObject {
		JoyCaps caps;

		[DllImport( "winmm.dll" )]
		static extern uint joyReleaseCapture( uint uJoyID );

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
