using System.Drawing;

namespace GameLib {
	/// <summary>
	/// Stands in for a Direct3D texture: Direct3D is not to be had here, so the texture is a
	/// 32-bit ARGB System.Drawing bitmap that GraphicDevice draws from.
	/// </summary>
	public class Texture : DisposableObject {
		internal Bitmap Bitmap;

		internal Texture( Bitmap bitmap ) {
			Bitmap = bitmap;
		}

		/// <summary>Size of the texture in pixels.</summary>
		public Size Size { get { return Bitmap.Size; } }

		/// <summary>Overridden.</summary>
		protected override void DisposeImpl( bool disposing ) {
			if( disposing && Bitmap != null ) {
				Bitmap.Dispose();
				Bitmap = null;
			}
			base.DisposeImpl( disposing );
		}
	}
}
