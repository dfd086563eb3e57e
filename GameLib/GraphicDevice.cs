using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace GameLib {
	/// <summary>
	/// Stands in for the Direct3D device: Direct3D is not to be had here, so the device draws
	/// with System.Drawing on a back-buffer bitmap, and Present shows that bitmap in the window.
	/// Quads are four corners: top-left, top-right, bottom-left, bottom-right. A source
	/// rectangle with a negative size mirrors: its X (Y) is then the last texel column (row)
	/// drawn. The mask modulates the texture (its alpha is the opacity); a light other than
	/// Color.Empty modulates the colour once more.
	/// </summary>
	public class GraphicDevice : DisposableObject {
		RenderTarget[] backBuffers;
		Form presentTarget;
		Graphics scene;
		Texture source;

		/// <summary>Windowed device; the window is given by SetPresentTarget.</summary>
		public GraphicDevice( int width, int height, int backBufferCount, out RenderTarget[] back ) {
			back = new RenderTarget[backBufferCount];
			for( int i = 0; i < backBufferCount; i++ ) {
				back[i] = new RenderTarget( width, height );
			}
			backBuffers = back;
		}

		/// <summary>Full-screen device: the window is made to cover the screen and Present
		/// stretches the back buffer over it.</summary>
		public GraphicDevice( Form window, int width, int height, int zBits, int backBufferCount, out RenderTarget[] back )
			: this( width, height, backBufferCount, out back ) {
			window.Bounds = Screen.PrimaryScreen.Bounds;
			presentTarget = window;
		}

		/// <summary>Sets the window Present draws in.</summary>
		public void SetPresentTarget( Form window ) {
			presentTarget = window;
		}

		/// <summary>Name of the display adapter.</summary>
		public string DisplayAdapterName { get { return "System.Drawing"; } }

		/// <summary>Creates a texture from a copy of bitmap. Pixels whose ARGB value equals
		/// transparentKey's become transparent black; a key of ARGB 0 keys nothing.</summary>
		public Texture CreateTexture( Bitmap bitmap, Color transparentKey ) {
			Bitmap copy = new Bitmap( bitmap );
			int key = transparentKey.ToArgb();
			if( key != 0 ) {
				BitmapData data = copy.LockBits( new Rectangle( Point.Empty, copy.Size ), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb );
				int[] pixels = new int[data.Width * data.Height];
				for( int y = 0; y < data.Height; y++ ) {
					System.Runtime.InteropServices.Marshal.Copy( data.Scan0 + y * data.Stride, pixels, y * data.Width, data.Width );
				}
				for( int i = 0; i < pixels.Length; i++ ) {
					if( pixels[i] == key ) pixels[i] = 0;
				}
				for( int y = 0; y < data.Height; y++ ) {
					System.Runtime.InteropServices.Marshal.Copy( pixels, y * data.Width, data.Scan0 + y * data.Stride, data.Width );
				}
				copy.UnlockBits( data );
			}
			return new Texture( copy );
		}

		/// <summary>Creates a transparent texture that GDI can draw on.</summary>
		public GDITexture CreateGDITexture( int width, int height ) {
			return new GDITexture( width, height );
		}

		/// <summary>Shows the back buffer in the window. Never asks for a retry.</summary>
		public bool Present() {
			if( presentTarget == null || presentTarget.IsDisposed ) {
				return true;
			}
			using( Graphics g = presentTarget.CreateGraphics() ) {
				g.CompositingMode = CompositingMode.SourceCopy;
				g.InterpolationMode = InterpolationMode.NearestNeighbor;
				g.PixelOffsetMode = PixelOffsetMode.Half;
				Bitmap b = backBuffers[0].Bitmap;
				g.DrawImage( b, presentTarget.ClientRectangle, new Rectangle( Point.Empty, b.Size ), GraphicsUnit.Pixel );
			}
			return true;
		}

		/// <summary>Sets every pixel of target to c.</summary>
		public void Fill( RenderTarget target, Color c ) {
			using( Graphics g = Graphics.FromImage( target.Bitmap ) ) {
				g.Clear( c );
			}
		}

		/// <summary>Blends c over the quad.</summary>
		public void Paint( PointF[] quad, Color c ) {
			using( SolidBrush b = new SolidBrush( c ) ) {
				scene.FillPolygon( b, new PointF[] { quad[0], quad[1], quad[3], quad[2] } );
			}
		}

		/// <summary>Sets the texture Render and RenderBatch draw from.</summary>
		public void PrepareSource( Texture texture ) {
			source = texture;
		}

		/// <summary>Clears the texture set by PrepareSource.</summary>
		public void UnprepareSource() {
			source = null;
		}

		/// <summary>Draws src of the prepared texture on the quad.</summary>
		public void Render( PointF[] quad, Rectangle src, Color mask, Color light ) {
			RenderBatch( quad, src, mask, light );
		}

		/// <summary>Draws src on every quad (four points each) with the given opacity.</summary>
		public void RenderBatch( PointF[] quads, Rectangle src, byte alpha ) {
			RenderBatch( quads, src, Color.FromArgb( alpha, Color.White ), Color.Empty );
		}

		/// <summary>Draws src on every quad (four points each).</summary>
		public void RenderBatch( PointF[] quads, Rectangle src, Color mask, Color light ) {
			float r = mask.R / 255f, g = mask.G / 255f, b = mask.B / 255f, a = mask.A / 255f;
			if( light != Color.Empty ) {
				r *= light.R / 255f;
				g *= light.G / 255f;
				b *= light.B / 255f;
			}
			using( ImageAttributes attr = new ImageAttributes() ) {
				if( r != 1f || g != 1f || b != 1f || a != 1f ) {
					ColorMatrix cm = new ColorMatrix();
					cm.Matrix00 = r;
					cm.Matrix11 = g;
					cm.Matrix22 = b;
					cm.Matrix33 = a;
					attr.SetColorMatrix( cm );
				}
				// The corner drawn as the texture's top-left: mirroring swaps the corners.
				int ul = ( src.Width < 0 ? 1 : 0 ) + ( src.Height < 0 ? 2 : 0 );
				Rectangle s = new Rectangle(
					src.Width < 0 ? src.X + 1 + src.Width : src.X,
					src.Height < 0 ? src.Y + 1 + src.Height : src.Y,
					Math.Abs( src.Width ), Math.Abs( src.Height ) );
				if( s.Width == 0 || s.Height == 0 ) {
					return;
				}
				// The quad is reached through the scene transform: drawing a part of the texture
				// on destination points is not sampled exactly by every System.Drawing.
				for( int i = 0; i + 3 < quads.Length; i += 4 ) {
					PointF[] dest = { quads[i + ul], quads[i + ( ul ^ 1 )], quads[i + ( ul ^ 2 )] };
					using( Matrix m = new Matrix( new RectangleF( 0, 0, s.Width, s.Height ), dest ) ) {
						scene.Transform = m;
					}
					scene.DrawImage( source.Bitmap, new Rectangle( 0, 0, s.Width, s.Height ), s.X, s.Y, s.Width, s.Height, GraphicsUnit.Pixel, attr );
				}
				scene.ResetTransform();
			}
		}

		/// <summary>Starts drawing on the back buffer.</summary>
		public void BeginScene() {
			scene = Graphics.FromImage( backBuffers[0].Bitmap );
			scene.InterpolationMode = InterpolationMode.NearestNeighbor;
			scene.PixelOffsetMode = PixelOffsetMode.Half;
		}

		/// <summary>Ends drawing on the back buffer.</summary>
		public void EndScene() {
			scene.Dispose();
			scene = null;
		}

		/// <summary>Overridden.</summary>
		protected override void DisposeImpl( bool disposing ) {
			if( disposing && scene != null ) {
				scene.Dispose();
				scene = null;
			}
			base.DisposeImpl( disposing );
		}
	}
}
