using System;

namespace GameLib {
	/// <summary>Base class for the objects that own device resources. Dispose releases them
	/// once, through DisposeImpl; the finalizer calls DisposeImpl(false) when Dispose was never
	/// called.</summary>
	public abstract class DisposableObject : IDisposable {
		bool disposed;

		/// <summary>Releases the object. A second call does nothing.</summary>
		public void Dispose() {
			if( !disposed ) {
				DisposeImpl( true );
				disposed = true;
				GC.SuppressFinalize( this );
			}
		}

		~DisposableObject() {
			DisposeImpl( false );
		}

		/// <summary>Releases the resources. disposing is false when called by the finalizer,
		/// then only unmanaged resources may be touched.</summary>
		protected virtual void DisposeImpl( bool disposing ) {
		}
	}
}
