using System.Windows.Forms;

namespace GameLib {
	/// <summary>
	/// Stands in for the DirectSound device: DirectSound is not to be had here, so the device
	/// only keeps the master volume and makes no sound.
	/// </summary>
	public class AudioDevice : DisposableObject {
		float volume = 1f;

		/// <summary>Creates the device for window.</summary>
		public AudioDevice( Form window ) {
		}

		/// <summary>Gets the master volume.</summary>
		public float GetVolume() {
			return volume;
		}

		/// <summary>Sets the master volume.</summary>
		public void SetVolume( float value ) {
			volume = value;
		}
	}
}
