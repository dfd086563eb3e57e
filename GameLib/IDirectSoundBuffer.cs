namespace GameLib {
	/// <summary>
	/// Stands in for the DirectSound secondary buffer: DirectSound is not to be had here, so a
	/// buffer only keeps whether it plays and its volume, and makes no sound.
	/// </summary>
	public struct IDirectSoundBuffer {
		internal bool Playing;
		internal float Volume;
	}
}
