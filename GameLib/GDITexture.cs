using System.Drawing;

namespace GameLib {
	/// <summary>
	/// Stands in for a Direct3D texture that GDI draws on: Direct3D is not to be had here, so
	/// the texture is a transparent 32-bit ARGB bitmap and GetGraphics draws on it directly.
	/// </summary>
	public class GDITexture : Texture {
		internal GDITexture( int width, int height ) : base( new Bitmap( width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb ) ) {
		}

		/// <summary>Opens a Graphics on the texture; give it back with ReleaseGraphics.</summary>
		public Graphics GetGraphics() {
			return Graphics.FromImage( Bitmap );
		}

		/// <summary>Closes a Graphics from GetGraphics.</summary>
		public void ReleaseGraphics( Graphics g ) {
			g.Dispose();
		}

		/// <summary>Makes the whole texture transparent.</summary>
		public void Clear() {
			using( Graphics g = Graphics.FromImage( Bitmap ) ) {
				g.Clear( Color.Transparent );
			}
		}
	}
}
