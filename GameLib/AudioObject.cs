namespace GameLib {
	/// <summary>Abstract class for all objects that can play audio.</summary>
	public abstract class AudioObject : DisposableObject {
		/// <summary>Plays the audio object.</summary>
		public abstract void Play();

		/// <summary>Stops the audio object.</summary>
		public abstract void Stop();

		/// <summary>Gets the current volume.</summary>
		public abstract float GetVolume();

		/// <summary>Sets the current volume.</summary>
		/// <param name="value">The new volume. From 0 to 100.</param>
		public abstract void SetVolume( float value );
	}
}
