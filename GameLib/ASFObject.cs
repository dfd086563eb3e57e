using System;

namespace GameLib {
	/// <summary>
	/// Stands in for a Windows Media (ASF) player: DirectSound is not to be had here, so the object only keeps
	/// its play state and volume and makes no sound.
	/// </summary>
	public class ASFObject : AudioObject {
		bool playing;
		float volume = 1f;

		/// <summary>Opens the music at path, to play from start and loop from loopEnd back
		/// to loopStart.</summary>
		public ASFObject( AudioDevice device, string path, TimeSpan start, TimeSpan loopStart, TimeSpan loopEnd ) {
		}

		/// <summary>True if path has an extension this player opens (.asf, .wma, .wmv,
		/// .mp3).</summary>
		public static bool CheckExtension( string path ) {
			switch( System.IO.Path.GetExtension( path ).ToLowerInvariant() ) {
				case ".asf":
				case ".wma":
				case ".wmv":
				case ".mp3":
					return true;
				default:
					return false;
			}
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
