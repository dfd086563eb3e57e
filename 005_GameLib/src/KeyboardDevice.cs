using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace GameLib {
	/// <summary>The keys held down in the game window, followed through the window's KeyDown
	/// and KeyUp events. Leaving the window releases every key.</summary>
	public class KeyboardDevice {
		readonly HashSet<Keys> held = new HashSet<Keys>();

		/// <summary>Follows the keys of window.</summary>
		public KeyboardDevice( Form window ) {
			window.KeyDown += delegate( object sender, KeyEventArgs e ) { held.Add( e.KeyCode ); };
			window.KeyUp += delegate( object sender, KeyEventArgs e ) { held.Remove( e.KeyCode ); };
			window.Deactivate += delegate( object sender, EventArgs e ) { held.Clear(); };
		}

		/// <summary>True if key is held with exactly the modifiers (Shift, Control, Alt) it
		/// names.</summary>
		public bool IsDown( Keys key ) {
			return IsDown( key, true );
		}

		/// <summary>True if key's key code and the modifiers it names are held. When
		/// exactModifiers is true, no other modifier may be held.</summary>
		public bool IsDown( Keys key, bool exactModifiers ) {
			// A modifier key asked for itself is not counted as a modifier.
			Keys code = key & Keys.KeyCode, mods = Keys.None;
			if( code != Keys.ShiftKey && held.Contains( Keys.ShiftKey ) ) mods |= Keys.Shift;
			if( code != Keys.ControlKey && held.Contains( Keys.ControlKey ) ) mods |= Keys.Control;
			if( code != Keys.Menu && held.Contains( Keys.Menu ) ) mods |= Keys.Alt;
			Keys wanted = key & Keys.Modifiers;
			return held.Contains( code ) &&
				( exactModifiers ? mods == wanted : ( mods & wanted ) == wanted );
		}
	}
}
