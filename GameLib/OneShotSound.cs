using GameLib.Mathematics;

namespace GameLib {
	// Stands in for the DirectSound one-shot sound: DirectSound is not to be had here, so
	// each buffer (see IDirectSoundBuffer) only keeps its play state and volume, and no sound
	// is made.
	/// <summary>Represents a one-shot sound. A collection of multiple sounds
	/// used to emulate simultaneous playbacks.</summary>
	public class OneShotSound : AudioObject {
		/// <summary>
		/// Holds several buffers so copies of one sound can play at the same time.
		/// </summary>
		unsafe IDirectSoundBuffer*[] soundBuffers;
		int index;

		/// <summary>Loads the sound at path into multiplex buffers.</summary>
		public unsafe OneShotSound( AudioDevice device, string path, int multiplex ) {
			soundBuffers = new IDirectSoundBuffer*[multiplex];
			for( int i = 0; i < multiplex; i++ ) {
				soundBuffers[i] = (IDirectSoundBuffer*)System.Runtime.InteropServices.Marshal.AllocHGlobal( sizeof( IDirectSoundBuffer ) );
				soundBuffers[i]->Playing = false;
				soundBuffers[i]->Volume = 1f;
			}
		}

		/// <summary>Plays the next buffer in turn.</summary>
		public override unsafe void Play() {
			soundBuffers[index]->Playing = true;
			index = ( index + 1 ) % soundBuffers.Length;
		}

		/// <summary>Stops every buffer.</summary>
		public override unsafe void Stop() {
			for( int i = 0; i < soundBuffers.Length; i++ ) {
				soundBuffers[i]->Playing = false;
			}
		}

		/// <summary>Overridden.</summary>
		public override unsafe float GetVolume() {
			return soundBuffers[0]->Volume;
		}

		/// <summary>Sets the volume of every buffer.</summary>
		public override unsafe void SetVolume( float value ) {
			for( int i = 0; i < soundBuffers.Length; i++ ) {
				soundBuffers[i]->Volume = value;
			}
		}

		/// <summary>Overridden.</summary>
		protected override unsafe void DisposeImpl( bool disposing ) {
			if( soundBuffers != null ) {
				for( int i = 0; i < soundBuffers.Length; i++ ) {
					System.Runtime.InteropServices.Marshal.FreeHGlobal( (System.IntPtr)soundBuffers[i] );
				}
				soundBuffers = null;
			}
			base.DisposeImpl( disposing );
		}
	}
}
