using System.Drawing;

namespace GameLib {
	/// <summary>
	/// Stands in for a Direct3D back-buffer surface: Direct3D is not to be had here, so the
	/// surface is a 32-bit ARGB System.Drawing bitmap that GraphicDevice.Present shows in the
	/// window.
	/// </summary>
	public class RenderTarget : DisposableObject {
		internal Bitmap Bitmap;

		internal RenderTarget( int width, int height ) {
			Bitmap = new Bitmap( width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb );
		}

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
