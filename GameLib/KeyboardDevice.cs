using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace GameLib {
	/// <summary>The keys held down in the game window, followed through the window's KeyDown
	/// and KeyUp events. A key press that an earlier KeyDown handler of the window marked
	/// handled (Alt+Enter, Alt+F4) is not held. Leaving the window releases every key.</summary>
	public class KeyboardDevice {
		readonly HashSet<Keys> held = new HashSet<Keys>();

		/// <summary>Follows the keys of window.</summary>
		public KeyboardDevice( Form window ) {
			window.KeyDown += delegate( object sender, KeyEventArgs e ) {
				if( !e.Handled ) held.Add( e.KeyCode );
			};
			window.KeyUp += delegate( object sender, KeyEventArgs e ) { held.Remove( e.KeyCode ); };
			window.Deactivate += delegate( object sender, EventArgs e ) { held.Clear(); };
		}

		/// <summary>True if key's key code is held, whatever the modifiers.</summary>
		public bool IsDown( Keys key ) {
			return IsDown( key, true );
		}

		/// <summary>True if key's key code is held. Unless ignoreModifiers is true, the held
		/// modifiers (Shift, Control, Alt) must be exactly those key names, so Alt+Enter is not
		/// Enter.</summary>
		public bool IsDown( Keys key, bool ignoreModifiers ) {
			// A modifier key asked for itself is not counted as a modifier.
			Keys code = key & Keys.KeyCode, mods = Keys.None;
			if( code != Keys.ShiftKey && held.Contains( Keys.ShiftKey ) ) mods |= Keys.Shift;
			if( code != Keys.ControlKey && held.Contains( Keys.ControlKey ) ) mods |= Keys.Control;
			if( code != Keys.Menu && held.Contains( Keys.Menu ) ) mods |= Keys.Alt;
			return held.Contains( code ) && ( ignoreModifiers || mods == ( key & Keys.Modifiers ) );
		}
	}
}
