using System;

namespace GameLib {
	/// <summary>
	/// Stands in for the MIDI player: DirectSound is not to be had here, so the object only keeps
	/// its play state and volume and makes no sound.
	/// </summary>
	public class MIDIObject : AudioObject {
		bool playing;
		float volume = 1f;

		/// <summary>Opens the music at path, to play from start and loop from loopEnd back
		/// to loopStart.</summary>
		public MIDIObject( AudioDevice device, string path, TimeSpan start, TimeSpan loopStart, TimeSpan loopEnd ) {
		}
		/// <summary>Overridden.</summary>
		public override void Play() {
			playing = true;
		}

		/// <summary>Overridden.</summary>
		public override void Stop() {
			playing = false;
		}

		/// <summary>Overridden.</summary>
		public override float GetVolume() {
			return volume;
		}

		/// <summary>Overridden.</summary>
		public override void SetVolume( float value ) {
			volume = value;
		}
	}
}
