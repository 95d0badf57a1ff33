using System;
using System.Collections.Generic;

namespace msclr
{
    namespace interop
    {
   

				//////////////////////////////////////////////////////////////////////////
				// marshal_context
				// Marshalling context that automatically cleans up all the resources created.
				//
				// Simplest version of the class. Additional features can be added by usage of different node types.
				//
				internal class marshal_context : IDisposable
				{
						internal readonly LinkedList<object> _clean_up_list = new LinkedList<object>();

						public marshal_context()
						{
						}

						private void cleanup_context()
						{
								// Disposes entries in insertion order and skips any that do not
								// implement IDisposable.
								foreach (object p in _clean_up_list)
								{
										IDisposable d = p as IDisposable;
										if (d !=  null)
										{
												d.Dispose();
										}
								}
						}


						#region IDisposable Members

						/// <summary>
						/// There is no finalizer, so only an explicit Dispose releases the nodes,
						/// and the false path does nothing.
						/// </summary>
						protected virtual void Dispose(bool disposing)
						{
								if (disposing)
								{
										cleanup_context();
								}
						}
						public void Dispose ()
						{
						this.Dispose (true);
			GC.SuppressFinalize (this);
						}
						#endregion
		}

    }
}
