using GameLib.Mathematics;

namespace GameLib {
	/// <summary>Represents a one-shot sound. A collection of multiple sounds
	/// used to emulate simultaneous playbacks.</summary>
	public class OneShotSound : AudioObject {
		/// <summary>
		/// Holds several buffers so copies of one sound can play at the same time.
		/// </summary>
		unsafe IDirectSoundBuffer*[] soundBuffers;
		int index;
	}
}
